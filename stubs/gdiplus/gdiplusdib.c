/*
 * STAND-IN for the flat GDI+ calls the libraries make that libgdiplus (Mono's GDI+) lacks or
 * narrows. GdipCreateBitmapFromScan0 gives bitmaps made in memory GDI+'s 96 dpi (libgdiplus: 0).
 * GdipBitmapLockBits/UnlockBits keep the stride of a caller's buffer (see there).
 * GdipTransformPoints (libgdiplus: NotImplemented) is worked out from the graphics' transforms.
 * GdipCreateBitmapFromFile gives a bitmap read from a BMP file the file's resolution (libgdiplus: 0).
 * GdipSetPropertyItem (at the end): libgdiplus keeps property items only on bitmaps read
 * from a file or stream, Windows GDI+ on memory bitmaps too.
 * GdipCreateBitmapFromGdiDib makes a GDI+ bitmap from a packed DIB (a BITMAPINFO header,
 * its colour table, and the bits) - the form scanners (TWAIN), the clipboard and GDI hand images
 * over in. It is built on libgdiplus's own calls: a bitmap of the DIB's size and pixel format,
 * the rows copied in (bottom-up DIBs flipped), the colour table set as palette, the resolution
 * taken from the header. The <Assembly>.dll.config maps "gdiplus.dll" onto this library; it links
 * libgdiplus, so every other GDI+ call resolves there (the one libgdiplus System.Drawing uses too).
 */
#include <dlfcn.h>
#include <pthread.h>
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))

enum { Ok = 0, GenericError = 1, InvalidParameter = 2, OutOfMemory = 3, NotImplemented = 6, PropertyNotSupported = 20 };
enum {
    PixelFormat1bppIndexed = 0x00030101, PixelFormat4bppIndexed = 0x00030402, PixelFormat8bppIndexed = 0x00030803,
    PixelFormat16bppRGB555 = 0x00021005, PixelFormat24bppRGB = 0x00021808, PixelFormat32bppRGB = 0x00022009
};
enum { ImageLockModeWrite = 2, PaletteFlagsGrayScale = 2 };

typedef struct { int32_t x, y, w, h; } Rect;
typedef struct { uint32_t width, height; int32_t stride; int32_t format; void *scan0; uintptr_t reserved; } BitmapData;

typedef int (*CreateFromScan0)(int, int, int, int, void *, void **);
typedef int (*LockBits)(void *, const Rect *, unsigned, int, BitmapData *);
typedef int (*UnlockBits)(void *, BitmapData *);
typedef int (*SetPalette)(void *, const void *);
typedef int (*SetResolution)(void *, float, float);
typedef int (*DisposeImage)(void *);

static void *gdip(const char *name)
{
    static void *lib;
    if (!lib) lib = dlopen("libgdiplus.so.0", RTLD_NOW | RTLD_GLOBAL);
    return lib ? dlsym(lib, name) : NULL;
}

/* Bitmaps made in memory: libgdiplus leaves them at 0 dpi, Windows GDI+ gives the screen's 96. */
EXPORT int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap)
{
    CreateFromScan0 create = (CreateFromScan0)gdip("GdipCreateBitmapFromScan0");
    SetResolution setres = (SetResolution)gdip("GdipBitmapSetResolution");
    if (!create || !setres) return NotImplemented;
    int st = create(width, height, stride, format, scan0, bitmap);
    if (st == Ok) setres(*bitmap, 96.0f, 96.0f);
    return st;
}

static int32_t rd32(const uint8_t *p) { return (int32_t)(p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24); }
static uint16_t rd16(const uint8_t *p) { return (uint16_t)(p[0] | p[1] << 8); }

/* Bitmaps read from a BMP file: libgdiplus leaves them at 0 dpi, Windows GDI+ takes the file's
 * pixels a metre (96 dpi where the file gives none). The path comes as UTF-16. */
