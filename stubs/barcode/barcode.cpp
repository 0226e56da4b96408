/*
 * Stand-in for the maker's native barcode reader DLLs (1D, DataMatrix, QR and PDF417 readers that
 * 003 and 005 declare). It exports the GDBARCODE1DREADER_*, GDBARCODEDMREADER_*,
 * GDBARCODEQRREADER_* and GDBARCODEPDF417READER_* functions the VB code calls and hands the
 * decoding to zxing-cpp (Debian libzxing). Mono maps the DLL names onto libbarcode.so through the
 * <Assembly>.dll.config dllmap.
 *
 * Contract worked out from the callers:
 * - NewBarScanner(k1,k2,k3) gives a scanner; SetDibSource gives it the picture (a packed DIB:
 *   BITMAPINFOHEADER, palette, rows; or, for 005's 1D reader, raw rows + stride + size +
 *   photometric, 1 = BlackIsZero); ScanBar/ScanQR decodes; GetBarcodeCount and
 *   GetBarcode(scanner, 0-based index) give the results, read with the per-barcode getters.
 * - Corners: 1 = top left, 2 = top right, 3 = bottom right, 4 = bottom left of the symbol, in
 *   pixels of the picture handed in.
 * - 1D type codes (SetBarcodeTypes mask, GetBarcodeType) are the flags of the callers'
 *   Barcode1DReaderType: Interleaved2of5 4, Code39 32, Codabar 64, Code128 512, Code93 1024,
 *   EAN13 2048, UPCA 4096, EAN8 8192, UPCE 16384 (the other 2 of 5 variants and BcdMatrix are not
 *   read by the served library); 0 (None) in the mask means every 1D type, and a corrupted
 *   (undecodable) candidate has type 0.
 * - SetPerformance mode: bit 0 = best quality (rotations too); any higher bit = also return
 *   corrupted candidates. Every mode reads the whole picture.
 * - GetSkewAngle: counter-clockwise angle in degrees, 0..360.
 * - The licence keys the callers pass are not checked here (the managed licence checks stay).
 */
#define ZX_USE_UTF8 1
#include <ZXing/ReadBarcode.h>

#include <cmath>
#include <cstdint>
#include <cstring>
#include <string>
#include <vector>

using namespace ZXing;

