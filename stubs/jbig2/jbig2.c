/*
 * Stand-in for the maker's JBIG2 encoder (TorreZo.NET.9.jbig2.encoder.dll / .64.dll), which is
 * not available here; Debian serves a JBIG2 decoder (jbig2dec) but no encoder library. This is a
 * plain own encoder of the JBIG2 format (ITU-T T.88): every page becomes one immediate generic
 * region, arithmetic (MQ) coded with template 0 and the nominal adaptive pixels, with typical
 * prediction (TPGDON) when duplicate-line removal is asked for. Symbol (text) coding is not
 * done: symbol_mode pages are coded as generic regions too, which any JBIG2 decoder reads.
 * Output: a sequential JBIG2 file (header, page information, region, end of page, ..., end of
 * file) or, in PDF mode, the bare page information and region segments of a JBIG2Decode stream.
 * Input: 1 bit per pixel rows, top first, palette index 0 = black (coded as JBIG2 black, 1).
 * Exports the JBIG2ENCODER_* entry points that 005's modJBig2Encoder declares; 0 = success.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <uchar.h>

#define API __attribute__((visibility("default")))

/* The version 005 requires (exact match). */
API int JBIG2ENCODER_GetVersion(void) { return 104; }

/* ------------------------------------------------------------------ byte buffer */
typedef struct { uint8_t *p; size_t n, cap; } buf_t;
static void put(buf_t *b, uint8_t v)
{
    if (b->n == b->cap) { b->cap = b->cap ? b->cap * 2 : 4096; b->p = realloc(b->p, b->cap); }
    b->p[b->n++] = v;
}
static void put32(buf_t *b, uint32_t v) { put(b, v >> 24); put(b, v >> 16); put(b, v >> 8); put(b, v); }
static void putbuf(buf_t *b, const buf_t *s) { for (size_t i = 0; i < s->n; i++) put(b, s->p[i]); }

/* ------------------------------------------------------------------ MQ arithmetic encoder (T.88 E.2) */
static const struct { uint16_t qe; uint8_t nmps, nlps, sw; } QE[47] = {
    {0x5601, 1, 1, 1}, {0x3401, 2, 6, 0}, {0x1801, 3, 9, 0}, {0x0AC1, 4, 12, 0}, {0x0521, 5, 29, 0}, {0x0221, 38, 33, 0},
    {0x5601, 7, 6, 1}, {0x5401, 8, 14, 0}, {0x4801, 9, 14, 0}, {0x3801, 10, 14, 0}, {0x3001, 11, 17, 0}, {0x2401, 12, 18, 0},
    {0x1C01, 13, 20, 0}, {0x1601, 29, 21, 0}, {0x5601, 15, 14, 1}, {0x5401, 16, 14, 0}, {0x5101, 17, 15, 0}, {0x4801, 18, 16, 0},
    {0x3801, 19, 17, 0}, {0x3401, 20, 18, 0}, {0x3001, 21, 19, 0}, {0x2801, 22, 19, 0}, {0x2401, 23, 20, 0}, {0x2201, 24, 21, 0},
    {0x1C01, 25, 22, 0}, {0x1801, 26, 23, 0}, {0x1601, 27, 24, 0}, {0x1401, 28, 25, 0}, {0x1201, 29, 26, 0}, {0x1101, 30, 27, 0},
    {0x0AC1, 31, 28, 0}, {0x09C1, 32, 29, 0}, {0x08A1, 33, 30, 0}, {0x0521, 34, 31, 0}, {0x0441, 35, 32, 0}, {0x02A1, 36, 33, 0},
    {0x0221, 37, 34, 0}, {0x0141, 38, 35, 0}, {0x0111, 39, 36, 0}, {0x0085, 40, 37, 0}, {0x0049, 41, 38, 0}, {0x0025, 42, 39, 0},
    {0x0015, 43, 40, 0}, {0x0009, 44, 41, 0}, {0x0005, 45, 42, 0}, {0x0001, 45, 43, 0}, {0x5601, 46, 46, 0}};

typedef struct {
    uint32_t A, C; int CT;
    int B, started; /* B: the byte at BP; started: BP points into the output */
    buf_t *out;
    uint8_t I[65536], MPS[65536];
} mq_t;

