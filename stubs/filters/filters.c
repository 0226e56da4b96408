/*
 * Stand-in for the maker's native filters libraries (GdPicture.NET.9.filters.dll /
 * GdPicture.NET.9.filters.64.dll used by 005's FiltersLibImports.modFiltersDll, and
 * GdPicture.NET.filters.dll used by 003's cFilters), which are not available here.
 * It exports the GDPICTUREFILTERS_* entry points those modules declare. Document clean-up and
 * analysis hand on to Leptonica (skew search, line removal, speckle and blob selection,
 * adaptive/Otsu thresholds, colour quantisation); the plain pixel filters are own code below.
 * "hBMP" arguments are bitmap handles as Mono hands them out (a GDI+ bitmap of libgdiplus), read
 * and written through libgdiplus' flat API.
 * Conventions taken from the callers: 0 (OK) on success, else a status number (2 invalid
 * parameter, 7 unsupported pixel format); pixel rows top first, 8 bpp = grey, 24 bpp = B,G,R,
 * 32 bpp = B,G,R,A, 1 bpp = palette index with 0 black; the region of interest is
 * left, top, width, height, all four 0 meaning the whole image.
 */
#include <leptonica/allheaders.h>
#include <math.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define API __attribute__((visibility("default")))
#define OK 0
#define INVALIDPARAM 2
#define OUTOFMEMORY 3
#define UNSUPPORTED 7

/* The version the callers require: 005 wants exactly 205, 003 at least 100. */
API int GDPICTUREFILTERS_GetVersion(void) { return 205; }

/* ------------------------------------------------------------------ image access */

typedef struct {
    uint8_t *d; int w, h, bpp, stride;
    int x0, y0, x1, y1; /* region, x1/y1 exclusive */
} img_t;

static int mkimg(img_t *m, void *data, int w, int h, int bpp, int stride, int l, int t, int rw, int rh)
{
    if (!data || w <= 0 || h <= 0) return INVALIDPARAM;
    if (bpp != 1 && bpp != 8 && bpp != 24 && bpp != 32) return UNSUPPORTED;
    m->d = data; m->w = w; m->h = h; m->bpp = bpp; m->stride = stride;
    if (l == 0 && t == 0 && rw == 0 && rh == 0) { rw = w; rh = h; }
    m->x0 = l < 0 ? 0 : l; m->y0 = t < 0 ? 0 : t;
    m->x1 = l + rw > w ? w : l + rw; m->y1 = t + rh > h ? h : t + rh;
    if (m->x1 <= m->x0 || m->y1 <= m->y0) return INVALIDPARAM;
    return OK;
}
static inline uint8_t *px(const img_t *m, int x, int y) { return m->d + (size_t)y * m->stride + (size_t)x * (m->bpp / 8); }
static inline int nch(const img_t *m) { return m->bpp == 8 ? 1 : 3; }
static inline uint8_t clamp8(double v) { return v < 0 ? 0 : v > 255 ? 255 : (uint8_t)(v + 0.5); }
static inline int bit1(const img_t *m, int x, int y) { return (m->d[(size_t)y * m->stride + (x >> 3)] >> (7 - (x & 7))) & 1; }
static inline void setbit1(img_t *m, int x, int y, int v)
{
    uint8_t *b = &m->d[(size_t)y * m->stride + (x >> 3)];
    if (v) *b |= 0x80 >> (x & 7); else *b &= ~(0x80 >> (x & 7));
}
/* luminance of a pixel (grey value for 8 and 1 bpp) */
static inline int lum(const img_t *m, int x, int y)
{
    if (m->bpp == 1) return bit1(m, x, y) ? 255 : 0;
    uint8_t *p = px(m, x, y);
    if (m->bpp == 8) return p[0];
    return (p[2] * 299 + p[1] * 587 + p[0] * 114) / 1000;
}

/* per-channel lookup tables (index 0 = blue or grey, 1 = green, 2 = red) */
static void apply_lut(img_t *m, const uint8_t lut[3][256])
{
    int c = nch(m);
    for (int y = m->y0; y < m->y1; y++)
        for (int x = m->x0; x < m->x1; x++) {
            uint8_t *p = px(m, x, y);
            for (int k = 0; k < c; k++) p[k] = lut[k][p[k]];
        }
}
#define FOR_ROI(m) for (int y = (m)->y0; y < (m)->y1; y++) for (int x = (m)->x0; x < (m)->x1; x++)

#define ROI_ARGS int w, int h, int bpp, int stride, int l, int t, int rw, int rh
#define MK(m) img_t m; { int e_ = mkimg(&m, data, w, h, bpp, stride, l, t, rw, rh); if (e_) return e_; }
#define NEED_COLOR(m) if ((m).bpp < 8) return UNSUPPORTED
#define NEED_RGB(m) if ((m).bpp < 24) return UNSUPPORTED
#define NEED_ARGB(m) if ((m).bpp != 32) return UNSUPPORTED

/* ------------------------------------------------------------------ point filters */

API int GDPICTUREFILTERS_Negative(void *data, ROI_ARGS)
{
    MK(m);
    if (m.bpp == 1) { FOR_ROI(&m) setbit1(&m, x, y, !bit1(&m, x, y)); return OK; }
    uint8_t lut[3][256];
    for (int i = 0; i < 256; i++) lut[0][i] = lut[1][i] = lut[2][i] = 255 - i;
    apply_lut(&m, lut);
    return OK;
}

/* Brightness in percent, -100..100. */
API int GDPICTUREFILTERS_Brightness(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    uint8_t lut[3][256];
    for (int i = 0; i < 256; i++) lut[0][i] = lut[1][i] = lut[2][i] = clamp8(i + f * 255.0 / 100);
    apply_lut(&m, lut);
    return OK;
}
/* Contrast in percent, -100..100, around mid-grey. */
API int GDPICTUREFILTERS_Contrast(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    double k = (100.0 + f) / 100.0; k *= k;
    uint8_t lut[3][256];
    for (int i = 0; i < 256; i++) lut[0][i] = lut[1][i] = lut[2][i] = clamp8((i - 127.5) * k + 127.5);
    apply_lut(&m, lut);
    return OK;
}
/* Gamma in hundredths (100 = unchanged; above 100 lightens). */
API int GDPICTUREFILTERS_Gamma(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    if (f <= 0) return INVALIDPARAM;
    double g = 100.0 / f;
    uint8_t lut[3][256];
    for (int i = 0; i < 256; i++) lut[0][i] = lut[1][i] = lut[2][i] = clamp8(255.0 * pow(i / 255.0, g));
    apply_lut(&m, lut);
    return OK;
}
/* Saturation in percent, -100 (grey) .. 100 (doubled). */
API int GDPICTUREFILTERS_Saturate(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    if (m.bpp == 8) return OK;
    double k = 1.0 + f / 100.0;
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        double g = lum(&m, x, y);
        for (int c = 0; c < 3; c++) p[c] = clamp8(g + (p[c] - g) * k);
    }
    return OK;
}
API int GDPICTUREFILTERS_GrayScale(void *data, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); p[0] = p[1] = p[2] = lum(&m, x, y); }
    return OK;
}
static unsigned g_seed = 12345;
static int rnd(int n) { g_seed = g_seed * 1103515245u + 12345u; return n > 0 ? (int)((g_seed >> 8) % (unsigned)n) : 0; }

