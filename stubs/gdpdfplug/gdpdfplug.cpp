/*
 * Stand-in for the maker's PDF plug-in DLL that 003's modgdpdfplug declares (GDPDFPLUG_*: open a
 * PDF from a file or a COM IStream, password, page count/selection/size/rotation, rasterize a page
 * to a GDI+ bitmap or onto a device context, page text (whole page or area) and text search,
 * document information and XMP metadata, encryption state and scheme, embedded images).
 * The work is handed to Poppler (Debian libpoppler-cpp; libpoppler-glib for the embedded images)
 * and the bitmaps are made with libgdiplus, the same GDI+ library Mono's System.Drawing uses, so
 * the returned handles are ordinary GDI+ images for the caller. Mono maps the DLL name onto
 * libgdpdfplug.so through TorreZo.dll.config.
 *
 * Contract worked out from the callers:
 * - Document handles are small positive integers (the caller keeps them in an Integer); 0 = failure.
 * - Pages are 1-based; PageWidth/PageHeight are the unrotated crop box in points, PageRotation the
 *   page's own /Rotate; Rasterize(dpi, width, height, extra rotation) renders the selected page
 *   (plus the offsets set with SetOffsetX/Y) and returns 1 on success.
 * - Strings coming back are UTF-16 (the callers read them with PtrToStringUni); the buffers belong
 *   to the document and stay valid until the next call of the same kind or Close.
 * - HasEncryption is 1 while the document is locked (a password is still needed), else 0.
 * - Description keys: 0 version, 1 Author, 2 Title, 3 Subject, 4 Keywords, 5 Creator, 6 Producer,
 *   7 CreationDate, 8 ModDate (as written in the file).
 * - The licence key handed to SetLicenseNumberW is not checked here (the managed checks stay).
 */
#include <poppler/cpp/poppler-document.h>
#include <poppler/cpp/poppler-page-renderer.h>
#include <poppler/cpp/poppler-page.h>
#include <poppler/glib/poppler.h>

#include <dlfcn.h>

#include <cmath>
#include <cstdint>
#include <cstdio>
#include <cstring>
#include <map>
#include <memory>
#include <string>
#include <vector>