typedef int (*CreateFromFile)(const uint16_t *, void **);
EXPORT int GdipCreateBitmapFromFile(const uint16_t *filename, void **bitmap)
{
    CreateFromFile create = (CreateFromFile)gdip("GdipCreateBitmapFromFile");
    SetResolution setres = (SetResolution)gdip("GdipBitmapSetResolution");
    if (!create || !setres) return NotImplemented;
    int st = create(filename, bitmap);
    if (st != Ok || !filename) return st;
    char path[4096];
    size_t n = 0;
    for (const uint16_t *w = filename; *w && n + 4 < sizeof path; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) path[n++] = (char)c;
        else if (c < 0x800) { path[n++] = (char)(0xC0 | c >> 6); path[n++] = (char)(0x80 | (c & 63)); }
        else if (c < 0x10000) { path[n++] = (char)(0xE0 | c >> 12); path[n++] = (char)(0x80 | (c >> 6 & 63)); path[n++] = (char)(0x80 | (c & 63)); }
        else { path[n++] = (char)(0xF0 | c >> 18); path[n++] = (char)(0x80 | (c >> 12 & 63)); path[n++] = (char)(0x80 | (c >> 6 & 63)); path[n++] = (char)(0x80 | (c & 63)); }
    }
    path[n] = 0;
    uint8_t h[46];
    FILE *f = fopen(path, "rb");
    if (f) {
        if (fread(h, 1, sizeof h, f) == sizeof h && h[0] == 'B' && h[1] == 'M' && rd32(h + 14) >= 40) {
            int32_t x = rd32(h + 38), y = rd32(h + 42);
            setres(*bitmap, x > 0 ? x * 0.0254f : 96.0f, y > 0 ? y * 0.0254f : 96.0f);
        }
        fclose(f);
    }
    return st;
}

EXPORT int GdipCreateBitmapFromGdiDib(const void *info, void *bits, void **bitmap)
{
    CreateFromScan0 create = GdipCreateBitmapFromScan0;
    LockBits lock = (LockBits)gdip("GdipBitmapLockBits");
    UnlockBits unlock = (UnlockBits)gdip("GdipBitmapUnlockBits");
    SetPalette setpal = (SetPalette)gdip("GdipSetImagePalette");
    SetResolution setres = (SetResolution)gdip("GdipBitmapSetResolution");
    DisposeImage dispose = (DisposeImage)gdip("GdipDisposeImage");
    if (!create || !lock || !unlock || !setpal || !setres || !dispose) return NotImplemented;
    if (!info || !bits || !bitmap) return InvalidParameter;
    *bitmap = NULL;

    const uint8_t *h = info;
    uint32_t hsize = (uint32_t)rd32(h);
    int32_t width = rd32(h + 4), height = rd32(h + 8);
    int bpp = rd16(h + 14);
    uint32_t compression = (uint32_t)rd32(h + 16);
    int32_t xppm = rd32(h + 24), yppm = rd32(h + 28);
    uint32_t used = (uint32_t)rd32(h + 32);
    if (hsize < 40 || width <= 0 || height == 0 || (compression != 0 && compression != 3)) return InvalidParameter;
    int format;
    switch (bpp) {
    case 1: format = PixelFormat1bppIndexed; break;
    case 4: format = PixelFormat4bppIndexed; break;
    case 8: format = PixelFormat8bppIndexed; break;
    case 16: format = PixelFormat16bppRGB555; break;
    case 24: format = PixelFormat24bppRGB; break;
    case 32: format = PixelFormat32bppRGB; break;
    default: return InvalidParameter;
    }
    int bottom_up = height > 0;
    int rows = bottom_up ? height : -height;
    size_t stride = ((size_t)width * bpp + 31) / 32 * 4;

    void *bmp = NULL;
    int st = create(width, rows, 0, format, NULL, &bmp);
    if (st != Ok) return st;

    if (bpp <= 8) {
        uint32_t n = used ? used : 1u << bpp;
        if (n > 1u << bpp) n = 1u << bpp;
        uint32_t *pal = calloc(2 + n, sizeof(uint32_t));
        if (!pal) { dispose(bmp); return OutOfMemory; }
        const uint8_t *q = h + hsize; /* RGBQUAD: blue, green, red, reserved */
        int gray = 1;
        for (uint32_t i = 0; i < n; i++, q += 4) {
            pal[2 + i] = 0xff000000u | (uint32_t)q[2] << 16 | (uint32_t)q[1] << 8 | q[0];
            if (q[0] != q[1] || q[1] != q[2]) gray = 0;
        }
        pal[0] = gray ? PaletteFlagsGrayScale : 0;
        pal[1] = n;
        st = setpal(bmp, pal);
        free(pal);
        if (st != Ok) { dispose(bmp); return st; }
    }

    Rect r = { 0, 0, width, rows };
    BitmapData data;
    memset(&data, 0, sizeof data);
    st = lock(bmp, &r, ImageLockModeWrite, format, &data);
    if (st != Ok) { dispose(bmp); return st; }
    size_t copy = stride < (size_t)(data.stride < 0 ? -data.stride : data.stride) ? stride : (size_t)(data.stride < 0 ? -data.stride : data.stride);
    for (int y = 0; y < rows; y++) {
        const uint8_t *src = (const uint8_t *)bits + (size_t)(bottom_up ? rows - 1 - y : y) * stride;
        memcpy((uint8_t *)data.scan0 + (ptrdiff_t)y * data.stride, src, copy);
    }
    unlock(bmp, &data);

    if (xppm > 0 && yppm > 0) setres(bmp, xppm * 0.0254f, yppm * 0.0254f);
    *bitmap = bmp;
    return Ok;
}