/* Noise of amplitude f (0..255) added to every channel. */
API int GDPICTUREFILTERS_AddNoise(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    int c = nch(&m);
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); int n = rnd(2 * f + 1) - f; for (int k = 0; k < c; k++) p[k] = clamp8(p[k] + n); }
    return OK;
}
static int component(void *data, ROI_ARGS, int ch, int mode, int f)
{
    MK(m); NEED_RGB(m);
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        if (mode == 0) { for (int k = 0; k < 3; k++) if (k != ch) p[k] = 0; }      /* keep one channel */
        else if (mode == 1) p[ch] = 0;                                                /* remove it */
        else p[ch] = clamp8((double)p[ch] * f);                                       /* scale it, multiplier */
    }
    return OK;
}
API int GDPICTUREFILTERS_RedComponent(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 2, 0, 0); }
API int GDPICTUREFILTERS_GreenComponent(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 1, 0, 0); }
API int GDPICTUREFILTERS_BlueComponent(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 0, 0, 0); }
API int GDPICTUREFILTERS_RedComponentRemove(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 2, 1, 0); }
API int GDPICTUREFILTERS_GreenComponentRemove(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 1, 1, 0); }
API int GDPICTUREFILTERS_BlueComponentRemove(void *data, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 0, 1, 0); }
API int GDPICTUREFILTERS_RedComponentScale(void *data, int f, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 2, 2, f); }
API int GDPICTUREFILTERS_GreenComponentScale(void *data, int f, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 1, 2, f); }
API int GDPICTUREFILTERS_BlueComponentScale(void *data, int f, ROI_ARGS) { return component(data, w, h, bpp, stride, l, t, rw, rh, 0, 2, f); }

API int GDPICTUREFILTERS_AdjustRGB(void *data, int r, int g, int b, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); p[2] = clamp8(p[2] + r); p[1] = clamp8(p[1] + g); p[0] = clamp8(p[0] + b); }
    return OK;
}
/* Channel swaps as the callers number them, 1..5: BRG (R->B, G->R, B->G), GBR (R->G, G->B, B->R),
 * RBG, BGR, GRB; the table gives the old channel (0 B, 1 G, 2 R) each new R, G, B takes. */
API int GDPICTUREFILTERS_SwapBank(void *data, int mode, ROI_ARGS)
{
    static const int perm[6][3] = {{2, 1, 0}, {1, 0, 2}, {0, 2, 1}, {2, 0, 1}, {0, 1, 2}, {1, 2, 0}};
    MK(m); NEED_RGB(m);
    if (mode < 1 || mode > 5) return INVALIDPARAM;
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y), r = p[2], g = p[1], b = p[0], s[3] = {b, g, r};
        p[2] = s[perm[mode][0]]; p[1] = s[perm[mode][1]]; p[0] = s[perm[mode][2]];
    }
    return OK;
}
API int GDPICTUREFILTERS_StretchHistogram(void *data, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    int lo[3] = {255, 255, 255}, hi[3] = {0, 0, 0};
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); for (int c = 0; c < 3; c++) { if (p[c] < lo[c]) lo[c] = p[c]; if (p[c] > hi[c]) hi[c] = p[c]; } }
    uint8_t lut[3][256];
    for (int c = 0; c < 3; c++)
        for (int i = 0; i < 256; i++) lut[c][i] = hi[c] > lo[c] ? clamp8((i - lo[c]) * 255.0 / (hi[c] - lo[c])) : i;
    apply_lut(&m, lut);
    return OK;
}
API int GDPICTUREFILTERS_HistogramEqualize(void *data, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    uint8_t lut[3][256];
    double n = (double)(m.x1 - m.x0) * (m.y1 - m.y0);
    for (int c = 0; c < 3; c++) {
        double hist[256] = {0}, acc = 0;
        FOR_ROI(&m) hist[px(&m, x, y)[c]]++;
        for (int i = 0; i < 256; i++) { acc += hist[i]; lut[c][i] = clamp8(acc * 255.0 / n); }
    }
    apply_lut(&m, lut);
    return OK;
}
static double hue2rgb(double p, double q, double t)
{
    if (t < 0) t += 1;
    if (t > 1) t -= 1;
    if (t < 1.0 / 6) return p + (q - p) * 6 * t;
    if (t < 0.5) return q;
    if (t < 2.0 / 3) return p + (q - p) * (2.0 / 3 - t) * 6;
    return p;
}
/* Hue in sextants (0..6, 0 red, 2 green, 4 blue), saturation 0..1; the lightness is the pixel's
 * grey (channel mean, 0..1) times luminosity. */
API int GDPICTUREFILTERS_Colorize(void *data, double hue, double sat, double lumi, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    if (m.bpp == 8) return OK;
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        double hh = fmod(hue, 6) / 6, ss = fmin(1, fmax(0, sat));
        double ll = fmin(1, fmax(0, (p[0] + p[1] + p[2]) / 765.0 * lumi));
        double q = ll < 0.5 ? ll * (1 + ss) : ll + ss - ll * ss, pp = 2 * ll - q;
        p[2] = clamp8(255 * hue2rgb(pp, q, hh + 1.0 / 3));
        p[1] = clamp8(255 * hue2rgb(pp, q, hh));
        p[0] = clamp8(255 * hue2rgb(pp, q, hh - 1.0 / 3));
    }
    return OK;
}
/* f added to alpha (negative lowers it), clamped to 0..255. */
API int GDPICTUREFILTERS_Transparency(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_ARGB(m);
    FOR_ROI(&m) px(&m, x, y)[3] = clamp8(px(&m, x, y)[3] + f);
    return OK;
}
static inline int cdist(const uint8_t *p, int argb)
{
    int r = (argb >> 16) & 255, g = (argb >> 8) & 255, b = argb & 255;
    return abs(p[2] - r) + abs(p[1] - g) + abs(p[0] - b);
}
/* Pixels within tolerance (sum of channel differences) of color become fully transparent. */
API int GDPICTUREFILTERS_TransparencyColor(void *data, int color, int tol, ROI_ARGS)
{
    MK(m); NEED_ARGB(m);
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); if (cdist(p, color) <= tol) p[3] = 0; }
    return OK;
}
/* Chroma key: component 0 red, 1 green, 2 blue; a pixel whose key channel is at least minkey
 * and exceeds both others by threshold becomes transparent. */
API int GDPICTUREFILTERS_TransparencyChromaKey(void *data, int component, int minkey, int threshold, ROI_ARGS)
{
    MK(m); NEED_ARGB(m);
    int k = component == 0 ? 2 : component == 1 ? 1 : 0;
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        int o1 = p[(k + 1) % 3], o2 = p[(k + 2) % 3];
        if (p[k] >= minkey && p[k] - o1 > threshold && p[k] - o2 > threshold) p[3] = 0;
    }
    return OK;
}
/* Composes the image over blue and makes it opaque. */
API int GDPICTUREFILTERS_TransparencyToBlue(void *data, ROI_ARGS)
{
    MK(m); NEED_ARGB(m);
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        double a = p[3] / 255.0;
        p[2] = clamp8(p[2] * a); p[1] = clamp8(p[1] * a); p[0] = clamp8(p[0] * a + 255 * (1 - a)); p[3] = 255;
    }
    return OK;
}
API int GDPICTUREFILTERS_SwapColor(void *data, int src, int dst, int tol, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        if (cdist(p, src) <= tol) { p[2] = (dst >> 16) & 255; p[1] = (dst >> 8) & 255; p[0] = dst & 255; }
    }
    return OK;
}
/* Darkens every other row, like a screen's scan lines. */
API int GDPICTUREFILTERS_Scanline(void *data, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    int c = nch(&m);
    FOR_ROI(&m) if ((y - m.y0) & 1) { uint8_t *p = px(&m, x, y); for (int k = 0; k < c; k++) p[k] /= 2; }
    return OK;
}
API int GDPICTUREFILTERS_RedEyesCorrection(void *data, ROI_ARGS)
{
    MK(m); NEED_RGB(m);
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y);
        int gb = (p[1] + p[0]) / 2;
        if (p[2] > 80 && p[2] > gb * 3 / 2) p[2] = gb;
    }
    return OK;
}