namespace {

// ---- libgdiplus, loaded at run time (the instance Mono's System.Drawing already uses) ----
typedef int GpStatus;
struct GpRect { int X, Y, Width, Height; };
// libgdiplus keeps the state of a lock in further fields after Reserved (palette, properties,
// resolution, flags, lock origin...), which GdipBitmapLockBits writes and GdipBitmapUnlockBits
// reads back: the structure handed in must have room for them.
struct GpBitmapData { unsigned Width, Height; int Stride; int PixelFormat; void *Scan0; uintptr_t Reserved; unsigned char LibgdiplusState[128]; };
const int PixelFormat24bppRGB = 0x21808;
const int ImageLockModeWrite = 2;

struct Gdip {
    bool ok = false;
    GpStatus (*CreateBitmapFromScan0)(int, int, int, int, void *, void **);
    GpStatus (*BitmapLockBits)(void *, const GpRect *, unsigned, int, GpBitmapData *);
    GpStatus (*BitmapUnlockBits)(void *, GpBitmapData *);
    GpStatus (*BitmapSetResolution)(void *, float, float);
    GpStatus (*DisposeImage)(void *);
    GpStatus (*CreateFromHDC)(void *, void **);
    GpStatus (*DrawImageI)(void *, void *, int, int);
    GpStatus (*DeleteGraphics)(void *);
    GpStatus (*Startup)(uintptr_t *, const void *, void *);
};

struct GdipStartupInput { unsigned GdiplusVersion; void *DebugEventCallback; int SuppressBackgroundThread, SuppressExternalCodecs; };
const GpStatus GdiplusNotInitialized = 18;

Gdip &GdipApi()
{
    static Gdip g;
    static bool tried = false;
    if (!tried) {
        tried = true;
        void *h = dlopen("libgdiplus.so.0", RTLD_NOW | RTLD_GLOBAL);
        if (!h) h = dlopen("libgdiplus.so", RTLD_NOW | RTLD_GLOBAL);
        if (h) {
            *(void **)&g.CreateBitmapFromScan0 = dlsym(h, "GdipCreateBitmapFromScan0");
            *(void **)&g.BitmapLockBits = dlsym(h, "GdipBitmapLockBits");
            *(void **)&g.BitmapUnlockBits = dlsym(h, "GdipBitmapUnlockBits");
            *(void **)&g.BitmapSetResolution = dlsym(h, "GdipBitmapSetResolution");
            *(void **)&g.DisposeImage = dlsym(h, "GdipDisposeImage");
            *(void **)&g.CreateFromHDC = dlsym(h, "GdipCreateFromHDC");
            *(void **)&g.DrawImageI = dlsym(h, "GdipDrawImageI");
            *(void **)&g.DeleteGraphics = dlsym(h, "GdipDeleteGraphics");
            *(void **)&g.Startup = dlsym(h, "GdiplusStartup");
            g.ok = g.CreateBitmapFromScan0 && g.BitmapLockBits && g.BitmapUnlockBits && g.BitmapSetResolution &&
                   g.DisposeImage;
        }
    }
    return g;
}

// Makes a 24bpp GDI+ bitmap from BGRA rows (4 bytes a pixel, B,G,R,A in memory).
void *BitmapFromBGRA(const unsigned char *src, int w, int h, int stride, double dpi)
{
    Gdip &g = GdipApi();
    if (!g.ok || w <= 0 || h <= 0) return nullptr;
    void *bmp = nullptr;
    GpStatus st = g.CreateBitmapFromScan0(w, h, 0, PixelFormat24bppRGB, nullptr, &bmp);
    if (st == GdiplusNotInitialized && g.Startup) {
        // System.Drawing has not started GDI+ in this process yet: start it as it would.
        uintptr_t token = 0;
        GdipStartupInput in{1, nullptr, 0, 0};
        g.Startup(&token, &in, nullptr);
        st = g.CreateBitmapFromScan0(w, h, 0, PixelFormat24bppRGB, nullptr, &bmp);
    }
    if (st != 0 || !bmp) return nullptr;
    GpRect r{0, 0, w, h};
    GpBitmapData d{};
    if (g.BitmapLockBits(bmp, &r, ImageLockModeWrite, PixelFormat24bppRGB, &d) != 0) {
        g.DisposeImage(bmp);
        return nullptr;
    }
    for (int y = 0; y < h; y++) {
        const unsigned char *s = src + (size_t)stride * y;
        unsigned char *o = (unsigned char *)d.Scan0 + (ptrdiff_t)d.Stride * y;
        for (int x = 0; x < w; x++) {
            // premultiplied alpha over white paper
            unsigned a = s[4 * x + 3];
            o[3 * x] = (unsigned char)(s[4 * x] + (255 - a));
            o[3 * x + 1] = (unsigned char)(s[4 * x + 1] + (255 - a));
            o[3 * x + 2] = (unsigned char)(s[4 * x + 2] + (255 - a));
        }
    }
    g.BitmapUnlockBits(bmp, &d);
    if (dpi > 0) g.BitmapSetResolution(bmp, (float)dpi, (float)dpi);
    return bmp;
}

// ---- documents ----
struct ImageRef {
    int page;  // 0-based
    int id;
    double wPt, hPt;
};

struct Doc {
    std::vector<char> bytes;
    std::unique_ptr<poppler::document> doc;
    PopplerDocument *gdoc = nullptr;
    std::string password;
    int page = 1;
    int offX = 0, offY = 0;
    int renderMode = 0;
    bool imagesListed = false;
    std::vector<ImageRef> images;
    std::u16string strText, strDesc, strMeta;
    ~Doc()
    {
        if (gdoc) g_object_unref(gdoc);
    }
};

std::map<int, std::unique_ptr<Doc>> g_docs;
int g_next = 1;

Doc *Get(void *h)
{
    auto it = g_docs.find((int)(intptr_t)h);
    return it == g_docs.end() ? nullptr : it->second.get();
}

std::string Utf16To8(const char16_t *s)
{
    std::string o;
    while (s && *s) {
        uint32_t c = *s++;
        if (c >= 0xD800 && c < 0xDC00 && *s >= 0xDC00 && *s < 0xE000) c = 0x10000 + ((c - 0xD800) << 10) + (*s++ - 0xDC00);
        if (c < 0x80) o += (char)c;
        else if (c < 0x800) { o += (char)(0xC0 | (c >> 6)); o += (char)(0x80 | (c & 63)); }
        else if (c < 0x10000) { o += (char)(0xE0 | (c >> 12)); o += (char)(0x80 | ((c >> 6) & 63)); o += (char)(0x80 | (c & 63)); }
        else { o += (char)(0xF0 | (c >> 18)); o += (char)(0x80 | ((c >> 12) & 63)); o += (char)(0x80 | ((c >> 6) & 63)); o += (char)(0x80 | (c & 63)); }
    }
    return o;
}

std::u16string FromUString(const poppler::ustring &u) { return std::u16string(u.begin(), u.end()); }

std::u16string FromUtf8(const std::string &s)
{
    poppler::ustring u = poppler::ustring::from_utf8(s.c_str(), (int)s.size());
    return FromUString(u);
}

const char16_t *Keep(std::u16string &slot, std::u16string v)
{
    slot = std::move(v);
    return slot.c_str();
}

void *Open(std::vector<char> bytes)
{
    if (bytes.empty()) return nullptr;
    auto d = std::make_unique<Doc>();
    d->bytes = std::move(bytes);
    d->doc.reset(poppler::document::load_from_raw_data(d->bytes.data(), (int)d->bytes.size()));
    if (!d->doc) return nullptr;
    int h = g_next++;
    g_docs[h] = std::move(d);
    return (void *)(intptr_t)h;
}

std::unique_ptr<poppler::page> CurrentPage(Doc *d)
{
    if (!d || d->doc->is_locked() || d->page < 1 || d->page > d->doc->pages()) return nullptr;
    return std::unique_ptr<poppler::page>(d->doc->create_page(d->page - 1));
}

int Rotation(const poppler::page &p)
{
    switch (p.orientation()) {
    case poppler::page::landscape: return 90;
    case poppler::page::upside_down: return 180;
    case poppler::page::seascape: return 270;
    default: return 0;
    }
}

poppler::rotation_enum ToRot(int deg)
{
    deg = ((deg % 360) + 360) % 360;
    return deg == 90 ? poppler::rotate_90 : deg == 180 ? poppler::rotate_180 : deg == 270 ? poppler::rotate_270 : poppler::rotate_0;
}

bool Render(Doc *d, double dpi, int w, int h, int rotate, poppler::image &img)
{
    auto p = CurrentPage(d);
    if (!p || dpi <= 0) return false;
    poppler::page_renderer r;
    r.set_render_hint(poppler::page_renderer::antialiasing, true);
    r.set_render_hint(poppler::page_renderer::text_antialiasing, true);
    r.set_render_hint(poppler::page_renderer::text_hinting, d->renderMode == 2);
    r.set_image_format(poppler::image::format_argb32);
    img = r.render_page(p.get(), dpi, dpi, d->offX, d->offY, w > 0 ? w : -1, h > 0 ? h : -1, ToRot(rotate));
    return img.is_valid();
}

// Embedded images of the whole document, page by page, through poppler-glib.
void ListImages(Doc *d)
{
    if (d->imagesListed) return;
    d->imagesListed = true;
    if (!d->gdoc) {
        GBytes *b = g_bytes_new_static(d->bytes.data(), d->bytes.size());
        d->gdoc = poppler_document_new_from_bytes(b, d->password.empty() ? nullptr : d->password.c_str(), nullptr);
        g_bytes_unref(b);
        if (!d->gdoc) return;
    }
    int n = poppler_document_get_n_pages(d->gdoc);
    for (int i = 0; i < n; i++) {
        PopplerPage *pg = poppler_document_get_page(d->gdoc, i);
        if (!pg) continue;
        GList *maps = poppler_page_get_image_mapping(pg);
        for (GList *l = maps; l; l = l->next) {
            auto *m = (PopplerImageMapping *)l->data;
            d->images.push_back({i, m->image_id, std::fabs(m->area.x2 - m->area.x1), std::fabs(m->area.y2 - m->area.y1)});
        }
        poppler_page_free_image_mapping(maps);
        g_object_unref(pg);
    }
}

cairo_surface_t *ImageSurface(Doc *d, const ImageRef &r)
{
    PopplerPage *pg = poppler_document_get_page(d->gdoc, r.page);
    if (!pg) return nullptr;
    cairo_surface_t *s = poppler_page_get_image(pg, r.id);
    g_object_unref(pg);
    return s;
}

std::string EncryptionText(const Doc *d)
{
    // The encryption dictionary is never encrypted itself: its /V, /R, /Length and crypt
    // filter names (in the /CF sub-dictionary just after it) tell the scheme.
    std::string s(d->bytes.begin(), d->bytes.end());
    size_t p = s.find("/Standard");
    if (p == std::string::npos) return std::string();
    size_t open = s.rfind("<<", p);
    if (open == std::string::npos) open = p;
    size_t close = s.find(">>", p);
    size_t end = close == std::string::npos ? s.size() : std::min(s.size(), close + 400);
    return s.substr(open, end - open);
}

int Number(const std::string &dict, const char *key)
{
    size_t p = dict.find(key);
    while (p != std::string::npos) {
        size_t q = p + strlen(key);
        if (q < dict.size() && (dict[q] == ' ' || (dict[q] >= '0' && dict[q] <= '9'))) return atoi(dict.c_str() + q);
        p = dict.find(key, q);
    }
    return -1;
}

} // namespace