namespace {

enum Family { F1D, FDM, FQR, F417 };

struct Code {
    int type = 0;
    std::string value;
    int x[4] = {0, 0, 0, 0}, y[4] = {0, 0, 0, 0};
    double angle = 0;
    int checksum = 0;
    int rows = 0, cols = 0, version = 0;
    float confidence = 0;
};

struct Scanner {
    Family family;
    int mode = 0;
    int types = 0;
    void *dib = nullptr;
    int w = 0, h = 0;
    std::vector<uint8_t> lum;  // 8-bit grey, top-down
    std::vector<Code> codes;
    int corrupted = 0;
    explicit Scanner(Family f) : family(f) {}
};

inline uint8_t grey(unsigned r, unsigned g, unsigned b) { return (uint8_t)((306 * r + 601 * g + 117 * b + 512) >> 10); }

// Reads a packed DIB (BITMAPINFOHEADER, optional masks/palette, bottom-up or top-down rows).
bool LoadDib(Scanner *s, const uint8_t *p)
{
    if (!p) return false;
    int32_t hdr, w, h;
    uint16_t bpp;
    uint32_t compr, clrUsed;
    memcpy(&hdr, p, 4);
    memcpy(&w, p + 4, 4);
    memcpy(&h, p + 8, 4);
    memcpy(&bpp, p + 14, 2);
    memcpy(&compr, p + 16, 4);
    memcpy(&clrUsed, p + 32, 4);
    if (hdr < 40 || w <= 0 || h == 0) return false;
    bool topDown = h < 0;
    if (topDown) h = -h;
    const uint8_t *pal = p + hdr;
    if (compr == 3 && hdr == 40) pal += 12;  // BI_BITFIELDS masks
    int ncol = 0;
    if (bpp <= 8) ncol = clrUsed ? (int)clrUsed : (1 << bpp);
    const uint8_t *bits = pal + 4 * ncol;
    int stride = ((w * bpp + 31) / 32) * 4;
    s->w = w;
    s->h = h;
    s->lum.assign((size_t)w * h, 255);
    for (int y = 0; y < h; y++) {
        const uint8_t *row = bits + (size_t)stride * (topDown ? y : h - 1 - y);
        uint8_t *out = &s->lum[(size_t)y * w];
        for (int x = 0; x < w; x++) {
            int idx;
            switch (bpp) {
            case 1: idx = (row[x >> 3] >> (7 - (x & 7))) & 1; break;
            case 4: idx = (row[x >> 1] >> ((x & 1) ? 0 : 4)) & 15; break;
            case 8: idx = row[x]; break;
            case 16: { uint16_t v; memcpy(&v, row + 2 * x, 2);
                out[x] = grey(((v >> 10) & 31) * 255 / 31, ((v >> 5) & 31) * 255 / 31, (v & 31) * 255 / 31); continue; }
            case 24: out[x] = grey(row[3 * x + 2], row[3 * x + 1], row[3 * x]); continue;
            case 32: out[x] = grey(row[4 * x + 2], row[4 * x + 1], row[4 * x]); continue;
            default: return false;
            }
            if (idx < ncol) out[x] = grey(pal[4 * idx + 2], pal[4 * idx + 1], pal[4 * idx]);
            else out[x] = idx ? 255 : 0;
        }
    }
    return true;
}

// ---- measuring in the symbol's own frame (unit square mapped onto the found quadrilateral) ----

struct Frame {
    const Scanner *s;
    double px[4], py[4];
    bool dark(double u, double v) const
    {
        double x = (1 - u) * (1 - v) * px[0] + u * (1 - v) * px[1] + u * v * px[2] + (1 - u) * v * px[3];
        double y = (1 - u) * (1 - v) * py[0] + u * (1 - v) * py[1] + u * v * py[2] + (1 - u) * v * py[3];
        int ix = (int)std::floor(x), iy = (int)std::floor(y);
        if (ix < 0 || iy < 0 || ix >= s->w || iy >= s->h) return false;
        return s->lum[(size_t)iy * s->w + ix] < 128;
    }
    // Runs (colour, length in unit coordinates) along a line from (u0,v0) to (u1,v1).
    std::vector<std::pair<bool, double>> runs(double u0, double v0, double u1, double v1, int n) const
    {
        std::vector<std::pair<bool, double>> r;
        for (int i = 0; i < n; i++) {
            double t = (i + 0.5) / n;
            bool d = dark(u0 + (u1 - u0) * t, v0 + (v1 - v0) * t);
            if (r.empty() || r.back().first != d) r.push_back({d, 0});
            r.back().second += 1.0 / n;
        }
        // Slivers at the ends come from corners that fall a pixel off the symbol's edge.
        if (r.size() > 2 && r.back().second < r[r.size() - 2].second / 3) r.pop_back();
        if (r.size() > 2 && r.front().second < r[1].second / 3) r.erase(r.begin());
        return r;
    }
};

Frame MakeFrame(const Scanner *s, const Code &c)
{
    Frame f{s, {}, {}};
    for (int i = 0; i < 4; i++) {
        f.px[i] = c.x[i];
        f.py[i] = c.y[i];
    }
    return f;
}

int Samples(const Code &c)
{
    double l = std::hypot(c.x[1] - c.x[0], c.y[1] - c.y[0]) + std::hypot(c.x[3] - c.x[0], c.y[3] - c.y[0]);
    return std::max(200, (int)(l * 4));
}

// Number of modules along a timing pattern (alternating, even runs) of the edge from corner a to b,
// looked for just inside the edge toward the opposite side.
int TimingModules(const Frame &f, int n, bool horizontal, bool nearEdge)
{
    for (int k = 1; k <= 60; k++) {
        double off = k * 0.002;
        double v = nearEdge ? off : 1 - off;
        auto r = horizontal ? f.runs(0, v, 1, v, n) : f.runs(v, 0, v, 1, n);
        if (r.size() < 8) continue;
        double mean = 1.0 / r.size(), dev = 0;
        for (auto &q : r) dev = std::max(dev, std::fabs(q.second - mean));
        if (dev < mean * 0.45) return (int)r.size();
    }
    return 0;
}

void MeasureDataMatrix(const Scanner *s, Code &c)
{
    Frame f = MakeFrame(s, c);
    int n = Samples(c);
    // Timing patterns run along the top and right edges (solid finder on the left and bottom).
    int cols = TimingModules(f, n, true, true), rows = TimingModules(f, n, false, false);
    if (!cols) cols = TimingModules(f, n, true, false);
    if (!rows) rows = TimingModules(f, n, false, true);
    c.cols = cols;
    c.rows = rows;
}

void MeasureQR(const Scanner *s, Code &c)
{
    Frame f = MakeFrame(s, c);
    int n = Samples(c);
    // A row through the top-left finder reads 1:1:3:1:1 (7 modules); its width gives the module.
    double sum = 0;
    int hits = 0;
    for (int k = 1; k < 150; k++) {
        double v = k * 0.002;
        auto r = f.runs(0, v, 1, v, n);
        if (r.size() < 5 || !r[0].first) continue;
        double m = (r[0].second + r[1].second + r[2].second + r[3].second + r[4].second) / 7;
        if (std::fabs(r[0].second - m) < m * 0.5 && std::fabs(r[1].second - m) < m * 0.5 &&
            std::fabs(r[2].second - 3 * m) < m * 1.0 && std::fabs(r[3].second - m) < m * 0.5 &&
            std::fabs(r[4].second - m) < m * 0.5) {
            sum += m;
            hits++;
        }
    }
    if (hits) {
        double modules = 1.0 / (sum / hits);
        int ver = (int)std::lround((modules - 17) / 4);
        c.version = ver >= 1 && ver <= 40 ? ver : 0;
    }
}

void MeasurePDF417(const Scanner *s, Code &c)
{
    Frame f = MakeFrame(s, c);
    int n = Samples(c);
    // Start pattern 8,1,1,1,1,1,1,3 = 17 modules; whole row = 17 * columns + 69 modules.
    auto r = f.runs(0, 0.5, 1, 0.5, n * 2);
    if (r.size() < 9 || !r[0].first) return;
    double start = 0;
    for (int i = 0; i < 8; i++) start += r[i].second;
    double mod = start / 17;
    c.cols = std::max(0, (int)std::lround((1.0 / mod - 69) / 17));
    // Rows: the left row indicator codeword (modules 17..33) differs from one row to the next.
    std::vector<uint32_t> pats;
    int steps = std::max(300, n);
    for (int i = 0; i < steps; i++) {
        double v = (i + 0.5) / steps;
        uint32_t p = 0;
        for (int m = 0; m < 17; m++) p = (p << 1) | (f.dark((17 + m + 0.5) * mod, v) ? 1 : 0);
        pats.push_back(p);
    }
    int rows = 0;
    size_t i = 0, minRun = std::max<size_t>(2, steps / 200);
    uint32_t last = 0xffffffff;
    while (i < pats.size()) {
        size_t j = i;
        while (j < pats.size() && pats[j] == pats[i]) j++;
        if (j - i >= minRun && pats[i] != last && (pats[i] & 0x10000)) {  // a codeword starts with a bar
            rows++;
            last = pats[i];
        }
        i = j;
    }
    c.rows = rows;
}

// Grows a horizontal 1D hit (found on scan lines) to the full height of its bars.
void GrowLinear(const Scanner *s, Code &c)
{
    int x0 = std::max(0, std::min(c.x[0], c.x[3])), x1 = std::min(s->w - 1, std::max(c.x[1], c.x[2]));
    int y0 = std::max(0, std::min(c.y[0], c.y[1])), y1 = std::min(s->h - 1, std::max(c.y[2], c.y[3]));
    if (x1 - x0 < 8) return;
    auto row = [&](int y) { return &s->lum[(size_t)y * s->w]; };
    int ym = (y0 + y1) / 2;
    const uint8_t *ref = row(ym);
    auto same = [&](int y) {
        const uint8_t *q = row(y);
        int agree = 0, total = 0;
        for (int x = x0; x <= x1; x++, total++) agree += ((q[x] < 128) == (ref[x] < 128));
        return agree * 100 >= total * 90;
    };
    int top = ym, bot = ym;
    while (top > 0 && same(top - 1)) top--;
    while (bot < s->h - 1 && same(bot + 1)) bot++;
    if (top < y0) y0 = top;
    if (bot > y1) y1 = bot;
    c.x[0] = c.x[3] = std::min(c.x[0], c.x[3]);
    c.x[1] = c.x[2] = std::max(c.x[1], c.x[2]);
    c.y[0] = c.y[1] = y0;
    c.y[2] = c.y[3] = y1;
}

// Barcode1DReaderType flags <-> served formats.
const struct { int flag; BarcodeFormat format; } kTypes[] = {
    {4, BarcodeFormat::ITF}, {32, BarcodeFormat::Code39}, {64, BarcodeFormat::Codabar},
    {512, BarcodeFormat::Code128}, {1024, BarcodeFormat::Code93}, {2048, BarcodeFormat::EAN13},
    {4096, BarcodeFormat::UPCA}, {8192, BarcodeFormat::EAN8}, {16384, BarcodeFormat::UPCE},
};

BarcodeFormats FormatsOf(int mask)
{
    BarcodeFormats f;
    for (auto &t : kTypes)
        if (!mask || (mask & t.flag)) f |= t.format;
    return f;
}

int FlagOf(BarcodeFormat f)
{
    for (auto &t : kTypes)
        if (t.format == f) return t.flag;
    return 0;
}

bool HasMandatoryCheck(BarcodeFormat f)
{
    switch (f) {
    case BarcodeFormat::Code93: case BarcodeFormat::Code128: case BarcodeFormat::EAN8: case BarcodeFormat::EAN13:
    case BarcodeFormat::UPCA: case BarcodeFormat::UPCE: case BarcodeFormat::DataBar: case BarcodeFormat::DataBarExpanded:
    case BarcodeFormat::ITF:
        return true;
    default:
        return false;
    }
}

int Scan(Scanner *s)
{
    s->codes.clear();
    s->corrupted = 0;
    if (s->lum.empty()) return 0;
    DecodeHints hints;
    BarcodeFormats formats;
    switch (s->family) {
    case F1D: formats = FormatsOf(s->types); if (formats.empty()) return 1; break;
    case FDM: formats = BarcodeFormat::DataMatrix; break;
    case FQR: formats = BarcodeFormats(BarcodeFormat::QRCode) | BarcodeFormat::MicroQRCode; break;
    case F417: formats = BarcodeFormat::PDF417; break;
    }
    bool best = s->family != F1D || (s->mode & 1);
    bool keepCorrupted = s->family == F1D && (s->mode & ~1);
    hints.setFormats(formats);
    // Without try-harder the served 1D reader looks only at lines near the middle of the picture;
    // with it, its downscaled passes trip an assertion (lineCount() == 1), so 1D reads full size.
    hints.setTryHarder(true);
    hints.setTryRotate(best);
    hints.setTryDownscale(s->family != F1D);
    hints.setReturnErrors(true);
    hints.setBinarizer(s->family == F1D ? Binarizer::GlobalHistogram : Binarizer::LocalAverage);
    ImageView view(s->lum.data(), s->w, s->h, ImageFormat::Lum);
    std::vector<std::pair<Result, PointI>> found;  // result, offset of the part it was read in
    for (auto &r : ReadBarcodes(view, hints)) found.push_back({r, {0, 0}});
    if (s->family == FDM) {
        // The served DataMatrix detector searches outward from the middle of the picture, so a
        // symbol away from the middle is looked for again in overlapping parts of the picture.
        int win = std::max(96, std::min(s->w, s->h) / 2), step = win / 3;
        for (int y = 0; y < s->h; y += step) {
            for (int x = 0; x < s->w; x += step) {
                for (auto &r : ReadBarcodes(view.cropped(x, y, win, win), hints)) {
                    if (!r.isValid()) continue;
                    PointI c = Center(r.position()) + PointI(x, y);
                    bool seen = false;
                    for (auto &f : found)
                        if (f.first.text() == r.text() && IsInside(c - f.second, f.first.position())) seen = true;
                    if (!seen) found.push_back({r, {x, y}});
                }
                if (x + win >= s->w) break;
            }
            if (y + win >= s->h) break;
        }
    }
    for (auto &fr : found) {
        const Result &r = fr.first;
        bool ok = r.isValid();
        if (!ok) {
            s->corrupted++;
            if (!keepCorrupted) continue;
        }
        Code c;
        c.type = ok && s->family == F1D ? FlagOf(r.format()) : (ok ? 1 : 0);
        if (ok) c.value = r.text();
        auto &p = r.position();
        for (int i = 0; i < 4; i++) {
            c.x[i] = p[i].x + fr.second.x;
            c.y[i] = p[i].y + fr.second.y;
        }
        double a = -r.orientation();  // served value is clockwise in image coordinates
        while (a < 0) a += 360;
        while (a >= 360) a -= 360;
        c.angle = a;
        c.checksum = HasMandatoryCheck(r.format()) ? 1 : 0;
        c.confidence = ok ? 100.0f : 0.0f;
        if (ok) {
            if (s->family == F1D && (a < 1 || a > 359)) GrowLinear(s, c);
            if (s->family == FDM) MeasureDataMatrix(s, c);
            if (s->family == FQR) MeasureQR(s, c);
            if (s->family == F417) MeasurePDF417(s, c);
        }
        s->codes.push_back(c);
        if (s->codes.size() >= 255) break;
    }
    return 1;
}

Code *At(void *scanner, int index)
{
    Scanner *s = (Scanner *)scanner;
    if (!s || index < 0 || index >= (int)s->codes.size()) return nullptr;
    return &s->codes[index];
}

void SetRaw(Scanner *s, const uint8_t *data, int stride, int width, int height, int photometric)
{
    s->lum.clear();
    s->w = s->h = 0;
    if (!data || width <= 0 || height <= 0) return;
    int astride = stride < 0 ? -stride : stride;
    int bpp = astride >= width * 4 ? 32 : astride >= width * 3 ? 24 : astride >= width ? 8 : 1;
    s->w = width;
    s->h = height;
    s->lum.resize((size_t)width * height);
    for (int y = 0; y < height; y++) {
        const uint8_t *row = data + (ptrdiff_t)stride * y;
        uint8_t *out = &s->lum[(size_t)y * width];
        for (int x = 0; x < width; x++) {
            uint8_t g;
            if (bpp == 1) g = ((row[x >> 3] >> (7 - (x & 7))) & 1) ? 255 : 0;
            else if (bpp == 8) g = row[x];
            else if (bpp == 24) g = grey(row[3 * x + 2], row[3 * x + 1], row[3 * x]);
            else g = grey(row[4 * x + 2], row[4 * x + 1], row[4 * x]);
            out[x] = photometric == 0 ? 255 - g : g;  // 0 = WhiteIsZero, 1 = BlackIsZero
        }
    }
}

} // namespace