/* ------------------------------------------------------------------ black and white */

static void set_bw(img_t *m, int x, int y, int white)
{
    uint8_t *p = px(m, x, y), v = white ? 255 : 0;
    for (int k = 0; k < nch(m); k++) p[k] = v;
}
/* Threshold at f (0 = mid-grey). */
API int GDPICTUREFILTERS_NearestColorBW(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    int T = f > 0 && f < 256 ? f : 128;
    FOR_ROI(&m) set_bw(&m, x, y, lum(&m, x, y) >= T);
    return OK;
}
API int GDPICTUREFILTERS_OrderedDitherBW(void *data, ROI_ARGS)
{
    static const int bayer[4][4] = {{0, 8, 2, 10}, {12, 4, 14, 6}, {3, 11, 1, 9}, {15, 7, 13, 5}};
    MK(m); NEED_COLOR(m);
    FOR_ROI(&m) set_bw(&m, x, y, lum(&m, x, y) > (bayer[y & 3][x & 3] * 16 + 8));
    return OK;
}
typedef struct { int dx, dy, wgt; } diffw;
static int error_diffuse(img_t *m, const diffw *k, int nk, int div, int T)
{
    int W = m->x1 - m->x0, H = m->y1 - m->y0;
    double *e = calloc((size_t)W * H, sizeof *e);
    if (!e) return OUTOFMEMORY;
    for (int y = 0; y < H; y++)
        for (int x = 0; x < W; x++) e[y * W + x] = lum(m, x + m->x0, y + m->y0);
    for (int y = 0; y < H; y++)
        for (int x = 0; x < W; x++) {
            double v = e[y * W + x];
            int white = v >= T;
            double err = v - (white ? 255 : 0);
            set_bw(m, x + m->x0, y + m->y0, white);
            for (int i = 0; i < nk; i++) {
                int xx = x + k[i].dx, yy = y + k[i].dy;
                if (xx >= 0 && xx < W && yy < H) e[yy * W + xx] += err * k[i].wgt / div;
            }
        }
    free(e);
    return OK;
}
#define THR(f) ((f) > 0 && (f) < 256 ? (f) : 128)
API int GDPICTUREFILTERS_FloydSteinbergBW(void *data, int f, ROI_ARGS)
{
    static const diffw k[] = {{1, 0, 7}, {-1, 1, 3}, {0, 1, 5}, {1, 1, 1}};
    MK(m); NEED_COLOR(m);
    return error_diffuse(&m, k, 4, 16, THR(f));
}
API int GDPICTUREFILTERS_BurkeBW(void *data, int f, ROI_ARGS)
{
    static const diffw k[] = {{1, 0, 8}, {2, 0, 4}, {-2, 1, 2}, {-1, 1, 4}, {0, 1, 8}, {1, 1, 4}, {2, 1, 2}};
    MK(m); NEED_COLOR(m);
    return error_diffuse(&m, k, 7, 32, THR(f));
}
API int GDPICTUREFILTERS_StuckiBW(void *data, int f, ROI_ARGS)
{
    static const diffw k[] = {{1, 0, 8}, {2, 0, 4}, {-2, 1, 2}, {-1, 1, 4}, {0, 1, 8}, {1, 1, 4}, {2, 1, 2},
                              {-2, 2, 1}, {-1, 2, 2}, {0, 2, 4}, {1, 2, 2}, {2, 2, 1}};
    MK(m); NEED_COLOR(m);
    return error_diffuse(&m, k, 12, 42, THR(f));
}

/* ------------------------------------------------------------------ neighbourhood filters */

/* Copy of the region (with a border of r pixels clamped to the image) for reading. */
typedef struct { uint8_t *b; int ox, oy, W, H, bp; } snap_t;
static int snap(const img_t *m, int r, snap_t *s)
{
    s->ox = m->x0 - r; s->oy = m->y0 - r; s->W = m->x1 - m->x0 + 2 * r; s->H = m->y1 - m->y0 + 2 * r; s->bp = m->bpp / 8;
    s->b = malloc((size_t)s->W * s->H * s->bp);
    if (!s->b) return OUTOFMEMORY;
    for (int y = 0; y < s->H; y++) {
        int sy = s->oy + y; sy = sy < 0 ? 0 : sy >= m->h ? m->h - 1 : sy;
        for (int x = 0; x < s->W; x++) {
            int sx = s->ox + x; sx = sx < 0 ? 0 : sx >= m->w ? m->w - 1 : sx;
            memcpy(s->b + ((size_t)y * s->W + x) * s->bp, px(m, sx, sy), s->bp);
        }
    }
    return OK;
}
static inline const uint8_t *sp(const snap_t *s, int x, int y) { return s->b + ((size_t)(y - s->oy) * s->W + (x - s->ox)) * s->bp; }

/* 3x3 convolution: out = sum(k*p)/div + bias, optionally mixed with the original (mix 0..1). */
static int convolve3(img_t *m, const int k[9], int div, int bias, double mix, int greyout)
{
    snap_t s;
    if (snap(m, 1, &s)) return OUTOFMEMORY;
    int c = nch(m);
    FOR_ROI(m) {
        uint8_t *p = px(m, x, y);
        double acc[3] = {0, 0, 0};
        for (int j = -1; j <= 1; j++)
            for (int i = -1; i <= 1; i++) {
                const uint8_t *q = sp(&s, x + i, y + j);
                for (int ch = 0; ch < c; ch++) acc[ch] += k[(j + 1) * 3 + i + 1] * q[ch];
            }
        if (greyout && c == 3) {
            double g = (acc[2] * 0.299 + acc[1] * 0.587 + acc[0] * 0.114) / div + bias;
            acc[0] = acc[1] = acc[2] = g;
        } else for (int ch = 0; ch < c; ch++) acc[ch] = acc[ch] / div + bias;
        for (int ch = 0; ch < c; ch++) p[ch] = clamp8(mix * acc[ch] + (1 - mix) * p[ch]);
    }
    free(s.b);
    return OK;
}
#define K3(...) static const int k[9] = {__VA_ARGS__}
API int GDPICTUREFILTERS_Blur(void *data, ROI_ARGS) { K3(1, 1, 1, 1, 1, 1, 1, 1, 1); MK(m); NEED_COLOR(m); return convolve3(&m, k, 9, 0, 1, 0); }
API int GDPICTUREFILTERS_Smooth(void *data, ROI_ARGS) { K3(1, 2, 1, 2, 4, 2, 1, 2, 1); MK(m); NEED_COLOR(m); return convolve3(&m, k, 16, 0, 1, 0); }
/* f in percent: share of the blurred image in the result */
API int GDPICTUREFILTERS_Soften(void *data, int f, ROI_ARGS) { K3(1, 2, 1, 2, 4, 2, 1, 2, 1); MK(m); NEED_COLOR(m); return convolve3(&m, k, 16, 0, (f > 0 ? f : 50) / 100.0, 0); }
API int GDPICTUREFILTERS_Sharpen(void *data, int f, ROI_ARGS) { K3(-1, -1, -1, -1, 9, -1, -1, -1, -1); MK(m); NEED_COLOR(m); return convolve3(&m, k, 1, 0, (f > 0 ? f : 100) / 100.0, 0); }
API int GDPICTUREFILTERS_EdgeEnahnce(void *data, int f, ROI_ARGS) { K3(0, -1, 0, -1, 5, -1, 0, -1, 0); MK(m); NEED_COLOR(m); return convolve3(&m, k, 1, 0, (f > 0 ? f : 100) / 100.0, 0); }
API int GDPICTUREFILTERS_Emboss(void *data, int f, ROI_ARGS) { K3(-1, 0, 0, 0, 0, 0, 0, 0, 1); MK(m); NEED_COLOR(m); (void)f; return convolve3(&m, k, 1, 128, 1, 1); }
API int GDPICTUREFILTERS_EmbossMore(void *data, int f, ROI_ARGS) { K3(-2, -1, 0, -1, 0, 1, 0, 1, 2); MK(m); NEED_COLOR(m); (void)f; return convolve3(&m, k, 1, 128, 1, 1); }
API int GDPICTUREFILTERS_Engrave(void *data, int f, ROI_ARGS) { K3(1, 0, 0, 0, 0, 0, 0, 0, -1); MK(m); NEED_COLOR(m); (void)f; return convolve3(&m, k, 1, 128, 1, 1); }
API int GDPICTUREFILTERS_EngraveMore(void *data, int f, ROI_ARGS) { K3(2, 1, 0, 1, 0, -1, 0, -1, -2); MK(m); NEED_COLOR(m); (void)f; return convolve3(&m, k, 1, 128, 1, 1); }
API int GDPICTUREFILTERS_Relief(void *data, ROI_ARGS) { K3(-2, -1, 0, -1, 1, 1, 0, 1, 2); MK(m); NEED_RGB(m); return convolve3(&m, k, 1, 0, 1, 0); }
/* Contour: inverted edges (dark outlines on white). */
API int GDPICTUREFILTERS_Contour(void *data, int f, ROI_ARGS)
{
    K3(1, 1, 1, 1, -8, 1, 1, 1, 1);
    MK(m); NEED_COLOR(m); (void)f;
    return convolve3(&m, k, -1, 255, 1, 1);
}
API int GDPICTUREFILTERS_ConnectedContour(void *data, ROI_ARGS)
{
    K3(-1, -1, -1, -1, 8, -1, -1, -1, -1);
    MK(m); NEED_COLOR(m);
    return convolve3(&m, k, 1, 0, 1, 0);
}

