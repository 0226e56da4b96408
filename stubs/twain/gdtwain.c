/*
 * STAND-IN for the TWAIN plug-in DLL that 003 (modGdTwain) and 005 (GdTwainImports) declare.
 * There is no TWAIN Data Source Manager and no scanner here: this library plays both.
 *
 *  - A source manager with a TWAIN state machine (1 pre-session, 2 manager loaded, 3 manager open,
 *    4 source open, 5 source enabled, 6 transfer ready, 7 transferring).
 *  - Two sources, fixed here (setting TWAIN_STANDIN_SOURCES: a comma list of "scanner" and
 *    "camera" picks and orders them; "none" = no source):
 *      "TorsaLio Stand-in Scanner": flatbed + document feeder + duplex; the feeder is loaded with
 *        TWAIN_STANDIN_FEEDER_PAGES sheets (default 3) each time the source is opened;
 *      "TorsaLio Stand-in Camera": one picture per acquisition, no feeder, no duplex.
 *  - Capabilities each source keeps (resolution, pixel type, bit depth, brightness, contrast,
 *    threshold, units, frame/paper size, feeder, duplex, transfer count and mechanism, file
 *    format...); a capability a source lacks fails with TWCC_CAPUNSUPPORTED.
 *  - Acquisition hands back a generated page (white sheet, frame, ruled lines, "PAGE n" label)
 *    drawn at the current resolution, frame and pixel type: as a packed DIB in malloc'd memory
 *    (native mode; GlobalLock of the handle is the handle itself, free() releases it), as a raw
 *    top-down buffer (memory mode) or as a BMP/TIFF file (file mode, written to the transfer path
 *    with "_" appended, as the callers read it).
 *  - The user interface shows nothing: it answers as a user pressing OK/Scan, or Cancel when
 *    TWAIN_STANDIN_CANCEL=1 (select-source dialog, setup dialog, acquisition with the UI shown).
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <stdarg.h>
#include <math.h>
#include <time.h>

#define EXPORT __attribute__((visibility("default")))

/* TWAIN constants */
enum { TWTY_INT8 = 0, TWTY_INT16 = 1, TWTY_INT32 = 2, TWTY_UINT8 = 3, TWTY_UINT16 = 4, TWTY_UINT32 = 5,
       TWTY_BOOL = 6, TWTY_FIX32 = 7, TWTY_STR32 = 9, TWTY_STR64 = 10, TWTY_STR128 = 11, TWTY_STR255 = 12 };
enum { TWRC_SUCCESS = 0, TWRC_FAILURE = 1, TWRC_CANCEL = 3, TWRC_XFERDONE = 6 };
enum { TWCC_SUCCESS = 0, TWCC_BUMMER = 1, TWCC_LOWMEMORY = 2, TWCC_NODS = 3, TWCC_OPERATIONERROR = 5,
       TWCC_BADCAP = 6, TWCC_BADVALUE = 10, TWCC_SEQERROR = 11, TWCC_CAPUNSUPPORTED = 13,
       TWCC_CAPBADOPERATION = 14, TWCC_FILENOTFOUND = 18, TWCC_FILEWRITEERROR = 22 };
enum { MSG_GET = 1, MSG_GETCURRENT = 2, MSG_GETDEFAULT = 3 };
enum { ONE = 1, ENUM = 2, RANGE = 3 };
enum { TWPT_BW = 0, TWPT_GRAY = 1, TWPT_RGB = 2 };
enum { TWUN_INCHES = 0, TWUN_CENTIMETERS = 1, TWUN_PIXELS = 5 };
enum { TWSX_NATIVE = 0, TWSX_FILE = 1, TWSX_MEMORY = 2 };
enum { TWFF_TIFF = 0, TWFF_BMP = 2 };

#define CAP_XFERCOUNT 0x0001
#define ICAP_COMPRESSION 0x0100
#define ICAP_PIXELTYPE 0x0101
#define ICAP_UNITS 0x0102
#define ICAP_XFERMECH 0x0103
#define CAP_AUTHOR 0x1000
#define CAP_CAPTION 0x1001
#define CAP_FEEDERENABLED 0x1002
#define CAP_FEEDERLOADED 0x1003
#define CAP_SUPPORTEDCAPS 0x1005
#define CAP_AUTOFEED 0x1007
#define CAP_INDICATORS 0x100B
#define CAP_UICONTROLLABLE 0x100E
#define CAP_DEVICEONLINE 0x100F
#define CAP_AUTOSCAN 0x1010
#define CAP_DUPLEX 0x1012
#define CAP_DUPLEXENABLED 0x1013
#define CAP_CAMERAPREVIEWUI 0x1021
#define ICAP_AUTOBRIGHT 0x1100
#define ICAP_BRIGHTNESS 0x1101
#define ICAP_CONTRAST 0x1103
#define ICAP_IMAGEFILEFORMAT 0x110C
#define ICAP_PHYSICALWIDTH 0x1111
#define ICAP_PHYSICALHEIGHT 0x1112
#define ICAP_XRESOLUTION 0x1118
#define ICAP_YRESOLUTION 0x1119
#define ICAP_PIXELFLAVOR 0x111F
#define ICAP_PLANARCHUNKY 0x1120
#define ICAP_SUPPORTEDSIZES 0x1122
#define ICAP_THRESHOLD 0x1123
#define ICAP_BITDEPTH 0x112B
#define ICAP_BITDEPTHREDUCTION 0x112C
#define ICAP_AUTOMATICBORDERDETECTION 0x1150
#define ICAP_AUTOMATICDESKEW 0x1151
#define ICAP_AUTOMATICROTATE 0x1152

#define MAXVALS 16
#define MAXCAPS 48
#define MAXLOAD 4096

typedef struct {
    int id, type, container, readonly;
    double cur, def, vals[MAXVALS];
    int nvals;
    double min, max, step;
    char scur[256], sdef[256];
} cap_t;

typedef struct {
    const char *key, *name, *family, *manufacturer, *info;
    int major, minor, language, country;
    int scanner; /* 1: flatbed + feeder scanner, 0: camera */
} source_def;

static const source_def SOURCE_DEFS[] = {
    { "scanner", "TorsaLio Stand-in Scanner", "Flatbed and ADF", "TorsaLio Stand-ins", "2.1 stand-in scanner", 2, 1, 2, 1, 1 },
    { "camera", "TorsaLio Stand-in Camera", "Camera", "TorsaLio Stand-ins", "1.0 stand-in camera", 1, 0, 2, 1, 0 },
};

/* ---------- session state ---------- */
static int g_state = 1;
static int g_rc = TWRC_SUCCESS, g_cc = TWCC_SUCCESS;
static int g_hide_ui = 0, g_modal_ui = 0, g_multi = 0, g_autoclose = 0, g_xfer_mode = TWSX_NATIVE;
static int g_last_mode = TWSX_NATIVE, g_user_closed = 0, g_xfer_fail = 0, g_last_raw = 0;
static int g_raw_w, g_raw_h, g_raw_stride, g_raw_bpp;
static double g_raw_rx, g_raw_ry;
static char g_file_path[1024] = "";
static FILE *g_log = NULL;
static char g_app[512] = "";

/* the source list as the manager sees it */
static const source_def *g_list[8];
static int g_nlist = 0;
static int g_cur_name, g_cur_family, g_cur_manu, g_cur_ver; /* First/Next cursors */
static char g_empty[1] = "";

/* the open source */
static const source_def *g_src = NULL;
static cap_t g_caps[MAXCAPS];
static int g_ncaps = 0;
static double g_frame[4];  /* left, top, right, bottom in inches */
static int g_sheets = 0, g_pending = 0, g_back_next = 0, g_page_no = 0, g_stop_feeder = 0;

/* last load of capability values */
static double g_load[MAXLOAD];
static char g_loads[MAXVALS][256];
static int g_nload = 0;
static double g_load_cur, g_load_min, g_load_max, g_load_step;
static char g_load_scur[256];

static void logf_(const char *fmt, ...)
{
    if (!g_log) return;
    va_list ap;
    va_start(ap, fmt);
    vfprintf(g_log, fmt, ap);
    va_end(ap);
    fputc('\n', g_log);
    fflush(g_log);
}

static int ok(void) { g_rc = TWRC_SUCCESS; g_cc = TWCC_SUCCESS; return 1; }
static int fail(int cc) { g_rc = TWRC_FAILURE; g_cc = cc; logf_("failure, condition %d", cc); return 0; }

