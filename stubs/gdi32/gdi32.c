/*
 * STAND-IN for the gdi32.dll calls of 003 and 005 (and user32's window DC calls that go with them):
 * Mono maps gdi32 onto libgdiplus, which has none of them. Built on libgdiplus, X11 and Little CMS:
 * - a bitmap handle (HBITMAP, HICON) is what libgdiplus's GdipCreateHBITMAPFromBitmap hands out, a
 *   GDI+ bitmap: DeleteObject (and user32's DestroyIcon) disposes it; CreateCompatibleBitmap makes one (32 bpp, as a screen);
 * - a memory DC (CreateCompatibleDC) and a solid brush are objects of this library; SelectObject
 *   puts a bitmap or a brush into a DC and hands back the one it held (nothing for no object);
 * - GetPixel, ExtFloodFill and FloodFill work on the pixels of the DC's bitmap (LockBits): the fill
 *   paints with the DC's brush every pixel 4-connected to the start that has the given colour
 *   (FLOODFILLSURFACE) or that is not of the given border colour (FLOODFILLBORDER);
 * - BitBlt (SRCCOPY) draws the source DC's bitmap with libgdiplus into the destination, a memory
 *   DC's bitmap or the GDI+ graphics a GdipGetDC handle is (in libgdiplus); a window DC (user32
 *   GetWindowDC) is read from the X11 window with XGetImage. GetWindowRect gives the X11 window's
 *   place on the screen; ReleaseDC ends a window DC;
 * - CreateDIBSection makes a 32 bpp GDI+ bitmap on pixel memory of its own (handed out for a top-down
 *   DIB); SetDIBits writes 24 or 32 bpp DIB rows into a bitmap, turned from sRGB into the colour
 *   profile set on the DC (SetICMProfile, SetICMMode ICM_ON) with Little CMS, as GDI's ICM does.
 * Colours are COLORREF (0x00BBGGRR); functions answer as gdi32 does (0 on failure). Mono maps
 * "gdi32" (and those user32 names) onto libgdi32.so through <dllentry> lines of the
 * <Assembly>.dll.config.
 */
#include <X11/Xlib.h>
#include <X11/Xutil.h>
#include <lcms2.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define EXPORT __attribute__((visibility("default")))

enum { PixelFormat32bppRGB = 0x00022009, PixelFormat32bppARGB = 0x0026200A };
enum { ImageLockModeRead = 1, ImageLockModeWrite = 2, UnitPixel = 2, CompositingModeSourceCopy = 1 };
enum { FLOODFILLBORDER = 0, FLOODFILLSURFACE = 1, SRCCOPY = 0x00CC0020 };
#define CLR_INVALID 0xFFFFFFFFu

typedef struct { int32_t x, y, w, h; } Rect;
typedef struct { uint32_t width, height; int32_t stride; int32_t format; void *scan0; uintptr_t reserved; char rest[128]; } BitmapData;
typedef struct { int32_t left, top, right, bottom; } RECT;

int GdipCreateBitmapFromScan0(int, int, int, int, void *, void **);
int GdipDisposeImage(void *);
int GdipBitmapSetResolution(void *, float, float);
int GdipGetImageWidth(void *, unsigned *);
int GdipGetImageHeight(void *, unsigned *);
int GdipBitmapGetPixel(void *, int, int, uint32_t *);
int GdipBitmapLockBits(void *, const Rect *, unsigned, int, BitmapData *);
int GdipBitmapUnlockBits(void *, BitmapData *);
int GdipGetImageGraphicsContext(void *, void **);
int GdipDeleteGraphics(void *);
int GdipGetCompositingMode(void *, int *);
int GdipSetCompositingMode(void *, int);
int GdipGetDC(void *, void **);
int GdipCreateFromXDrawable_linux(unsigned long, Display *, void **);
int GdipReleaseDC(void *, void *);
int GdipDrawImageRectRectI(void *, void *, int, int, int, int, int, int, int, int, int, void *, void *, void *);

/* This library's own objects, told apart from GDI+ handles by a list of those made here. A DC's
 * handle is a GDI+ graphics of its own (of a 1 x 1 bitmap, as a new memory DC holds, or of the
 * window), so that GdipCreateFromHDC (Graphics.FromHdc) takes it. */
enum { OBJ_DC = 1, OBJ_BRUSH, OBJ_WINDOWDC };
enum { OBJ_DIB = 4, ICM_OFF = 1, ICM_ON = 2, ICM_QUERY = 3 };
typedef struct Obj { struct Obj *next; void *handle; int kind; uint32_t color; void *bitmap, *brush, *stock; unsigned long window; int icm; char profile[4096]; } Obj;
static Obj *objects;
static pthread_mutex_t objects_mutex = PTHREAD_MUTEX_INITIALIZER;

