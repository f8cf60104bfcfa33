#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono with a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Tests.vbproj -nologo -v q
export MONO_IOMAP=all
log=$(mktemp)
status=0
xvfb-run -a mono bin/Debug/net48/runner/xunit.console.exe bin/Debug/net48/Tests.dll -parallel none -noshadow "$@" | tee "$log" || status=$?
# The summary again as one plain line: passed, failed (errors count as failed), skipped.
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/echo "tests: $((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' "$log" | bash
rm -f "$log"
exit $status