static int env_flag(const char *name)
{
    const char *v = getenv(name);
    return v && strcmp(v, "1") == 0;
}

static void build_list(void)
{
    const char *s = getenv("TWAIN_STANDIN_SOURCES");
    g_nlist = 0;
    if (!s || !*s) {
        g_list[g_nlist++] = &SOURCE_DEFS[0];
        g_list[g_nlist++] = &SOURCE_DEFS[1];
        return;
    }
    char buf[256];
    snprintf(buf, sizeof buf, "%s", s);
    for (char *tok = strtok(buf, ", "); tok && g_nlist < 8; tok = strtok(NULL, ", "))
        for (size_t i = 0; i < sizeof SOURCE_DEFS / sizeof SOURCE_DEFS[0]; i++)
            if (strcasecmp(tok, SOURCE_DEFS[i].key) == 0) g_list[g_nlist++] = &SOURCE_DEFS[i];
}

/* ---------- capabilities ---------- */
static cap_t *find_cap(int id)
{
    for (int i = 0; i < g_ncaps; i++) if (g_caps[i].id == id) return &g_caps[i];
    return NULL;
}

static cap_t *add_cap(int id, int type, int container, double def)
{
    cap_t *c = &g_caps[g_ncaps++];
    memset(c, 0, sizeof *c);
    c->id = id; c->type = type; c->container = container; c->cur = c->def = def;
    return c;
}

static void cap_enum(int id, int type, double def, int n, const double *vals)
{
    cap_t *c = add_cap(id, type, ENUM, def);
    c->nvals = n;
    memcpy(c->vals, vals, n * sizeof(double));
}

static void cap_range(int id, double def, double min, double max, double step)
{
    cap_t *c = add_cap(id, TWTY_FIX32, RANGE, def);
    c->min = min; c->max = max; c->step = step;
}

static void cap_bool(int id, double def, int readonly)
{
    static const double b[] = { 0, 1 };
    cap_enum(id, TWTY_BOOL, def, 2, b);
    find_cap(id)->readonly = readonly;
}

static void cap_str(int id, int type, const char *def)
{
    cap_t *c = add_cap(id, type, ONE, 0);
    snprintf(c->scur, sizeof c->scur, "%s", def);
    snprintf(c->sdef, sizeof c->sdef, "%s", def);
}

static double phys_w(void) { return g_src && g_src->scanner ? 8.5 : 320.0 / 72.0; }
static double phys_h(void) { return g_src && g_src->scanner ? 11.69 : 240.0 / 72.0; }

static void full_frame(void) { g_frame[0] = 0; g_frame[1] = 0; g_frame[2] = phys_w(); g_frame[3] = phys_h(); }

static void bitdepth_for_pixeltype(int pt)
{
    cap_t *bd = find_cap(ICAP_BITDEPTH);
    double v = pt == TWPT_BW ? 1 : pt == TWPT_GRAY ? 8 : 24;
    bd->vals[0] = v; bd->nvals = 1; bd->cur = v; bd->def = v;
}

static void load_caps(void)
{
    g_ncaps = 0;
    int sc = g_src->scanner;
    static const double pts_s[] = { TWPT_BW, TWPT_GRAY, TWPT_RGB }, pts_c[] = { TWPT_RGB };
    static const double res_s[] = { 75, 100, 150, 200, 300, 600 }, res_c[] = { 72 };
    static const double units[] = { TWUN_INCHES, TWUN_CENTIMETERS, TWUN_PIXELS };
    static const double mech[] = { TWSX_NATIVE, TWSX_FILE, TWSX_MEMORY };
    static const double ff[] = { TWFF_TIFF, TWFF_BMP };
    static const double none[] = { 0 }, one[] = { 1 };
    static const double sizes[] = { 0, 1, 3, 4, 5 }; /* none, A4, US letter, US legal, A5 */
    static const double bd[] = { 24 };

    add_cap(CAP_XFERCOUNT, TWTY_INT16, ONE, -1);
    cap_enum(ICAP_COMPRESSION, TWTY_UINT16, 0, 1, none);
    cap_enum(ICAP_PIXELTYPE, TWTY_UINT16, TWPT_RGB, sc ? 3 : 1, sc ? pts_s : pts_c);
    cap_enum(ICAP_BITDEPTH, TWTY_UINT16, 24, 1, bd);
    cap_enum(ICAP_UNITS, TWTY_UINT16, TWUN_INCHES, 3, units);
    cap_enum(ICAP_XFERMECH, TWTY_UINT16, TWSX_NATIVE, 3, mech);
    cap_enum(ICAP_IMAGEFILEFORMAT, TWTY_UINT16, TWFF_BMP, 2, ff);
    cap_enum(ICAP_XRESOLUTION, TWTY_FIX32, sc ? 100 : 72, sc ? 6 : 1, sc ? res_s : res_c);
    cap_enum(ICAP_YRESOLUTION, TWTY_FIX32, sc ? 100 : 72, sc ? 6 : 1, sc ? res_s : res_c);
    cap_enum(ICAP_PIXELFLAVOR, TWTY_UINT16, 0, 1, none);
    cap_enum(ICAP_PLANARCHUNKY, TWTY_UINT16, 0, 1, none);
    cap_enum(ICAP_BITDEPTHREDUCTION, TWTY_UINT16, 0, 1, none);
    add_cap(ICAP_PHYSICALWIDTH, TWTY_FIX32, ONE, phys_w())->readonly = 1;
    add_cap(ICAP_PHYSICALHEIGHT, TWTY_FIX32, ONE, phys_h())->readonly = 1;
    cap_bool(CAP_INDICATORS, 1, 0);
    cap_bool(CAP_UICONTROLLABLE, 1, 1);
    cap_bool(CAP_DEVICEONLINE, 1, 1);
    cap_bool(ICAP_AUTOBRIGHT, 0, 0);
    cap_range(ICAP_BRIGHTNESS, 0, -1000, 1000, 1);
    cap_range(ICAP_CONTRAST, 0, -1000, 1000, 1);
    cap_str(CAP_AUTHOR, TWTY_STR128, "");
    cap_str(CAP_CAPTION, TWTY_STR255, "");
    if (sc) {
        cap_range(ICAP_THRESHOLD, 128, 0, 255, 1);
        cap_enum(ICAP_SUPPORTEDSIZES, TWTY_UINT16, 0, 5, sizes);
        cap_bool(CAP_FEEDERENABLED, 0, 0);
        cap_bool(CAP_FEEDERLOADED, 0, 1);
        cap_bool(CAP_AUTOFEED, 0, 0);
        cap_bool(CAP_AUTOSCAN, 0, 0);
        cap_enum(CAP_DUPLEX, TWTY_UINT16, 1, 1, one); /* one-pass duplex */
        cap_bool(CAP_DUPLEXENABLED, 0, 0);
        cap_bool(ICAP_AUTOMATICBORDERDETECTION, 0, 0);
        cap_bool(ICAP_AUTOMATICDESKEW, 0, 0);
        cap_bool(ICAP_AUTOMATICROTATE, 0, 0);
    } else {
        cap_bool(CAP_CAMERAPREVIEWUI, 1, 1);
    }
    /* CAP_SUPPORTEDCAPS lists every capability above, itself included */
    cap_t *sup = add_cap(CAP_SUPPORTEDCAPS, TWTY_UINT16, ENUM, 0);
    sup->readonly = 1;
    sup->nvals = 0;
}

/* Values that follow the state of the device rather than a stored setting. */
static void refresh_dynamic(cap_t *c)
{
    if (c->id == CAP_FEEDERLOADED) c->cur = g_sheets > 0 || g_back_next;
    if (c->id == ICAP_PHYSICALWIDTH || c->id == ICAP_PHYSICALHEIGHT) {
        double inches = c->id == ICAP_PHYSICALWIDTH ? phys_w() : phys_h();
        int u = (int)find_cap(ICAP_UNITS)->cur;
        double res = find_cap(c->id == ICAP_PHYSICALWIDTH ? ICAP_XRESOLUTION : ICAP_YRESOLUTION)->cur;
        c->cur = u == TWUN_CENTIMETERS ? inches * 2.54 : u == TWUN_PIXELS ? floor(inches * res + 0.5) : inches;
    }
}

