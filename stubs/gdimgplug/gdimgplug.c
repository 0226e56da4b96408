/*
 * Stand-in for the maker's native image codec plug-in (TorreZo.NET.image.gdimgplug.dll), which
 * is not available here. It exports the entry points that the VB code declares (003's module
 * modgdimgplug in TorreZo.NET.dll.vb, used by 003 and 005), under the same stdcall-decorated
 * names ("_GDIMGPLUG_Name@N"; the Makefile's atnames tool turns the '$' spelt below into '@'),
 * and hands the work on to served Debian libraries:
 *   FreeImage (libfreeimage)   load/save of the plug-in formats, multi-page, metadata, ICC,
 *                              conversions, tone mapping
 *   libtiff                    TIFF JPEG saving at a chosen quality, CCITT G4 strips
 *   TurboJPEG (libturbojpeg)   lossless JPEG rotate/flip/crop (Debian's FreeImage leaves its
 *                              JPEGTransform out)
 *   jbig2dec (libjbig2dec)     JBIG2 decoding (JB2 / JB2PDF entry points)
 * Strings: "Declare Unicode" entry points (names ending in U) get UTF-16, the others ANSI (UTF-8
 * under Mono). Values the VB code declares As Integer but that are pointers (GetInfo,
 * GetICCProfile, GetTagKey, tag values) are handed out as copies in the low 2 GB of the address
 * space, so they survive the 32-bit Integer; metadata tags and find handles are small numbers.
 */
#define _GNU_SOURCE
#include <FreeImage.h>
#include <jbig2.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <tiffio.h>
#include <turbojpeg.h>
#include <uchar.h>
#include <unistd.h>

#define API __attribute__((visibility("default")))

/* ---------------------------------------------------------------- helpers */

static char *u8(const char16_t *w)
{
    if (!w) return NULL;
    size_t n = 0;
    while (w[n]) n++;
    char *s = malloc(n * 3 + 1), *o = s;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c <= 0xDBFF && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] <= 0xDFFF) {
            c = 0x10000 + ((c - 0xD800) << 10) + (w[i + 1] - 0xDC00);
            i++;
        }
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = 0xC0 | (c >> 6); *o++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *o++ = 0xE0 | (c >> 12); *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
        else { *o++ = 0xF0 | (c >> 18); *o++ = 0x80 | ((c >> 12) & 0x3F); *o++ = 0x80 | ((c >> 6) & 0x3F); *o++ = 0x80 | (c & 0x3F); }
    }
    *o = 0;
    return s;
}

/* Low-memory copies, kept per owner (a bitmap or a tag) and freed with it. */
typedef struct lowblk { const void *owner; void *p; size_t n; struct lowblk *next; } lowblk;
static lowblk *g_low;