static Obj *new_obj(int kind)
{
    Obj *o = calloc(1, sizeof *o);
    if (!o) return NULL;
    o->kind = kind;
    o->handle = o;
    pthread_mutex_lock(&objects_mutex);
    o->next = objects;
    objects = o;
    pthread_mutex_unlock(&objects_mutex);
    return o;
}

static Obj *find_obj(const void *h, int kind)
{
    pthread_mutex_lock(&objects_mutex);
    Obj *o = objects;
    while (o && (o->handle != h || (kind && o->kind != kind))) o = o->next;
    pthread_mutex_unlock(&objects_mutex);
    return o;
}

static int free_obj(void *h)
{
    pthread_mutex_lock(&objects_mutex);
    Obj **p = &objects;
    while (*p && (*p)->handle != h) p = &(*p)->next;
    Obj *o = *p;
    if (o) *p = o->next;
    pthread_mutex_unlock(&objects_mutex);
    free(o);
    return o != NULL;
}

EXPORT void *CreateCompatibleDC(void *hdc)
{
    void *stock = NULL, *g = NULL;
    (void)hdc;
    if (GdipCreateBitmapFromScan0(1, 1, 0, PixelFormat32bppRGB, NULL, &stock) != 0) return NULL;
    Obj *o = GdipGetImageGraphicsContext(stock, &g) == 0 ? new_obj(OBJ_DC) : NULL;
    if (!o) {
        if (g) GdipDeleteGraphics(g);
        GdipDisposeImage(stock);
        return NULL;
    }
    o->icm = ICM_OFF;
    o->stock = stock;
    o->handle = g;
    return g;
}

EXPORT int DeleteDC(void *hdc)
{
    Obj *dc = find_obj(hdc, OBJ_DC);
    if (!dc) return 0;
    GdipDeleteGraphics(dc->handle);
    GdipDisposeImage(dc->stock);
    return free_obj(hdc);
}

EXPORT void *CreateSolidBrush(uint32_t color)
{
    Obj *o = new_obj(OBJ_BRUSH);
    if (o) o->color = color & 0xffffff;
    return o;
}

EXPORT void *CreateCompatibleBitmap(void *hdc, int width, int height)
{
    void *bmp = NULL;
    (void)hdc;
    if (width <= 0 || height <= 0 || GdipCreateBitmapFromScan0(width, height, 0, PixelFormat32bppRGB, NULL, &bmp) != 0) return NULL;
    GdipBitmapSetResolution(bmp, 96, 96); /* a screen's */
    return bmp;
}

EXPORT void *SelectObject(void *hdc, void *obj)
{
    Obj *dc = find_obj(hdc, OBJ_DC), *brush = find_obj(obj, OBJ_BRUSH);
    void *old;
    if (!dc || !obj) return NULL;
    if (brush) { old = dc->brush; dc->brush = brush; }
    else { old = dc->bitmap; dc->bitmap = obj; }
    return old;
}

EXPORT int DeleteObject(void *obj)
{
    if (!obj || find_obj(obj, OBJ_DC) || find_obj(obj, OBJ_WINDOWDC)) return 0;
    if (find_obj(obj, OBJ_BRUSH)) return free_obj(obj);
    int ok = GdipDisposeImage(obj) == 0;
    pthread_mutex_lock(&objects_mutex);
    Obj *dib = objects;
    while (dib && !(dib->kind == OBJ_DIB && dib->bitmap == obj)) dib = dib->next;
    pthread_mutex_unlock(&objects_mutex);
    if (dib) { free(dib->brush); free_obj(dib->handle); }
    return ok;
}

static uint32_t colorref(uint32_t argb) { return (argb >> 16 & 0xff) | (argb & 0xff00) | (argb & 0xff) << 16; }

EXPORT uint32_t GetPixel(void *hdc, int x, int y)
{
    Obj *dc = find_obj(hdc, OBJ_DC);
    uint32_t argb;
    unsigned w = 0, h = 0;
    if (!dc || !dc->bitmap) return CLR_INVALID;
    GdipGetImageWidth(dc->bitmap, &w);
    GdipGetImageHeight(dc->bitmap, &h);
    if (x < 0 || y < 0 || (unsigned)x >= w || (unsigned)y >= h || GdipBitmapGetPixel(dc->bitmap, x, y, &argb) != 0) return CLR_INVALID;
    return colorref(argb);
}