/* Rank filters over a (2r+1)^2 window: which 0 min, 1 max, 2 median. */
static int rank(img_t *m, int r, int which)
{
    if (r < 1) r = 1;
    if (r > 20) r = 20;
    snap_t s;
    if (snap(m, r, &s)) return OUTOFMEMORY;
    int c = nch(m), n = (2 * r + 1) * (2 * r + 1);
    uint8_t *v = malloc(n);
    FOR_ROI(m) {
        uint8_t *p = px(m, x, y);
        for (int ch = 0; ch < c; ch++) {
            int hist[256] = {0};
            for (int j = -r; j <= r; j++) for (int i = -r; i <= r; i++) hist[sp(&s, x + i, y + j)[ch]]++;
            int want = which == 0 ? 1 : which == 1 ? n : n / 2 + 1, acc = 0, q = 0;
            for (q = 0; q < 256; q++) { acc += hist[q]; if (acc >= want) break; }
            p[ch] = (uint8_t)(q > 255 ? 255 : q);
        }
    }
    free(v); free(s.b);
    return OK;
}
/* 1-bit morphology: black grows (dilate black) or shrinks (erode black) by r pixels. */
static int morph1(img_t *m, int r, int grow_black)
{
    if (r < 1) r = 1;
    int W = m->x1 - m->x0, H = m->y1 - m->y0;
    uint8_t *b = malloc((size_t)W * H);
    if (!b) return OUTOFMEMORY;
    FOR_ROI(m) b[(y - m->y0) * W + x - m->x0] = !bit1(m, x, y); /* 1 = black */
    FOR_ROI(m) {
        int any = 0, all = 1;
        for (int j = -r; j <= r; j++) for (int i = -r; i <= r; i++) {
            int xx = x - m->x0 + i, yy = y - m->y0 + j;
            int v = (xx >= 0 && xx < W && yy >= 0 && yy < H) ? b[yy * W + xx] : 0;
            any |= v; all &= v;
        }
        setbit1(m, x, y, !(grow_black ? any : all));
    }
    free(b);
    return OK;
}
API int GDPICTUREFILTERS_Minimum(void *data, int f, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, f, 0); }
API int GDPICTUREFILTERS_Maximum(void *data, int f, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, f, 1); }
API int GDPICTUREFILTERS_Median(void *data, int f, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, f, 2); }
API int GDPICTUREFILTERS_Erode(void *data, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, 1, 0); }
API int GDPICTUREFILTERS_Dilate(void *data, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, 1, 1); }
API int GDPICTUREFILTERS_Despeckle(void *data, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, 1, 2); }
API int GDPICTUREFILTERS_DespeckleMore(void *data, ROI_ARGS) { MK(m); NEED_COLOR(m); return rank(&m, 2, 2); }
/* "erode black": black shrinks (a local maximum); "dilate black": black grows (a local minimum). */
API int GDPICTUREFILTERS_BinaryMax(void *data, int f, ROI_ARGS) { MK(m); return m.bpp == 1 ? morph1(&m, f, 0) : rank(&m, f, 1); }
API int GDPICTUREFILTERS_BinaryMin(void *data, int f, ROI_ARGS) { MK(m); return m.bpp == 1 ? morph1(&m, f, 1) : rank(&m, f, 0); }

/* Gaussian blur of radius f (sigma = f/2). */
static int gaussian(img_t *m, int radius, double amount, int threshold, int unsharp)
{
    if (radius < 1) radius = 1;
    if (radius > 30) radius = 30;
    double sigma = radius / 2.0, k[61], ksum = 0;
    for (int i = -radius; i <= radius; i++) ksum += k[i + radius] = exp(-(i * i) / (2 * sigma * sigma));
    snap_t s;
    if (snap(m, radius, &s)) return OUTOFMEMORY;
    int c = nch(m), W = s.W, H = s.H;
    double *tmp = malloc(sizeof(double) * W * H * c);
    for (int y = 0; y < H; y++)
        for (int x = 0; x < W; x++)
            for (int ch = 0; ch < c; ch++) {
                double a = 0;
                for (int i = -radius; i <= radius; i++) {
                    int xx = x + i < 0 ? 0 : x + i >= W ? W - 1 : x + i;
                    a += k[i + radius] * s.b[((size_t)y * W + xx) * s.bp + ch];
                }
                tmp[((size_t)y * W + x) * c + ch] = a / ksum;
            }
    FOR_ROI(m) {
        uint8_t *p = px(m, x, y);
        int sx = x - s.ox, sy = y - s.oy;
        for (int ch = 0; ch < c; ch++) {
            double a = 0;
            for (int j = -radius; j <= radius; j++) a += k[j + radius] * tmp[((size_t)(sy + j) * W + sx) * c + ch];
            a /= ksum;
            if (!unsharp) p[ch] = clamp8(a);
            else if (fabs(p[ch] - a) >= threshold) p[ch] = clamp8(p[ch] + amount * (p[ch] - a));
        }
    }
    free(tmp); free(s.b);
    return OK;
}
API int GDPICTUREFILTERS_Gaussian(void *data, int f, ROI_ARGS) { MK(m); NEED_COLOR(m); return gaussian(&m, f, 0, 0, 0); }
/* radius f, amount (1.0 = 100%), threshold */
API int GDPICTUREFILTERS_UnsharpMask(void *data, int f, double amount, int threshold, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    return gaussian(&m, f, amount, threshold, 1);
}
/* Moves each pixel by up to f pixels in a random direction. */
API int GDPICTUREFILTERS_Diffuse(void *data, int f, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    if (f < 1) f = 1;
    snap_t s;
    if (snap(&m, f, &s)) return OUTOFMEMORY;
    FOR_ROI(&m) memcpy(px(&m, x, y), sp(&s, x + rnd(2 * f + 1) - f, y + rnd(2 * f + 1) - f), s.bp);
    free(s.b);
    return OK;
}
/* Background subtraction with a grey "rolling ball" (a closing/opening of that radius). */
API int GDPICTUREFILTERS_SubtractBGK(void *data, int ball, int light, ROI_ARGS)
{
    MK(m); NEED_COLOR(m);
    if (ball < 1) ball = 10;
    int W = m.x1 - m.x0, H = m.y1 - m.y0, c = nch(&m);
    img_t bg = m;
    size_t st = (size_t)W * (m.bpp / 8);
    bg.d = malloc(st * H); bg.stride = st; bg.w = W; bg.h = H; bg.x0 = bg.y0 = 0; bg.x1 = W; bg.y1 = H;
    for (int y = 0; y < H; y++) memcpy(bg.d + y * st, px(&m, m.x0, y + m.y0), st);
    int r = ball > 20 ? 20 : ball;
    /* light background: closing (max then min) removes dark detail; dark: opening */
    rank(&bg, r, light ? 1 : 0);
    rank(&bg, r, light ? 0 : 1);
    FOR_ROI(&m) {
        uint8_t *p = px(&m, x, y), *q = px(&bg, x - m.x0, y - m.y0);
        for (int k = 0; k < c; k++) p[k] = light ? clamp8(255 - (q[k] - p[k])) : clamp8(p[k] - q[k]);
    }
    free(bg.d);
    return OK;
}