static void *lowdup(const void *owner, const void *src, size_t n)
{
    size_t len = n ? n : 1;
    void *p = mmap(NULL, len, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (p == MAP_FAILED) return NULL;
    if (src && n) memcpy(p, src, n);
    lowblk *b = malloc(sizeof *b);
    b->owner = owner; b->p = p; b->n = len; b->next = g_low; g_low = b;
    return p;
}

static void lowfree_owner(const void *owner)
{
    lowblk **pp = &g_low;
    while (*pp) {
        lowblk *b = *pp;
        if (b->owner == owner) { munmap(b->p, b->n); *pp = b->next; free(b); }
        else pp = &b->next;
    }
}

static int lowint(const void *p) { return (int)(intptr_t)p; }

/* Tags and metadata searches are handed out as small numbers (the VB side keeps them in Integers). */
typedef struct { FITAG *tag; int owned; const void *dib; int search; } tagent;
static tagent *g_tags; static int g_ntags;
typedef struct { FIMETADATA *md; const void *dib; int used; } findent;
static findent *g_finds; static int g_nfinds;

static int tag_new(FITAG *t, int owned, const void *dib, int search)
{
    for (int i = 0; i < g_ntags; i++)
        if (!g_tags[i].tag) { g_tags[i] = (tagent){t, owned, dib, search}; return i + 1; }
    g_tags = realloc(g_tags, (g_ntags + 1) * sizeof *g_tags);
    g_tags[g_ntags++] = (tagent){t, owned, dib, search};
    return g_ntags;
}
static tagent *tag_get(intptr_t h) { return (h > 0 && h <= g_ntags && g_tags[h - 1].tag) ? &g_tags[h - 1] : NULL; }
static void tag_release(int h)
{
    tagent *e = tag_get(h);
    if (!e) return;
    lowfree_owner(e);
    if (e->owned) FreeImage_DeleteTag(e->tag);
    e->tag = NULL;
}

/* ---------------------------------------------------------------- version, messages */

static void (*g_msgcb)(int, const char *);
static void fi_message(FREE_IMAGE_FORMAT fif, const char *msg) { if (g_msgcb) g_msgcb((int)fif, msg); }

/* 31800 = FreeImage 3.18.0, the codec behind this stand-in (callers want at least 17026). */
API int _GDIMGPLUG_GetVersionEx$0(void) { return 31800; }
API void _GDIMGPLUG_SetOutputMessageEx$4(void (*cb)(int, const char *))
{
    g_msgcb = cb;
    FreeImage_SetOutputMessage(cb ? fi_message : NULL);
}

/* ---------------------------------------------------------------- file type, load, save */

/* Formats FreeImage has no content test for: an icon directory (ICO) and a type-0 WBMP (whose
 * header sizes must match the length). */
static int sniff_more(const unsigned char *h, size_t n, long total)
{
    if (n >= 22 && h[0] == 0 && h[1] == 0 && h[2] == 1 && h[3] == 0 && (h[4] | h[5]) && h[10] == 0 && (h[11] == 0 || h[11] == 1))
        return FIF_ICO;
    if (n >= 4 && h[0] == 0 && h[1] == 0) {
        size_t i = 2;
        long v[2] = {0, 0};
        for (int k = 0; k < 2; k++) {
            while (i < n && (h[i] & 0x80)) v[k] = (v[k] << 7) | (h[i++] & 0x7F);
            if (i >= n) return FIF_UNKNOWN;
            v[k] = (v[k] << 7) | h[i++];
        }
        if (v[0] > 0 && v[1] > 0 && (long)i + (v[0] + 7) / 8 * v[1] == total) return FIF_WBMP;
    }
    return FIF_UNKNOWN;
}

API int _GDIMGPLUG_GetFileTypeU$8(const char16_t *name, int size)
{
    char *s = u8(name);
    int r = s ? FreeImage_GetFileType(s, size) : FIF_UNKNOWN;
    if (s && r == FIF_UNKNOWN) {
        FILE *f = fopen(s, "rb");
        if (f) {
            unsigned char h[32];
            size_t n = fread(h, 1, sizeof h, f);
            fseek(f, 0, SEEK_END);
            r = sniff_more(h, n, ftell(f));
            fclose(f);
        }
    }
    free(s);
    return r;
}
API int _GDIMGPLUG_GetFIFFromFilenameU$4(const char16_t *name)
{
    char *s = u8(name);
    int r = s ? FreeImage_GetFIFFromFilename(s) : FIF_UNKNOWN;
    free(s);
    return r;
}
/* Load flag of this stand-in (no format uses the bit): hand the rows out top row first, the
 * order 005 expects for TIFF, JPEG, PNG and JPEG 2000 (FreeImage keeps the bottom row first). */
#define LOAD_TOPDOWN 0x40000000
static FIBITMAP *topdown(FIBITMAP *d, int flags)
{
    if (d && (flags & LOAD_TOPDOWN)) FreeImage_FlipVertical(d);
    return d;
}
/* A TIFF read top row first is written back the same way (callers save such a bitmap as they
 * got it; the JPEG and PNG ones they turn back themselves): the bitmaps are noted here. */
typedef struct tdent { FIBITMAP *d; struct tdent *next; } tdent;
static tdent *g_td;
static FIBITMAP *note_topdown_tiff(FIBITMAP *d, int fif, int flags)
{
    if (d && fif == FIF_TIFF && (flags & LOAD_TOPDOWN)) {
        tdent *e = malloc(sizeof *e);
        if (e) { e->d = d; e->next = g_td; g_td = e; }
    }
    return d;
}
static int is_topdown_tiff(FIBITMAP *d, int remove)
{
    for (tdent **pp = &g_td; *pp; pp = &(*pp)->next)
        if ((*pp)->d == d) {
            if (remove) { tdent *e = *pp; *pp = e->next; free(e); }
            return 1;
        }
    return 0;
}

/* FreeImage does not keep the TIFF compression (tag 259); it is read here with libtiff and kept
 * with the bitmap as the custom metadata tag "TiffCompression" for GetTiffCompression. */
static void note_tiff_compression(FIBITMAP *d, TIFF *t, int page)
{
    uint16_t c = COMPRESSION_NONE;
    if (!d || !t) return;
    if (TIFFSetDirectory(t, (tdir_t)page)) TIFFGetFieldDefaulted(t, TIFFTAG_COMPRESSION, &c);
    DWORD v = c;
    FITAG *tag = FreeImage_CreateTag();
    FreeImage_SetTagKey(tag, "TiffCompression");
    FreeImage_SetTagType(tag, FIDT_LONG);
    FreeImage_SetTagCount(tag, 1);
    FreeImage_SetTagLength(tag, 4);
    FreeImage_SetTagValue(tag, &v);
    FreeImage_SetMetadata(FIMD_CUSTOM, d, "TiffCompression", tag);
    FreeImage_DeleteTag(tag);
}
static void note_tiff_file(FIBITMAP *d, const char *path, int page)
{
    TIFFErrorHandler eh = TIFFSetErrorHandler(NULL), wh = TIFFSetWarningHandler(NULL);
    TIFF *t = TIFFOpen(path, "r");
    if (t) { note_tiff_compression(d, t, page); TIFFClose(t); }
    TIFFSetErrorHandler(eh); TIFFSetWarningHandler(wh);
}

API FIBITMAP *_GDIMGPLUG_LoadU$12(int fif, const char16_t *name, int flags)
{
    char *s = u8(name);
    FIBITMAP *d = s ? FreeImage_Load((FREE_IMAGE_FORMAT)fif, s, flags & ~LOAD_TOPDOWN) : NULL;
    if (d && fif == FIF_TIFF) note_tiff_file(d, s, 0);
    free(s);
    return note_topdown_tiff(topdown(d, flags), fif, flags);
}

/* TIFF JPEG quality set by SetTiffJpegCompression (0 = not set: FreeImage's default). */
static int g_tiffjpegq;
API void _GDIMGPLUG_SetTiffJpegCompression$4(int level) { g_tiffjpegq = level < 0 ? 0 : level > 100 ? 100 : level; }

/* Single-page TIFF with JPEG compression at the chosen quality, written through libtiff. */
static int save_tiff_jpeg(FIBITMAP *dib, const char *file)
{
    unsigned w = FreeImage_GetWidth(dib), h = FreeImage_GetHeight(dib), bpp = FreeImage_GetBPP(dib);
    FIBITMAP *src = dib;
    int gray = (bpp == 8 && FreeImage_GetColorType(dib) == FIC_MINISBLACK);
    if (!gray && bpp != 24) src = FreeImage_ConvertTo24Bits(dib);
    if (!src) return 0;
    TIFF *t = TIFFOpen(file, "w");
    if (!t) { if (src != dib) FreeImage_Unload(src); return 0; }
    int spp = gray ? 1 : 3;
    TIFFSetField(t, TIFFTAG_IMAGEWIDTH, w);
    TIFFSetField(t, TIFFTAG_IMAGELENGTH, h);
    TIFFSetField(t, TIFFTAG_BITSPERSAMPLE, 8);
    TIFFSetField(t, TIFFTAG_SAMPLESPERPIXEL, spp);
    TIFFSetField(t, TIFFTAG_PLANARCONFIG, PLANARCONFIG_CONTIG);
    TIFFSetField(t, TIFFTAG_COMPRESSION, COMPRESSION_JPEG);
    TIFFSetField(t, TIFFTAG_PHOTOMETRIC, gray ? PHOTOMETRIC_MINISBLACK : PHOTOMETRIC_YCBCR);
    if (!gray) TIFFSetField(t, TIFFTAG_JPEGCOLORMODE, JPEGCOLORMODE_RGB);
    TIFFSetField(t, TIFFTAG_JPEGQUALITY, g_tiffjpegq);
    TIFFSetField(t, TIFFTAG_ROWSPERSTRIP, 16);
    TIFFSetField(t, TIFFTAG_RESOLUTIONUNIT, RESUNIT_INCH);
    TIFFSetField(t, TIFFTAG_XRESOLUTION, (float)(FreeImage_GetDotsPerMeterX(dib) * 0.0254));
    TIFFSetField(t, TIFFTAG_YRESOLUTION, (float)(FreeImage_GetDotsPerMeterY(dib) * 0.0254));
    unsigned char *row = malloc(w * spp);
    int ok = 1;
    for (unsigned y = 0; y < h && ok; y++) {
        BYTE *s = FreeImage_GetScanLine(src, h - 1 - y);
        if (gray) memcpy(row, s, w);
        else for (unsigned x = 0; x < w; x++) {
            row[x * 3] = s[x * 3 + FI_RGBA_RED];
            row[x * 3 + 1] = s[x * 3 + FI_RGBA_GREEN];
            row[x * 3 + 2] = s[x * 3 + FI_RGBA_BLUE];
        }
        ok = TIFFWriteScanline(t, row, y, 0) >= 0;
    }
    free(row);
    TIFFClose(t);
    if (src != dib) FreeImage_Unload(src);
    return ok;
}

/* PBM stores 1 for black, and FreeImage's writer puts the bits out as they are (its reader
 * inverts them): a 1 bpp bitmap whose index 0 is the darker colour is written from an inverted
 * copy. NULL when the bitmap needs none. */
static FIBITMAP *pbm_copy(int fif, FIBITMAP *dib)
{
    if ((fif != FIF_PBM && fif != FIF_PBMRAW) || FreeImage_GetBPP(dib) != 1) return NULL;
    RGBQUAD *p = FreeImage_GetPalette(dib);
    if (!p || p[0].rgbRed + p[0].rgbGreen + p[0].rgbBlue >= p[1].rgbRed + p[1].rgbGreen + p[1].rgbBlue) return NULL;
    FIBITMAP *c = FreeImage_Clone(dib);
    if (c) FreeImage_Invert(c);
    return c;
}

/* Metadata at save. The callers put every GDI+ property item under the EXIF model (see
 * SetMetadata); FreeImage writes EXIF into a JPEG only from a raw block, and into a PNG no EXIF at
 * all. So a JPEG gets a raw block built here (little-endian TIFF layout: IFD0 from the main EXIF
 * model, an Exif sub-IFD from the EXIF model) unless it has one, and a PNG gets the main model's
 * text tags as text chunks. */
typedef struct { WORD id, type; DWORD count, len; const void *v; } exent;
static int exent_cmp(const void *a, const void *b) { return (int)((const exent *)a)->id - (int)((const exent *)b)->id; }
static int exif_collect(FIBITMAP *d, FREE_IMAGE_MDMODEL model, exent *e, int max)
{
    FITAG *t = NULL;
    int n = 0;
    FIMETADATA *m = FreeImage_FindFirstMetadata(model, d, &t);
    if (!m) return 0;
    do {
        WORD id = FreeImage_GetTagID(t), ty = (WORD)FreeImage_GetTagType(t);
        /* image structure, GDI+'s own items (0x5000s) and IFD pointers are not carried over */
        int skip = id < 0x010E || id == 0x0111 || (id >= 0x0115 && id <= 0x0117) || id == 0x011C || id == 0x0140 ||
                   (id >= 0x0201 && id <= 0x0202) || (id >= 0x5000 && id < 0x6000) || id == 0x8769 || id == 0x8825 || id == 0xA005;
        if (!skip && n < max && FreeImage_GetTagValue(t) && ty >= 1 && ty <= 12)
            e[n++] = (exent){id, ty, FreeImage_GetTagCount(t), FreeImage_GetTagLength(t), FreeImage_GetTagValue(t)};
    } while (FreeImage_FindNextMetadata(m, &t));
    FreeImage_FindCloseMetadata(m);
    qsort(e, n, sizeof *e, exent_cmp);
    return n;
}
static int ifd_size(const exent *e, int n)
{
    int s = 2 + 12 * n + 4;
    for (int i = 0; i < n; i++) if (e[i].len > 4) s += (e[i].len + 1) & ~1u;
    return s;
}
static void put16(uint8_t *p, unsigned v) { p[0] = v; p[1] = v >> 8; }
static void put32(uint8_t *p, unsigned v) { put16(p, v & 0xFFFF); put16(p + 2, v >> 16); }
static void ifd_write(uint8_t *tiff, int off, const exent *e, int n)
{
    uint8_t *p = tiff + off;
    int data = off + 2 + 12 * n + 4;
    put16(p, n);
    p += 2;
    for (int i = 0; i < n; i++, p += 12) {
        put16(p, e[i].id); put16(p + 2, e[i].type); put32(p + 4, e[i].count);
        memset(p + 8, 0, 4);
        if (e[i].len <= 4) memcpy(p + 8, e[i].v, e[i].len);
        else { put32(p + 8, data); memcpy(tiff + data, e[i].v, e[i].len); data += (e[i].len + 1) & ~1u; }
    }
    put32(p, 0);
}
static void save_meta(int fif, FIBITMAP *d)
{
    FITAG *t = NULL;
    if (fif == FIF_PNG) {
        FIMETADATA *m = FreeImage_GetMetadataCount(FIMD_EXIF_MAIN, d) ? FreeImage_FindFirstMetadata(FIMD_EXIF_MAIN, d, &t) : NULL;
        if (m) {
            do if (FreeImage_GetTagType(t) == FIDT_ASCII && FreeImage_GetTagKey(t)) FreeImage_SetMetadata(FIMD_COMMENTS, d, FreeImage_GetTagKey(t), t);
            while (FreeImage_FindNextMetadata(m, &t));
            FreeImage_FindCloseMetadata(m);
        }
    }
    if (fif != FIF_JPEG || FreeImage_GetMetadata(FIMD_EXIF_RAW, d, "ExifRaw", &t)) return;
    exent e0[65], e1[64];
    int n1 = exif_collect(d, FIMD_EXIF_EXIF, e1, 64), n0 = exif_collect(d, FIMD_EXIF_MAIN, e0, 64);
    if (n0 + n1 == 0) return;
    DWORD subofs = 0;
    if (n1) { e0[n0++] = (exent){0x8769, FIDT_LONG, 1, 4, &subofs}; qsort(e0, n0, sizeof *e0, exent_cmp); }
    int s0 = ifd_size(e0, n0), total = 6 + 8 + s0 + (n1 ? ifd_size(e1, n1) : 0);
    if (total > 65000) return;
    uint8_t *b = calloc(1, total), *tiff = b + 6;
    memcpy(b, "Exif\0\0II*\0\x08\0\0\0", 14);
    subofs = 8 + s0;
    ifd_write(tiff, 8, e0, n0);
    if (n1) ifd_write(tiff, subofs, e1, n1);
    FITAG *raw = FreeImage_CreateTag();
    if (raw && FreeImage_SetTagKey(raw, "ExifRaw") && FreeImage_SetTagType(raw, FIDT_BYTE) && FreeImage_SetTagCount(raw, total) &&
        FreeImage_SetTagLength(raw, total) && FreeImage_SetTagValue(raw, b))
        FreeImage_SetMetadata(FIMD_EXIF_RAW, d, "ExifRaw", raw);
    if (raw) FreeImage_DeleteTag(raw);
    free(b);
}

/* FreeImage writes no main EXIF tags into a TIFF: the text ones libtiff knows (Artist, Copyright,
 * ImageDescription...) are put into the saved file's first directory here. */
static void tiff_text_tags(const char *path, FIBITMAP *d)
{
    FITAG *t = NULL;
    FIMETADATA *m = FreeImage_GetMetadataCount(FIMD_EXIF_MAIN, d) ? FreeImage_FindFirstMetadata(FIMD_EXIF_MAIN, d, &t) : NULL;
    TIFF *tif = m ? TIFFOpen(path, "r+") : NULL;
    if (tif) {
        int n = 0;
        do if (FreeImage_GetTagType(t) == FIDT_ASCII && FreeImage_GetTagValue(t) && TIFFFindField(tif, FreeImage_GetTagID(t), TIFF_ASCII))
            n += TIFFSetField(tif, FreeImage_GetTagID(t), (const char *)FreeImage_GetTagValue(t));
        while (FreeImage_FindNextMetadata(m, &t));
        if (n) TIFFRewriteDirectory(tif);
        TIFFClose(tif);
    }
    if (m) FreeImage_FindCloseMetadata(m);
}

API int _GDIMGPLUG_SaveU$16(int fif, FIBITMAP *dib, const char16_t *name, int flags)
{
    char *s = u8(name);
    int r = 0;
    if (s && dib) {
        FIBITMAP *pbm = pbm_copy(fif, dib);
        int td = fif == FIF_TIFF && is_topdown_tiff(dib, 0);
        if (td) FreeImage_FlipVertical(dib);
        save_meta(fif, dib);
        if (fif == FIF_TIFF && (flags & TIFF_JPEG) == TIFF_JPEG && !(flags & TIFF_CMYK) && g_tiffjpegq > 0 &&
            FreeImage_GetImageType(dib) == FIT_BITMAP)
            r = save_tiff_jpeg(dib, s);
        else
            r = FreeImage_Save((FREE_IMAGE_FORMAT)fif, pbm ? pbm : dib, s, flags);
        if (r && fif == FIF_TIFF) tiff_text_tags(s, dib);
        if (td) FreeImage_FlipVertical(dib);
        if (pbm) FreeImage_Unload(pbm);
    }
    free(s);
    return r ? 1 : 0;
}

API void _GDIMGPLUG_Unload$4(FIBITMAP *dib)
{
    if (!dib) return;
    for (int i = 0; i < g_ntags; i++)
        if (g_tags[i].tag && g_tags[i].dib == dib && !g_tags[i].owned) tag_release(i + 1);
    lowfree_owner(dib);
    is_topdown_tiff(dib, 1);
    FreeImage_Unload(dib);
}

/* ---------------------------------------------------------------- stream I/O through callbacks
 * The VB side hands over a block of four callbacks {read, write, seek, tell} with 32-bit offsets
 * and a handle of its own; these trampolines adapt them to FreeImage's FreeImageIO. */
typedef struct {
    unsigned (*read)(void *, unsigned, unsigned, void *);
    unsigned (*write)(void *, unsigned, unsigned, void *);
    int (*seek)(void *, int, int);
    int (*tell)(void *);
} vbio;
typedef struct { vbio io; void *handle; } ioctx;

static unsigned tr_read(void *b, unsigned s, unsigned c, fi_handle h) { ioctx *x = h; return x->io.read ? x->io.read(b, s, c, x->handle) : 0; }
static unsigned tr_write(void *b, unsigned s, unsigned c, fi_handle h) { ioctx *x = h; return x->io.write ? x->io.write(b, s, c, x->handle) : 0; }
static int tr_seek(fi_handle h, long o, int org) { ioctx *x = h; return x->io.seek ? x->io.seek(x->handle, (int)o, org) : -1; }
static long tr_tell(fi_handle h) { ioctx *x = h; return x->io.tell ? (long)x->io.tell(x->handle) : -1; }
static FreeImageIO g_trio = {tr_read, tr_write, tr_seek, tr_tell};

API int _GDIMGPLUG_GetFileTypeFromHandle$12(vbio *io, void *handle, int size)
{
    ioctx x = {*io, handle};
    return FreeImage_GetFileTypeFromHandle(&g_trio, &x, size);
}
API FIBITMAP *_GDIMGPLUG_LoadFromHandle$16(int fif, vbio *io, void *handle, int flags)
{
    ioctx x = {*io, handle};
    return note_topdown_tiff(topdown(FreeImage_LoadFromHandle((FREE_IMAGE_FORMAT)fif, &g_trio, &x, flags & ~LOAD_TOPDOWN), flags), fif, flags);
}
API int _GDIMGPLUG_SaveToHandle$20(int fif, FIBITMAP *dib, vbio *io, void *handle, int flags)
{
    ioctx x = {*io, handle};
    FIBITMAP *pbm = pbm_copy(fif, dib);
    int td = fif == FIF_TIFF && is_topdown_tiff(dib, 0);
    if (td) FreeImage_FlipVertical(dib);
    if (dib) save_meta(fif, dib);
    int r = FreeImage_SaveToHandle((FREE_IMAGE_FORMAT)fif, pbm ? pbm : dib, &g_trio, &x, flags);
    if (td) FreeImage_FlipVertical(dib);
    if (pbm) FreeImage_Unload(pbm);
    return r ? 1 : 0;
}

/* ---------------------------------------------------------------- multi-page */

/* Multi-page bitmaps opened from a handle keep their I/O block until they are closed. */
typedef struct mpent { FIMULTIBITMAP *mb; void *ctx; int flags; char *tiffpath; struct mpent *next; } mpent;
static mpent *g_mp;
static mpent *mp_add(FIMULTIBITMAP *mb, void *ctx, int flags)
{
    mpent *e = calloc(1, sizeof *e);
    e->mb = mb; e->ctx = ctx; e->flags = flags; e->next = g_mp; g_mp = e;
    return e;
}
static mpent *mp_get(FIMULTIBITMAP *mb)
{
    for (mpent *e = g_mp; e; e = e->next) if (e->mb == mb) return e;
    return NULL;
}
static int mp_flags(FIMULTIBITMAP *mb) { mpent *e = mp_get(mb); return e ? e->flags : 0; }

API FIMULTIBITMAP *_GDIMGPLUG_OpenMultiBitmap$24(int fif, const char *name, int create_new, int read_only, int keep_cache, int flags)
{
    if (create_new) {
        /* FreeImage writes a new file only at the close, and then closes a file it could not create: refuse here */
        int existed = access(name, F_OK) == 0;
        FILE *t = fopen(name, "ab");
        if (!t) return NULL;
        fclose(t);
        if (!existed) remove(name);
    }
    FIMULTIBITMAP *mb = FreeImage_OpenMultiBitmap((FREE_IMAGE_FORMAT)fif, name, create_new, read_only, keep_cache, flags & ~LOAD_TOPDOWN);
    if (mb) { mpent *e = mp_add(mb, NULL, flags); if (fif == FIF_TIFF && !create_new) e->tiffpath = strdup(name); }
    return mb;
}
static unsigned f_read(void *b, unsigned s, unsigned c, fi_handle h) { return fread(b, s, c, (FILE *)h); }
static unsigned f_write(void *b, unsigned s, unsigned c, fi_handle h) { return fwrite(b, s, c, (FILE *)h); }
static int f_seek(fi_handle h, long o, int org) { return fseek((FILE *)h, o, org); }
static long f_tell(fi_handle h) { return ftell((FILE *)h); }
static FreeImageIO g_fio = {f_read, f_write, f_seek, f_tell};

API FILE *_GDIMGPLUG_OpenFileU$4(const char16_t *name)
{
    char *s = u8(name);
    FILE *f = s ? fopen(s, "rb") : NULL;
    free(s);
    return f;
}
API void _GDIMGPLUG_CloseFileHandle$4(FILE *f) { if (f) fclose(f); }
API FIMULTIBITMAP *_GDIMGPLUG_OpenMultiBitmapU$12(int fif, int flags, FILE *f)
{
    FIMULTIBITMAP *mb = f ? FreeImage_OpenMultiBitmapFromHandle((FREE_IMAGE_FORMAT)fif, &g_fio, f, flags & ~LOAD_TOPDOWN) : NULL;
    if (mb) {
        mpent *e = mp_add(mb, NULL, flags);
        if (fif == FIF_TIFF) {
            /* the same file through its own descriptor, so FreeImage's position is not disturbed */
            char p[64];
            snprintf(p, sizeof p, "/proc/self/fd/%d", fileno(f));
            char real[4096];
            ssize_t n = readlink(p, real, sizeof real - 1);
            if (n > 0) { real[n] = 0; e->tiffpath = strdup(real); }
        }
    }
    return mb;
}
API FIMULTIBITMAP *_GDIMGPLUG_OpenMultiBitmapFromHandle$16(int fif, vbio *io, void *handle, int flags)
{
    ioctx *x = malloc(sizeof *x);
    x->io = *io; x->handle = handle;
    FIMULTIBITMAP *mb = FreeImage_OpenMultiBitmapFromHandle((FREE_IMAGE_FORMAT)fif, &g_trio, x, flags & ~LOAD_TOPDOWN);
    if (!mb) { free(x); return NULL; }
    mp_add(mb, x, flags);
    return mb;
}
API int _GDIMGPLUG_CloseMultiBitmap$8(FIMULTIBITMAP *mb, int flags)
{
    if (!mb) return 0;
    int r = FreeImage_CloseMultiBitmap(mb, flags);
    for (mpent **pp = &g_mp; *pp; pp = &(*pp)->next)
        if ((*pp)->mb == mb) { mpent *e = *pp; *pp = e->next; free(e->ctx); free(e->tiffpath); free(e); break; }
    return r ? 1 : 0;
}
API int _GDIMGPLUG_GetPageCount$4(FIMULTIBITMAP *mb) { return mb ? FreeImage_GetPageCount(mb) : 0; }
API void _GDIMGPLUG_AppendPage$8(FIMULTIBITMAP *mb, FIBITMAP *dib) { if (mb && dib) FreeImage_AppendPage(mb, dib); }
API FIBITMAP *_GDIMGPLUG_LockPage$8(FIMULTIBITMAP *mb, int page)
{
    if (!mb) return NULL;
    FIBITMAP *d = FreeImage_LockPage(mb, page);
    mpent *e = mp_get(mb);
    if (d && e && e->tiffpath) note_tiff_file(d, e->tiffpath, page);
    return topdown(d, mp_flags(mb));
}
API void _GDIMGPLUG_UnlockPage$12(FIMULTIBITMAP *mb, FIBITMAP *dib, int changed)
{
    if (!mb || !dib) return;
    if (changed && (mp_flags(mb) & LOAD_TOPDOWN)) FreeImage_FlipVertical(dib);
    lowfree_owner(dib);
    FreeImage_UnlockPage(mb, dib, changed);
}

/* ---------------------------------------------------------------- plain bitmap information */

API int _GDIMGPLUG_FlipVertical$4(FIBITMAP *d) { return FreeImage_FlipVertical(d) ? 1 : 0; }
API int _GDIMGPLUG_FlipHorizontal$4(FIBITMAP *d) { return FreeImage_FlipHorizontal(d) ? 1 : 0; }
API int _GDIMGPLUG_GetColorType$4(FIBITMAP *d) { return FreeImage_GetColorType(d); }
API int _GDIMGPLUG_GetPitch$4(FIBITMAP *d) { return FreeImage_GetPitch(d); }
API int _GDIMGPLUG_GetWidth$4(FIBITMAP *d) { return FreeImage_GetWidth(d); }
API int _GDIMGPLUG_GetHeight$4(FIBITMAP *d) { return FreeImage_GetHeight(d); }
API BYTE *_GDIMGPLUG_GetBits$4(FIBITMAP *d) { return FreeImage_GetBits(d); }
API int _GDIMGPLUG_GetDotsPerMeterX$4(FIBITMAP *d) { return FreeImage_GetDotsPerMeterX(d); }
API int _GDIMGPLUG_GetDotsPerMeterY$4(FIBITMAP *d) { return FreeImage_GetDotsPerMeterY(d); }
API void _GDIMGPLUG_SetDotsPerMeterX$8(FIBITMAP *d, int r) { FreeImage_SetDotsPerMeterX(d, r); }
API void _GDIMGPLUG_SetDotsPerMeterY$8(FIBITMAP *d, int r) { FreeImage_SetDotsPerMeterY(d, r); }
API int _GDIMGPLUG_GetColorsUsed$4(FIBITMAP *d) { return FreeImage_GetColorsUsed(d); }
API int _GDIMGPLUG_GetBPP$4(FIBITMAP *d) { return FreeImage_GetBPP(d); }
API int _GDIMGPLUG_GetImageType$4(FIBITMAP *d) { return FreeImage_GetImageType(d); }
API RGBQUAD *_GDIMGPLUG_GetPalette$4(FIBITMAP *d) { return FreeImage_GetPalette(d); }
API int _GDIMGPLUG_GetTransparencyCount$4(FIBITMAP *d) { return FreeImage_GetTransparencyCount(d); }
API int _GDIMGPLUG_IsTransparent$4(FIBITMAP *d) { return FreeImage_IsTransparent(d) ? 1 : 0; }
API int _GDIMGPLUG_Invert$4(FIBITMAP *d) { return FreeImage_Invert(d) ? 1 : 0; }

/* BITMAPINFO (header and palette) as a low-memory copy owned by the bitmap. */
API int _GDIMGPLUG_GetInfo$4(FIBITMAP *d)
{
    if (!d) return 0;
    size_t n = sizeof(BITMAPINFOHEADER) + FreeImage_GetColorsUsed(d) * sizeof(RGBQUAD);
    return lowint(lowdup(d, FreeImage_GetInfo(d), n));
}

/* The TIFF photometric interpretation that matches the colour type (0 min-is-white,
 * 1 min-is-black, 2 RGB, 3 palette, 5 separated/CMYK). */
API int _GDIMGPLUG_GetPhotoMetric$4(FIBITMAP *d)
{
    switch (FreeImage_GetColorType(d)) {
    case FIC_MINISWHITE: return 0;
    case FIC_MINISBLACK: return 1;
    case FIC_PALETTE: return 3;
    case FIC_CMYK: return 5;
    default: return 2;
    }
}

API int _GDIMGPLUG_SetTransparentIndex$8(FIBITMAP *d, int index)
{
    if (!d) return 0;
    FreeImage_SetTransparentIndex(d, index);
    return 1;
}

/* ---------------------------------------------------------------- conversions */

API FIBITMAP *_GDIMGPLUG_ConvertTo24Bits$4(FIBITMAP *d) { return FreeImage_ConvertTo24Bits(d); }
API FIBITMAP *_GDIMGPLUG_ConvertTo32Bits$4(FIBITMAP *d) { return FreeImage_ConvertTo32Bits(d); }
API FIBITMAP *_GDIMGPLUG_ConvertToGreyscale$4(FIBITMAP *d) { return FreeImage_ConvertToGreyscale(d); }
API FIBITMAP *_GDIMGPLUG_ConvertToRGBF$4(FIBITMAP *d) { return FreeImage_ConvertToRGBF(d); }
API FIBITMAP *_GDIMGPLUG_ConvertToType$12(FIBITMAP *d, int type, int scale) { return FreeImage_ConvertToType(d, (FREE_IMAGE_TYPE)type, scale); }
API FIBITMAP *_GDIMGPLUG_ConvertFromRawBits$36(BYTE *bits, int w, int h, int pitch, int bpp, int rm, int gm, int bm, int topdown)
{
    return FreeImage_ConvertFromRawBits(bits, w, h, pitch, bpp, rm, gm, bm, topdown);
}
API FIBITMAP *_GDIMGPLUG_TmoDrago03$20(FIBITMAP *d, double gamma, double exposure) { return FreeImage_TmoDrago03(d, gamma, exposure); }
API FIBITMAP *_GDIMGPLUG_TmoReinhard05$20(FIBITMAP *d, double intensity, double contrast) { return FreeImage_TmoReinhard05(d, intensity, contrast); }
API FIBITMAP *_GDIMGPLUG_TmoReinhard05Ex$36(FIBITMAP *d, double intensity, double contrast, double adaptation, double color_correction)
{
    return FreeImage_TmoReinhard05Ex(d, intensity, contrast, adaptation, color_correction);
}

/* A 32-bit bitmap whose four bytes per pixel hold C, M, Y, K (in the R, G, B, A byte places that
 * FreeImage writes out for a TIFF saved with TIFF_CMYK). */
API FIBITMAP *_GDIMGPLUG_ConvertToCMYK$4(FIBITMAP *d)
{
    FIBITMAP *rgb = FreeImage_ConvertTo24Bits(d);
    if (!rgb) return NULL;
    unsigned w = FreeImage_GetWidth(rgb), h = FreeImage_GetHeight(rgb);
    FIBITMAP *c = FreeImage_Allocate(w, h, 32, 0, 0, 0);
    if (c) {
        for (unsigned y = 0; y < h; y++) {
            BYTE *s = FreeImage_GetScanLine(rgb, y), *o = FreeImage_GetScanLine(c, y);
            for (unsigned x = 0; x < w; x++, s += 3, o += 4) {
                int cc = 255 - s[FI_RGBA_RED], mm = 255 - s[FI_RGBA_GREEN], yy = 255 - s[FI_RGBA_BLUE];
                int k = cc < mm ? (cc < yy ? cc : yy) : (mm < yy ? mm : yy);
                int div = 255 - k;
                o[FI_RGBA_RED] = div ? (cc - k) * 255 / div : 0;
                o[FI_RGBA_GREEN] = div ? (mm - k) * 255 / div : 0;
                o[FI_RGBA_BLUE] = div ? (yy - k) * 255 / div : 0;
                o[FI_RGBA_ALPHA] = k;
            }
        }
        FreeImage_SetDotsPerMeterX(c, FreeImage_GetDotsPerMeterX(d));
        FreeImage_SetDotsPerMeterY(c, FreeImage_GetDotsPerMeterY(d));
    }
    FreeImage_Unload(rgb);
    return c;
}

/* ---------------------------------------------------------------- metadata */

API int _GDIMGPLUG_GetMetadataCount$8(int model, FIBITMAP *d) { return d ? FreeImage_GetMetadataCount((FREE_IMAGE_MDMODEL)model, d) : 0; }

API int _GDIMGPLUG_FindFirstMetadata$12(int model, FIBITMAP *d, intptr_t *tag)
{
    FITAG *t = NULL;
    FIMETADATA *md = d ? FreeImage_FindFirstMetadata((FREE_IMAGE_MDMODEL)model, d, &t) : NULL;
    if (!md) { *tag = 0; return 0; }
    int h = 0;
    for (int i = 0; i < g_nfinds; i++) if (!g_finds[i].used) { h = i + 1; break; }
    if (!h) { g_finds = realloc(g_finds, (g_nfinds + 1) * sizeof *g_finds); h = ++g_nfinds; }
    g_finds[h - 1] = (findent){md, d, 1};
    *tag = tag_new(t, 0, d, h);
    return h;
}
API int _GDIMGPLUG_FindNextMetadata$8(int h, intptr_t *tag)
{
    if (h <= 0 || h > g_nfinds || !g_finds[h - 1].used) return 0;
    FITAG *t = NULL;
    if (!FreeImage_FindNextMetadata(g_finds[h - 1].md, &t)) return 0;
    *tag = tag_new(t, 0, g_finds[h - 1].dib, h);
    return 1;
}
/* Ends the search. The tags it gave out stay readable until their bitmap is unloaded. */
API void _GDIMGPLUG_FindCloseMetadata$4(int h)
{
    if (h <= 0 || h > g_nfinds || !g_finds[h - 1].used) return;
    FreeImage_FindCloseMetadata(g_finds[h - 1].md);
    g_finds[h - 1].used = 0;
}

API int _GDIMGPLUG_GetTagID$4(intptr_t h) { tagent *e = tag_get(h); return e ? FreeImage_GetTagID(e->tag) : 0; }
API int _GDIMGPLUG_GetTagType$4(intptr_t h) { tagent *e = tag_get(h); return e ? FreeImage_GetTagType(e->tag) : 0; }
API int _GDIMGPLUG_GetTagCount$4(intptr_t h) { tagent *e = tag_get(h); return e ? (int)FreeImage_GetTagCount(e->tag) : 0; }
API int _GDIMGPLUG_GetTagLength$4(intptr_t h) { tagent *e = tag_get(h); return e ? (int)FreeImage_GetTagLength(e->tag) : 0; }
API void *_GDIMGPLUG_GetTagValue$4(intptr_t h)
{
    tagent *e = tag_get(h);
    if (!e || !FreeImage_GetTagValue(e->tag)) return NULL;
    /* owned by the bitmap for enumerated tags (they are read after the search ends) */
    return lowdup(e->owned ? (const void *)e : e->dib, FreeImage_GetTagValue(e->tag), FreeImage_GetTagLength(e->tag));
}
API int _GDIMGPLUG_GetTagKey$4(int h)
{
    tagent *e = tag_get(h);
    const char *k = e ? FreeImage_GetTagKey(e->tag) : NULL;
    if (!k) return 0;
    return lowint(lowdup(e->owned ? (const void *)e : e->dib, k, strlen(k) + 1));
}

API int _GDIMGPLUG_CreateTag$0(void)
{
    FITAG *t = FreeImage_CreateTag();
    return t ? tag_new(t, 1, NULL, 0) : 0;
}
API void _GDIMGPLUG_DeleteTag$4(int h) { tagent *e = tag_get(h); if (e && e->owned) tag_release(h); }
API int _GDIMGPLUG_SetTagID$8(int h, int id) { tagent *e = tag_get(h); return e && FreeImage_SetTagID(e->tag, (WORD)id) ? 1 : 0; }
API int _GDIMGPLUG_SetTagLength$8(int h, int n) { tagent *e = tag_get(h); return e && FreeImage_SetTagLength(e->tag, n) ? 1 : 0; }
API int _GDIMGPLUG_SetTagCount$8(int h, int n) { tagent *e = tag_get(h); return e && FreeImage_SetTagCount(e->tag, n) ? 1 : 0; }
API int _GDIMGPLUG_SetTagType$8(int h, int t) { tagent *e = tag_get(h); return e && FreeImage_SetTagType(e->tag, (FREE_IMAGE_MDTYPE)t) ? 1 : 0; }
API int _GDIMGPLUG_SetTagKey$8(int h, const char *key) { tagent *e = tag_get(h); return e && key && FreeImage_SetTagKey(e->tag, key) ? 1 : 0; }
API int _GDIMGPLUG_SetTagValue$8(int h, const void *value)
{
    tagent *e = tag_get(h);
    if (!e || !value) return 0;
    return FreeImage_SetTagValue(e->tag, value) ? 1 : 0;
}
/* The callers put every GDI+ property item under the EXIF model: the ICC profile (0x8773) becomes
 * the bitmap's profile, IFD0 items (below 0x8000, and Copyright) go to the main EXIF model, which
 * FreeImage writes into a TIFF; the others stay in the EXIF (sub-IFD) model. */
API int _GDIMGPLUG_SetMetadata$16(int model, FIBITMAP *d, const char *key, int h)
{
    tagent *e = tag_get(h);
    if (!d || !key) return 0;
    if (model == FIMD_EXIF_EXIF && e && FreeImage_GetTagValue(e->tag)) {
        WORD id = FreeImage_GetTagID(e->tag);
        if (id == 0x8773) return FreeImage_CreateICCProfile(d, (void *)FreeImage_GetTagValue(e->tag), FreeImage_GetTagLength(e->tag)) ? 1 : 0;
        if (id < 0x8000 || id == 0x8298) model = FIMD_EXIF_MAIN;
    }
    return FreeImage_SetMetadata((FREE_IMAGE_MDMODEL)model, d, key, e ? e->tag : NULL) ? 1 : 0;
}

/* The TIFF compression (tag 259) the bitmap was read with, or 1 (none) when it is not known. */
/* The TIFF compression the bitmap was read with, as the save flag that writes it again
 * (TIFF_NONE, TIFF_LZW, TIFF_JPEG, ...), or 0 (the default flags) when it is not known. */
API int _GDIMGPLUG_GetTiffCompression$4(FIBITMAP *d)
{
    FITAG *t = NULL;
    if (!d || !FreeImage_GetMetadata(FIMD_CUSTOM, d, "TiffCompression", &t) || !t || !FreeImage_GetTagValue(t)) return 0;
    switch (*(const DWORD *)FreeImage_GetTagValue(t)) {
    case COMPRESSION_NONE: return TIFF_NONE;
    case COMPRESSION_CCITTFAX3: return TIFF_CCITTFAX3;
    case COMPRESSION_CCITTFAX4: return TIFF_CCITTFAX4;
    case COMPRESSION_LZW: return TIFF_LZW;
    case COMPRESSION_OJPEG: case COMPRESSION_JPEG: return TIFF_JPEG;
    case COMPRESSION_ADOBE_DEFLATE: return TIFF_ADOBE_DEFLATE;
    case COMPRESSION_DEFLATE: return TIFF_DEFLATE;
    case COMPRESSION_PACKBITS: return TIFF_PACKBITS;
    default: return 0;
    }
}

/* Animation frames (GIF): delay in milliseconds, disposal method, loop count. */
static void set_anim(FIBITMAP *d, const char *key, FREE_IMAGE_MDTYPE type, const void *v, int len)
{
    FITAG *t = FreeImage_CreateTag();
    if (!t) return;
    FreeImage_SetTagKey(t, key);
    FreeImage_SetTagType(t, type);
    FreeImage_SetTagCount(t, 1);
    FreeImage_SetTagLength(t, len);
    FreeImage_SetTagValue(t, v);
    FreeImage_SetMetadata(FIMD_ANIMATION, d, key, t);
    FreeImage_DeleteTag(t);
}
API void _GDIMGPLUG_WriteFrameDelay$8(FIBITMAP *d, int ms) { if (d) { DWORD v = ms; set_anim(d, "FrameTime", FIDT_LONG, &v, 4); } }
API void _GDIMGPLUG_WriteFrameDisposal$8(FIBITMAP *d, int disp) { if (d) { BYTE v = (BYTE)disp; set_anim(d, "DisposalMethod", FIDT_BYTE, &v, 1); } }
API void _GDIMGPLUG_WriteLoopCount$8(FIBITMAP *d, int loops) { if (d) { DWORD v = loops; set_anim(d, "Loop", FIDT_LONG, &v, 4); } }

/* ---------------------------------------------------------------- ICC profiles */

API int _GDIMGPLUG_GetICCProfile$4(FIBITMAP *d)
{
    FIICCPROFILE *p = d ? FreeImage_GetICCProfile(d) : NULL;
    if (!p || !p->data || !p->size) return 0;
    return lowint(lowdup(d, p, sizeof *p));
}
API void _GDIMGPLUG_DestroyICCProfile$4(FIBITMAP *d) { if (d) FreeImage_DestroyICCProfile(d); }
API int _GDIMGPLUG_HasICCProfile$4(FIBITMAP *d)
{
    FIICCPROFILE *p = d ? FreeImage_GetICCProfile(d) : NULL;
    return p && p->data && p->size ? 1 : 0;
}
API int _GDIMGPLUG_GetICCProfileLength$4(FIBITMAP *d)
{
    FIICCPROFILE *p = d ? FreeImage_GetICCProfile(d) : NULL;
    return p && p->data ? (int)p->size : 0;
}
API void *_GDIMGPLUG_GetICCProfileData$4(FIBITMAP *d)
{
    FIICCPROFILE *p = d ? FreeImage_GetICCProfile(d) : NULL;
    return p ? p->data : NULL;
}
API int _GDIMGPLUG_GetICCProfileFlags$4(FIBITMAP *d)
{
    FIICCPROFILE *p = d ? FreeImage_GetICCProfile(d) : NULL;
    return p ? p->flags : 0;
}
/* Attaches the profile read from an ICC file; 1 on success. */
API int _GDIMGPLUG_CreateICCProfileFromFile$8(FIBITMAP *d, const char *path)
{
    if (!d || !path) return 0;
    FILE *f = fopen(path, "rb");
    if (!f) return 0;
    fseek(f, 0, SEEK_END);
    long n = ftell(f);
    fseek(f, 0, SEEK_SET);
    void *buf = n > 0 ? malloc(n) : NULL;
    int ok = buf && fread(buf, 1, n, f) == (size_t)n;
    fclose(f);
    ok = ok && FreeImage_CreateICCProfile(d, buf, n) != NULL;
    free(buf);
    return ok ? 1 : 0;
}

/* ---------------------------------------------------------------- compression helpers */

API int _GDIMGPLUG_ZLibCompress2$16(BYTE *target, int target_size, BYTE *source, int source_size)
{
    return FreeImage_ZLibCompress(target, target_size, source, source_size);
}

/* CCITT group 4 coding of a 1-bit image (rows of imstride bytes, top row first, 0 bits coded
 * as white runs, as in a PDF CCITTFaxDecode stream with K -1). Returns the number of bytes
 * written to target (which must be large enough), 0 on failure. libtiff does the coding into a
 * scratch TIFF whose single strip is then read back raw. */
API int _GDIMGPLUG_CompressCCITT4$20(BYTE *source, BYTE *target, int w, int h, int stride)
{
    if (!source || !target || w <= 0 || h <= 0) return 0;
    char path[] = "/tmp/gdimgplug-g4-XXXXXX";
    int fd = mkstemp(path);
    if (fd < 0) return 0;
    close(fd);
    int n = 0;
    TIFF *t = TIFFOpen(path, "w");
    if (t) {
        TIFFSetField(t, TIFFTAG_IMAGEWIDTH, w);
        TIFFSetField(t, TIFFTAG_IMAGELENGTH, h);
        TIFFSetField(t, TIFFTAG_BITSPERSAMPLE, 1);
        TIFFSetField(t, TIFFTAG_SAMPLESPERPIXEL, 1);
        TIFFSetField(t, TIFFTAG_COMPRESSION, COMPRESSION_CCITTFAX4);
        TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_MINISWHITE);
        TIFFSetField(t, TIFFTAG_FILLORDER, FILLORDER_MSB2LSB);
        TIFFSetField(t, TIFFTAG_ROWSPERSTRIP, h);
        int ok = 1;
        for (int y = 0; y < h && ok; y++) ok = TIFFWriteScanline(t, source + (size_t)y * stride, y, 0) >= 0;
        TIFFClose(t);
        t = ok ? TIFFOpen(path, "r") : NULL;
        if (t) {
            tmsize_t sz = TIFFRawStripSize(t, 0);
            if (sz > 0) n = (int)TIFFReadRawStrip(t, 0, target, sz);
            TIFFClose(t);
        }
    }
    unlink(path);
    return n < 0 ? 0 : n;
}

