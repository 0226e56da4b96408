/*
 * Stand-in for the maker's Tesseract OCR plug-in DLLs (005's GDPICTURETESS_* engine API of the
 * ".ocr.tesseract.3" DLL, and 003's older stdcall API _OCR@92, _REINIT@0, _PASSCOUNT@4, _CLEAR@0,
 * _UNLOCK@16, _WCOUNT@0, _LASTERROR@0, _WORDSADR@0). Recognition is handed to Debian's Tesseract
 * (libtesseract, English data from tesseract-ocr-eng). Mono maps the DLL names onto
 * libtesseract_plugin.so through the <Assembly>.dll.config dllmap; ELF names cannot hold '@', so
 * 003's decorated names are mapped with <dllentry> onto the TZTESS_* exports below.
 *
 * Contract worked out from the callers (cTesseractOCR in 003 and 005):
 * - DoOCR gets the picture as rows (bits, stride, width, height, bpp 1/8/24/32, 1bpp: 0 = black),
 *   the language ("eng"), the traineddata folder (backslashes accepted) and a character white list
 *   (UTF-8, empty = all). The picture is read without the list and only the listed characters are
 *   handed back, each with its own box and confidence, a blank before the first of a word (given
 *   the list, Tesseract's LSTM folds left-out letters and the next listed character into one symbol
 *   of confidence 0). res1/res2 are the resolutions, res3 a timeout in milliseconds (0 = none). It returns 0 on
 *   success and hands back a pointer to an array of characters plus their count; the array stays
 *   owned by the engine until the next DoOCR, Clear or DeleteEngine.
 * - 005's record (32 bytes): char_code, line (1-based), spaces (blanks before the character),
 *   confidence (Single, 0..100), x0, y0, x1, y1.
 * - 003's record (24 bytes): Integer char_code, then Shorts line, left, right, top, bottom,
 *   font_index, confidence (0..255), point_size, blanks, formatting.
 * - SetOCRContext takes the page segmentation mode as a number in a string; SetPassCount > 1 runs
 *   recognition again so that the adaptive classifier learns from the earlier pass.
 * - The unlock keys are not checked here (the managed licence checks stay in force).
 */
#include <tesseract/baseapi.h>
#include <tesseract/ocrclass.h>
#include <tesseract/resultiterator.h>

#include <algorithm>
#include <cstdint>
#include <cstdlib>
#include <cstring>
#include <memory>
#include <string>
#include <vector>