static int cap_is_string(const cap_t *c) { return c->type >= TWTY_STR32 && c->type <= TWTY_STR255; }

static int cap_value_ok(const cap_t *c, double v)
{
    switch (c->container) {
    case ENUM:
        for (int i = 0; i < c->nvals; i++) if (fabs(c->vals[i] - v) < 1e-6) return 1;
        return 0;
    case RANGE:
        if (v < c->min - 1e-6 || v > c->max + 1e-6) return 0;
        if (c->step > 0) { double k = (v - c->min) / c->step; return fabs(k - floor(k + 0.5)) < 1e-4; }
        return 1;
    default:
        if (c->id == CAP_XFERCOUNT) return v == -1 || (v >= 1 && v <= 32767);
        return 1;
    }
}

/* Sets a numeric capability, with what follows from it. */
static int set_cap(int id, double v)
{
    if (g_state < 4) return fail(TWCC_SEQERROR);
    if (g_state > 4) return fail(TWCC_SEQERROR); /* capabilities are negotiated in state 4 */
    cap_t *c = find_cap(id);
    if (!c) return fail(TWCC_CAPUNSUPPORTED);
    if (c->readonly || cap_is_string(c)) return fail(TWCC_CAPBADOPERATION);
    if (c->container == RANGE && c->step > 0 && v >= c->min && v <= c->max)
        v = c->min + floor((v - c->min) / c->step + 0.5) * c->step; /* a source rounds to its step */
    if (!cap_value_ok(c, v)) return fail(TWCC_BADVALUE);
    c->cur = v;
    if (id == ICAP_XFERMECH) g_xfer_mode = (int)v;
    if (id == ICAP_PIXELTYPE) bitdepth_for_pixeltype((int)v);
    if (id == CAP_FEEDERENABLED) g_back_next = 0;
    logf_("set cap 0x%04x = %g", id, v);
    return ok();
}

static double fix32_to_double(int32_t v)
{
    int16_t whole = (int16_t)(v & 0xffff);
    uint16_t frac = (uint16_t)((uint32_t)v >> 16);
    return whole + frac / 65536.0;
}

static int32_t double_to_fix32(double d)
{
    int32_t value = (int32_t)(d * 65536.0 + (d < 0 ? -0.5 : 0.5));
    int16_t whole = (int16_t)(value >> 16);
    uint16_t frac = (uint16_t)(value & 0xffff);
    return (int32_t)((uint16_t)whole | ((uint32_t)frac << 16));
}

static double decode_value(int type, int32_t v)
{
    switch (type) {
    case TWTY_FIX32: return fix32_to_double(v);
    case TWTY_INT8: return (int8_t)v;
    case TWTY_INT16: return (int16_t)v;
    case TWTY_UINT8: return (uint8_t)v;
    case TWTY_UINT16: return (uint16_t)v;
    case TWTY_UINT32: return (uint32_t)v;
    case TWTY_BOOL: return v != 0;
    default: return v;
    }
}

/* ---------- pages ---------- */
static const char *GLYPHS[] = {  /* 5x7 font: character, then 7 rows of 5 bits */
    "0\x0e\x11\x13\x15\x19\x11\x0e", "1\x04\x0c\x04\x04\x04\x04\x0e", "2\x0e\x11\x01\x02\x04\x08\x1f",
    "3\x1f\x02\x04\x02\x01\x11\x0e", "4\x02\x06\x0a\x12\x1f\x02\x02", "5\x1f\x10\x1e\x01\x01\x11\x0e",
    "6\x06\x08\x10\x1e\x11\x11\x0e", "7\x1f\x01\x02\x04\x08\x08\x08", "8\x0e\x11\x11\x0e\x11\x11\x0e",
    "9\x0e\x11\x11\x0f\x01\x02\x0c", "P\x1e\x11\x11\x1e\x10\x10\x10", "A\x0e\x11\x11\x1f\x11\x11\x11",
    "G\x0e\x11\x10\x17\x11\x11\x0f", "E\x1f\x10\x10\x1e\x10\x10\x1f", "F\x1f\x10\x10\x1e\x10\x10\x10",
    "R\x1e\x11\x11\x1e\x14\x12\x11", "O\x0e\x11\x11\x11\x11\x11\x0e", "N\x11\x19\x15\x13\x11\x11\x11",
    "T\x1f\x04\x04\x04\x04\x04\x04", "B\x1e\x11\x11\x1e\x11\x11\x1e", "C\x0e\x11\x10\x10\x10\x11\x0e",
    "K\x11\x12\x14\x18\x14\x12\x11", "D\x1e\x11\x11\x11\x11\x11\x1e", "L\x10\x10\x10\x10\x10\x10\x1f",
    "M\x11\x1b\x15\x15\x11\x11\x11", "I\x0e\x04\x04\x04\x04\x04\x0e", "S\x0f\x10\x10\x0e\x01\x01\x1e",
    "H\x11\x11\x11\x1f\x11\x11\x11", "U\x11\x11\x11\x11\x11\x11\x0e", "W\x11\x11\x11\x15\x15\x15\x0a",
};

typedef struct { int w, h; uint8_t *rgb; } canvas_t; /* top-down RGB */

static void fill(canvas_t *cv, int x0, int y0, int x1, int y1, uint8_t r, uint8_t g, uint8_t b)
{
    if (x0 < 0) x0 = 0;
    if (y0 < 0) y0 = 0;
    if (x1 > cv->w) x1 = cv->w;
    if (y1 > cv->h) y1 = cv->h;
    for (int y = y0; y < y1; y++)
        for (int x = x0; x < x1; x++) {
            uint8_t *p = cv->rgb + ((size_t)y * cv->w + x) * 3;
            p[0] = r; p[1] = g; p[2] = b;
        }
}

static void text(canvas_t *cv, int x, int y, int scale, const char *s)
{
    for (; *s; s++, x += 6 * scale) {
        for (size_t g = 0; g < sizeof GLYPHS / sizeof GLYPHS[0]; g++) {
            if (GLYPHS[g][0] != *s) continue;
            for (int row = 0; row < 7; row++)
                for (int col = 0; col < 5; col++)
                    if (GLYPHS[g][1 + row] & (0x10 >> col))
                        fill(cv, x + col * scale, y + row * scale, x + (col + 1) * scale, y + (row + 1) * scale, 0, 0, 0);
        }
    }
}

static canvas_t draw_page(int w, int h, double xres, const char *label)
{
    canvas_t cv = { w, h, malloc((size_t)w * h * 3) };
    if (!cv.rgb) return cv;
    memset(cv.rgb, 255, (size_t)w * h * 3);
    int m = (int)(xres / 4), t = xres / 50 > 1 ? (int)(xres / 50) : 1;
    fill(&cv, m, m, w - m, m + t, 0, 0, 0);
    fill(&cv, m, h - m - t, w - m, h - m, 0, 0, 0);
    fill(&cv, m, m, m + t, h - m, 0, 0, 0);
    fill(&cv, w - m - t, m, w - m, h - m, 0, 0, 0);
    int scale = (int)(xres / 15) > 1 ? (int)(xres / 15) : 1;
    text(&cv, m * 2, m * 2, scale, label);
    for (int y = m * 2 + 12 * scale; y < h - m * 2; y += (int)(xres / 3) + 1)
        fill(&cv, m * 2, y, w - m * 2, y + (t > 1 ? t / 2 : 1), 96, 96, 96);
    fill(&cv, w - m * 3, m * 2, w - m * 2, m * 3, 220, 0, 0);
    return cv;
}

static uint8_t gray_of(const uint8_t *p) { return (uint8_t)((p[0] * 299 + p[1] * 587 + p[2] * 114) / 1000); }

/* Packs a row in the output bit depth; rows of 24-bit output are BGR, as in DIBs. */
static void pack_row(const canvas_t *cv, int y, int bpp, int threshold, uint8_t *out, int stride)
{
    memset(out, 0, stride);
    const uint8_t *src = cv->rgb + (size_t)y * cv->w * 3;
    for (int x = 0; x < cv->w; x++, src += 3) {
        if (bpp == 24) { out[x * 3] = src[2]; out[x * 3 + 1] = src[1]; out[x * 3 + 2] = src[0]; }
        else if (bpp == 8) out[x] = gray_of(src);
        else if (gray_of(src) >= threshold) out[x >> 3] |= (uint8_t)(0x80 >> (x & 7)); /* 1 = white */
    }
}