/* ---------------------------------------------------------------- lossless JPEG transforms */

static unsigned char *read_all(const char *p, unsigned long *n)
{
    FILE *f = fopen(p, "rb");
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    long sz = ftell(f);
    fseek(f, 0, SEEK_SET);
    unsigned char *b = sz > 0 ? malloc(sz) : NULL;
    if (b && fread(b, 1, sz, f) != (size_t)sz) { free(b); b = NULL; }
    fclose(f);
    *n = sz;
    return b;
}
static int write_all(const char *p, const unsigned char *b, unsigned long n)
{
    FILE *f = fopen(p, "wb");
    if (!f) return 0;
    int ok = fwrite(b, 1, n, f) == n;
    return fclose(f) == 0 && ok;
}
static int jpeg_xform(const char16_t *src, const char16_t *dst, int op, int perfect, int crop, int l, int t, int r, int b)
{
    char *s = u8(src), *d = u8(dst);
    unsigned long n = 0, outn = 0;
    unsigned char *in = s ? read_all(s, &n) : NULL, *out = NULL;
    int ok = 0;
    tjhandle h = in ? tjInitTransform() : NULL;
    if (h && op >= 0 && op <= 7) {
        tjtransform x;
        memset(&x, 0, sizeof x);
        x.op = op;
        x.options = perfect ? TJXOPT_PERFECT : TJXOPT_TRIM;
        if (crop) {
            int w, hh, ss, cs;
            if (tjDecompressHeader3(h, in, n, &w, &hh, &ss, &cs) == 0) {
                /* the left/top edge moves down to an iMCU boundary, as libjpeg's lossless crop does */
                int mw = tjMCUWidth[ss], mh = tjMCUHeight[ss];
                if (r > w) r = w;
                if (b > hh) b = hh;
                int x0 = l / mw * mw, y0 = t / mh * mh;
                x.options = TJXOPT_CROP;
                x.r.x = x0; x.r.y = y0; x.r.w = r - x0; x.r.h = b - y0;
            } else x.r.w = -1;
        }
        if (!crop || (x.r.w > 0 && x.r.h > 0))
            ok = tjTransform(h, in, n, 1, &out, &outn, &x, 0) == 0 && d && write_all(d, out, outn);
    }
    if (out) tjFree(out);
    if (h) tjDestroy(h);
    free(in); free(s); free(d);
    return ok ? 1 : 0;
}
/* operation: 0 none, 1 flip horizontally, 2 flip vertically, 3 transpose, 4 transverse,
 * 5 rotate 90, 6 rotate 180, 7 rotate 270 (clockwise). */