#define EXPORT extern "C" __attribute__((visibility("default")))

EXPORT double GDPDFPLUG_GetVersion() { return 1.160001; }

// ByRef String parameters of the Unicode Declares arrive as a pointer to the string pointer.
EXPORT int GDPDFPLUG_SetLicenseNumberW(const char16_t *const * /*key*/) { return 1; }

EXPORT void *GDPDFPLUG_LoadFromFileW(const char16_t *const *fileName)
{
    std::string path = Utf16To8(fileName ? *fileName : nullptr);
    FILE *f = fopen(path.c_str(), "rb");
    if (!f && path.find('\\') != std::string::npos) {
        for (auto &c : path)
            if (c == '\\') c = '/';
        f = fopen(path.c_str(), "rb");
    }
    if (!f) return nullptr;
    std::vector<char> bytes;
    char buf[65536];
    size_t n;
    while ((n = fread(buf, 1, sizeof buf, f)) > 0) bytes.insert(bytes.end(), buf, buf + n);
    fclose(f);
    return Open(std::move(bytes));
}

// COM IStream, as the runtime hands over a managed stream adapter.
struct IStreamVtbl {
    long (*QueryInterface)(void *, const void *, void **);
    unsigned long (*AddRef)(void *);
    unsigned long (*Release)(void *);
    long (*Read)(void *, void *, unsigned long, unsigned long *);
    long (*Write)(void *, const void *, unsigned long, unsigned long *);
    long (*Seek)(void *, int64_t, unsigned long, uint64_t *);
};

