/*
 * Stand-in for the few Windows API entry points of kernel32.dll and user32.dll that
 * SystemMonitor and UsbGuard call through DllImport. Windows' DLLs can't be had under Mono on
 * Linux, so each function computes its answer from Linux (/proc, clock_gettime, statvfs).
 * stubs/build.sh builds it as stubs/bin/libwinapi.so and maps the DLL names to it in
 * stubs/bin/mono.config (used through MONO_CONFIG).
 */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <sys/statvfs.h>

typedef struct { uint32_t low, high; } FILETIME;
typedef struct { uint32_t cbSize, dwTime; } LASTINPUTINFO;
typedef struct {
    uint32_t dwLength, dwMemoryLoad;
    uint64_t ullTotalPhys, ullAvailPhys, ullTotalPageFile, ullAvailPageFile;
    uint64_t ullTotalVirtual, ullAvailVirtual, ullAvailExtendedVirtual;
} MEMORYSTATUSEX;

static void set_filetime(FILETIME *f, uint64_t ticks, long hz)
{
    /* Clock ticks to 100 ns units. */
    uint64_t v = ticks * (10000000ULL / (uint64_t)hz);
    if (f) { f->low = (uint32_t)v; f->high = (uint32_t)(v >> 32); }
}

int GetSystemTimes(FILETIME *idle, FILETIME *kernel, FILETIME *user)
{
    unsigned long long us = 0, ni = 0, sy = 0, id = 0, io = 0, irq = 0, sirq = 0, st = 0;
    FILE *f = fopen("/proc/stat", "r");
    if (!f) return 0;
    int n = fscanf(f, "cpu %llu %llu %llu %llu %llu %llu %llu %llu", &us, &ni, &sy, &id, &io, &irq, &sirq, &st);
    fclose(f);
    if (n < 4) return 0;
    long hz = sysconf(_SC_CLK_TCK);
    /* As on Windows, kernel time includes the idle time. */
    set_filetime(idle, id + io, hz);
    set_filetime(kernel, sy + irq + sirq + st + id + io, hz);
    set_filetime(user, us + ni, hz);
    return 1;
}

uint32_t GetTickCount(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_BOOTTIME, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000 + ts.tv_nsec / 1000000);
}

static uint64_t read_kb(const char *file, const char *key)
{
    char line[256];
    unsigned long long v = 0;
    size_t len = strlen(key);
    FILE *f = fopen(file, "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, key, len) == 0 && line[len] == ':') { sscanf(line + len + 1, "%llu", &v); break; }
    fclose(f);
    return (uint64_t)v * 1024;
}

int GlobalMemoryStatusEx(MEMORYSTATUSEX *m)
{
    /* Windows fails the call unless dwLength holds the structure's size. */
    if (!m || m->dwLength != sizeof(MEMORYSTATUSEX)) return 0;
    uint64_t total = read_kb("/proc/meminfo", "MemTotal"), avail = read_kb("/proc/meminfo", "MemAvailable");
    if (total == 0) return 0;
    uint64_t swapTotal = read_kb("/proc/meminfo", "SwapTotal"), swapFree = read_kb("/proc/meminfo", "SwapFree");
    /* A 64-bit process's user address space, as Windows reports it (128 TB). */
    uint64_t totalVirtual = 0x7FFFFFFE0000ULL, used = read_kb("/proc/self/status", "VmSize");
    m->dwMemoryLoad = (uint32_t)((total - avail) * 100 / total);
    m->ullTotalPhys = total;
    m->ullAvailPhys = avail;
    m->ullTotalPageFile = total + swapTotal;
    m->ullAvailPageFile = avail + swapFree;
    m->ullTotalVirtual = totalVirtual;
    m->ullAvailVirtual = totalVirtual - used;
    m->ullAvailExtendedVirtual = 0;
    return 1;
}

static int volume_info(const char *root, uint32_t *serial, uint32_t *maxComponent, uint32_t *flags)
{
    struct statvfs sv;
    if (!root || statvfs(root, &sv) != 0) return 0;
    uint64_t id = (uint64_t)sv.f_fsid;
    if (serial) *serial = (uint32_t)(id ^ (id >> 32));
    if (maxComponent) *maxComponent = (uint32_t)sv.f_namemax;
    if (flags) *flags = 0;
    return 1;
}

/* Narrow form: Mono passes strings as UTF-8 char* for CharSet.Ansi and, on Linux, for Auto. */
int GetVolumeInformationA(const char *root, char *name, uint32_t nameSize, uint32_t *serial,
                          uint32_t *maxComponent, uint32_t *flags, char *fsName, uint32_t fsNameSize)
{
    if (name && nameSize) name[0] = 0;
    if (fsName && fsNameSize) fsName[0] = 0;
    return volume_info(root, serial, maxComponent, flags);
}

int GetVolumeInformation(const char *root, char *name, uint32_t nameSize, uint32_t *serial,
                         uint32_t *maxComponent, uint32_t *flags, char *fsName, uint32_t fsNameSize)
{
    return GetVolumeInformationA(root, name, nameSize, serial, maxComponent, flags, fsName, fsNameSize);
}

/* Wide form: UTF-16 strings; the root is narrowed to ASCII for statvfs. */
int GetVolumeInformationW(const uint16_t *root, uint16_t *name, uint32_t nameSize, uint32_t *serial,
                          uint32_t *maxComponent, uint32_t *flags, uint16_t *fsName, uint32_t fsNameSize)
{
    char path[4096];
    size_t i = 0;
    if (!root) return 0;
    for (; root[i] && i < sizeof path - 1; i++) path[i] = (char)root[i];
    path[i] = 0;
    if (name && nameSize) name[0] = 0;
    if (fsName && fsNameSize) fsName[0] = 0;
    return volume_info(path, serial, maxComponent, flags);
}

/* No input events are seen here: the last input is reported as now. */
int GetLastInputInfo(LASTINPUTINFO *p)
{
    if (!p || p->cbSize != sizeof(LASTINPUTINFO)) return 0;
    p->dwTime = GetTickCount();
    return 1;
}
