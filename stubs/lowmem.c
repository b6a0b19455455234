/* Preloaded by stubs/run under Mono: keeps the process's anonymous memory mappings below 2 GiB,
 * as in the 32-bit process the code was built for, so that the addresses that the code keeps in
 * Integer fields (AddrOfPinnedObject.ToInt32) still point at its arrays. Each mapping asks for
 * the next free low address as its hint, and moves on where a range is taken. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <sys/mman.h>
#include <unistd.h>

#define LOW_START 0x10000000UL
#define LOW_END 0x80000000UL

static uintptr_t next_hint = LOW_START;

void *mmap(void *addr, size_t length, int prot, int flags, int fd, off_t offset)
{
    static void *(*real_mmap)(void *, size_t, int, int, int, off_t);
    uintptr_t page = (uintptr_t)sysconf(_SC_PAGESIZE);
    uintptr_t size = (length + page - 1) & ~(page - 1);
    if (!real_mmap)
        real_mmap = (void *(*)(void *, size_t, int, int, int, off_t))dlsym(RTLD_NEXT, "mmap");
    while (!addr && (flags & MAP_ANONYMOUS) && !(flags & MAP_FIXED) && next_hint + size <= LOW_END) {
        void *p = real_mmap((void *)next_hint, length, prot, flags, fd, offset);
        if (p == MAP_FAILED)
            return p;
        if ((uintptr_t)p + size <= LOW_END) {
            next_hint = (uintptr_t)p + size;
            return p;
        }
        munmap(p, length);
        next_hint += size;
    }
    return real_mmap(addr, length, prot, flags, fd, offset);
}