typedef struct { int w, h, bpp, stride, threshold; double xres, yres; canvas_t cv; } page_t;

static int make_page(page_t *pg, const char *label)
{
    double xres = find_cap(ICAP_XRESOLUTION)->cur, yres = find_cap(ICAP_YRESOLUTION)->cur;
    pg->xres = xres; pg->yres = yres;
    pg->w = (int)floor((g_frame[2] - g_frame[0]) * xres + 0.5);
    pg->h = (int)floor((g_frame[3] - g_frame[1]) * yres + 0.5);
    if (pg->w < 1) pg->w = 1;
    if (pg->h < 1) pg->h = 1;
    pg->bpp = (int)find_cap(ICAP_BITDEPTH)->cur;
    pg->stride = ((pg->w * pg->bpp + 31) / 32) * 4;
    cap_t *th = find_cap(ICAP_THRESHOLD);
    pg->threshold = th ? (int)th->cur : 128;
    pg->cv = draw_page(pg->w, pg->h, xres, label);
    return pg->cv.rgb != NULL;
}

static void put16(uint8_t *p, uint16_t v) { p[0] = v; p[1] = v >> 8; }
static void put32(uint8_t *p, uint32_t v) { p[0] = v; p[1] = v >> 8; p[2] = v >> 16; p[3] = v >> 24; }

/* A packed DIB: BITMAPINFOHEADER, palette, bottom-up bits. */
static uint8_t *make_dib(const page_t *pg, size_t *size)
{
    int ncolors = pg->bpp == 1 ? 2 : pg->bpp == 8 ? 256 : 0;
    size_t hdr = 40 + ncolors * 4, bits = (size_t)pg->stride * pg->h;
    uint8_t *dib = calloc(1, hdr + bits);
    if (!dib) return NULL;
    put32(dib, 40);
    put32(dib + 4, pg->w);
    put32(dib + 8, pg->h);
    put16(dib + 12, 1);
    put16(dib + 14, pg->bpp);
    put32(dib + 20, (uint32_t)bits);
    put32(dib + 24, (uint32_t)floor(pg->xres * 10000 / 254 + 0.5));
    put32(dib + 28, (uint32_t)floor(pg->yres * 10000 / 254 + 0.5));
    put32(dib + 32, ncolors);
    for (int i = 0; i < ncolors; i++) {
        uint8_t v = ncolors == 2 ? (uint8_t)(i * 255) : (uint8_t)i; /* 0 = black */
        dib[40 + i * 4] = dib[41 + i * 4] = dib[42 + i * 4] = v;
    }
    for (int y = 0; y < pg->h; y++)
        pack_row(&pg->cv, y, pg->bpp, pg->threshold, dib + hdr + (size_t)(pg->h - 1 - y) * pg->stride, pg->stride);
    *size = hdr + bits;
    return dib;
}

static int write_bmp(const page_t *pg, const char *path)
{
    size_t size;
    uint8_t *dib = make_dib(pg, &size);
    if (!dib) return 0;
    int ncolors = pg->bpp == 1 ? 2 : pg->bpp == 8 ? 256 : 0;
    uint8_t fh[14] = { 'B', 'M' };
    put32(fh + 2, (uint32_t)(14 + size));
    put32(fh + 10, 14 + 40 + ncolors * 4);
    FILE *f = fopen(path, "wb");
    int r = f && fwrite(fh, 1, 14, f) == 14 && fwrite(dib, 1, size, f) == size;
    if (f && fclose(f) != 0) r = 0;
    free(dib);
    return r;
}

/* An uncompressed single-page baseline TIFF, one strip. */
static int write_tiff(const page_t *pg, const char *path)
{
    int spp = pg->bpp == 24 ? 3 : 1, bps = pg->bpp == 24 ? 8 : pg->bpp;
    int rowbytes = (pg->w * pg->bpp + 7) / 8;
    size_t bits = (size_t)rowbytes * pg->h;
    enum { NTAGS = 12 };
    uint32_t ifd = 8, extra = ifd + 2 + NTAGS * 12 + 4; /* bits-per-sample[3], 2 rationals */
    uint32_t bps_off = extra, xres_off = extra + 8, yres_off = extra + 16, data_off = extra + 24;
    uint8_t head[512];
    memset(head, 0, sizeof head);
    head[0] = 'I'; head[1] = 'I'; put16(head + 2, 42); put32(head + 4, ifd);
    put16(head + ifd, NTAGS);
    uint8_t *t = head + ifd + 2;
    int n = 0;
#define TAG(id, type, count, value) do { put16(t + n * 12, id); put16(t + n * 12 + 2, type); put32(t + n * 12 + 4, count); \
        if (type == 3 && (count) == 1) put16(t + n * 12 + 8, value); else put32(t + n * 12 + 8, value); n++; } while (0)
    TAG(256, 4, 1, pg->w);
    TAG(257, 4, 1, pg->h);
    if (spp == 3) TAG(258, 3, 3, bps_off); else TAG(258, 3, 1, bps);
    TAG(259, 3, 1, 1);
    TAG(262, 3, 1, spp == 3 ? 2 : 1);           /* RGB or BlackIsZero */
    TAG(273, 4, 1, data_off);
    TAG(277, 3, 1, spp);
    TAG(278, 4, 1, pg->h);
    TAG(279, 4, 1, (uint32_t)bits);
    TAG(282, 5, 1, xres_off);
    TAG(283, 5, 1, yres_off);
    TAG(296, 3, 1, 2);                           /* inches */
#undef TAG
    put32(t + n * 12, 0);
    put16(head + bps_off, 8); put16(head + bps_off + 2, 8); put16(head + bps_off + 4, 8);
    put32(head + xres_off, (uint32_t)pg->xres); put32(head + xres_off + 4, 1);
    put32(head + yres_off, (uint32_t)pg->yres); put32(head + yres_off + 4, 1);
    FILE *f = fopen(path, "wb");
    if (!f) return 0;
    int r = fwrite(head, 1, data_off, f) == data_off;
    uint8_t *row = malloc(pg->stride);
    for (int y = 0; r && row && y < pg->h; y++) {
        pack_row(&pg->cv, y, pg->bpp, pg->threshold, row, pg->stride);
        if (pg->bpp == 24) /* TIFF wants RGB */
            for (int x = 0; x < pg->w; x++) { uint8_t c = row[x * 3]; row[x * 3] = row[x * 3 + 2]; row[x * 3 + 2] = c; }
        r = fwrite(row, 1, rowbytes, f) == (size_t)rowbytes;
    }
    if (!row) r = 0;
    free(row);
    if (fclose(f) != 0) r = 0;
    return r;
}

/* ---------- state transitions ---------- */
static void disable_source(void)
{
    if (g_state >= 5) { g_state = 4; g_pending = 0; logf_("source disabled, state 4"); }
}

static int close_source(void)
{
    if (g_state < 4) return fail(TWCC_SEQERROR);
    disable_source();
    logf_("source closed: %s", g_src->name);
    g_src = NULL;
    g_state = 3;
    return ok();
}

static int open_source(const source_def *s)
{
    if (g_state < 3) return fail(TWCC_SEQERROR);
    if (g_state >= 4) {
        if (g_src == s) return ok();
        return fail(TWCC_SEQERROR); /* one source at a time */
    }
    g_src = s;
    load_caps();
    full_frame();
    bitdepth_for_pixeltype(TWPT_RGB);
    if (s->scanner) {
        const char *p = getenv("TWAIN_STANDIN_FEEDER_PAGES");
        g_sheets = p && *p ? atoi(p) : 3;
        if (g_sheets < 0) g_sheets = 0;
    } else g_sheets = 0;
    g_back_next = 0; g_page_no = 0; g_stop_feeder = 0; g_pending = 0;
    find_cap(ICAP_XFERMECH)->cur = g_xfer_mode;
    g_state = 4;
    logf_("source opened: %s, state 4", s->name);
    return ok();
}

static const source_def *default_source(void)
{
    build_list();
    const char *d = getenv("TWAIN_STANDIN_DEFAULT");
    for (int i = 0; d && i < g_nlist; i++) if (strcmp(g_list[i]->name, d) == 0) return g_list[i];
    return g_nlist ? g_list[0] : NULL;
}

