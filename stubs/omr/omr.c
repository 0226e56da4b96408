/*
 * Stand-in for the maker's OMR plug-in (GdPicture.NET.9.omr.dll / .64.dll), which is not
 * available here and has no served counterpart. A plain own implementation of what 005's
 * modOmrDll declares (GDPICTUREOMR_* / GDPICTUROMR_* entry points):
 *  - mark detection: each area's ink coverage is measured on the 1-bit page (inside the box,
 *    its border left out; an ellipse for oval marks) and compared with a threshold;
 *  - anchors (ADR templates): a grey copy of the template is searched in the page by normalised
 *    cross-correlation, coarse on reduced images first, then refined at full resolution.
 * The page for mark detection comes as a bitmap handle as Mono hands them out (a GDI+ bitmap of
 * libgdiplus), read through libgdiplus' flat API. 1-bit pixels: palette index 0 = black.
 */
#include <math.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define API __attribute__((visibility("default")))
#define OK 0
#define INVALIDPARAM 2
#define OUTOFMEMORY 3
#define UNSUPPORTED 7

/* The version 005 requires (exact match). */
API int GDPICTUREOMR_GetVersion(void) { return 105; }

/* ------------------------------------------------------------------ marks and confidences */
typedef struct { int n; int *area; /* left, top, right, bottom per item */ int *result; } marks_t;
typedef struct { int n; int *conf; } conf_t;

API marks_t *GDPICTUROMR_OMRNewMarks(int count)
{
    if (count < 0) return NULL;
    marks_t *m = calloc(1, sizeof *m);
    m->n = count;
    m->area = calloc((size_t)(count ? count : 1) * 4, sizeof(int));
    m->result = calloc(count ? count : 1, sizeof(int));
    return m;
}
API void GDPICTUROMR_DeleteMarks(marks_t *m) { if (m) { free(m->area); free(m->result); free(m); } }
API conf_t *GDPICTUROMR_NewConfidence(int count)
{
    if (count < 0) return NULL;
    conf_t *c = calloc(1, sizeof *c);
    c->n = count;
    c->conf = calloc(count ? count : 1, sizeof(int));
    return c;
}
API void GDPICTUROMR_DeleteConfidence(conf_t *c) { if (c) { free(c->conf); free(c); } }
/* Area given by its edges (right/bottom exclusive), clipped to the page size. */
API void GDPICTUROMR_SetMarkItemAreaEx(marks_t *m, int i, int l, int t, int r, int b, int maxr, int maxb)
{
    if (!m || i < 0 || i >= m->n) return;
    if (l < 0) l = 0;
    if (t < 0) t = 0;
    if (r > maxr) r = maxr;
    if (b > maxb) b = maxb;
    int *a = &m->area[i * 4];
    a[0] = l; a[1] = t; a[2] = r; a[3] = b;
}
API int GDPICTUROMR_GetMarkItemResult(marks_t *m, int i) { return m && i >= 0 && i < m->n ? m->result[i] : 0; }
API int GDPICTUROMR_GetItemConfidence(conf_t *c, int i) { return c && i >= 0 && i < c->n ? c->conf[i] : 0; }

/* ------------------------------------------------------------------ page access (libgdiplus) */
typedef struct { int X, Y, Width, Height; } GpRect;
/* libgdiplus' BitmapData starts with these fields and carries more of its own after them
 * (palette, properties, lock area...): room is left for them. */
typedef struct { unsigned int Width, Height; int Stride; int PixelFormat; void *Scan0; uintptr_t Reserved; uint8_t more[192]; } GpBitmapData;
extern int GdipGetImagePixelFormat(void *image, int *format);
extern int GdipGetImageWidth(void *image, unsigned int *width);
extern int GdipGetImageHeight(void *image, unsigned int *height);
extern int GdipBitmapLockBits(void *bitmap, const GpRect *rect, unsigned int flags, int format, GpBitmapData *data);
extern int GdipBitmapUnlockBits(void *bitmap, GpBitmapData *data);
#define LOCK_READ 1

typedef struct { const uint8_t *d; int w, h, bpp, stride; } img_t;

/* darkness 0 (white) .. 255 (black) */
static inline int ink(const img_t *m, int x, int y)
{
    const uint8_t *row = m->d + (size_t)y * m->stride;
    switch (m->bpp) {
    case 1: return (row[x >> 3] >> (7 - (x & 7))) & 1 ? 0 : 255;
    case 8: return 255 - row[x];
    default: { const uint8_t *p = row + x * (m->bpp / 8); return 255 - (p[2] * 299 + p[1] * 587 + p[0] * 114) / 1000; }
    }
}