EXPORT void *GDPDFPLUG_LoadFromStream(void *stream)
{
    if (!stream) return nullptr;
    IStreamVtbl *v = *(IStreamVtbl **)stream;
    uint64_t pos = 0;
    v->Seek(stream, 0, 0 /*STREAM_SEEK_SET*/, &pos);
    std::vector<char> bytes;
    std::vector<char> buf(65536);
    for (;;) {
        unsigned long got = 0;
        long hr = v->Read(stream, buf.data(), (unsigned long)buf.size(), &got);
        if (hr < 0 || got == 0) break;
        bytes.insert(bytes.end(), buf.data(), buf.data() + got);
    }
    return Open(std::move(bytes));
}

EXPORT int GDPDFPLUG_Close(void *h)
{
    return g_docs.erase((int)(intptr_t)h) ? 1 : 0;
}

EXPORT int GDPDFPLUG_SetPasswordW(void *h, const char16_t *const *password)
{
    Doc *d = Get(h);
    if (!d) return 0;
    if (!d->doc->is_locked()) return 1;
    std::string pw = Utf16To8(password ? *password : nullptr);
    // poppler's unlock returns true while the document stays locked
    if (!d->doc->unlock(pw, pw) || !d->doc->is_locked()) {
        d->password = pw;
        return 1;
    }
    return 0;
}

EXPORT int GDPDFPLUG_HasEncryption(void *h)
{
    Doc *d = Get(h);
    return d && d->doc->is_locked() ? 1 : 0;
}

EXPORT int GDPDFPLUG_GetEncryptionScheme(void *h)
{
    Doc *d = Get(h);
    if (!d) return -1;
    if (!d->doc->is_encrypted() && !d->doc->is_locked()) return 0;
    std::string e = EncryptionText(d);
    if (e.empty()) return -1;
    if (e.find("AESV3") != std::string::npos || Number(e, "/V") == 5) return 4;
    if (e.find("AESV2") != std::string::npos) return 3;
    int len = Number(e, "/Length"), r = Number(e, "/R");
    if (len > 40 || r >= 3) return 2;
    return 1;
}