EXPORT int ExtFloodFill(void *hdc, int x, int y, uint32_t color, unsigned type)
{
    Obj *dc = find_obj(hdc, OBJ_DC), *brush = dc ? find_obj(dc->brush, OBJ_BRUSH) : NULL;
    unsigned w = 0, h = 0;
    if (!dc || !dc->bitmap || !brush) return 0;
    GdipGetImageWidth(dc->bitmap, &w);
    GdipGetImageHeight(dc->bitmap, &h);
    if (x < 0 || y < 0 || (unsigned)x >= w || (unsigned)y >= h) return 0;
    Rect r = { 0, 0, (int)w, (int)h };
    BitmapData d;
    memset(&d, 0, sizeof d);
    if (GdipBitmapLockBits(dc->bitmap, &r, ImageLockModeRead | ImageLockModeWrite, PixelFormat32bppARGB, &d) != 0) return 0;
    uint8_t *seen = calloc((size_t)w * h, 1);
    size_t *stack = malloc((size_t)w * h * sizeof *stack);
    uint32_t paint = 0xff000000u | colorref(brush->color);
    size_t n = 0, filled = 0;
#define PX(i) ((uint32_t *)((uint8_t *)d.scan0 + (ptrdiff_t)((i) / w) * d.stride))[(i) % w]
#define TAKES(i) ((colorref(PX(i)) == (color & 0xffffff)) == (type == FLOODFILLSURFACE))
    if (seen && stack && TAKES((size_t)y * w + x)) { seen[(size_t)y * w + x] = 1; stack[n++] = (size_t)y * w + x; }
    while (n) {
        size_t i = stack[--n], nb[4];
        int k = 0;
        PX(i) = paint;
        filled++;
        if (i % w) nb[k++] = i - 1;
        if (i % w + 1 < w) nb[k++] = i + 1;
        if (i >= w) nb[k++] = i - w;
        if (i + w < (size_t)w * h) nb[k++] = i + w;
        while (k--) if (!seen[nb[k]] && TAKES(nb[k])) { seen[nb[k]] = 1; stack[n++] = nb[k]; }
    }
#undef TAKES
#undef PX
    free(seen);
    free(stack);
    GdipBitmapUnlockBits(dc->bitmap, &d);
    return filled > 0;
}

EXPORT int FloodFill(void *hdc, int x, int y, uint32_t color) { return ExtFloodFill(hdc, x, y, color, FLOODFILLBORDER); }

/* The X11 display of the process's windows (Mono's WinForms draws on $DISPLAY too). */
static Display *display(void)
{
    static Display *dpy;
    static pthread_mutex_t m = PTHREAD_MUTEX_INITIALIZER;
    pthread_mutex_lock(&m);
    if (!dpy) dpy = XOpenDisplay(NULL);
    pthread_mutex_unlock(&m);
    return dpy;
}

EXPORT void *GetWindowDC(void *hwnd)
{
    void *g = NULL;
    if (!hwnd || !display() || GdipCreateFromXDrawable_linux((unsigned long)hwnd, display(), &g) != 0) return NULL;
    Obj *o = new_obj(OBJ_WINDOWDC);
    if (!o) { GdipDeleteGraphics(g); return NULL; }
    o->window = (unsigned long)hwnd;
    o->handle = g;
    return g;
}

EXPORT int ReleaseDC(void *hwnd, void *hdc)
{
    (void)hwnd;
    if (!find_obj(hdc, OBJ_WINDOWDC)) return 0;
    GdipDeleteGraphics(hdc);
    return free_obj(hdc);
}

EXPORT int GetWindowRect(void *hwnd, RECT *r)
{
    Display *dpy = display();
    XWindowAttributes a;
    Window child;
    int x, y;
    if (!dpy || !r || !XGetWindowAttributes(dpy, (Window)hwnd, &a)) return 0;
    XTranslateCoordinates(dpy, (Window)hwnd, a.root, 0, 0, &x, &y, &child);
    r->left = x; r->top = y; r->right = x + a.width; r->bottom = y + a.height;
    return 1;
}

/* One channel of a TrueColor pixel, scaled to 8 bits. */
static uint32_t channel(unsigned long pixel, unsigned long mask)
{
    if (!mask) return 0;
    while (!(mask & 1)) { mask >>= 1; pixel >>= 1; }
    return (uint32_t)((pixel & mask) * 255 / mask);
}

/* The window's pixels as a new 32 bpp GDI+ bitmap: only the part that is on the screen is read (X11
 * refuses the rest), what lies outside stays black. */