/* ------------------------------------------------------------------ analysis */

/* Number of pixels of exactly this colour (ARGB, alpha ignored). */
API double GDPICTUREFILTERS_CountColor(void *data, int color, ROI_ARGS)
{
    img_t m;
    if (mkimg(&m, data, w, h, bpp, stride, l, t, rw, rh) || m.bpp < 24) return 0;
    double n = 0;
    FOR_ROI(&m) if (cdist(px(&m, x, y), color) == 0) n++;
    return n;
}
/* Average colour as an opaque ARGB value. */
API double GDPICTUREFILTERS_AverageColor(void *data, ROI_ARGS)
{
    img_t m;
    if (mkimg(&m, data, w, h, bpp, stride, l, t, rw, rh) || m.bpp < 24) return 0;
    double s[3] = {0, 0, 0}, n = 0;
    FOR_ROI(&m) { uint8_t *p = px(&m, x, y); s[0] += p[0]; s[1] += p[1]; s[2] += p[2]; n++; }
    uint32_t argb = 0xFF000000u | (uint32_t)(s[2] / n + 0.5) << 16 | (uint32_t)(s[1] / n + 0.5) << 8 | (uint32_t)(s[0] / n + 0.5);
    return (double)(int32_t)argb;
}
/* Percentages of colour, grey (non-colour, mid-tone), black and white pixels. */
API int GDPICTUREFILTERS_GetPixelIntents(void *data, ROI_ARGS, double *color, double *gray, double *black, double *white)
{
    MK(m);
    double nc = 0, ng = 0, nb = 0, nw = 0, n = 0;
    FOR_ROI(&m) {
        n++;
        int L = lum(&m, x, y);
        if (m.bpp >= 24) {
            uint8_t *p = px(&m, x, y);
            int mx = p[0] > p[1] ? (p[0] > p[2] ? p[0] : p[2]) : (p[1] > p[2] ? p[1] : p[2]);
            int mn = p[0] < p[1] ? (p[0] < p[2] ? p[0] : p[2]) : (p[1] < p[2] ? p[1] : p[2]);
            if (mx - mn > 24) { nc++; continue; }
        }
        if (L < 64) nb++; else if (L > 191) nw++; else ng++;
    }
    *color = 100 * nc / n; *gray = 100 * ng / n; *black = 100 * nb / n; *white = 100 * nw / n;
    return OK;
}
/* 1 when dark pixels outnumber light ones (white text on black), else 0. */
API int GDPICTUREFILTERS_IsNegativeDocument(void *data, ROI_ARGS)
{
    img_t m;
    if (mkimg(&m, data, w, h, bpp, stride, l, t, rw, rh)) return 0;
    double dark = 0, n = 0;
    FOR_ROI(&m) { n++; if (lum(&m, x, y) < 128) dark++; }
    return dark > n / 2 ? 1 : 0;
}
/* 1 when the page is blank: at most (100 - Confidence) percent of its pixels are darker than T.
 * With AccountForMargins a 5% margin on each side is left out. */
API int GDPICTUREFILTERS_IsBlank(void *data, int T, double confidence, int margins, int w, int h, int bpp, int stride)
{
    img_t m;
    if (mkimg(&m, data, w, h, bpp, stride, 0, 0, 0, 0)) return 0;
    if (margins) { m.x0 = w / 20; m.x1 = w - w / 20; m.y0 = h / 20; m.y1 = h - h / 20; }
    double dark = 0, n = 0;
    FOR_ROI(&m) { n++; if (lum(&m, x, y) < T) dark++; }
    if (confidence <= 0 || confidence > 100) confidence = 99;
    return n > 0 && 100 * dark / n <= 100 - confidence ? 1 : 0;
}
/* Borders of the given colour (within ColorDist, summed channel difference) around the page:
 * a row or column counts as border when at least Confidence percent of its pixels match; the
 * first UncheckedLines rows/columns on each side are taken as border unseen. Crop* receive the
 * border width found on each side (left, top, right, bottom), as the caller crops with them. */
API int GDPICTUREFILTERS_BordersDetection(void *data, int w, int h, int stride, int bpp, int color, int dist, int unchecked,
                                          float confidence, int *cl, int *ct, int *cr, int *cb)
{
    img_t m;
    int e = mkimg(&m, data, w, h, bpp, stride, 0, 0, 0, 0);
    if (e) return e;
    if (confidence <= 0 || confidence > 100) confidence = 100;
    int cr8 = (color >> 16) & 255, cg8 = (color >> 8) & 255, cbl = color & 255;
    int target = (cr8 * 299 + cg8 * 587 + cbl * 114) / 1000;
#define MATCH(x, y) (m.bpp >= 24 ? cdist(px(&m, x, y), color) <= dist : abs(lum(&m, x, y) - target) <= dist)
    if (unchecked < 0) unchecked = 0;
    int top = unchecked, bottom = h - unchecked, left = unchecked, right = w - unchecked;
    for (; top < bottom; top++) { int n = 0; for (int x = 0; x < w; x++) n += MATCH(x, top); if (100.0 * n / w < confidence) break; }
    for (; bottom > top; bottom--) { int n = 0; for (int x = 0; x < w; x++) n += MATCH(x, bottom - 1); if (100.0 * n / w < confidence) break; }
    for (; left < right; left++) { int n = 0; for (int y = top; y < bottom; y++) n += MATCH(left, y); if (100.0 * n / (bottom - top) < confidence) break; }
    for (; right > left; right--) { int n = 0; for (int y = top; y < bottom; y++) n += MATCH(right - 1, y); if (100.0 * n / (bottom - top) < confidence) break; }
#undef MATCH
    *cl = left; *ct = top; *cr = w - right; *cb = h - bottom;
    return OK;
}

