/* Shared by the native stand-ins: writes one line, appended to the file that STUBS_LOG names,
   or to standard error when STUBS_LOG is unset. */
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>

static void say(const char *format, ...)
{
    const char *path = getenv("STUBS_LOG");
    FILE *out = path ? fopen(path, "a") : stderr;
    va_list args;
    va_start(args, format);
    vfprintf(out, format, args);
    va_end(args);
    fputc('\n', out);
    if (out == stderr)
        fflush(out);
    else
        fclose(out);
}