/* Share of black pixels inside the area (its outer 15% on each side, the printed box, left out). */
static double coverage(const img_t *m, const int *a, int oval)
{
    int w = a[2] - a[0], h = a[3] - a[1];
    if (w <= 0 || h <= 0) return 0;
    int mx = w * 15 / 100, my = h * 15 / 100;
    double cx = a[0] + w / 2.0, cy = a[1] + h / 2.0, rx = w / 2.0 - mx, ry = h / 2.0 - my;
    double n = 0, black = 0;
    for (int y = a[1] + my; y < a[3] - my; y++)
        for (int x = a[0] + mx; x < a[2] - mx; x++) {
            if (oval) {
                double dx = (x + 0.5 - cx) / rx, dy = (y + 0.5 - cy) / ry;
                if (dx * dx + dy * dy > 1) continue;
            }
            n++;
            if (ink(m, x, y) >= 128) black++;
        }
    return n > 0 ? black / n : 0;
}

/* Sensitivity 0..1 lowers the ink share needed for a mark from 0.5 to 0.1; 2 means the default
 * (0.25, or 0.45 when the boxes hold a printed character that is not a mark by itself). */
static int detect(marks_t *mk, void *hbmp, double sens, conf_t *cf, int haschar, int oval)
{
    if (!mk || !hbmp) return INVALIDPARAM;
    unsigned int w = 0, h = 0;
    int fmt = 0;
    if (GdipGetImageWidth(hbmp, &w) || GdipGetImageHeight(hbmp, &h) || GdipGetImagePixelFormat(hbmp, &fmt)) return INVALIDPARAM;
    int bpp = (fmt >> 8) & 0xFF;
    if (bpp != 1 && bpp != 8 && bpp != 24 && bpp != 32) return UNSUPPORTED;
    GpRect r = {0, 0, (int)w, (int)h};
    GpBitmapData bd;
    memset(&bd, 0, sizeof bd);
    if (GdipBitmapLockBits(hbmp, &r, LOCK_READ, fmt, &bd)) return INVALIDPARAM;
    img_t m = {bd.Scan0, (int)w, (int)h, bpp, bd.Stride};
    double thr = sens == 2 ? (haschar ? 0.45 : 0.25) : 0.5 - 0.4 * sens;
    if (haschar && sens != 2) thr += 0.2;
    if (thr > 0.95) thr = 0.95;
    for (int i = 0; i < mk->n; i++) {
        double c = coverage(&m, &mk->area[i * 4], oval);
        mk->result[i] = c >= thr;
        if (cf && i < cf->n) {
            /* how far the coverage lies from the threshold, towards 0 or 1: 50 at it, 100 at the end */
            double d = c >= thr ? (c - thr) / (1 - thr) : (thr - c) / thr;
            cf->conf[i] = (int)(50 + 50 * d + 0.5);
        }
    }
    GdipBitmapUnlockBits(hbmp, &bd);
    return OK;
}
API int GDPICTUREOMR_OMRDetectMarks(marks_t *mk, void *hbmp, double sens, conf_t *cf, int haschar) { return detect(mk, hbmp, sens, cf, haschar, 0); }
API int GDPICTUREOMR_OMRDetectOvalMarks(marks_t *mk, void *hbmp, double sens, conf_t *cf, int haschar) { return detect(mk, hbmp, sens, cf, haschar, 1); }

/* ------------------------------------------------------------------ anchors */
typedef struct { int w, h; uint8_t *g; } tmpl_t;   /* darkness values */

static tmpl_t *tmpl_from(const img_t *m, int l, int t, int w, int h)
{
    if (w <= 0 || h <= 0) return NULL;
    tmpl_t *a = malloc(sizeof *a);
    a->w = w; a->h = h; a->g = malloc((size_t)w * h);
    for (int y = 0; y < h; y++) for (int x = 0; x < w; x++) a->g[y * w + x] = (uint8_t)ink(m, l + x, t + y);
    return a;
}
/* A template from a 24 bpp image. */
API tmpl_t *GDPICTUREOMR_NewAnchorTemplate(const uint8_t *data, int stride, int w, int h)
{
    if (!data || w <= 0 || h <= 0) return NULL;
    img_t m = {data, w, h, 24, stride};
    return tmpl_from(&m, 0, 0, w, h);
}
API void GDPICTUREOMR_DeleteAnchorTemplate(tmpl_t *a) { if (a) { free(a->g); free(a); } }