namespace {

struct Char5 {  // 005 record
    int32_t char_code, line, spaces;
    float confidence;
    int32_t x0, y0, x1, y1;
};

#pragma pack(push, 2)
struct Char3 {  // 003 record
    int32_t char_code;
    int16_t line, left, right, top, bottom, font_index, confidence, point_size, blanks, formatting;
};
#pragma pack(pop)

struct Engine {
    std::unique_ptr<tesseract::TessBaseAPI> api;
    std::string lang, datapath;
    tesseract::PageSegMode psm = tesseract::PSM_AUTO;
    int passes = 1;
    int meanConf = 0;
    int lastError = 0;
    std::vector<Char5> chars5;
    std::vector<Char3> chars3;
};

const int VERSION = 307;

std::string FixPath(const char *p)
{
    std::string s = p ? p : "";
    for (auto &c : s)
        if (c == '\\') c = '/';
    return s;
}

// Decodes UTF-8 into code points.
std::vector<int> CodePoints(const char *s)
{
    std::vector<int> out;
    const unsigned char *p = (const unsigned char *)s;
    while (p && *p) {
        int c = *p, n = 0;
        if (c < 0x80) n = 0;
        else if ((c & 0xE0) == 0xC0) { c &= 0x1F; n = 1; }
        else if ((c & 0xF0) == 0xE0) { c &= 0x0F; n = 2; }
        else { c &= 0x07; n = 3; }
        p++;
        while (n-- > 0 && *p) c = (c << 6) | (*p++ & 0x3F);
        out.push_back(c);
    }
    return out;
}

struct Glyph {
    int code, line, spaces;
    float conf;
    int x0, y0, x1, y1;
    int pointSize;
};

// Converts the caller's rows to 8-bit grey, top-down.
std::vector<uint8_t> ToGrey(const uint8_t *bits, int w, int h, int bpp, int stride)
{
    std::vector<uint8_t> g((size_t)w * h, 255);
    for (int y = 0; y < h; y++) {
        const uint8_t *row = bits + (ptrdiff_t)stride * y;
        uint8_t *o = &g[(size_t)y * w];
        for (int x = 0; x < w; x++) {
            switch (bpp) {
            case 1: o[x] = ((row[x >> 3] >> (7 - (x & 7))) & 1) ? 255 : 0; break;
            case 8: o[x] = row[x]; break;
            case 24: o[x] = (uint8_t)((306 * row[3 * x + 2] + 601 * row[3 * x + 1] + 117 * row[3 * x] + 512) >> 10); break;
            default: o[x] = (uint8_t)((306 * row[4 * x + 2] + 601 * row[4 * x + 1] + 117 * row[4 * x] + 512) >> 10); break;
            }
        }
    }
    return g;
}

// Runs the recognition; fills glyphs. Returns 0 on success.
int Recognize(Engine *e, const char *lang, const char *datapath, const char *charlist, int w, int h,
              const void *bits, int bpp, int stride, int left, int right, int top, int bottom,
              int resX, int timeoutMs, std::vector<Glyph> &glyphs)
{
    glyphs.clear();
    e->meanConf = 0;
    if (!bits || w <= 0 || h <= 0 || (bpp != 1 && bpp != 8 && bpp != 24 && bpp != 32)) return e->lastError = 2;
    std::string l = lang && *lang ? lang : "eng", dp = FixPath(datapath);
    if (!e->api || e->lang != l || e->datapath != dp) {
        e->api.reset(new tesseract::TessBaseAPI());
        if (e->api->Init(dp.empty() ? nullptr : dp.c_str(), l.c_str(), tesseract::OEM_DEFAULT) != 0) {
            e->api.reset();
            return e->lastError = 1;  // dictionary could not be loaded
        }
        e->lang = l;
        e->datapath = dp;
    }
    tesseract::TessBaseAPI *api = e->api.get();
    api->SetPageSegMode(e->psm);
    std::vector<uint8_t> grey = ToGrey((const uint8_t *)bits, w, h, bpp, stride);
    api->SetImage(grey.data(), w, h, 1, w);
    if (resX > 0) api->SetSourceResolution(resX);
    if (right > left && bottom > top) api->SetRectangle(left, top, right - left, bottom - top);
    for (int pass = 0; pass < (e->passes > 1 ? e->passes : 1); pass++) {
        tesseract::ETEXT_DESC monitor;
        if (timeoutMs > 0) monitor.set_deadline_msecs(timeoutMs);
        if (api->Recognize(&monitor) != 0) return e->lastError = 3;
    }
    e->meanConf = api->MeanTextConf();
    std::unique_ptr<tesseract::ResultIterator> it(api->GetIterator());
    std::vector<int> listed = CodePoints(charlist);
    int line = 0;
    bool lineStart = true, wordStart = false;  // until the next listed character
    if (it) {
        do {
            lineStart |= it->IsAtBeginningOf(tesseract::RIL_TEXTLINE);
            wordStart |= it->IsAtBeginningOf(tesseract::RIL_WORD);
            if (it->Empty(tesseract::RIL_SYMBOL)) continue;
            std::unique_ptr<char[]> text(it->GetUTF8Text(tesseract::RIL_SYMBOL));
            int x0, y0, x1, y1;
            it->BoundingBox(tesseract::RIL_SYMBOL, &x0, &y0, &x1, &y1);
            float conf = it->Confidence(tesseract::RIL_SYMBOL);
            bool bold, italic, underlined, mono, serif, smallcaps;
            int pointSize = 0, fontId = 0;
            it->WordFontAttributes(&bold, &italic, &underlined, &mono, &serif, &smallcaps, &pointSize, &fontId);
            if (pointSize <= 0 && resX > 0) pointSize = (y1 - y0) * 72 / resX;
            for (int cp : CodePoints(text.get())) {
                if (!listed.empty() && std::find(listed.begin(), listed.end(), cp) == listed.end()) continue;
                if (lineStart) line++;
                glyphs.push_back({cp, line, wordStart && !lineStart ? 1 : 0, conf, x0, y0, x1, y1, pointSize});
                lineStart = wordStart = false;
            }
        } while (it->Next(tesseract::RIL_SYMBOL));
    }
    return e->lastError = 0;
}

Engine *g_engine3 = nullptr;  // 003's API has one engine per process

Engine *Engine3()
{
    if (!g_engine3) g_engine3 = new Engine();
    return g_engine3;
}

} // namespace

#define EXPORT extern "C" __attribute__((visibility("default")))

// ---------------- 005: GDPICTURETESS_* ----------------

