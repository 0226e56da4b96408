/*
 * Stand-in for the few kernel32.dll calls on the job paths of 003 and 005 (moveable global memory
 * for packed DIBs and OCR results, memory moves, string length/copy for native strings, ticks and
 * sleep, and run-time library loading handed on to dlopen).
 * On Linux a global memory handle is the malloc'd block itself: GlobalLock hands the handle back,
 * GlobalFree frees it (Mono's Marshal.AllocHGlobal is malloc too). Mono maps "kernel32" onto
 * libkernel32.so through <dllentry> lines of the <Assembly>.dll.config.
 */
#include <stdlib.h>
#include <string.h>
#include <malloc.h>
#include <stdint.h>
#include <time.h>
#include <unistd.h>
#include <dlfcn.h>

#define EXPORT __attribute__((visibility("default")))

EXPORT void *GlobalAlloc(int flags, int bytes) { (void)flags; return calloc(1, bytes > 0 ? (size_t)bytes : 1); }
EXPORT void *GlobalLock(void *h) { return h; }
EXPORT int GlobalUnlock(void *h) { (void)h; return 0; }
EXPORT void *GlobalFree(void *h) { free(h); return NULL; }
EXPORT int lstrlenA(const char *s) { return s ? (int)strlen(s) : 0; }
EXPORT char *lstrcpyA(char *dst, const char *src) { return dst && src ? strcpy(dst, src) : NULL; }
EXPORT size_t GlobalSize(void *h) { return h ? malloc_usable_size(h) : 0; }
EXPORT void RtlMoveMemory(void *dst, const void *src, int len) { if (len > 0) memmove(dst, src, (size_t)len); }
EXPORT int lstrlenW(const uint16_t *s) { int n = 0; if (s) while (s[n]) n++; return n; }
EXPORT uint16_t *lstrcpyW(uint16_t *dst, const uint16_t *src)
{
    int i = 0;
    if (!dst || !src) return NULL;
    do dst[i] = src[i]; while (src[i++]);
    return dst;
}
EXPORT unsigned int GetTickCount(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (unsigned int)(t.tv_sec * 1000u + t.tv_nsec / 1000000);
}
EXPORT void Sleep(unsigned int ms) { usleep((useconds_t)ms * 1000); }
/* A Windows DLL name does not load here: the caller then goes on as it does when the DLL is absent. */
EXPORT void *LoadLibrary(const char *name) { return name ? dlopen(name, RTLD_NOW) : NULL; }
EXPORT void *GetProcAddress(void *module, const char *name) { return module && name ? dlsym(module, name) : NULL; }
EXPORT int FreeLibrary(void *module) { return module && dlclose(module) == 0; }