static void mq_init(mq_t *e, buf_t *out)
{
    e->A = 0x8000; e->C = 0; e->CT = 12; e->B = 0; e->started = 0; e->out = out;
    memset(e->I, 0, sizeof e->I); memset(e->MPS, 0, sizeof e->MPS);
}
static void mq_next(mq_t *e, int v)  /* BP = BP + 1; B = v */
{
    if (e->started) put(e->out, (uint8_t)e->B);
    e->started = 1;
    e->B = v;
}
static void byteout(mq_t *e)
{
    if (e->B == 0xFF) { mq_next(e, e->C >> 20); e->C &= 0xFFFFF; e->CT = 7; return; }
    if (e->C < 0x8000000) { mq_next(e, e->C >> 19); e->C &= 0x7FFFF; e->CT = 8; return; }
    e->B++;
    if (e->B == 0xFF) { e->C &= 0x7FFFFFF; mq_next(e, e->C >> 20); e->C &= 0xFFFFF; e->CT = 7; }
    else { mq_next(e, e->C >> 19); e->C &= 0x7FFFF; e->CT = 8; }
}
static void renorme(mq_t *e)
{
    do {
        e->A <<= 1; e->C <<= 1; e->CT--;
        if (e->CT == 0) byteout(e);
    } while (!(e->A & 0x8000));
}
static void mq_encode(mq_t *e, int cx, int d)
{
    int i = e->I[cx];
    uint32_t qe = QE[i].qe;
    e->A -= qe;
    if (d == e->MPS[cx]) {
        if (!(e->A & 0x8000)) {
            if (e->A < qe) e->A = qe; else e->C += qe;
            e->I[cx] = QE[i].nmps;
            renorme(e);
        } else e->C += qe;
    } else {
        if (e->A < qe) e->C += qe; else e->A = qe;
        if (QE[i].sw) e->MPS[cx] = 1 - e->MPS[cx];
        e->I[cx] = QE[i].nlps;
        renorme(e);
    }
}
static void mq_flush(mq_t *e)
{
    uint32_t tempc = e->C + e->A;
    e->C |= 0xFFFF;
    if (e->C >= tempc) e->C -= 0x8000;
    e->C <<= e->CT; byteout(e);
    e->C <<= e->CT; byteout(e);
    if (e->B != 0xFF) mq_next(e, 0xFF);
    mq_next(e, 0xAC);
    put(e->out, (uint8_t)e->B); /* the last byte at BP */
}

/* ------------------------------------------------------------------ generic region, template 0 */
typedef struct { const uint8_t *d; int w, h, stride; } page_t;

/* JBIG2 pixel (1 = black) of the caller's 1-bit image (0 = black); 0 outside. */
static inline int pix(const page_t *p, int x, int y)
{
    if (x < 0 || y < 0 || x >= p->w || y >= p->h) return 0;
    return !((p->d[(size_t)y * p->stride + (x >> 3)] >> (7 - (x & 7))) & 1);
}
static int row_same(const page_t *p, int y)
{
    if (y == 0) { for (int x = 0; x < p->w; x++) if (pix(p, x, 0)) return 0; return 1; }
    for (int x = 0; x < p->w; x++) if (pix(p, x, y) != pix(p, x, y - 1)) return 0;
    return 1;
}
static void encode_generic(const page_t *p, int tpgdon, buf_t *out)
{
    mq_t *e = malloc(sizeof *e);
    mq_init(e, out);
    int ltp = 0;
    for (int y = 0; y < p->h; y++) {
        if (tpgdon) {
            int same = row_same(p, y);
            mq_encode(e, 0x9B25, same != ltp);
            ltp = same;
            if (same) continue;
        }
        for (int x = 0; x < p->w; x++) {
            int cx = pix(p, x - 1, y) | pix(p, x - 2, y) << 1 | pix(p, x - 3, y) << 2 | pix(p, x - 4, y) << 3 |
                     pix(p, x + 3, y - 1) << 4 | pix(p, x + 2, y - 1) << 5 | pix(p, x + 1, y - 1) << 6 |
                     pix(p, x, y - 1) << 7 | pix(p, x - 1, y - 1) << 8 | pix(p, x - 2, y - 1) << 9 |
                     pix(p, x - 3, y - 1) << 10 | pix(p, x + 2, y - 2) << 11 | pix(p, x + 1, y - 2) << 12 |
                     pix(p, x, y - 2) << 13 | pix(p, x - 1, y - 2) << 14 | pix(p, x - 2, y - 2) << 15;
            mq_encode(e, cx, pix(p, x, y));
        }
    }
    mq_flush(e);
    free(e);
}

/* ------------------------------------------------------------------ segments */
static void seg_header(buf_t *b, uint32_t num, int type, int page, uint32_t len)
{
    put32(b, num);
    put(b, (uint8_t)type);      /* page association in one byte */
    put(b, 0);                  /* no referred-to segments */
    put(b, (uint8_t)page);
    put32(b, len);
}
static uint32_t ppm(double dpi) { return dpi > 0 ? (uint32_t)(dpi / 0.0254 + 0.5) : 0; }