static int clip_search(const img_t *m, int *l, int *t, int *w, int *h)
{
    if (*w <= 0 || *h <= 0) { *l = 0; *t = 0; *w = m->w; *h = m->h; }
    if (*l < 0) { *w += *l; *l = 0; }
    if (*t < 0) { *h += *t; *t = 0; }
    if (*l + *w > m->w) *w = m->w - *l;
    if (*t + *h > m->h) *h = m->h - *t;
    return *w > 0 && *h > 0;
}
/* A template cut from a region of any supported image (the search box, whole image if empty). */
API tmpl_t *GDPICTUREOMR_AnchorDumpRegion(tmpl_t *unused, const uint8_t *data, int bpp, int w, int h, int stride, int l, int t, int sw, int sh)
{
    (void)unused;
    if (!data || (bpp != 1 && bpp != 8 && bpp != 24 && bpp != 32)) return NULL;
    img_t m = {data, w, h, bpp, stride};
    if (!clip_search(&m, &l, &t, &sw, &sh)) return NULL;
    return tmpl_from(&m, l, t, sw, sh);
}

/* grey image reduced by f (box average) */
static float *reduce(const uint8_t *g, int w, int h, int f, int *rw, int *rh)
{
    *rw = w / f; *rh = h / f;
    if (*rw < 1 || *rh < 1) return NULL;
    float *r = malloc(sizeof(float) * *rw * *rh);
    for (int y = 0; y < *rh; y++)
        for (int x = 0; x < *rw; x++) {
            float s = 0;
            for (int j = 0; j < f; j++) for (int i = 0; i < f; i++) s += g[(y * f + j) * w + x * f + i];
            r[y * *rw + x] = s / (f * f);
        }
    return r;
}
static double ncc(const float *img, int iw, int x0, int y0, const float *t, int tw, int th)
{
    double si = 0, st = 0, sii = 0, stt = 0, sit = 0, n = (double)tw * th;
    for (int y = 0; y < th; y++)
        for (int x = 0; x < tw; x++) {
            double a = img[(y0 + y) * iw + x0 + x], b = t[y * tw + x];
            si += a; st += b; sii += a * a; stt += b * b; sit += a * b;
        }
    double cov = sit - si * st / n, vi = sii - si * si / n, vt = stt - st * st / n;
    if (vi <= 1e-9 || vt <= 1e-9) return (vi <= 1e-9 && vt <= 1e-9 && fabs(si - st) / n < 8) ? 1 : 0;
    return cov / sqrt(vi * vt);
}

/* Finds the template in the search box; Accuracy is the correlation in percent (0..100).
 * Mode is the caller's speed/accuracy choice; the search here is always exhaustive at the
 * reduced scale and refined at full scale. */
API int GDPICTUREOMR_Anchor(tmpl_t *a, const uint8_t *data, int bpp, int w, int h, int stride, int sl, int st, int sw, int sh,
                            int *al, int *at, int *aw, int *ah, double *acc, int mode)
{
    (void)mode;
    if (!a || !data) return INVALIDPARAM;
    if (bpp != 1 && bpp != 8 && bpp != 24 && bpp != 32) return UNSUPPORTED;
    img_t m = {data, w, h, bpp, stride};
    if (!clip_search(&m, &sl, &st, &sw, &sh) || sw < a->w || sh < a->h) return INVALIDPARAM;
    uint8_t *g = malloc((size_t)sw * sh);
    if (!g) return OUTOFMEMORY;
    for (int y = 0; y < sh; y++) for (int x = 0; x < sw; x++) g[y * sw + x] = (uint8_t)ink(&m, sl + x, st + y);
    int f = 1;
    while (a->w / (f * 2) >= 12 && a->h / (f * 2) >= 12) f *= 2;
    int rw, rh, tw, th;
    float *ri = reduce(g, sw, sh, f, &rw, &rh), *rt = reduce(a->g, a->w, a->h, f, &tw, &th);
    int bx = 0, by = 0;
    double best = -2;
    for (int y = 0; y + th <= rh; y++)
        for (int x = 0; x + tw <= rw; x++) {
            double c = ncc(ri, rw, x, y, rt, tw, th);
            if (c > best) { best = c; bx = x; by = y; }
        }
    free(ri); free(rt);
    float *fi = reduce(g, sw, sh, 1, &rw, &rh), *ft = reduce(a->g, a->w, a->h, 1, &tw, &th);
    int cx = bx * f, cy = by * f;
    best = -2;
    for (int y = cy - f; y <= cy + f; y++)
        for (int x = cx - f; x <= cx + f; x++) {
            if (x < 0 || y < 0 || x + tw > rw || y + th > rh) continue;
            double c = ncc(fi, rw, x, y, ft, tw, th);
            if (c > best) { best = c; bx = x; by = y; }
        }
    free(fi); free(ft); free(g);
    *al = sl + bx; *at = st + by; *aw = a->w; *ah = a->h;
    *acc = best < 0 ? 0 : best * 100;
    return OK;
}