static int open_manager(void)
{
    if (g_state < 2) g_state = 2;
    if (g_state < 3) { g_state = 3; build_list(); logf_("source manager opened, state 3"); }
    return ok();
}

/* How many images the enabled source has ready. */
static int images_ready(void)
{
    cap_t *fe = find_cap(CAP_FEEDERENABLED);
    int count = (int)find_cap(CAP_XFERCOUNT)->cur;
    int avail;
    if (fe && (int)fe->cur) {
        int duplex = (int)find_cap(CAP_DUPLEXENABLED)->cur;
        avail = g_sheets * (duplex ? 2 : 1) + (g_back_next ? 1 : 0);
    } else avail = 1;
    if (count > 0 && count < avail) avail = count;
    return avail;
}

/* Takes the next side from the feeder (or the flatbed) and names it. */
static void feed(char *label, size_t n)
{
    cap_t *fe = find_cap(CAP_FEEDERENABLED);
    g_page_no++;
    if (!fe || !(int)fe->cur) { snprintf(label, n, "PAGE %d", g_page_no); return; }
    if (g_back_next) { g_back_next = 0; snprintf(label, n, "PAGE %d BACK", g_page_no); return; }
    g_sheets--;
    g_back_next = (int)find_cap(CAP_DUPLEXENABLED)->cur;
    snprintf(label, n, g_back_next ? "PAGE %d FRONT" : "PAGE %d", g_page_no);
}

static void end_transfer(void)
{
    g_pending--;
    if (g_stop_feeder) { g_pending = 0; g_stop_feeder = 0; }
    if (!g_multi) g_pending = 0; /* one image per acquisition: the rest are aborted */
    if (g_pending > 0) { g_state = 6; logf_("transfer done, %d pending, state 6", g_pending); return; }
    g_state = 5;
    disable_source();
    if (g_autoclose) close_source();
}

EXPORT void *GDTWAIN_AcquireNative(void *hwnd)
{
    (void)hwnd;
    g_user_closed = 0; g_xfer_fail = 0; g_last_raw = 0;
    if (g_state < 3) open_manager();
    if (g_state < 4) {
        const source_def *s = default_source();
        if (!s) { fail(TWCC_NODS); return NULL; }
        if (!open_source(s)) return NULL;
    }
    if (g_state == 4) {
        int mode = (int)find_cap(ICAP_XFERMECH)->cur;
        g_state = 5;
        logf_("source enabled (%s UI), state 5", g_hide_ui ? "hidden" : "shown");
        if (!g_hide_ui && env_flag("TWAIN_STANDIN_CANCEL")) {
            /* the user closed the source's window */
            g_user_closed = 1;
            disable_source();
            g_rc = TWRC_CANCEL; g_cc = TWCC_SUCCESS;
            g_last_mode = mode;
            return NULL;
        }
        g_pending = images_ready();
        if (g_pending <= 0) {
            g_xfer_fail = 1;
            disable_source();
            g_last_mode = mode;
            fail(TWCC_OPERATIONERROR); /* nothing in the feeder */
            return NULL;
        }
        g_state = 6;
    }
    if (g_state != 6) { fail(TWCC_SEQERROR); return NULL; }
    int mode = (int)find_cap(ICAP_XFERMECH)->cur;
    g_last_mode = mode;
    g_state = 7;
    char label[64];
    feed(label, sizeof label);
    page_t pg;
    void *result = NULL;
    if (!make_page(&pg, label)) {
        g_xfer_fail = 1;
        fail(TWCC_LOWMEMORY);
    } else if (mode == TWSX_FILE) {
        char path[1100];
        snprintf(path, sizeof path, "%s_", g_file_path);
        int fmt = (int)find_cap(ICAP_IMAGEFILEFORMAT)->cur;
        if (!(fmt == TWFF_TIFF ? write_tiff(&pg, path) : write_bmp(&pg, path))) { g_xfer_fail = 1; fail(TWCC_FILEWRITEERROR); }
        else { ok(); logf_("transferred %s to file %s", label, path); }
    } else if (mode == TWSX_MEMORY) {
        uint8_t *raw = malloc((size_t)pg.stride * pg.h);
        if (!raw) { g_xfer_fail = 1; fail(TWCC_LOWMEMORY); }
        else {
            for (int y = 0; y < pg.h; y++) pack_row(&pg.cv, y, pg.bpp, pg.threshold, raw + (size_t)y * pg.stride, pg.stride);
            g_last_raw = 1;
            g_raw_w = pg.w; g_raw_h = pg.h; g_raw_stride = pg.stride; g_raw_bpp = pg.bpp;
            g_raw_rx = pg.xres; g_raw_ry = pg.yres;
            result = raw;
            ok();
            logf_("transferred %s to memory", label);
        }
    } else {
        size_t size;
        result = make_dib(&pg, &size);
        if (!result) { g_xfer_fail = 1; fail(TWCC_LOWMEMORY); }
        else { ok(); logf_("transferred %s as DIB (%dx%d, %d bpp)", label, pg.w, pg.h, pg.bpp); }
    }
    free(pg.cv.rgb);
    end_transfer();
    if (!g_xfer_fail) g_rc = TWRC_SUCCESS;
    return result;
}

/* ---------- exported API: session ---------- */
EXPORT int GDTWAIN_GetVersion(void) { return 644; }
EXPORT int GDTWAIN_IsAvailable(void) { return 1; }
EXPORT int GDTWAIN_State(void) { return g_state; }
EXPORT int GDTWAIN_LoadSourceManager(void) { if (g_state < 2) g_state = 2; return ok(); }
EXPORT int GDTWAIN_OpenSourceManager(void *hwnd) { (void)hwnd; return open_manager(); }

EXPORT int GDTWAIN_CloseSourceManager(void *hwnd)
{
    (void)hwnd;
    if (g_state < 3) return fail(TWCC_SEQERROR);
    if (g_state >= 4) close_source();
    g_state = 2;
    logf_("source manager closed, state 2");
    return ok();
}

EXPORT int GDTWAIN_UnloadSourceManager2(void *hwnd)
{
    if (g_state >= 3) GDTWAIN_CloseSourceManager(hwnd);
    g_state = 1;
    return ok();
}

EXPORT void GDTWAIN_RegisterApp(int major, int minor, int language, int country, const char *version,
                                const char *company, const char *family, const char *product)
{
    snprintf(g_app, sizeof g_app, "%s %s (%s) %d.%d %s lang %d country %d", company ? company : "", product ? product : "",
             family ? family : "", major, minor, version ? version : "", language, country);
    logf_("application: %s", g_app);
}

EXPORT void GDTWAIN_SetHideUI(int v) { g_hide_ui = v != 0; }
EXPORT int GDTWAIN_GetHideUI(void) { return g_hide_ui; }
EXPORT void GDTWAIN_SetModalUI(int v) { g_modal_ui = v != 0; }
EXPORT int GDTWAIN_GetModalUI(void) { return g_modal_ui; }
EXPORT void GDTWAIN_SetDebugMode(int v) { (void)v; }
EXPORT void GDTWAIN_SetShowUnknownMessages(int v) { (void)v; }
EXPORT void GDTWAIN_SetShowError(int v) { (void)v; }
EXPORT void GDTWAIN_Unlock(double a, double b, double c, double d) { (void)a; (void)b; (void)c; (void)d; }
EXPORT void GDTWAIN_SetMultiTransfer(int v) { g_multi = v != 0; }
EXPORT void GDTWAIN_AutoSourceClose(int v) { g_autoclose = v != 0; }
EXPORT void GDTWAIN_EnableDirectTransfer(int v) { (void)v; }
EXPORT void GDTWAIN_SetDSMPath(const char *p) { (void)p; }
EXPORT int GDTWAIN_SetInternalBehaviour(int option, int enable) { logf_("internal behaviour %d = %d", option, enable); return ok(); }
EXPORT void GDTWAIN_FreeNative(void *h) { free(h); }
EXPORT void GDTWAIN_Free(void *p) { free(p); }
EXPORT int GDTWAIN_GetLastConditionCode(void) { return g_cc; }
EXPORT int GDTWAIN_GetLastResultCode(void) { return g_rc; }
EXPORT int GDTWAIN_UserClosedSource(void) { return g_user_closed; }
EXPORT int GDTWAIN_XferFail(void) { return g_xfer_fail; }
EXPORT int GDTWAIN_LastTransferMode(void) { return g_last_mode; }
EXPORT int GDTWAIN_LastDibIsRAW(void) { return g_last_raw; }
EXPORT int GDTWAIN_LastRAWWidth(void) { return g_raw_w; }
EXPORT int GDTWAIN_LastRAWHeight(void) { return g_raw_h; }
EXPORT int GDTWAIN_LastRAWStride(void) { return g_raw_stride; }
EXPORT int GDTWAIN_LastRAWBPP(void) { return g_raw_bpp; }
EXPORT double GDTWAIN_LastRAWResX(void) { return g_raw_rx; }
EXPORT double GDTWAIN_LastRAWResY(void) { return g_raw_ry; }
EXPORT void GDTWAIN_SetFilePathTransfer(const char *p) { snprintf(g_file_path, sizeof g_file_path, "%s", p ? p : ""); }
EXPORT const char *GDTWAIN_GetFilePathTransfer(void) { return g_file_path; }
EXPORT int GDTWAIN_ToFix32(double d) { return double_to_fix32(d); }

