/* Stand-in for the Windows DLLs that 001 and 002 call: shell32, mpr, kernel32, user32 and
   wtsapi32. stubs/run builds it as libwindows.so and links each DLL's name to it. Every call
   writes one line of what it was asked (log.h) and returns the success value of the call, except
   where noted below. */
#include <fcntl.h>
#include <limits.h>
#include <stdint.h>
#include <string.h>
#include <sys/file.h>
#include <unistd.h>
#include "log.h"

/* SHELLEXECUTEINFO as Windows lays it out (narrow strings): handles and pointers are pointer-sized.
   Like Windows, ShellExecuteEx refuses a cbSize other than the size of this structure. */
struct shell_execute_info
{
    int cbSize, fMask;
    void *hwnd;
    const char *lpVerb, *lpFile, *lpParameters, *lpDirectory;
    int nShow;
    void *hInstApp, *lpIDList;
    const char *lpClass;
    void *hkeyClass;
    int dwHotKey;
    void *hIcon, *hProcess;
};

int ShellExecuteEx(struct shell_execute_info *info)
{
    if (info->cbSize != (int)sizeof *info)
    {
        say("shell32 ShellExecuteEx refuses cbSize %d", info->cbSize);
        return 0;
    }
    say("shell32 ShellExecuteEx verb %s file %s mask %d show %d", info->lpVerb, info->lpFile, info->fMask, info->nShow);
    return 1;
}

/* Answers with the format id, which stands for the format of the last successful format. */
unsigned SHFormatDrive(void *hwnd, unsigned drive, unsigned format_id, unsigned options)
{
    say("shell32 SHFormatDrive drive %u (%c:) format id 0x%X options %u", drive, 'A' + drive, format_id, options);
    return format_id;
}

int WNetCancelConnection2A(const char *name, int flags, int force)
{
    say("mpr WNetCancelConnection2A %s flags %d force %d", name, flags, force);
    return 0;
}

/* A volume "\\.\X:" is the file X in the folder that STUBS_DRIVES names. Share mode 0 asks for
   exclusive access: the open fails while another holder has an exclusive lock on that file. */
intptr_t CreateFileA(const char *name, int access, int share, void *security, int disposition, int flags, void *template_file)
{
    char path[PATH_MAX];
    const char *drives = getenv("STUBS_DRIVES");
    snprintf(path, sizeof path, "%s/%.1s", drives ? drives : ".", name + strlen("\\\\.\\"));
    int fd = open(path, O_RDWR | O_CREAT, 0644);
    if (fd >= 0 && share == 0 && flock(fd, LOCK_EX | LOCK_NB) != 0)
    {
        close(fd);
        fd = -1;
    }
    say("kernel32 CreateFileA %s share %d: %s", name, share, fd < 0 ? "in use" : "opened");
    return fd;
}

/* The volume of a handle that CreateFileA gave: the name of the file that it opened. */
static const char *volume(intptr_t handle, char *path, size_t size)
{
    char link[64];
    snprintf(link, sizeof link, "/proc/self/fd/%d", (int)handle);
    memset(path, 0, size);
    readlink(link, path, size - 1);
    return strrchr(path, '/') ? strrchr(path, '/') + 1 : path;
}

int DeviceIoControl(intptr_t device, int code, void *in, int in_size, void *out, int out_size, int *returned, void *overlapped)
{
    char path[PATH_MAX];
    say("kernel32 DeviceIoControl %s volume %s:", code == 0x2D4808 ? "IOCTL_STORAGE_EJECT_MEDIA" : "other", volume(device, path, sizeof path));
    *returned = 0;
    return 1;
}

int CloseHandle(intptr_t handle)
{
    char path[PATH_MAX];
    say("kernel32 CloseHandle volume %s:", volume(handle, path, sizeof path));
    return close(handle) == 0;
}

void keybd_event(unsigned char key, unsigned char scan, int flags, int extra)
{
    say("user32 keybd_event key %d %s", key, flags & 2 ? "up" : "down");
}

int WTSDisconnectSession(void *server, int session, int wait)
{
    say("wtsapi32 WTSDisconnectSession session %d wait %d", session, wait);
    return 1;
}