#define EXPORT extern "C" __attribute__((visibility("default")))

// Per-barcode getters shared by the four families.
#define BARCODE_GETTERS(P)                                                                          \
    EXPORT void *P##_GetBarcode(void *scanner, int index) { return At(scanner, index); }            \
    EXPORT const char *P##_GetBarcodeValue(void *b) { return b ? ((Code *)b)->value.c_str() : nullptr; } \
    EXPORT int P##_GetBarcodeX1(void *b) { return b ? ((Code *)b)->x[0] : 0; }                      \
    EXPORT int P##_GetBarcodeX2(void *b) { return b ? ((Code *)b)->x[1] : 0; }                      \
    EXPORT int P##_GetBarcodeX3(void *b) { return b ? ((Code *)b)->x[2] : 0; }                      \
    EXPORT int P##_GetBarcodeX4(void *b) { return b ? ((Code *)b)->x[3] : 0; }                      \
    EXPORT int P##_GetBarcodeY1(void *b) { return b ? ((Code *)b)->y[0] : 0; }                      \
    EXPORT int P##_GetBarcodeY2(void *b) { return b ? ((Code *)b)->y[1] : 0; }                      \
    EXPORT int P##_GetBarcodeY3(void *b) { return b ? ((Code *)b)->y[2] : 0; }                      \
    EXPORT int P##_GetBarcodeY4(void *b) { return b ? ((Code *)b)->y[3] : 0; }                      \
    EXPORT unsigned char P##_GetBarcodeCount(void *s) { return s ? (unsigned char)((Scanner *)s)->codes.size() : 0; } \
    EXPORT void P##_SetDibSource(void *s, void *dib) { if (s) { ((Scanner *)s)->dib = dib; if (!LoadDib((Scanner *)s, (const uint8_t *)dib)) ((Scanner *)s)->lum.clear(); } } \
    EXPORT void *P##_GetDibSource(void *s) { return s ? ((Scanner *)s)->dib : nullptr; }

