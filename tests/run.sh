#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono with a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Tests.vbproj -nologo -v q
export MONO_IOMAP=all
xvfb-run -a mono bin/Debug/net48/runner/xunit.console.exe bin/Debug/net48/Tests.dll -parallel none -noshadow "$@"