API int _GDIMGPLUG_JPEGTransformU$16(const char16_t *src, const char16_t *dst, int op, int perfect)
{
    return jpeg_xform(src, dst, op, perfect, 0, 0, 0, 0, 0);
}
API int _GDIMGPLUG_JPEGCropU$24(const char16_t *src, const char16_t *dst, int left, int top, int right, int bottom)
{
    if (left < 0 || top < 0 || right <= left || bottom <= top) return 0;
    return jpeg_xform(src, dst, 0, 0, 1, left, top, right, bottom);
}

/* ---------------------------------------------------------------- JBIG2 decoding (jbig2dec) */

typedef struct {
    Jbig2Image **pages; int npages, cur;
    double resx, resy;
} jb2doc;

static void jb2_err(void *data, const char *msg, Jbig2Severity sev, uint32_t seg) { (void)data; (void)msg; (void)sev; (void)seg; }

static jb2doc *jb2_decode(const unsigned char *data, size_t n, const unsigned char *glob, size_t gn, int embedded)
{
    Jbig2Allocator *a = NULL;
    Jbig2GlobalCtx *gctx = NULL;
    if (glob && gn) {
        Jbig2Ctx *g = jbig2_ctx_new(a, JBIG2_OPTIONS_EMBEDDED, NULL, jb2_err, NULL);
        if (!g) return NULL;
        jbig2_data_in(g, glob, gn);
        gctx = jbig2_make_global_ctx(g);
    }
    Jbig2Ctx *ctx = jbig2_ctx_new(a, embedded ? JBIG2_OPTIONS_EMBEDDED : 0, gctx, jb2_err, NULL);
    if (!ctx) return NULL;
    jb2doc *doc = calloc(1, sizeof *doc);
    doc->resx = doc->resy = 72;
    if (jbig2_data_in(ctx, data, n) >= 0) {
        jbig2_complete_page(ctx);
        Jbig2Image *img;
        while ((img = jbig2_page_out(ctx)) != NULL) {
            /* copied out, so the page outlives the decoder context */
            Jbig2Image *c = malloc(sizeof *c);
            *c = *img;
            c->data = malloc((size_t)img->stride * img->height);
            memcpy(c->data, img->data, (size_t)img->stride * img->height);
            doc->pages = realloc(doc->pages, (doc->npages + 1) * sizeof *doc->pages);
            doc->pages[doc->npages++] = c;
            jbig2_release_page(ctx, img);
        }
    }
    jbig2_ctx_free(ctx);
    if (gctx) jbig2_global_ctx_free(gctx);
    if (!doc->npages) { free(doc->pages); free(doc); return NULL; }
    return doc;
}