#define SCANNER_LIFE(P, F)                                                                          \
    EXPORT void *P##_NewBarScanner(int, int, int) { return new Scanner(F); }                        \
    EXPORT int P##_InitBarScanner(void *s) { if (!s) return 0; ((Scanner *)s)->codes.clear(); return 1; }

// ---- 1D reader ----
BARCODE_GETTERS(GDBARCODE1DREADER)
SCANNER_LIFE(GDBARCODE1DREADER, F1D)
EXPORT int GDBARCODE1DREADER_GetVersion() { return 200; }
EXPORT int GDBARCODE1DREADER_FreeBarScanner(void *s) { delete (Scanner *)s; return 1; }
EXPORT int GDBARCODE1DREADER_ScanBar(void *s, int /*traceMode*/) { return s ? Scan((Scanner *)s) : 0; }
EXPORT void GDBARCODE1DREADER_SetBarcodeTypes(void *s, int types) { if (s) ((Scanner *)s)->types = types; }
EXPORT void GDBARCODE1DREADER_SetPerformance(void *s, unsigned char mode) { if (s) ((Scanner *)s)->mode = mode; }
EXPORT int GDBARCODE1DREADER_GetCorruptedBarcodeCount(void *s) { return s ? ((Scanner *)s)->corrupted : 0; }
EXPORT int GDBARCODE1DREADER_GetBarcodeType(void *b) { return b ? ((Code *)b)->type : 0; }
EXPORT double GDBARCODE1DREADER_GetSkewAngle(void *b) { return b ? ((Code *)b)->angle : 0; }
EXPORT int GDBARCODE1DREADER_HasCheckSum(void *b) { return b ? ((Code *)b)->checksum : 0; }
// 005's form: raw rows of the picture (the DIB form above is 003's, reached through a dllentry).
EXPORT void GDBARCODE1DREADER_SetDibSourceRaw(void *s, void *data, int stride, int width, int height, int photometric, float, float)
{
    if (s) SetRaw((Scanner *)s, (const uint8_t *)data, stride, width, height, photometric);
}