/* A lock into the caller's buffer (ImageLockModeUserInputBuf): GDI+ fills it at the caller's
 * stride, libgdiplus at its own 4-byte aligned one (overrunning a buffer of packed rows). The lock
 * is taken on a buffer of libgdiplus's own; its rows are copied into the caller's at the caller's
 * stride, and back at the unlock of a write lock. */
enum { ImageLockModeRead = 1, ImageLockModeUserInputBuf = 4 };
static struct { void *bitmap; unsigned flags; BitmapData user; union { BitmapData data; char room[256]; } lib; } locks[64];
static pthread_mutex_t locks_mutex = PTHREAD_MUTEX_INITIALIZER;

static void copy_rows(const BitmapData *to, const BitmapData *from)
{
    size_t row = ((size_t)from->width * ((from->format >> 8) & 0xff) + 7) / 8;
    for (uint32_t y = 0; y < from->height; y++)
        memcpy((uint8_t *)to->scan0 + (ptrdiff_t)y * to->stride, (const uint8_t *)from->scan0 + (ptrdiff_t)y * from->stride, row);
}

EXPORT int GdipBitmapLockBits(void *bitmap, const Rect *rect, unsigned flags, int format, BitmapData *data)
{
    LockBits lock = (LockBits)gdip("GdipBitmapLockBits");
    if (!lock) return NotImplemented;
    if (!(flags & ImageLockModeUserInputBuf) || !data || !data->scan0) return lock(bitmap, rect, flags, format, data);
    pthread_mutex_lock(&locks_mutex);
    int i = 0;
    while (i < 64 && locks[i].bitmap) i++;
    if (i < 64) locks[i].bitmap = bitmap;
    pthread_mutex_unlock(&locks_mutex);
    if (i == 64) return OutOfMemory;
    memset(&locks[i].lib, 0, sizeof locks[i].lib);
    int st = lock(bitmap, rect, flags & ~ImageLockModeUserInputBuf, format, &locks[i].lib.data);
    if (st != Ok) { locks[i].bitmap = NULL; return st; }
    const BitmapData *lib = &locks[i].lib.data;
    data->width = lib->width; data->height = lib->height; data->format = lib->format;
    if (flags & ImageLockModeRead) copy_rows(data, lib);
    locks[i].flags = flags;
    locks[i].user = *data;
    return Ok;
}

EXPORT int GdipBitmapUnlockBits(void *bitmap, BitmapData *data)
{
    UnlockBits unlock = (UnlockBits)gdip("GdipBitmapUnlockBits");
    if (!unlock) return NotImplemented;
    int i = 0;
    while (i < 64 && (!bitmap || locks[i].bitmap != bitmap)) i++;
    if (i == 64) return unlock(bitmap, data);
    if (locks[i].flags & ImageLockModeWrite) copy_rows(&locks[i].lib.data, &locks[i].user);
    int st = unlock(bitmap, &locks[i].lib.data);
    locks[i].bitmap = NULL;
    return st;
}