/* One CMYK colour (0..255 each) to RGB. */
API void GDPICTUREFILTERS_CMYKToRGB(uint8_t c, uint8_t m, uint8_t y, uint8_t k, uint8_t *r, uint8_t *g, uint8_t *b)
{
    *r = (uint8_t)((255 - c) * (255 - k) / 255);
    *g = (uint8_t)((255 - m) * (255 - k) / 255);
    *b = (uint8_t)((255 - y) * (255 - k) / 255);
}

/* Four 8 bpp separations (ink amount 0..255 each, own strides) into a 24 bpp B,G,R image. */
API int GDPICTUREFILTERS_CMYKChannels2BGR_8(uint8_t *dst, int w, int h, int dstride, const uint8_t *c, int cs, const uint8_t *m,
                                             int ms, const uint8_t *y, int ys, const uint8_t *k, int ks)
{
    if (!dst || !c || !m || !y || !k || w <= 0 || h <= 0) return INVALIDPARAM;
    for (int j = 0; j < h; j++)
        for (int i = 0; i < w; i++) {
            uint8_t *p = dst + (size_t)j * dstride + i * 3;
            GDPICTUREFILTERS_CMYKToRGB(c[(size_t)j * cs + i], m[(size_t)j * ms + i], y[(size_t)j * ys + i], k[(size_t)j * ks + i], &p[2], &p[1], &p[0]);
        }
    return OK;
}

API int GDPICTUREFILTERS_FlipY(void *data, int h, int stride)
{
    if (!data || h <= 0 || stride <= 0) return INVALIDPARAM;
    uint8_t *d = data, *tmp = malloc(stride);
    for (int y = 0; y < h / 2; y++) {
        memcpy(tmp, d + (size_t)y * stride, stride);
        memcpy(d + (size_t)y * stride, d + (size_t)(h - 1 - y) * stride, stride);
        memcpy(d + (size_t)(h - 1 - y) * stride, tmp, stride);
    }
    free(tmp);
    return OK;
}

/* ------------------------------------------------------------------ Leptonica bridges */

/* 1 bpp Leptonica image (1 = black) of the image: 1 bpp as is, else dark below 128. */
static PIX *to_pix1(const img_t *m)
{
    PIX *p = pixCreate(m->w, m->h, 1);
    if (!p) return NULL;
    l_uint32 *d = pixGetData(p);
    int wpl = pixGetWpl(p);
    for (int y = 0; y < m->h; y++)
        for (int x = 0; x < m->w; x++)
            if (lum(m, x, y) < 128) SET_DATA_BIT(d + y * wpl, x);
    return p;
}
static PIX *to_pix8(const img_t *m)
{
    PIX *p = pixCreate(m->w, m->h, 8);
    if (!p) return NULL;
    for (int y = 0; y < m->h; y++) for (int x = 0; x < m->w; x++) pixSetPixel(p, x, y, lum(m, x, y));
    return p;
}
/* Source bit depth given either as a depth or as a GDI+ PixelFormat value (depth in bits 8-15). */
static int depth_of(int v) { return v > 64 ? (v >> 8) & 0xFF : v; }

/* Skew of a page in degrees, searched up to MaxAngleOfResearch with steps of AngleStep; 1 bpp
 * rows. Positive = the text lines run clockwise (screen coordinates, y down), so rotating the
 * page by the negative angle straightens it. Leptonica gives the opposite sign. */
API int GDPICTUREFILTERS_GetSkewAngle(void *data, int w, int h, int stride, double *angle, double maxangle, double step, int optimistic)
{
    img_t m;
    int e = mkimg(&m, data, w, h, 1, stride, 0, 0, 0, 0);
    if (e) return e;
    PIX *p = to_pix1(&m);
    l_float32 a = 0, conf = 0;
    if (maxangle <= 0) maxangle = 15;
    if (step <= 0) step = 0.1;
    int red = w > 1000 ? 4 : w > 500 ? 2 : 1;
    l_int32 r = pixFindSkewSweepAndSearch(p, &a, &conf, red, red, (l_float32)maxangle, (l_float32)step, 0.01f);
    pixDestroy(&p);
    /* an optimistic caller takes any angle found; otherwise the search must be clear enough */
    *angle = (r == 0 && conf > 0 && (optimistic || conf >= 1.0)) ? -a : 0;
    return OK;
}

/* Removes horizontal lines (the caller turns the page for vertical ones): runs of black at least
 * MinLineLength long (auto: an eighth of the page width), at most MaxLineThickness thick, with
 * gaps up to MaxLineGap closed. */
API int GDPICTUREFILTERS_LineRemoval(void *data, int bAuto, int maxgap, int maxthick, int minlen, int maxint, int maxintpct,
                                     int tol, int reconnect, ROI_ARGS)
{
    (void)maxint; (void)maxintpct; (void)tol;
    MK(m);
    PIX *p = to_pix1(&m);
    if (!p) return OUTOFMEMORY;
    if (bAuto || maxthick <= 0) maxthick = 6;
    if (bAuto || maxgap < 0) maxgap = 2;
    int len = bAuto || minlen <= 0 ? m.w / 8 : minlen;
    if (len < 3) len = 3;
    PIX *c = maxgap > 0 ? pixCloseBrick(NULL, p, maxgap + 1, 1) : pixCopy(NULL, p);
    PIX *lines = pixOpenBrick(NULL, c, len, 1);
    /* drop strokes thicker than maxthick (filled areas, not lines) */
    PIX *thick = pixOpenBrick(NULL, lines, 1, maxthick + 1);
    pixSubtract(lines, lines, thick);
    pixSubtract(p, p, lines);
    if (reconnect) {
        /* close characters that the removed line cut, across the line's thickness */
        PIX *r = pixCloseBrick(NULL, p, 1, maxthick + 2);
        pixAnd(r, r, lines);
        pixOr(p, p, r);
        pixDestroy(&r);
    }
    pixDestroy(&c); pixDestroy(&lines); pixDestroy(&thick);
    /* everything that was black and is no longer goes white */
    PIX *orig = to_pix1(&m);
    pixSubtract(orig, orig, p);
    l_uint32 *d = pixGetData(orig);
    int wpl = pixGetWpl(orig);
    FOR_ROI(&m) if (GET_DATA_BIT(d + y * wpl, x)) { if (m.bpp == 1) setbit1(&m, x, y, 1); else set_bw(&m, x, y, 1); }
    pixDestroy(&orig); pixDestroy(&p);
    return OK;
}

/* Removes black specks (8-connected components) of at most 2 pixels (more: 6) a side;
 * FixText keeps specks close to larger marks (dots of i, punctuation). */
static int bitonal_despeckle(void *data, ROI_ARGS, int fixtext, int size)
{
    MK(m);
    if (m.bpp != 1) return UNSUPPORTED;
    PIX *p = to_pix1(&m);
    PIX *small = pixSelectBySize(p, size, size, 8, L_SELECT_IF_BOTH, L_SELECT_IF_LTE, NULL);
    if (fixtext && small) {
        PIX *big = pixSubtract(NULL, p, small);
        PIX *near = pixDilateBrick(NULL, big, 5, 5);
        PIX *keep = pixAnd(NULL, small, near);
        pixSubtract(small, small, keep);
        pixDestroy(&big); pixDestroy(&near); pixDestroy(&keep);
    }
    if (small) {
        l_uint32 *d = pixGetData(small);
        int wpl = pixGetWpl(small);
        FOR_ROI(&m) if (GET_DATA_BIT(d + y * wpl, x)) setbit1(&m, x, y, 1);
    }
    pixDestroy(&small); pixDestroy(&p);
    return OK;
}
API int GDPICTUREFILTERS_BitonalDespeckle(void *data, int fixtext, ROI_ARGS) { return bitonal_despeckle(data, w, h, bpp, stride, l, t, rw, rh, fixtext, 2); }
API int GDPICTUREFILTERS_BitonalDespeckleMore(void *data, int fixtext, ROI_ARGS) { return bitonal_despeckle(data, w, h, bpp, stride, l, t, rw, rh, fixtext, 6); }