// ---- DataMatrix reader ----
BARCODE_GETTERS(GDBARCODEDMREADER)
SCANNER_LIFE(GDBARCODEDMREADER, FDM)
EXPORT int GDBARCODEDMREADER_GetVersion() { return 200; }
EXPORT int GDBARCODEDMREADER_FreeBarScanner(void *s) { delete (Scanner *)s; return 1; }
EXPORT int GDBARCODEDMREADER_ScanBar(void *s) { return s ? Scan((Scanner *)s) : 0; }
EXPORT int GDBARCODEDMREADER_GetBarcodeRows(void *b) { return b ? ((Code *)b)->rows : 0; }
EXPORT int GDBARCODEDMREADER_GetBarcodeColumns(void *b) { return b ? ((Code *)b)->cols : 0; }

// ---- QR reader ----
BARCODE_GETTERS(GDBARCODEQRREADER)
SCANNER_LIFE(GDBARCODEQRREADER, FQR)
EXPORT int GDBARCODEQRREADER_GetVersion() { return 200; }
EXPORT int GDBARCODEQRREADER_FreeQRScanner(void *s) { delete (Scanner *)s; return 1; }
EXPORT int GDBARCODEQRREADER_ScanQR(void *s) { return s ? Scan((Scanner *)s) : 0; }
EXPORT int GDBARCODEQRREADER_GetBarcodeVersion(void *b) { return b ? ((Code *)b)->version : 0; }
EXPORT float GDBARCODEQRREADER_GetBarcodeConfidence(void *b) { return b ? ((Code *)b)->confidence : 0; }

// ---- PDF417 reader ----
BARCODE_GETTERS(GDBARCODEPDF417READER)
SCANNER_LIFE(GDBARCODEPDF417READER, F417)
EXPORT int GDBARCODEPDF417READER_GetVersion() { return 100; }
EXPORT int GDBARCODEPDF417READER_FreeBarScanner(void *s) { delete (Scanner *)s; return 1; }
EXPORT int GDBARCODEPDF417READER_ScanBar(void *s) { return s ? Scan((Scanner *)s) : 0; }
EXPORT int GDBARCODEPDF417READER_GetBarcodeRows(void *b) { return b ? ((Code *)b)->rows : 0; }
EXPORT int GDBARCODEPDF417READER_GetBarcodeColumns(void *b) { return b ? ((Code *)b)->cols : 0; }
EXPORT float GDBARCODEPDF417READER_GetBarcodeConfidence(void *b) { return b ? ((Code *)b)->confidence : 0; }