/* Files: the 8-byte JBIG2 file header. Resolution is read from the first page information
 * segment (pixels per metre there, given out in dots per inch). */
static const unsigned char jb2_magic[8] = {0x97, 0x4A, 0x42, 0x32, 0x0D, 0x0A, 0x1A, 0x0A};

API int _GDIMGPLUG_JB2_IsJB2File$4(const char16_t *path)
{
    char *s = u8(path);
    FILE *f = s ? fopen(s, "rb") : NULL;
    unsigned char h[8];
    int r = f && fread(h, 1, 8, f) == 8 && !memcmp(h, jb2_magic, 8);
    if (f) fclose(f);
    free(s);
    return r ? 1 : 0;
}

static void jb2_res_from_file(jb2doc *doc, const unsigned char *b, unsigned long n)
{
    /* search the first page information segment (type 48): its data starts with
     * width(4) height(4) xres(4) yres(4), big-endian, pixels per metre */
    for (unsigned long i = 9; i + 30 < n; i++) {
        if (b[i + 4] == 48 && b[i + 5] == 0) {
            unsigned long p = i + 11 + 4; /* number(4) flags(1) refs(1) page(1) length(4) */
            if (p + 16 > n) break;
            uint32_t xr = (uint32_t)b[p + 8] << 24 | b[p + 9] << 16 | b[p + 10] << 8 | b[p + 11];
            uint32_t yr = (uint32_t)b[p + 12] << 24 | b[p + 13] << 16 | b[p + 14] << 8 | b[p + 15];
            if (xr && xr != 0xFFFFFFFF) doc->resx = xr * 0.0254;
            if (yr && yr != 0xFFFFFFFF) doc->resy = yr * 0.0254;
            break;
        }
    }
}