EXPORT int GDPDFPLUG_PageCount(void *h)
{
    Doc *d = Get(h);
    return d && !d->doc->is_locked() ? d->doc->pages() : 0;
}

EXPORT int GDPDFPLUG_SelectPage(void *h, int page)
{
    Doc *d = Get(h);
    if (!d || d->doc->is_locked() || page < 1 || page > d->doc->pages()) return 0;
    d->page = page;
    return 1;
}

EXPORT int GDPDFPLUG_GetCurrentPage(void *h)
{
    Doc *d = Get(h);
    return d ? d->page : 0;
}

EXPORT double GDPDFPLUG_PageWidth(void *h)
{
    auto p = CurrentPage(Get(h));
    return p ? p->page_rect(poppler::crop_box).width() : 0;
}

EXPORT double GDPDFPLUG_PageHeight(void *h)
{
    auto p = CurrentPage(Get(h));
    return p ? p->page_rect(poppler::crop_box).height() : 0;
}

EXPORT int GDPDFPLUG_PageRotation(void *h)
{
    auto p = CurrentPage(Get(h));
    return p ? Rotation(*p) : 0;
}

EXPORT void GDPDFPLUG_SetOffsetX(void *h, int off) { if (Doc *d = Get(h)) d->offX = off; }
EXPORT void GDPDFPLUG_SetOffsetY(void *h, int off) { if (Doc *d = Get(h)) d->offY = off; }
EXPORT void GDPDFPLUG_SetRenderingMode(void *h, int mode) { if (Doc *d = Get(h)) d->renderMode = mode; }

EXPORT int GDPDFPLUG_Rasterize(void *h, double dpi, void **gpImage, int width, int height, int rotate, int /*annots*/)
{
    if (gpImage) *gpImage = nullptr;
    Doc *d = Get(h);
    poppler::image img;
    if (!Render(d, dpi, width, height, rotate, img)) return 0;
    void *bmp = BitmapFromBGRA((const unsigned char *)img.const_data(), img.width(), img.height(), img.bytes_per_row(), dpi);
    if (!bmp) return 0;
    if (gpImage) *gpImage = bmp;
    else GdipApi().DisposeImage(bmp);
    return 1;
}

// The device context of libgdiplus is its graphics object (Graphics.GetHdc hands that out).
EXPORT int GDPDFPLUG_RasterizeToDC(void *h, double dpi, void *dc, int rotate, int /*annots*/)
{
    Doc *d = Get(h);
    Gdip &g = GdipApi();
    if (!dc || !g.ok || !g.CreateFromHDC || !g.DrawImageI) return 0;
    poppler::image img;
    if (!Render(d, dpi, -1, -1, rotate, img)) return 0;
    void *bmp = BitmapFromBGRA((const unsigned char *)img.const_data(), img.width(), img.height(), img.bytes_per_row(), dpi);
    if (!bmp) return 0;
    void *gr = nullptr;
    int ok = 0;
    if (g.CreateFromHDC(dc, &gr) == 0 && gr) {
        ok = g.DrawImageI(gr, bmp, 0, 0) == 0;
        g.DeleteGraphics(gr);
    }
    g.DisposeImage(bmp);
    return ok;
}

// Left/Top/Width/Height in points from the page's top left; all -1 = the whole page.
EXPORT const char16_t *GDPDFPLUG_GetTextAreaW(void *h, float left, float top, float width, float height)
{
    Doc *d = Get(h);
    auto p = CurrentPage(d);
    static std::u16string none;
    if (!p) return Keep(d ? d->strText : none, u"");
    poppler::ustring t;
    if (left == -1 && top == -1 && width == -1 && height == -1) t = p->text(poppler::rectf(), poppler::page::physical_layout);
    else t = p->text(poppler::rectf(left, top, width, height), poppler::page::physical_layout);
    return Keep(d->strText, FromUString(t));
}

