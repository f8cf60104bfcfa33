/*
 * Stand-in for the Windows kernel32.dll entries the program reaches when it takes its Windows
 * branch (PlatformFiles' module constructor). Only those entries are here.
 *   SetErrorMode        - a Windows-only process setting: remembers the mode, returns the old one.
 *   SetProcessDEPPolicy - a Windows-only process setting: nothing to do, reports success.
 * Build: gcc -shared -fPIC -O2 -o libkernel32.so kernel32.c  (next to the program's exe)
 */
static unsigned int error_mode = 0;

unsigned int SetErrorMode(unsigned int mode)
{
    unsigned int old = error_mode;
    error_mode = mode;
    return old;
}

int SetProcessDEPPolicy(unsigned int flags)
{
    (void)flags;
    return 1;
}