EXPORT void GDPICTURETESS_UNLOCK(int, int, int, int) {}
EXPORT int GDPICTURETESS_GetVersion() { return VERSION; }
EXPORT void *GDPICTURETESS_NewEngine() { return new Engine(); }
EXPORT void GDPICTURETESS_DeleteEngine(void *e) { delete (Engine *)e; }
EXPORT void GDPICTURETESS_SetPassCount(void *e, int n) { if (e) ((Engine *)e)->passes = n; }
EXPORT int GDPICTURETESS_MeanTextConf(void *e) { return e ? ((Engine *)e)->meanConf : 0; }

EXPORT void GDPICTURETESS_SetOCRContext(void *e, const char *ctx)
{
    if (!e) return;
    int m = ctx && *ctx ? atoi(ctx) : 3;
    ((Engine *)e)->psm = m >= 0 && m < tesseract::PSM_COUNT ? (tesseract::PageSegMode)m : tesseract::PSM_AUTO;
}

EXPORT void GDPICTURETESS_ClearAdaptiveClassifier(void *e)
{
    if (e && ((Engine *)e)->api) ((Engine *)e)->api->ClearAdaptiveClassifier();
}

EXPORT void GDPICTURETESS_Clear(void *e)
{
    if (!e) return;
    Engine *en = (Engine *)e;
    if (en->api) en->api->Clear();
    en->chars5.clear();
    en->chars5.shrink_to_fit();
}

EXPORT int GDPICTURETESS_DoOCR(void *engine, const char *lang, const char *datapath, const char *charlist, void **out,
                               int *ocrerrcode, int width, int height, void *bits, int bpp, int stride, int *wcount,
                               int left, int right, int top, int bottom, int res1, int /*res2*/, int res3, int, int, int,
                               int, int)
{
    Engine *e = (Engine *)engine;
    if (out) *out = nullptr;
    if (wcount) *wcount = 0;
    if (!e) {
        if (ocrerrcode) *ocrerrcode = 2;
        return 2;
    }
    std::vector<Glyph> g;
    int rc = Recognize(e, lang, datapath, charlist, width, height, bits, bpp, stride, left, right, top, bottom, res1, res3, g);
    if (ocrerrcode) *ocrerrcode = rc;
    e->chars5.clear();
    for (auto &c : g) e->chars5.push_back({c.code, c.line, c.spaces, c.conf, c.x0, c.y0, c.x1, c.y1});
    if (rc == 0) {
        if (out) *out = e->chars5.empty() ? nullptr : e->chars5.data();
        if (wcount) *wcount = (int)e->chars5.size();
    }
    return rc;
}

// ---------------- 003: decorated stdcall API (mapped by <dllentry>) ----------------

EXPORT void TZTESS_UNLOCK(int, int, int, int) {}
EXPORT int TZTESS_PASSCOUNT(int n)
{
    Engine3()->passes = n;
    return n;
}
EXPORT void TZTESS_CLEAR()
{
    Engine *e = Engine3();
    if (e->api) e->api->Clear();
    e->chars3.clear();
}
EXPORT void TZTESS_REINIT()
{
    delete g_engine3;
    g_engine3 = nullptr;
}
EXPORT int TZTESS_WCOUNT() { return (int)Engine3()->chars3.size(); }
EXPORT int TZTESS_LASTERROR() { return Engine3()->lastError; }
EXPORT int TZTESS_WORDSADR() { return (int)(intptr_t)(Engine3()->chars3.empty() ? nullptr : Engine3()->chars3.data()); }

EXPORT int TZTESS_OCR(const char *lang, const char *datapath, const char *charlist, void **out, int *ocrerrcode,
                      int width, int height, void *bits, int bpp, int stride, int *wcount, int left, int right, int top,
                      int bottom, int res1, int /*res2*/, int res3, int, int, int, int, int)
{
    Engine *e = Engine3();
    if (out) *out = nullptr;
    if (wcount) *wcount = 0;
    std::vector<Glyph> g;
    int rc = Recognize(e, lang, datapath, charlist, width, height, bits, bpp, stride, left, right, top, bottom, res1, res3, g);
    if (ocrerrcode) *ocrerrcode = rc;
    e->chars3.clear();
    auto s16 = [](int v) { return (int16_t)(v > 32767 ? 32767 : v < -32768 ? -32768 : v); };
    for (auto &c : g)
        e->chars3.push_back({c.code, s16(c.line), s16(c.x0), s16(c.x1), s16(c.y0), s16(c.y1), 0,
                             s16((int)(c.conf * 255 / 100 + 0.5f)), s16(c.pointSize), s16(c.spaces), 0});
    if (rc == 0) {
        if (out) *out = e->chars3.empty() ? nullptr : e->chars3.data();
        if (wcount) *wcount = (int)e->chars3.size();
    }
    return rc;
}
