/* Stand-in for Windows' kernel32.dll: only GetVersionExA, which KB (003_WjDataGrid) calls.
 * It fills the major, minor and build numbers from uname's release, e.g. 6.1.0 from
 * "6.1.0-18-amd64", and leaves the rest of the structure as it was. */
#include <stdio.h>
#include <sys/utsname.h>

typedef struct {
    int dwOSVersionInfoSize;
    int dwMajorVersion;
    int dwMinorVersion;
    int dwBuildNumber;
} OSVERSIONINFO_HEAD;

int GetVersionExA(OSVERSIONINFO_HEAD *info)
{
    struct utsname u;
    if (uname(&u) != 0) return 0;
    sscanf(u.release, "%d.%d.%d", &info->dwMajorVersion, &info->dwMinorVersion, &info->dwBuildNumber);
    return 1;
}
