/*
 * Stand-in for the few kernel32.dll calls on the barcode and OCR paths of 003 and 005 (moveable
 * global memory for packed DIBs and OCR results, ANSI string length/copy for native strings).
 * On Linux a global memory handle is the malloc'd block itself: GlobalLock hands the handle back,
 * GlobalFree frees it (Mono's Marshal.AllocHGlobal is malloc too). Mono maps "kernel32" onto
 * libkernel32.so through <dllentry> lines of the <Assembly>.dll.config.
 */
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))

EXPORT void *GlobalAlloc(int flags, int bytes) { (void)flags; return calloc(1, bytes > 0 ? (size_t)bytes : 1); }
EXPORT void *GlobalLock(void *h) { return h; }
EXPORT int GlobalUnlock(void *h) { (void)h; return 0; }
EXPORT void *GlobalFree(void *h) { free(h); return NULL; }
EXPORT int lstrlenA(const char *s) { return s ? (int)strlen(s) : 0; }
EXPORT char *lstrcpyA(char *dst, const char *src) { return dst && src ? strcpy(dst, src) : NULL; }