EXPORT void GDTWAIN_SetTransferMode(int mode)
{
    g_xfer_mode = mode;
    if (g_state == 4) find_cap(ICAP_XFERMECH)->cur = mode;
}

EXPORT int GDTWAIN_StartLog(const char *path)
{
    if (g_log) fclose(g_log);
    g_log = path ? fopen(path, "a") : NULL;
    if (!g_log) return 0;
    logf_("log started");
    return 1;
}

EXPORT void GDTWAIN_StopLog(void)
{
    if (g_log) { logf_("log stopped"); fclose(g_log); g_log = NULL; }
}

/* ---------- sources ---------- */
static const source_def *nth_source(int *cursor, int first)
{
    if (g_state < 3) { fail(TWCC_SEQERROR); return NULL; }
    if (first) { build_list(); *cursor = 0; }
    if (*cursor >= g_nlist) { g_rc = 7; /* TWRC_ENDOFLIST */ return NULL; }
    ok();
    return g_list[(*cursor)++];
}

EXPORT const char *GDTWAIN_GetFirstSourceName(void) { const source_def *s = nth_source(&g_cur_name, 1); return s ? s->name : g_empty; }
EXPORT const char *GDTWAIN_GetNextSourceName(void) { const source_def *s = nth_source(&g_cur_name, 0); return s ? s->name : g_empty; }
EXPORT const char *GDTWAIN_GetFirstSourceFamily(void) { const source_def *s = nth_source(&g_cur_family, 1); return s ? s->family : g_empty; }
EXPORT const char *GDTWAIN_GetNextSourceFamily(void) { const source_def *s = nth_source(&g_cur_family, 0); return s ? s->family : g_empty; }
EXPORT const char *GDTWAIN_GetFirstSourceManufacturer(void) { const source_def *s = nth_source(&g_cur_manu, 1); return s ? s->manufacturer : g_empty; }
EXPORT const char *GDTWAIN_GetNextSourceManufacturer(void) { const source_def *s = nth_source(&g_cur_manu, 0); return s ? s->manufacturer : g_empty; }

static int version_info(int first, int *major, int *minor, int *language, int *country, const char **info)
{
    const source_def *s = nth_source(&g_cur_ver, first);
    if (!s) return 0;
    *major = s->major; *minor = s->minor; *language = s->language; *country = s->country; *info = s->info;
    return 1;
}

EXPORT int GDTWAIN_GetFirstSourceVersionInfo(int *major, int *minor, int *language, int *country, const char **info)
{
    return version_info(1, major, minor, language, country, info);
}

EXPORT int GDTWAIN_GetNextSourceVersionInfo(int *major, int *minor, int *language, int *country, const char **info)
{
    return version_info(0, major, minor, language, country, info);
}

EXPORT const char *GDTWAIN_GetDefaultSourceName(void)
{
    if (g_state < 3) { fail(TWCC_SEQERROR); return g_empty; }
    const source_def *s = default_source();
    if (!s) { fail(TWCC_NODS); return g_empty; }
    ok();
    return s->name;
}

EXPORT const char *GDTWAIN_GetCurrentSourceName(void) { return g_state >= 4 && g_src ? g_src->name : g_empty; }

EXPORT int GDTWAIN_SelectImageSource(void *hwnd)
{
    (void)hwnd;
    open_manager();
    if (g_nlist == 0) return fail(TWCC_NODS);
    if (env_flag("TWAIN_STANDIN_CANCEL")) { g_rc = TWRC_CANCEL; g_cc = TWCC_SUCCESS; return 0; }
    /* The dialog closes with the default source selected: it opens on the next acquisition. */
    return ok();
}

EXPORT int GDTWAIN_OpenDefaultSource2(void *hwnd)
{
    (void)hwnd;
    open_manager();
    if (g_state >= 4) return ok();
    const source_def *s = default_source();
    if (!s) return fail(TWCC_NODS);
    return open_source(s);
}

EXPORT int GDTWAIN_OpenSource2(void *hwnd, const char *name)
{
    (void)hwnd;
    open_manager();
    build_list();
    for (int i = 0; i < g_nlist; i++)
        if (name && strcmp(g_list[i]->name, name) == 0) return open_source(g_list[i]);
    return fail(TWCC_NODS);
}

EXPORT int GDTWAIN_CloseSource(void) { return close_source(); }

EXPORT int GDTWAIN_DisableSource(void)
{
    if (g_state < 5) return fail(TWCC_SEQERROR);
    disable_source();
    return ok();
}

EXPORT int GDTWAIN_SourceSetup(void *hwnd)
{
    (void)hwnd;
    if (g_state != 4) return fail(TWCC_SEQERROR);
    if (env_flag("TWAIN_STANDIN_CANCEL")) { g_rc = TWRC_CANCEL; g_cc = TWCC_SUCCESS; return 0; }
    return ok(); /* the setup window closes with OK and the settings as they are */
}

EXPORT int GDTWAIN_EndXfer(void)
{
    if (g_state < 6) return fail(TWCC_SEQERROR);
    g_state = 7;
    char label[64];
    feed(label, sizeof label); /* the pending image is dropped */
    end_transfer();
    return ok();
}

EXPORT int GDTWAIN_AbortAllPendingXfers(void)
{
    if (g_state < 6) return fail(TWCC_SEQERROR);
    g_pending = 0;
    g_state = 5;
    disable_source();
    if (g_autoclose) close_source();
    return ok();
}

EXPORT int GDTWAIN_StopFeeder(void)
{
    if (g_state < 6 || !find_cap(CAP_FEEDERENABLED) || !(int)find_cap(CAP_FEEDERENABLED)->cur) return fail(TWCC_SEQERROR);
    g_stop_feeder = 1; /* the image in progress is the last one */
    return ok();
}

EXPORT int GDTWAIN_GetPendingXfersCount(void) { return g_state >= 6 ? g_pending : 0; }

/* ---------- capabilities: generic ---------- */
static cap_t *get_cap(int id)
{
    if (g_state < 4) { fail(TWCC_SEQERROR); return NULL; }
    cap_t *c = find_cap(id);
    if (!c) { fail(TWCC_CAPUNSUPPORTED); return NULL; }
    refresh_dynamic(c);
    if (c->id == CAP_SUPPORTEDCAPS) {
        c->nvals = 0;
        for (int i = 0; i < g_ncaps && c->nvals < MAXVALS; i++) c->vals[c->nvals++] = g_caps[i].id;
    }
    return c;
}

EXPORT int GDTWAIN_LoadCapValuesN(int id, int msg)
{
    g_nload = 0;
    cap_t *c = get_cap(id);
    if (!c) return 0;
    if (cap_is_string(c)) { fail(TWCC_BADVALUE); return 0; }
    if (c->id == CAP_SUPPORTEDCAPS) {
        /* the whole list: more than MAXVALS */
        for (int i = 0; i < g_ncaps; i++) g_load[g_nload++] = g_caps[i].id;
    } else if (msg == MSG_GETCURRENT) g_load[g_nload++] = c->cur;
    else if (msg == MSG_GETDEFAULT) g_load[g_nload++] = c->def;
    else if (c->container == ENUM) for (int i = 0; i < c->nvals; i++) g_load[g_nload++] = c->vals[i];
    else if (c->container == RANGE) for (double v = c->min; v <= c->max + 1e-9 && g_nload < MAXLOAD; v += c->step) g_load[g_nload++] = v;
    else g_load[g_nload++] = c->cur;
    g_load_cur = c->cur;
    ok();
    return g_nload;
}

