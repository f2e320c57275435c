/* Stand-in for 004's native sidebar, Sidebar7.64.150.dll, the Windows program that draws the
   sidebar. stubs/run builds it as libSidebar7.64.150.so; there is no 32-bit one, as a 32-bit DLL
   can't load into a 64-bit process. Every call writes one line of what it got (log.h); creation
   asks the script, through the callback, for the names of the sidebar's own menu. */
#include <iconv.h>
#include <stdint.h>
#include <string.h>
#include "log.h"

typedef void (*localized_proc)(const char *name, uint16_t *local);

static const char *const menu[] = { "Add gadgets", "Settings", "Always on top", "Close sidebar" };

/* Converts a zero-terminated UTF-16 text of at most units units into UTF-8. */
static const char *utf8(const uint16_t *text, size_t units, char *out, size_t size)
{
    char *in = (char *)text, *end = out;
    size_t in_left = 0, out_left = size - 1;
    while (in_left < units && text[in_left])
        in_left++;
    in_left *= 2;
    iconv_t utf16 = iconv_open("UTF-8", "UTF-16LE");
    iconv(utf16, &in, &in_left, &end, &out_left);
    iconv_close(utf16);
    *end = 0;
    return out;
}

void CheckVersionNative64(int version)
{
    say("sidebar7 CheckVersionNative64 version %d", version);
}

int CreateNative64(localized_proc localized, const uint16_t *gadget_path, int width, int top_space)
{
    char text[4096];
    say("sidebar7 CreateNative64 gadget path %s width %d top space %d", utf8(gadget_path, SIZE_MAX, text, sizeof text), width, top_space);
    for (size_t i = 0; i < sizeof menu / sizeof menu[0]; i++)
    {
        uint16_t local[1024];
        memset(local, 0, sizeof local);
        localized(menu[i], local);
        say("sidebar7 Localized %s: %s", menu[i], utf8(local, 1024, text, sizeof text));
    }
    return 1;
}

void ReleaseNative64(void)
{
    say("sidebar7 ReleaseNative64");
}