/* Thresholds into a 1 bpp destination (bit 1 = white, 0 = black). */
static int to_bits(const img_t *s, uint8_t *dst, int dstride, PIX *thr, int T)
{
    for (int y = 0; y < s->h; y++) {
        memset(dst + (size_t)y * dstride, 0, (s->w + 7) / 8);
        for (int x = 0; x < s->w; x++) {
            int white;
            if (thr) { l_uint32 v; pixGetPixel(thr, x, y, &v); white = v == 0; }
            else white = lum(s, x, y) >= T;
            if (white) dst[(size_t)y * dstride + (x >> 3)] |= 0x80 >> (x & 7);
        }
    }
    return OK;
}
#define SRC(s) img_t s; { int e_ = mkimg(&s, src, w, h, depth_of(sbpp), sstride, 0, 0, 0, 0); if (e_) return e_; if (!dst) return INVALIDPARAM; }
API int GDPICTUREFILTERS_Threshold(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h, uint8_t T)
{
    SRC(s);
    return to_bits(&s, dst, dstride, NULL, T);
}
/* Mean-luminance threshold. */
API int GDPICTUREFILTERS_ThresholdFast(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h)
{
    SRC(s);
    double sum = 0;
    for (int y = 0; y < h; y++) for (int x = 0; x < w; x++) sum += lum(&s, x, y);
    return to_bits(&s, dst, dstride, NULL, (int)(sum / ((double)w * h)));
}
static int otsu(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h, int tile, int smooth, double frac)
{
    SRC(s);
    PIX *g = to_pix8(&s), *bin = NULL;
    int tw = tile ? tile : w, th = tile ? tile : h;
    if (!g || pixOtsuAdaptiveThreshold(g, tw, th, smooth, smooth, (l_float32)frac, NULL, &bin) || !bin) { pixDestroy(&g); return 1; }
    to_bits(&s, dst, dstride, bin, 0);
    pixDestroy(&g); pixDestroy(&bin);
    return OK;
}
API int GDPICTUREFILTERS_ThresholdOtsu(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h)
{
    return otsu(src, sbpp, sstride, dst, dstride, w, h, 0, 0, 0.1);
}
/* Adaptive threshold: Leptonica's Otsu threshold on a background-normalised copy (its usual
 * 10x15 tiles), with the caller's smoothing half-width and scorefract. */
API int GDPICTUREFILTERS_ThresholdAT(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h, int smooth, double frac)
{
    SRC(s);
    PIX *g = to_pix8(&s), *bin = NULL;
    if (g) bin = pixOtsuThreshOnBackgroundNorm(g, NULL, 10, 15, 100, 50, 255, smooth < 0 ? 0 : smooth, smooth < 0 ? 0 : smooth, (l_float32)(frac > 0 ? frac : 0.1), NULL);
    if (!bin) { pixDestroy(&g); return 1; }
    to_bits(&s, dst, dstride, bin, 0);
    pixDestroy(&g); pixDestroy(&bin);
    return OK;
}
/* 8 bpp grey copies: luminance (ITU-R 601), plain average, and the green-weighted fast form. */
static int grey(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h, int how)
{
    SRC(s);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            int v;
            if (s.bpp < 24 || how == 0) v = lum(&s, x, y);
            else { uint8_t *p = px(&s, x, y); v = how == 1 ? (p[0] + p[1] + p[2]) / 3 : (p[2] + 2 * p[1] + p[0]) >> 2; }
            dst[(size_t)y * dstride + x] = (uint8_t)v;
        }
    return OK;
}
API int GDPICTUREFILTERS_GrayScaleImgLum(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h) { return grey(src, sbpp, sstride, dst, dstride, w, h, 0); }
API int GDPICTUREFILTERS_GrayScaleImg(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h) { return grey(src, sbpp, sstride, dst, dstride, w, h, 1); }
API int GDPICTUREFILTERS_GrayScaleImgFast(void *src, int sbpp, int sstride, uint8_t *dst, int dstride, int w, int h) { return grey(src, sbpp, sstride, dst, dstride, w, h, 2); }

/* Colour quantisation of a 24 bpp (B,G,R) image to an 8 or 4 bpp index image. The first
 * ReserveSize palette entries are copied from ReservePalette (ARGB) and kept; the remaining
 * PaletteSize - ReserveSize come from Leptonica's median cut (sampling = its subsampling). */
static int quantize(uint8_t *data, int w, int h, int stride, uint8_t *dest, int dstride, int psize, int rsize,
                    const uint32_t *reserve, uint32_t *out, int sampling, int outbits)
{
    int maxc = 1 << outbits;
    if (!data || !dest || !out || psize < 2 || psize > maxc || rsize < 0 || rsize >= psize) return INVALIDPARAM;
    PIX *p = pixCreate(w, h, 32);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            uint8_t *q = data + (size_t)y * stride + x * 3;
            pixSetPixel(p, x, y, (l_uint32)q[2] << L_RED_SHIFT | (l_uint32)q[1] << L_GREEN_SHIFT | (l_uint32)q[0] << L_BLUE_SHIFT);
        }
    PIX *qz = pixMedianCutQuantGeneral(p, 0, 8, psize - rsize, 0, sampling > 0 ? sampling : 1, 0);
    pixDestroy(&p);
    if (!qz) return OUTOFMEMORY;
    PIXCMAP *cm = pixGetColormap(qz);
    int n = pixcmapGetCount(cm);
    for (int i = 0; i < rsize; i++) out[i] = reserve ? reserve[i] : 0xFF000000u;
    for (int i = 0; i < n; i++) {
        l_int32 r, g, b;
        pixcmapGetColor(cm, i, &r, &g, &b);
        out[rsize + i] = 0xFF000000u | (uint32_t)r << 16 | (uint32_t)g << 8 | (uint32_t)b;
    }
    for (int i = rsize + n; i < psize; i++) out[i] = 0xFF000000u;
    for (int y = 0; y < h; y++) {
        uint8_t *row = dest + (size_t)y * dstride;
        if (outbits == 4) memset(row, 0, (w + 1) / 2);
        for (int x = 0; x < w; x++) {
            l_uint32 v;
            pixGetPixel(qz, x, y, &v);
            int idx = (int)v + rsize;
            if (outbits == 8) row[x] = (uint8_t)idx;
            else row[x >> 1] |= (x & 1) ? idx : idx << 4;
        }
    }
    pixDestroy(&qz);
    return OK;
}
API int GDPICTUREFILTERS_Quantize8(uint8_t *data, int w, int h, int stride, uint8_t *dest, int dstride, int psize, int rsize,
                                   const uint32_t *reserve, uint32_t *out, int sampling)
{
    return quantize(data, w, h, stride, dest, dstride, psize, rsize, reserve, out, sampling, 8);
}
API int GDPICTUREFILTERS_Quantize4(uint8_t *data, int w, int h, int stride, uint8_t *dest, int dstride, int psize, int rsize,
                                   const uint32_t *reserve, uint32_t *out, int sampling)
{
    return quantize(data, w, h, stride, dest, dstride, psize, rsize, reserve, out, sampling, 4);
}

/* ------------------------------------------------------------------ bitmap handles (libgdiplus) */

typedef struct { int X, Y, Width, Height; } GpRect;
/* libgdiplus' BitmapData starts with these fields and carries more of its own after them
 * (palette, properties, lock area...): room is left for them. */
