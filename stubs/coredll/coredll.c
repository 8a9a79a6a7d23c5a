/* Stand-in for the Windows CE coredll.dll calls of SELVEREN.Aspect.Mobile (its NativeMethods),
 * built as libcoredll.so and mapped by a Mono dllmap. A named mutex is an exclusive lock on a file
 * in the temp folder, held by this process; a second process asking for it gets a handle and the
 * last error ERROR_ALREADY_EXISTS, as on the device. The memory status comes from sysinfo. */
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/file.h>
#include <sys/sysinfo.h>
#include <unistd.h>

#define ERROR_ALREADY_EXISTS 183

typedef struct {
    int32_t dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys,
            dwTotalPageFile, dwAvailPageFile, dwTotalVirtual, dwAvailVirtual;
} MEMORYSTATUS;

intptr_t CreateMutex(void *attributes, int32_t initialOwner, const char *name)
{
    char path[PATH_MAX];
    const char *folder = getenv("TMPDIR");
    snprintf(path, sizeof path, "%s/%s.mutex", folder && *folder ? folder : "/tmp", name ? name : "");
    int fd = open(path, O_RDWR | O_CREAT, 0666);
    if (fd < 0)
        return 0;
    if (flock(fd, LOCK_EX | LOCK_NB) != 0) {
        errno = errno == EWOULDBLOCK ? ERROR_ALREADY_EXISTS : errno;
        return (intptr_t)fd + 1;
    }
    if (!initialOwner)
        flock(fd, LOCK_UN);
    errno = 0;
    return (intptr_t)fd + 1;
}

int32_t ReleaseMutex(intptr_t handle)
{
    int fd = (int)(handle - 1);
    int result = flock(fd, LOCK_UN) == 0 && close(fd) == 0;
    return result;
}

static int32_t clamp(unsigned long long bytes)
{
    return bytes > INT32_MAX ? INT32_MAX : (int32_t)bytes;
}

void GlobalMemoryStatus(MEMORYSTATUS *status)
{
    struct sysinfo info;
    if (sysinfo(&info) != 0)
        return;
    unsigned long long unit = info.mem_unit ? info.mem_unit : 1;
    unsigned long long total = info.totalram * unit, free = info.freeram * unit;
    status->dwLength = sizeof *status;
    status->dwMemoryLoad = total ? (int32_t)(100 - free * 100 / total) : 0;
    status->dwTotalPhys = clamp(total);
    status->dwAvailPhys = clamp(free);
    status->dwTotalPageFile = clamp(info.totalswap * unit);
    status->dwAvailPageFile = clamp(info.freeswap * unit);
    long pages = 0;
    FILE *statm = fopen("/proc/self/statm", "r");
    if (statm) {
        if (fscanf(statm, "%ld", &pages) != 1)
            pages = 0;
        fclose(statm);
    }
    unsigned long long used = (unsigned long long)pages * (unsigned long long)sysconf(_SC_PAGESIZE);
    status->dwTotalVirtual = INT32_MAX;
    status->dwAvailVirtual = used >= INT32_MAX ? 0 : clamp(INT32_MAX - used);
}