EXPORT int GDTWAIN_LoadCapValuesRangeN(int id)
{
    cap_t *c = get_cap(id);
    if (!c) return 0;
    if (c->container != RANGE) { fail(TWCC_BADVALUE); return 0; }
    g_load_min = c->min; g_load_max = c->max; g_load_step = c->step; g_load_cur = c->cur;
    ok();
    return 1;
}

EXPORT int GDTWAIN_LoadCapValuesS(int id, int msg)
{
    g_nload = 0;
    cap_t *c = get_cap(id);
    if (!c) return 0;
    if (!cap_is_string(c)) { fail(TWCC_BADVALUE); return 0; }
    snprintf(g_loads[0], sizeof g_loads[0], "%s", msg == MSG_GETDEFAULT ? c->sdef : c->scur);
    snprintf(g_load_scur, sizeof g_load_scur, "%s", c->scur);
    g_nload = 1;
    ok();
    return g_nload;
}

EXPORT double GDTWAIN_GetCapValueFromIdx(int idx) { return idx >= 0 && idx < g_nload ? g_load[idx] : 0; }
EXPORT const char *GDTWAIN_GetCapValueFromIdxS(int idx) { return idx >= 0 && idx < g_nload && idx < MAXVALS ? g_loads[idx] : g_empty; }
EXPORT double GDTWAIN_GetLastCapValueCurrent(void) { return g_load_cur; }
EXPORT const char *GDTWAIN_GetLastCapValueCurrentS(void) { return g_load_scur; }
EXPORT double GDTWAIN_GetLastMaxCapValueRange(void) { return g_load_max; }
EXPORT double GDTWAIN_GetLastMinCapValueRange(void) { return g_load_min; }
EXPORT double GDTWAIN_GetLastStepCapValueRange(void) { return g_load_step; }

EXPORT double GDTWAIN_GetCapCurrentNumeric(int id)
{
    cap_t *c = get_cap(id);
    if (!c) return 0;
    if (cap_is_string(c)) { fail(TWCC_BADVALUE); return 0; }
    ok();
    return c->cur;
}

EXPORT double GDTWAIN_GetCapDefaultNumeric(int id)
{
    cap_t *c = get_cap(id);
    if (!c) return 0;
    if (cap_is_string(c)) { fail(TWCC_BADVALUE); return 0; }
    ok();
    return c->def;
}

/* The string stays owned by the library (valid until the capability changes). */
static const char *cap_string(int id, int current)
{
    cap_t *c = get_cap(id);
    if (c && !cap_is_string(c)) { fail(TWCC_BADVALUE); c = NULL; }
    if (!c) return g_empty;
    ok();
    return current ? c->scur : c->sdef;
}

EXPORT const char *GDTWAIN_GetCapCurrentS(int id) { return cap_string(id, 1); }
EXPORT const char *GDTWAIN_GetCapDefaultS(int id) { return cap_string(id, 0); }

EXPORT int GDTWAIN_GetCapItemType(int id)
{
    cap_t *c = get_cap(id);
    if (!c) return -1;
    ok();
    return c->type;
}

EXPORT int GDTWAIN_QuerySupport(int id, int *support)
{
    cap_t *c = get_cap(id);
    if (!c) { *support = 0; return 0; }
    *support = 1 | 4 | 8 | (c->readonly ? 0 : 2 | 16);
    return ok();
}

EXPORT int GDTWAIN_SetCapOneValue(int id, int type, int value)
{
    return set_cap(id, decode_value(type, value));
}

EXPORT int GDTWAIN_SetCapOneValueS(int id, int type, const char *value)
{
    (void)type;
    if (g_state != 4) return fail(TWCC_SEQERROR);
    cap_t *c = find_cap(id);
    if (!c) return fail(TWCC_CAPUNSUPPORTED);
    if (!cap_is_string(c)) return fail(TWCC_BADVALUE);
    size_t max = c->type == TWTY_STR32 ? 32 : c->type == TWTY_STR64 ? 64 : c->type == TWTY_STR128 ? 128 : 255;
    if (value && strlen(value) > max) return fail(TWCC_BADVALUE);
    snprintf(c->scur, sizeof c->scur, "%s", value ? value : "");
    return ok();
}

EXPORT int GDTWAIN_Reset(int id)
{
    if (g_state != 4) return fail(TWCC_SEQERROR);
    cap_t *c = find_cap(id);
    if (!c) return fail(TWCC_CAPUNSUPPORTED);
    if (c->readonly) return fail(TWCC_CAPBADOPERATION);
    c->cur = c->def;
    strcpy(c->scur, c->sdef);
    if (id == ICAP_PIXELTYPE) bitdepth_for_pixeltype((int)c->cur);
    return ok();
}

/* ---------- capabilities: the named helpers ---------- */
static double cur_of(int id) { cap_t *c = get_cap(id); if (!c) return -1; ok(); return c->cur; }

EXPORT int GDTWAIN_SetCurrentResolution(double r)
{
    if (!set_cap(ICAP_XRESOLUTION, r)) return 0;
    return set_cap(ICAP_YRESOLUTION, r);
}
EXPORT double GDTWAIN_GetCurrentResolution(void) { return cur_of(ICAP_XRESOLUTION); }
EXPORT int GDTWAIN_SetCurrentPixelType(int t) { return set_cap(ICAP_PIXELTYPE, t); }
EXPORT int GDTWAIN_GetPixelType(void) { return (int)cur_of(ICAP_PIXELTYPE); }
EXPORT int GDTWAIN_SetBitDepth(int b) { return set_cap(ICAP_BITDEPTH, b); }
EXPORT int GDTWAIN_GetBitDepth(void) { return (int)cur_of(ICAP_BITDEPTH); }
EXPORT int GDTWAIN_SetCurrentUnits(int u) { return set_cap(ICAP_UNITS, u); }
EXPORT int GDTWAIN_GetCurrentUnits(void) { return (int)cur_of(ICAP_UNITS); }
EXPORT double GDTWAIN_GetPhysicalWidth(void) { return cur_of(ICAP_PHYSICALWIDTH); }
EXPORT double GDTWAIN_GetPhysicalHeight(void) { return cur_of(ICAP_PHYSICALHEIGHT); }
EXPORT int GDTWAIN_SetContrast(double v) { return set_cap(ICAP_CONTRAST, v); }
EXPORT double GDTWAIN_GetContrast(void) { return cur_of(ICAP_CONTRAST); }
EXPORT int GDTWAIN_SetBrightness(double v) { return set_cap(ICAP_BRIGHTNESS, v); }
EXPORT double GDTWAIN_GetBrightness(void) { return cur_of(ICAP_BRIGHTNESS); }
EXPORT int GDTWAIN_SetAutoBright(int v) { return set_cap(ICAP_AUTOBRIGHT, v != 0); }
EXPORT int GDTWAIN_SetIndicators(int v) { return set_cap(CAP_INDICATORS, v != 0); }
EXPORT int GDTWAIN_SetAutoFeed(int v) { return set_cap(CAP_AUTOFEED, v != 0); }
EXPORT int GDTWAIN_SetAutoScan(int v) { return set_cap(CAP_AUTOSCAN, v != 0); }
EXPORT int GDTWAIN_EnableDuplex(int v) { return set_cap(CAP_DUPLEXENABLED, v != 0); }
EXPORT int GDTWAIN_GetDuplexMode(void) { cap_t *c = g_state >= 4 ? find_cap(CAP_DUPLEX) : NULL; return c ? (int)c->cur : 0; }
EXPORT int GDTWAIN_AutomaticBorderDetection(int v) { return set_cap(ICAP_AUTOMATICBORDERDETECTION, v != 0); }
EXPORT int GDTWAIN_AutomaticDeskew(int v) { return set_cap(ICAP_AUTOMATICDESKEW, v != 0); }
EXPORT int GDTWAIN_AutomaticRotate(int v) { return set_cap(ICAP_AUTOMATICROTATE, v != 0); }
EXPORT int GDTWAIN_NegotiateXferCount(int n) { return set_cap(CAP_XFERCOUNT, n); }