typedef struct { unsigned int Width, Height; int Stride; int PixelFormat; void *Scan0; uintptr_t Reserved; uint8_t more[192]; } GpBitmapData;
extern int GdipGetImagePixelFormat(void *image, int *format);
extern int GdipGetImageWidth(void *image, unsigned int *width);
extern int GdipGetImageHeight(void *image, unsigned int *height);
extern int GdipBitmapLockBits(void *bitmap, const GpRect *rect, unsigned int flags, int format, GpBitmapData *data);
extern int GdipBitmapUnlockBits(void *bitmap, GpBitmapData *data);
#define LOCK_RW 3

static int hlock(void *h, img_t *m, GpBitmapData *bd)
{
    unsigned int w = 0, hh = 0;
    int fmt = 0;
    if (!h || GdipGetImageWidth(h, &w) || GdipGetImageHeight(h, &hh) || GdipGetImagePixelFormat(h, &fmt)) return INVALIDPARAM;
    GpRect r = {0, 0, (int)w, (int)hh};
    memset(bd, 0, sizeof *bd);
    if (GdipBitmapLockBits(h, &r, LOCK_RW, fmt, bd)) return INVALIDPARAM;
    int e = mkimg(m, bd->Scan0, w, hh, depth_of(fmt), bd->Stride, 0, 0, 0, 0);
    if (e) GdipBitmapUnlockBits(h, bd);
    return e;
}

/* Copies the handle's pixels into the image buffer (same size; a 1 bpp handle may go into an 8,
 * 24 or 32 bpp buffer, as 0 black and 1 white, opaque). */
API int GDPICTUREFILTERS_HBitmapBitsToImg(void *hbmp, uint8_t *data, int w, int h, int bpp, int stride)
{
    img_t m, o; GpBitmapData bd;
    int e = hlock(hbmp, &m, &bd);
    if (e) return e;
    if (m.w != w || m.h != h || (m.bpp != bpp && m.bpp != 1) || !data) e = INVALIDPARAM;
    else if (m.bpp != bpp) {
        if (!(e = mkimg(&o, data, w, h, bpp, stride, 0, 0, 0, 0))) FOR_ROI(&o) {
            set_bw(&o, x, y, bit1(&m, x, y));
            if (bpp == 32) px(&o, x, y)[3] = 255;
        }
    } else for (int y = 0; y < h; y++) memcpy(data + (size_t)y * stride, m.d + (size_t)y * m.stride, ((size_t)w * bpp + 7) / 8);
    GdipBitmapUnlockBits(hbmp, &bd);
    return e;
}

/* Removes black blobs whose box lies within the given sizes (Mode 0) or outside them (Mode 1). */
API int GDPICTUREFILTERS_RemoveBlob(void *hbmp, int minw, int minh, int maxw, int maxh, int mode)
{
    img_t m; GpBitmapData bd;
    int e = hlock(hbmp, &m, &bd);
    if (e) return e;
    if (m.bpp != 1) { GdipBitmapUnlockBits(hbmp, &bd); return UNSUPPORTED; }
    PIX *p = to_pix1(&m);
    BOXA *boxa = NULL;
    PIXA *pixa = NULL;
    boxa = pixConnComp(p, &pixa, 8);
    int n = boxaGetCount(boxa);
    for (int i = 0; i < n; i++) {
        l_int32 bx, by, bw, bh;
        boxaGetBoxGeometry(boxa, i, &bx, &by, &bw, &bh);
        int inside = bw >= minw && bh >= minh && bw <= maxw && bh <= maxh;
        if (inside != (mode == 0)) continue;
        PIX *c = pixaGetPix(pixa, i, L_CLONE);
        for (int y = 0; y < bh; y++) for (int x = 0; x < bw; x++) {
            l_uint32 v; pixGetPixel(c, x, y, &v);
            if (v) setbit1(&m, bx + x, by + y, 1);
        }
        pixDestroy(&c);
    }
    boxaDestroy(&boxa); pixaDestroy(&pixa); pixDestroy(&p);
    GdipBitmapUnlockBits(hbmp, &bd);
    return OK;
}

/* Hole punches: roughly round or square black marks, 1/50 to 1/10 of the page width across,
 * lying in the margin(s) named by the flags (1 left, 2 top, 4 right, 8 bottom; 0 = all), within
 * the outer eighth of the page. They are painted white. */
API int GDPICTUREFILTERS_RemoveHolePunch(void *hbmp, int margins)
{
    img_t m; GpBitmapData bd;
    int e = hlock(hbmp, &m, &bd);
    if (e) return e;
    if (m.bpp != 1) { GdipBitmapUnlockBits(hbmp, &bd); return UNSUPPORTED; }
    if (margins == 0) margins = 15;
    int side = m.w < m.h ? m.w : m.h, mn = side / 50 > 4 ? side / 50 : 4, mx = side / 10;
    PIX *p = to_pix1(&m);
    PIXA *pixa = NULL;
    BOXA *boxa = pixConnComp(p, &pixa, 8);
    int n = boxaGetCount(boxa);
    for (int i = 0; i < n; i++) {
        l_int32 bx, by, bw, bh;
        boxaGetBoxGeometry(boxa, i, &bx, &by, &bw, &bh);
        if (bw < mn || bh < mn || bw > mx || bh > mx) continue;
        if (bw * 4 < bh * 3 || bh * 4 < bw * 3) continue; /* not roughly square */
        int inmargin = ((margins & 1) && bx + bw <= m.w / 8) || ((margins & 2) && by + bh <= m.h / 8) ||
                       ((margins & 4) && bx >= m.w - m.w / 8) || ((margins & 8) && by >= m.h - m.h / 8);
        if (!inmargin) continue;
        PIX *c = pixaGetPix(pixa, i, L_CLONE);
        l_int32 cnt = 0;
        pixCountPixels(c, &cnt, NULL);
        if (cnt * 10 >= bw * bh * 6) /* mostly filled */
            for (int y = 0; y < bh; y++) for (int x = 0; x < bw; x++) {
                l_uint32 v; pixGetPixel(c, x, y, &v);
                if (v) setbit1(&m, bx + x, by + y, 1);
            }
        pixDestroy(&c);
    }
    boxaDestroy(&boxa); pixaDestroy(&pixa); pixDestroy(&p);
    GdipBitmapUnlockBits(hbmp, &bd);
    return OK;
}

/* Form drop-out: removes from the filled form every black pixel that the empty form also has
 * black (dilated by one pixel with gap correction, to absorb a slight misregistration). */
API int GDPICTUREFILTERS_FormDropOut(void *hbmp, void *hempty, int gapcorr)
{
    img_t m, f; GpBitmapData bd, bf;
    int e = hlock(hbmp, &m, &bd);
    if (e) return e;
    if ((e = hlock(hempty, &f, &bf))) { GdipBitmapUnlockBits(hbmp, &bd); return e; }
    if (m.w != f.w || m.h != f.h) e = INVALIDPARAM;
    else {
        PIX *form = to_pix1(&f);
        if (gapcorr) { PIX *d = pixDilateBrick(NULL, form, 3, 3); pixDestroy(&form); form = d; }
        l_uint32 *d = pixGetData(form);
        int wpl = pixGetWpl(form);
        FOR_ROI(&m) if (GET_DATA_BIT(d + y * wpl, x) && lum(&m, x, y) < 128) {
            if (m.bpp == 1) setbit1(&m, x, y, 1); else set_bw(&m, x, y, 1);
        }
        pixDestroy(&form);
    }
    GdipBitmapUnlockBits(hempty, &bf);
    GdipBitmapUnlockBits(hbmp, &bd);
    return e;
}
