/* Stand-in for the three calls of Windows' kernel32 that Class_ShareMemory makes, for Mono on
 * Linux. A named map is a POSIX shared-memory object of that name ("/" + name), so every process
 * on the machine that maps the name sees the same bytes. A handle is the object's descriptor
 * plus one; a failed call returns 0, as Windows does.
 * Built as libkernel32.so and, for the Declares spelled "Kernel32", as libKernel32.so. */
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

static intptr_t open_map(const char *name, int flags)
{
    char path[256];
    int fd;
    snprintf(path, sizeof path, "/%s", name);
    fd = shm_open(path, flags, 0666);
    return fd < 0 ? 0 : fd + 1;
}

intptr_t CreateFileMappingA(int hFile, void *lpAttributes, uint32_t flProtect,
                            uint32_t dwMaxSizeHi, uint32_t dwMaxSizeLow, const char *lpName)
{
    off_t size = ((off_t)dwMaxSizeHi << 32) | dwMaxSizeLow;
    struct stat st;
    intptr_t h = open_map(lpName, O_RDWR | O_CREAT);
    if (h == 0) return 0;
    fchmod(h - 1, 0666);
    if (fstat(h - 1, &st) != 0 || (st.st_size < size && ftruncate(h - 1, size) != 0)) {
        close(h - 1);
        return 0;
    }
    return h;
}

intptr_t OpenFileMappingA(int dwDesiredAccess, int bInheritHandle, const char *lpName)
{
    return open_map(lpName, O_RDWR);
}

void *MapViewOfFile(intptr_t hFileMapping, uint32_t dwDesiredAccess, uint32_t dwFileOffsetHigh,
                    uint32_t dwFileOffsetLow, uint32_t dwNumberOfBytesToMap)
{
    off_t offset = ((off_t)dwFileOffsetHigh << 32) | dwFileOffsetLow;
    size_t len = dwNumberOfBytesToMap;
    struct stat st;
    void *p;
    if (hFileMapping <= 0) return 0;
    if (len == 0) {
        if (fstat(hFileMapping - 1, &st) != 0) return 0;
        len = st.st_size - offset;
    }
    p = mmap(0, len, PROT_READ | PROT_WRITE, MAP_SHARED, hFileMapping - 1, offset);
    return p == MAP_FAILED ? 0 : p;
}