static void *window_bitmap(unsigned long window, int x, int y, int w, int h)
{
    Display *dpy = display();
    XWindowAttributes a, ra;
    Window child;
    int rx, ry;
    void *bmp = CreateCompatibleBitmap(NULL, w, h);
    XSync(dpy, False);
    if (!bmp || !XGetWindowAttributes(dpy, (Window)window, &a) || a.map_state != IsViewable || !XGetWindowAttributes(dpy, a.root, &ra))
        return bmp;
    XTranslateCoordinates(dpy, (Window)window, a.root, 0, 0, &rx, &ry, &child);
    int x0 = x > -rx ? x : -rx, y0 = y > -ry ? y : -ry; /* within the window and the screen */
    int x1 = x + w, y1 = y + h;
    if (x1 > a.width) x1 = a.width;
    if (y1 > a.height) y1 = a.height;
    if (x1 > ra.width - rx) x1 = ra.width - rx;
    if (y1 > ra.height - ry) y1 = ra.height - ry;
    if (x0 < 0) x0 = 0;
    if (y0 < 0) y0 = 0;
    XImage *img = x1 > x0 && y1 > y0 ? XGetImage(dpy, (Window)window, x0, y0, (unsigned)(x1 - x0), (unsigned)(y1 - y0), AllPlanes, ZPixmap) : NULL;
    Rect r = { 0, 0, w, h };
    BitmapData d;
    memset(&d, 0, sizeof d);
    if (img && GdipBitmapLockBits(bmp, &r, ImageLockModeWrite, PixelFormat32bppRGB, &d) == 0) {
        for (int j = 0; j < h; j++)
            for (int i = 0; i < w; i++) {
                int sx = x + i - x0, sy = y + j - y0;
                int in = sx >= 0 && sy >= 0 && sx < x1 - x0 && sy < y1 - y0;
                unsigned long p = in ? XGetPixel(img, sx, sy) : 0;
                ((uint32_t *)((uint8_t *)d.scan0 + (ptrdiff_t)j * d.stride))[i] =
                    0xff000000u | channel(p, img->red_mask) << 16 | channel(p, img->green_mask) << 8 | channel(p, img->blue_mask);
            }
        GdipBitmapUnlockBits(bmp, &d);
    }
    if (img) XDestroyImage(img);
    return bmp;
}

EXPORT int BitBlt(void *dst, int x, int y, int w, int h, void *src, int xs, int ys, uint32_t rop)
{
    Obj *sdc = find_obj(src, 0), *ddc = find_obj(dst, OBJ_DC);
    void *bmp = NULL, *g = dst;
    int mode = 0, ok = 0;
    if (rop != SRCCOPY || !sdc || (ddc && !ddc->bitmap) || find_obj(dst, 0) != ddc) return 0;
    if (sdc->kind == OBJ_WINDOWDC) { bmp = window_bitmap(sdc->window, xs, ys, w, h); xs = ys = 0; }
    if (ddc && GdipGetImageGraphicsContext(ddc->bitmap, &g) != 0) g = NULL;
    void *from = sdc->kind == OBJ_WINDOWDC ? bmp : sdc->bitmap;
    if (g && from) {
        if (!ddc) GdipReleaseDC(g, dst); /* a GdipGetDC handle is its graphics, busy until released */
        GdipGetCompositingMode(g, &mode);
        GdipSetCompositingMode(g, CompositingModeSourceCopy);
        ok = GdipDrawImageRectRectI(g, from, x, y, w, h, xs, ys, w, h, UnitPixel, NULL, NULL, NULL) == 0;
        GdipSetCompositingMode(g, mode);
        if (!ddc) GdipGetDC(g, &dst);
    }
    if (ddc && g) GdipDeleteGraphics(g);
    if (bmp) GdipDisposeImage(bmp);
    return ok;
}

/* Colour management of a DC: the profile a DIB's sRGB colours are turned into while written. */
EXPORT int SetICMMode(void *hdc, int mode)
{
    Obj *dc = find_obj(hdc, OBJ_DC);
    if (!dc) return 0;
    if (mode == ICM_QUERY) return dc->icm;
    if (mode != ICM_OFF && mode != ICM_ON) return 0;
    dc->icm = mode;
    return 1;
}