/* Page information + generic region (+ end of page when not in PDF mode). */
static void encode_page(buf_t *b, uint32_t *segnum, int pageno, const page_t *p, double xres, double yres, int tpgdon, int pdf)
{
    seg_header(b, (*segnum)++, 48, pageno, 19);
    put32(b, p->w); put32(b, p->h); put32(b, ppm(xres)); put32(b, ppm(yres));
    put(b, 0x01);               /* eventually lossless */
    put(b, 0); put(b, 0);       /* no striping */
    buf_t coded = {0};
    encode_generic(p, tpgdon, &coded);
    seg_header(b, (*segnum)++, 38, pageno, 17 + 1 + 8 + (uint32_t)coded.n);
    put32(b, p->w); put32(b, p->h); put32(b, 0); put32(b, 0);
    put(b, 0);                  /* combination operator OR */
    put(b, tpgdon ? 0x08 : 0x00); /* arithmetic, template 0, TPGDON */
    static const int8_t at[8] = {3, -1, -3, -1, 2, -2, -2, -2};
    for (int i = 0; i < 8; i++) put(b, (uint8_t)at[i]);
    putbuf(b, &coded);
    free(coded.p);
    if (!pdf) seg_header(b, (*segnum)++, 49, pageno, 0);
}

static const uint8_t MAGIC[8] = {0x97, 0x4A, 0x42, 0x32, 0x0D, 0x0A, 0x1A, 0x0A};

static int write_file(FILE *f, const buf_t *pages, int npages, uint32_t segnum, int pdf)
{
    buf_t b = {0};
    if (!pdf) { for (int i = 0; i < 8; i++) put(&b, MAGIC[i]); put(&b, 0x01); put32(&b, npages); }
    putbuf(&b, pages);
    if (!pdf) seg_header(&b, segnum, 51, 0, 0);
    int ok = fwrite(b.p, 1, b.n, f) == b.n;
    free(b.p);
    return ok;
}

static char *u8(const char16_t *w)
{
    if (!w) return NULL;
    size_t n = 0;
    while (w[n]) n++;
    char *s = malloc(n * 3 + 1), *o = s;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c <= 0xDBFF && i + 1 < n) { c = 0x10000 + ((c - 0xD800) << 10) + (w[i + 1] - 0xDC00); i++; }
        if (c < 0x80) *o++ = c;
        else if (c < 0x800) { *o++ = 0xC0 | c >> 6; *o++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *o++ = 0xE0 | c >> 12; *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
        else { *o++ = 0xF0 | c >> 18; *o++ = 0x80 | ((c >> 12) & 0x3F); *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
    }
    *o = 0;
    return s;
}

/* ------------------------------------------------------------------ entry points */

/* One page to a file. output_threshold and the licence code are accepted and not used;
 * symbol_mode falls back to generic coding (see the top of this file). */
API int JBIG2ENCODER_RAW2JBG2(const uint8_t *data, int width, int height, int stride, double xres, double yres,
                              const char *fileout, const char *threshold, int pdfmode, int symbol_mode,
                              int duplicate_line_removal, int lic)
{
    (void)threshold; (void)symbol_mode; (void)lic;
    if (!data || width <= 0 || height <= 0 || stride < (width + 7) / 8 || !fileout || !*fileout) return 1;
    page_t p = {data, width, height, stride};
    buf_t pages = {0};
    uint32_t seg = 0;
    encode_page(&pages, &seg, 1, &p, xres, yres, duplicate_line_removal != 0, pdfmode != 0);
    FILE *f = fopen(fileout, "wb");
    int ok = f && write_file(f, &pages, 1, seg, pdfmode != 0);
    if (f && fclose(f)) ok = 0;
    free(pages.p);
    return ok ? 0 : 2;
}

/* Multi-page files: NewImage, AppendPage for each page, EndImage writes the file. */
typedef struct { char *path; buf_t pages; int npages; uint32_t seg; int tpgdon; } jb2doc;

API jb2doc *JBIG2ENCODER_NewImage(int lic, const char16_t *path, int refine_level)
{
    (void)lic; (void)refine_level;
    if (!path || !*path) return NULL;
    jb2doc *d = calloc(1, sizeof *d);
    d->path = u8(path);
    d->tpgdon = 1;
    return d;
}
API int JBIG2ENCODER_AppendPage(jb2doc *d, const uint8_t *data, int width, int height, int stride, double xres, double yres)
{
    if (!d || !data || width <= 0 || height <= 0 || stride < (width + 7) / 8) return 1;
    page_t p = {data, width, height, stride};
    encode_page(&d->pages, &d->seg, ++d->npages, &p, xres, yres, d->tpgdon, 0);
    return 0;
}
API int JBIG2ENCODER_EndImage(jb2doc *d)
{
    if (!d) return 1;
    int ok = 0;
    if (d->npages > 0) {
        FILE *f = fopen(d->path, "wb");
        ok = f && write_file(f, &d->pages, d->npages, d->seg, 0);
        if (f && fclose(f)) ok = 0;
    }
    free(d->pages.p); free(d->path); free(d);
    return ok ? 0 : 2;
}