static double unit_factor(int x) /* units per inch */
{
    int u = (int)find_cap(ICAP_UNITS)->cur;
    return u == TWUN_CENTIMETERS ? 2.54 : u == TWUN_PIXELS ? find_cap(x ? ICAP_XRESOLUTION : ICAP_YRESOLUTION)->cur : 1.0;
}

EXPORT int GDTWAIN_SetImageLayout(double l, double t, double r, double b)
{
    if (g_state != 4) return fail(TWCC_SEQERROR);
    double fx = unit_factor(1), fy = unit_factor(0);
    double f[4] = { l / fx, t / fy, r / fx, b / fy };
    if (f[0] < 0 || f[1] < 0 || f[2] <= f[0] || f[3] <= f[1] || f[2] > phys_w() + 1e-6 || f[3] > phys_h() + 1e-6)
        return fail(TWCC_BADVALUE);
    memcpy(g_frame, f, sizeof f);
    return ok();
}

EXPORT int GDTWAIN_GetImageLayout(double *l, double *t, double *r, double *b)
{
    if (g_state < 4) return fail(TWCC_SEQERROR);
    double fx = unit_factor(1), fy = unit_factor(0);
    *l = g_frame[0] * fx; *t = g_frame[1] * fy; *r = g_frame[2] * fx; *b = g_frame[3] * fy;
    return ok();
}

EXPORT int GDTWAIN_ResetImageLayout(void)
{
    if (g_state != 4) return fail(TWCC_SEQERROR);
    full_frame();
    cap_t *s = find_cap(ICAP_SUPPORTEDSIZES);
    if (s) s->cur = 0;
    return ok();
}

EXPORT int GDTWAIN_SetPaperSize(int size)
{
    if (!set_cap(ICAP_SUPPORTEDSIZES, size)) return 0;
    static const double dims[][2] = { { 0, 0 }, { 8.27, 11.69 }, { 0, 0 }, { 8.5, 11.0 }, { 8.5, 14.0 }, { 5.83, 8.27 } };
    if (size == 0) full_frame();
    else {
        g_frame[0] = g_frame[1] = 0;
        g_frame[2] = dims[size][0] < phys_w() ? dims[size][0] : phys_w();
        g_frame[3] = dims[size][1] < phys_h() ? dims[size][1] : phys_h();
    }
    return 1;
}

EXPORT int GDTWAIN_GetPaperSize(void) { return (int)cur_of(ICAP_SUPPORTEDSIZES); }

/* ---------- the source's own settings blob ---------- */
static char *settings_blob(int *len)
{
    size_t cap = 64 + g_ncaps * 300, n = 0;
    char *s = malloc(cap);
    if (!s) return NULL;
    n += snprintf(s + n, cap - n, "source=%s\nframe=%.6f,%.6f,%.6f,%.6f\n", g_src->name, g_frame[0], g_frame[1], g_frame[2], g_frame[3]);
    for (int i = 0; i < g_ncaps; i++) {
        cap_t *c = &g_caps[i];
        if (c->readonly) continue;
        if (cap_is_string(c)) n += snprintf(s + n, cap - n, "s%d=%s\n", c->id, c->scur);
        else n += snprintf(s + n, cap - n, "n%d=%.6f\n", c->id, c->cur);
    }
    *len = (int)n;
    return s;
}

static int apply_blob(const char *data, int len)
{
    if (g_state != 4) return fail(TWCC_SEQERROR);
    char *copy = malloc(len + 1);
    if (!copy) return fail(TWCC_LOWMEMORY);
    memcpy(copy, data, len);
    copy[len] = 0;
    int good = strncmp(copy, "source=", 7) == 0 && strncmp(copy + 7, g_src->name, strlen(g_src->name)) == 0;
    for (char *line = strtok(copy, "\n"); good && line; line = strtok(NULL, "\n")) {
        int id;
        double v;
        if (sscanf(line, "n%d=%lf", &id, &v) == 2) {
            cap_t *c = find_cap(id);
            if (c && cap_value_ok(c, v)) { c->cur = v; if (id == ICAP_PIXELTYPE) { bitdepth_for_pixeltype((int)v); } }
        } else if (line[0] == 's' && sscanf(line, "s%d=", &id) == 1) {
            cap_t *c = find_cap(id);
            if (c) snprintf(c->scur, sizeof c->scur, "%s", strchr(line, '=') + 1);
        } else if (strncmp(line, "frame=", 6) == 0) {
            sscanf(line + 6, "%lf,%lf,%lf,%lf", &g_frame[0], &g_frame[1], &g_frame[2], &g_frame[3]);
        }
    }
    free(copy);
    return good ? ok() : fail(TWCC_BADVALUE);
}

EXPORT int GDTWAIN_GetCustomDSData(int *length, char **data)
{
    if (g_state < 4) return fail(TWCC_SEQERROR);
    *data = settings_blob(length);
    return *data ? ok() : fail(TWCC_LOWMEMORY);
}

EXPORT int GDTWAIN_SetCustomDSData(int length, const char *data)
{
    if (!data || length <= 0) return fail(TWCC_BADVALUE);
    return apply_blob(data, length);
}

/* The paths of the ...FromFile and ...ToFile calls are declared Unicode (UTF-16), but a VB Declare
   passes its ByVal strings as VBByRefStr, which Mono hands over as UTF-8: take either. */
static void path_arg(const void *arg, char *out, size_t n)
{
    const uint8_t *b = arg;
    size_t o = 0;
    if (!b) { out[0] = 0; return; }
    if (!(b[0] && !b[1])) { snprintf(out, n, "%s", (const char *)b); return; }
    for (const uint16_t *w = arg; *w && o + 4 < n; w++) {
        uint32_t c = *w;
        if (c >= 0xd800 && c < 0xdc00 && w[1] >= 0xdc00 && w[1] < 0xe000) { c = 0x10000 + ((c - 0xd800) << 10) + (w[1] - 0xdc00); w++; }
        if (c < 0x80) out[o++] = (char)c;
        else if (c < 0x800) { out[o++] = 0xc0 | (c >> 6); out[o++] = 0x80 | (c & 0x3f); }
        else if (c < 0x10000) { out[o++] = 0xe0 | (c >> 12); out[o++] = 0x80 | ((c >> 6) & 0x3f); out[o++] = 0x80 | (c & 0x3f); }
        else { out[o++] = 0xf0 | (c >> 18); out[o++] = 0x80 | ((c >> 12) & 0x3f); out[o++] = 0x80 | ((c >> 6) & 0x3f); out[o++] = 0x80 | (c & 0x3f); }
    }
    out[o] = 0;
}

EXPORT int GDTWAIN_GetCustomDSDataToFile(const void *wpath)
{
    char path[1024];
    path_arg(wpath, path, sizeof path);
    if (g_state < 4) return fail(TWCC_SEQERROR);
    int len;
    char *blob = settings_blob(&len);
    if (!blob) return fail(TWCC_LOWMEMORY);
    FILE *f = fopen(path, "wb");
    int r = f && fwrite(blob, 1, len, f) == (size_t)len;
    if (f && fclose(f) != 0) r = 0;
    free(blob);
    return r ? ok() : fail(TWCC_FILEWRITEERROR);
}

EXPORT int GDTWAIN_SetCustomDSDataFromFile(const void *wpath)
{
    char path[1024];
    path_arg(wpath, path, sizeof path);
    FILE *f = fopen(path, "rb");
    if (!f) return fail(TWCC_FILENOTFOUND);
    char buf[16384];
    size_t n = fread(buf, 1, sizeof buf, f);
    fclose(f);
    return apply_blob(buf, (int)n);
}

/* ---------- barcode extension: the stand-in sources read no barcodes ---------- */
EXPORT int GDTWAIN_BarCodeCount(void) { return 0; }
EXPORT int GDTWAIN_BarCodeType(int n) { (void)n; return 0; }
EXPORT int GDTWAIN_BarCodeX(int n) { (void)n; return 0; }
EXPORT int GDTWAIN_BarCodeY(int n) { (void)n; return 0; }
EXPORT int GDTWAIN_BarCodeConfidence(int n) { (void)n; return 0; }
EXPORT int GDTWAIN_BarCodeRotation(int n) { (void)n; return 0; }
EXPORT const char *GDTWAIN_BarCodeValue(int n) { (void)n; return g_empty; }