/* The profile's file name, UTF-16 (SetICMProfileW) or, as Mono may hand an in/out String, UTF-8. */
EXPORT int SetICMProfile(void *hdc, const char *name)
{
    Obj *dc = find_obj(hdc, OBJ_DC);
    size_t n = 0;
    if (!dc || !name) return 0;
    if (name[0] && !name[1]) {
        for (const uint16_t *w = (const uint16_t *)name; *w && n + 4 < sizeof dc->profile; w++) {
            uint32_t c = *w;
            if (c < 0x80) dc->profile[n++] = (char)c;
            else if (c < 0x800) { dc->profile[n++] = (char)(0xc0 | c >> 6); dc->profile[n++] = (char)(0x80 | (c & 0x3f)); }
            else { dc->profile[n++] = (char)(0xe0 | c >> 12); dc->profile[n++] = (char)(0x80 | (c >> 6 & 0x3f)); dc->profile[n++] = (char)(0x80 | (c & 0x3f)); }
        }
    } else
        while (name[n] && n + 1 < sizeof dc->profile) { dc->profile[n] = name[n]; n++; }
    dc->profile[n] = 0;
    cmsHPROFILE p = cmsOpenProfileFromFile(dc->profile, "r");
    if (p) cmsCloseProfile(p);
    return p != NULL;
}

typedef struct { uint32_t size; int32_t width, height; uint16_t planes, bits; uint32_t compression; } BitmapInfoHeader;

EXPORT void *CreateDIBSection(void *hdc, const BitmapInfoHeader *bmi, unsigned usage, void **bits, void *section, uint32_t offset)
{
    (void)hdc; (void)usage; (void)offset;
    if (bits) *bits = NULL;
    if (!bmi || bmi->width <= 0 || !bmi->height || section) return NULL;
    int w = bmi->width, h = bmi->height < 0 ? -bmi->height : bmi->height;
    uint8_t *mem = calloc((size_t)w * h, 4);
    Obj *dib = mem ? new_obj(OBJ_DIB) : NULL;
    void *bmp = NULL;
    if (!dib || GdipCreateBitmapFromScan0(w, h, w * 4, PixelFormat32bppRGB, mem, &bmp) != 0) {
        if (dib) free_obj(dib->handle);
        free(mem);
        return NULL;
    }
    GdipBitmapSetResolution(bmp, 96, 96);
    dib->bitmap = bmp;
    dib->brush = mem;
    if (bits && bmi->height < 0) *bits = mem;
    return bmp;
}

EXPORT int SetDIBits(void *hdc, void *hbmp, unsigned start, unsigned lines, const void *bits, const BitmapInfoHeader *bmi, unsigned usage)
{
    Obj *dc = find_obj(hdc, 0);
    unsigned w = 0, h = 0;
    (void)usage;
    if (!hbmp || !bits || !bmi || (bmi->bits != 24 && bmi->bits != 32) || bmi->compression != 0) return 0;
    GdipGetImageWidth(hbmp, &w);
    GdipGetImageHeight(hbmp, &h);
    unsigned rows = (unsigned)(bmi->height < 0 ? -bmi->height : bmi->height);
    if ((unsigned)bmi->width != w || rows != h || start >= h) return 0;
    if (lines > h - start) lines = h - start;
    cmsHTRANSFORM t = NULL;
    if (dc && dc->kind == OBJ_DC && dc->icm == ICM_ON && dc->profile[0]) {
        cmsHPROFILE srgb = cmsCreate_sRGBProfile(), to = cmsOpenProfileFromFile(dc->profile, "r");
        if (srgb && to) t = cmsCreateTransform(srgb, TYPE_BGRA_8, to, TYPE_BGRA_8, INTENT_PERCEPTUAL, cmsFLAGS_COPY_ALPHA);
        if (srgb) cmsCloseProfile(srgb);
        if (to) cmsCloseProfile(to);
    }
    Rect r = { 0, 0, (int)w, (int)h };
    BitmapData d;
    memset(&d, 0, sizeof d);
    if (GdipBitmapLockBits(hbmp, &r, ImageLockModeRead | ImageLockModeWrite, PixelFormat32bppARGB, &d) != 0) {
        if (t) cmsDeleteTransform(t);
        return 0;
    }
    size_t stride = ((size_t)w * bmi->bits + 31) / 32 * 4;
    for (unsigned i = 0; i < lines; i++) {
        unsigned y = bmi->height < 0 ? start + i : h - 1 - (start + i); /* scan lines count from the DIB's first row */
        const uint8_t *src = (const uint8_t *)bits + (size_t)i * stride;
        uint8_t *dst = (uint8_t *)d.scan0 + (ptrdiff_t)y * d.stride;
        for (unsigned x = 0; x < w; x++, src += bmi->bits / 8) {
            dst[4 * x] = src[0]; dst[4 * x + 1] = src[1]; dst[4 * x + 2] = src[2]; dst[4 * x + 3] = 0xff;
        }
        if (t) cmsDoTransform(t, dst, dst, w);
    }
    GdipBitmapUnlockBits(hbmp, &d);
    if (t) cmsDeleteTransform(t);
    return (int)lines;
}
