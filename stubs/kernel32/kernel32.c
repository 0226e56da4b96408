/*
 * Stand-in for the few kernel32.dll calls on the job paths of 003 and 005 (moveable global memory
 * for packed DIBs and OCR results, memory moves, string length/copy for native strings, ticks and
 * sleep, run-time library loading handed on to dlopen, and the ANSI/wide/UTF-8 conversions).
 * On Linux a global memory handle is the malloc'd block itself: GlobalLock hands the handle back,
 * GlobalFree frees it (Mono's Marshal.AllocHGlobal is malloc too). Mono maps "kernel32" onto
 * libkernel32.so through <dllentry> lines of the <Assembly>.dll.config.
 */
#include <stdlib.h>
#include <string.h>
#include <malloc.h>
#include <stdint.h>
#include <stddef.h>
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

/* MultiByteToWideChar / WideCharToMultiByte as the libraries call them: both strings are VB Strings
 * handed over as ANSI buffers (VBByRefStr), which Mono converts to and from UTF-8 and cuts at the
 * first NUL. So the ANSI code page is UTF-8 here, the multibyte count (the string's Len) counts
 * characters, and the wide string stays in its String as its own characters (UTF-8 in the buffer,
 * which a UTF-16 NUL byte would cut), counted in UTF-16 units. A 0-sized output measures.
 * (Mono reads such a String back by its length in characters: text beyond ASCII fails there.) */
static uint32_t utf8_next(const unsigned char **p)
{
    const unsigned char *s = *p;
    uint32_t c = *s++;
    int more = c >= 0xf0 ? 3 : c >= 0xe0 ? 2 : c >= 0xc0 ? 1 : 0;
    if (more) c &= 0x3f >> more;
    while (more-- && (*s & 0xc0) == 0x80) c = c << 6 | (*s++ & 0x3f);
    *p = s;
    return c;
}

EXPORT int MultiByteToWideChar(unsigned cp, unsigned flags, const char *mb, int chars, char *wide, int units)
{
    (void)cp; (void)flags;
    if (!mb) return 0;
    const unsigned char *s = (const unsigned char *)mb;
    int n = 0;
    while (*s && (chars < 0 || chars-- > 0)) {
        const unsigned char *start = s;
        int u = utf8_next(&s) >= 0x10000 ? 2 : 1;
        if (wide && units > 0) {
            if (n + u > units || s - (const unsigned char *)mb > 2 * (ptrdiff_t)units) return 0;
            memcpy(wide + (start - (const unsigned char *)mb), start, (size_t)(s - start));
            wide[s - (const unsigned char *)mb] = 0;
        }
        n += u;
    }
    return n;
}

EXPORT int WideCharToMultiByte(unsigned cp, unsigned flags, const char *wide, int units, char *mb, int bytes,
                               const char *defchar, int *used)
{
    (void)cp; (void)flags; (void)defchar; (void)used;
    if (!wide) return 0;
    const unsigned char *s = (const unsigned char *)wide;
    while (*s && units != 0) {
        uint32_t c = utf8_next(&s);
        if (units > 0) units -= c >= 0x10000 ? 2 : 1;
    }
    int n = (int)(s - (const unsigned char *)wide);
    if (mb && bytes > 0) {
        if (n > bytes) return 0;
        memcpy(mb, wide, (size_t)n);
    }
    return n;
}
