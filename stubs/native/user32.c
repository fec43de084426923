/* Stand-in for the user32 entry point that ZalteVex calls: MessageBoxTimeoutA writes its caption
   and text to standard error and returns as a box that timed out does.
   Built by stubs/Interop/Interop.vbproj into libuser32.so, where Mono looks for "user32". */
#include <stdio.h>

#define MB_TIMEDOUT 32000

long long MessageBoxTimeoutA(long long hwnd, const char *text, const char *caption,
                             long long type, long long language, long long milliseconds)
{
    fprintf(stderr, "[%s] %s\n", caption ? caption : "", text ? text : "");
    return MB_TIMEDOUT;
}