EXPORT int GDPDFPLUG_FindTextW(void *h, const char16_t *const *textRef, int caseSensitive, float *left, float *top, float *width,
                               float *height, int occurrence, int *index)
{
    auto p = CurrentPage(Get(h));
    const char16_t *text = textRef ? *textRef : nullptr;
    if (!p || !text || !*text) return 0;
    poppler::ustring u;
    for (const char16_t *c = text; *c; c++) u.push_back((unsigned short)*c);
    poppler::rectf r;
    int found = 0;
    auto dir = poppler::page::search_from_top;
    while (p->search(u, r, dir, caseSensitive ? poppler::case_sensitive : poppler::case_insensitive)) {
        found++;
        dir = poppler::page::search_next_result;
        if (found >= (occurrence > 0 ? occurrence : 1)) {
            if (left) *left = (float)r.left();
            if (top) *top = (float)r.top();
            if (width) *width = (float)r.width();
            if (height) *height = (float)r.height();
            if (index) *index = found;
            return 1;
        }
    }
    return 0;
}

EXPORT const char16_t *GDPDFPLUG_GetDescriptionW(void *h, int key)
{
    static std::u16string none;
    Doc *d = Get(h);
    if (!d) return Keep(none, u"");
    if (key == 0) {
        int major = 0, minor = 0;
        d->doc->get_pdf_version(&major, &minor);
        return Keep(d->strDesc, FromUtf8(std::to_string(major) + "." + std::to_string(minor)));
    }
    static const char *keys[] = {"", "Author", "Title", "Subject", "Keywords", "Creator", "Producer", "CreationDate", "ModDate"};
    if (key < 1 || key > 8) return Keep(d->strDesc, u"");
    return Keep(d->strDesc, FromUString(d->doc->info_key(keys[key])));
}

EXPORT const char16_t *GDPDFPLUG_GetMetadataW(void *h)
{
    static std::u16string none;
    Doc *d = Get(h);
    if (!d) return Keep(none, u"");
    return Keep(d->strMeta, FromUString(d->doc->metadata()));
}

EXPORT int GDPDFPLUG_GetImageCount(void *h)
{
    Doc *d = Get(h);
    if (!d || d->doc->is_locked()) return 0;
    ListImages(d);
    return (int)d->images.size();
}

// 0-based index over the document's images; the image at its own pixel size.
EXPORT void *GDPDFPLUG_GetImage(void *h, int idx)
{
    Doc *d = Get(h);
    if (!d || d->doc->is_locked()) return nullptr;
    ListImages(d);
    if (idx < 0 || idx >= (int)d->images.size()) return nullptr;
    cairo_surface_t *s = ImageSurface(d, d->images[idx]);
    if (!s) return nullptr;
    cairo_surface_flush(s);
    void *bmp = nullptr;
    int w = cairo_image_surface_get_width(s), hh = cairo_image_surface_get_height(s);
    if (cairo_image_surface_get_format(s) == CAIRO_FORMAT_ARGB32 || cairo_image_surface_get_format(s) == CAIRO_FORMAT_RGB24) {
        std::vector<unsigned char> rows((size_t)w * hh * 4);
        const unsigned char *src = cairo_image_surface_get_data(s);
        int st = cairo_image_surface_get_stride(s);
        for (int y = 0; y < hh; y++) {
            memcpy(&rows[(size_t)y * w * 4], src + (size_t)st * y, (size_t)w * 4);
            if (cairo_image_surface_get_format(s) == CAIRO_FORMAT_RGB24)
                for (int x = 0; x < w; x++) rows[((size_t)y * w + x) * 4 + 3] = 255;
        }
        const ImageRef &r = d->images[idx];
        bmp = BitmapFromBGRA(rows.data(), w, hh, w * 4, r.wPt > 0 ? w * 72.0 / r.wPt : 0);
    }
    cairo_surface_destroy(s);
    return bmp;
}

EXPORT void GDPDFPLUG_GetImageResolution(void *h, int idx, float *xres, float *yres)
{
    Doc *d = Get(h);
    if (xres) *xres = 0;
    if (yres) *yres = 0;
    if (!d || d->doc->is_locked()) return;
    ListImages(d);
    if (idx < 0 || idx >= (int)d->images.size()) return;
    const ImageRef &r = d->images[idx];
    cairo_surface_t *s = ImageSurface(d, r);
    if (!s) return;
    if (xres && r.wPt > 0) *xres = (float)(cairo_image_surface_get_width(s) * 72.0 / r.wPt);
    if (yres && r.hPt > 0) *yres = (float)(cairo_image_surface_get_height(s) * 72.0 / r.hPt);
    cairo_surface_destroy(s);
}