API jb2doc *_GDIMGPLUG_JB2_LoadFromFile$4(const char16_t *path)
{
    char *s = u8(path);
    unsigned long n = 0;
    unsigned char *b = s ? read_all(s, &n) : NULL;
    free(s);
    if (!b) return NULL;
    jb2doc *d = jb2_decode(b, n, NULL, 0, 0);
    if (d) jb2_res_from_file(d, b, n);
    free(b);
    return d;
}
/* A JBIG2 stream embedded in a PDF (JBIG2Decode filter), with its optional globals stream. */
API jb2doc *_GDIMGPLUG_JB2PDF_LoadFromData$16(const unsigned char *data, int n, const unsigned char *globals, int gn)
{
    return data && n > 0 ? jb2_decode(data, n, globals, gn > 0 ? gn : 0, 1) : NULL;
}
API int _GDIMGPLUG_JB2_GetPageCount$4(jb2doc *d) { return d ? d->npages : 0; }
/* 0 on success. */
API int _GDIMGPLUG_JB2_SelectPage$8(jb2doc *d, int page)
{
    if (!d || page < 0 || page >= d->npages) return 1;
    d->cur = page;
    return 0;
}
#define CURPAGE(d) ((d)->pages[(d)->cur])
API int _GDIMGPLUG_JB2PDF_GetImageWidth$4(jb2doc *d) { return d ? (int)CURPAGE(d)->width : 0; }
API int _GDIMGPLUG_JB2PDF_GetImageHeight$4(jb2doc *d) { return d ? (int)CURPAGE(d)->height : 0; }
API int _GDIMGPLUG_JB2PDF_GetImageStride$4(jb2doc *d) { return d ? (int)CURPAGE(d)->stride : 0; }
/* Rows top first, 1 bit per pixel, 1 = black. */
API void *_GDIMGPLUG_JB2PDF_GetImageData$4(jb2doc *d) { return d ? CURPAGE(d)->data : NULL; }
API float _GDIMGPLUG_JB2PDF_GetImageHorizontalResolution$4(jb2doc *d) { return d ? (float)d->resx : 0; }
API float _GDIMGPLUG_JB2PDF_GetImageVerticalResolution$4(jb2doc *d) { return d ? (float)d->resy : 0; }
API void _GDIMGPLUG_JB2PDF_ReleaseImage$4(jb2doc *d)
{
    if (!d) return;
    for (int i = 0; i < d->npages; i++) { free(d->pages[i]->data); free(d->pages[i]); }
    free(d->pages);
    free(d);
}