/* Points from one coordinate space of a graphics to another, as GDI+: world -> page through the
 * world transform, page -> device by the page unit and scale at the graphics' resolution. */
enum { CoordinateSpaceWorld = 0, CoordinateSpaceDevice = 2 };
enum { UnitPoint = 3, UnitInch = 4, UnitDocument = 5, UnitMillimeter = 6 };
typedef struct { float x, y; } PointF;
EXPORT int GdipTransformPoints(void *graphics, int dest, int src, PointF *pts, int count)
{
    int (*getunit)(void *, int *) = (int (*)(void *, int *))gdip("GdipGetPageUnit");
    int (*getfloat[3])(void *, float *) = { (int (*)(void *, float *))gdip("GdipGetPageScale"),
        (int (*)(void *, float *))gdip("GdipGetDpiX"), (int (*)(void *, float *))gdip("GdipGetDpiY") };
    int (*creatematrix)(void **) = (int (*)(void **))gdip("GdipCreateMatrix");
    int (*getworld)(void *, void *) = (int (*)(void *, void *))gdip("GdipGetWorldTransform");
    int (*invert)(void *) = (int (*)(void *))gdip("GdipInvertMatrix");
    int (*apply)(void *, PointF *, int) = (int (*)(void *, PointF *, int))gdip("GdipTransformMatrixPoints");
    int (*deletematrix)(void *) = (int (*)(void *))gdip("GdipDeleteMatrix");
    if (!getunit || !getfloat[0] || !getfloat[1] || !getfloat[2] || !creatematrix || !getworld || !invert || !apply || !deletematrix)
        return NotImplemented;
    if (!graphics || !pts || count <= 0) return InvalidParameter;
    int unit = 0;
    float scale = 1, dpix = 96, dpiy = 96;
    getunit(graphics, &unit); getfloat[0](graphics, &scale); getfloat[1](graphics, &dpix); getfloat[2](graphics, &dpiy);
    float per = unit == UnitPoint ? 72 : unit == UnitInch ? 1 : unit == UnitDocument ? 300 : unit == UnitMillimeter ? 25.4f : 0;
    float fx = scale * (per ? dpix / per : 1), fy = scale * (per ? dpiy / per : 1);
    void *m = NULL;
    int st = creatematrix(&m);
    if (st == Ok) st = getworld(graphics, m);
    if (st == Ok && src == CoordinateSpaceWorld && dest != CoordinateSpaceWorld) st = apply(m, pts, count);
    for (int i = 0; st == Ok && src != dest && (src == CoordinateSpaceDevice || dest == CoordinateSpaceDevice) && i < count; i++) {
        if (dest == CoordinateSpaceDevice) { pts[i].x *= fx; pts[i].y *= fy; }
        else { pts[i].x /= fx; pts[i].y /= fy; }
    }
    if (st == Ok && dest == CoordinateSpaceWorld && src != CoordinateSpaceWorld) st = invert(m);
    if (st == Ok && dest == CoordinateSpaceWorld && src != CoordinateSpaceWorld) st = apply(m, pts, count);
    if (m) deletematrix(m);
    return st;
}

/* Property items on memory bitmaps (GdipCreateBitmapFromScan0), as Windows GDI+ keeps them: the
 * images the libraries build from a codec plug-in's or a scanner's pixels carry their tags there.
 * libgdiplus refuses by the image's source format (its GpImage starts with the image type and the
 * source format); for a memory bitmap the item is set as for a BMP read from a file, and the
 * format is put back. */
enum { ImageTypeBitmap = 1, FormatBMP = 0, FormatMEMBMP = 9 };
typedef int (*SetPropertyItem)(void *, const void *);
EXPORT int GdipSetPropertyItem(void *image, const void *item)
{
    SetPropertyItem set = (SetPropertyItem)gdip("GdipSetPropertyItem");
    if (!set) return NotImplemented;
    int st = set(image, item);
    int32_t *head = image;
    if (st == PropertyNotSupported && head[0] == ImageTypeBitmap && head[1] == FormatMEMBMP) {
        head[1] = FormatBMP;
        st = set(image, item);
        head[1] = FormatMEMBMP;
    }
    return st;
}
