/*
 * Stand-in for the Windows WinINet library (wininet.dll), which does not exist here. It exports
 * the calls that 003's internet transfer (cInet and the FTP/HTTP loaders and savers) makes -
 * InternetOpen, InternetConnect, HttpOpenRequest, HttpSendRequest, HttpQueryInfo,
 * InternetReadFile, InternetCloseHandle, FtpGetFile, FtpPutFile - under their plain names and
 * their ANSI names (…A), and hands the transfers on to libcurl.
 * Handles are small numbers (the VB side keeps them in Integers). A failing call returns 0 and
 * leaves the WinINet error number (12xxx) in errno, which Mono reports as Err.LastDllError.
 * HTTP requests are carried out when they are sent (HttpSendRequest); the body is then read
 * from memory with InternetReadFile. FTP sessions log in when they are opened.
 */
#include <curl/curl.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define API __attribute__((visibility("default")))
#define ALIAS(name) __attribute__((visibility("default"), alias(#name)))

#define ERROR_INTERNET_TIMEOUT 12002
#define ERROR_INTERNET_INTERNAL_ERROR 12004
#define ERROR_INTERNET_INVALID_URL 12005
#define ERROR_INTERNET_NAME_NOT_RESOLVED 12007
#define ERROR_INTERNET_LOGIN_FAILURE 12015
#define ERROR_INTERNET_INCORRECT_HANDLE_TYPE 12018
#define ERROR_INTERNET_CANNOT_CONNECT 12029
#define ERROR_INTERNET_CONNECTION_ABORTED 12030
#define ERROR_FTP_TRANSFER_FAILED 12003 /* "extended error": the server refused the transfer */
#define ERROR_HTTP_HEADER_NOT_FOUND 12150
#define ERROR_FILE_EXISTS 80

#define INTERNET_SERVICE_FTP 1
#define INTERNET_SERVICE_HTTP 3
#define INTERNET_FLAG_SECURE 0x00800000
#define INTERNET_FLAG_PASSIVE 0x08000000
#define HTTP_QUERY_FLAG_NUMBER 0x20000000

enum { H_FREE, H_OPEN, H_CONNECT, H_REQUEST };
typedef struct {
    int kind, service, port, passive, secure;
    char *agent, *host, *user, *pass, *verb, *object;
    char *body; size_t n, pos;   /* response body */
    long status; char *headers; size_t hn;
} handle_t;
static handle_t *g_h; static int g_nh;

static int fail(int code) { errno = code; return 0; }
static char *dup(const char *s) { return s ? strdup(s) : NULL; }
static int newh(int kind)
{
    static int inited;
    if (!inited) { curl_global_init(CURL_GLOBAL_DEFAULT); inited = 1; }
    for (int i = 0; i < g_nh; i++) if (g_h[i].kind == H_FREE) { memset(&g_h[i], 0, sizeof *g_h); g_h[i].kind = kind; return i + 1; }
    g_h = realloc(g_h, (g_nh + 1) * sizeof *g_h);
    memset(&g_h[g_nh], 0, sizeof *g_h);
    g_h[g_nh].kind = kind;
    return ++g_nh;
}
static handle_t *geth(int h, int kind) { return h > 0 && h <= g_nh && g_h[h - 1].kind == kind ? &g_h[h - 1] : NULL; }

static int curl_error(CURLcode c)
{
    switch (c) {
    case CURLE_COULDNT_RESOLVE_HOST: return ERROR_INTERNET_NAME_NOT_RESOLVED;
    case CURLE_COULDNT_CONNECT: return ERROR_INTERNET_CANNOT_CONNECT;
    case CURLE_OPERATION_TIMEDOUT: return ERROR_INTERNET_TIMEOUT;
    case CURLE_LOGIN_DENIED: return ERROR_INTERNET_LOGIN_FAILURE;
    case CURLE_URL_MALFORMAT: return ERROR_INTERNET_INVALID_URL;
    case CURLE_REMOTE_FILE_NOT_FOUND: case CURLE_UPLOAD_FAILED: case CURLE_FTP_COULDNT_RETR_FILE:
    case CURLE_REMOTE_ACCESS_DENIED: return ERROR_FTP_TRANSFER_FAILED;
    case CURLE_RECV_ERROR: case CURLE_SEND_ERROR: case CURLE_GOT_NOTHING: case CURLE_PARTIAL_FILE: return ERROR_INTERNET_CONNECTION_ABORTED;
    default: return ERROR_INTERNET_INTERNAL_ERROR;
    }
}

/* ------------------------------------------------------------------ sessions */

API int InternetOpen(const char *agent, int access, const char *proxy, const char *bypass, int flags)
{
    (void)access; (void)proxy; (void)bypass; (void)flags;
    int h = newh(H_OPEN);
    g_h[h - 1].agent = dup(agent);
    return h;
}
API int InternetOpenA(const char *, int, const char *, const char *, int) ALIAS(InternetOpen);

/* ftp://host:port/path with each path segment URL-escaped */
static char *ftp_url(const handle_t *c, const char *path)
{
    size_t cap = strlen(c->host) + (path ? strlen(path) * 3 : 0) + 32;
    char *u = malloc(cap);
    int n = snprintf(u, cap, "ftp://%s:%d/", c->host, c->port ? c->port : 21);
    for (const char *p = path ? path : ""; *p;) {
        const char *e = strchr(p, '/');
        size_t len = e ? (size_t)(e - p) : strlen(p);
        char *seg = curl_easy_escape(NULL, p, (int)len);
        n += snprintf(u + n, cap - n, "%s%s", seg, e ? "/" : "");
        curl_free(seg);
        p += len + (e ? 1 : 0);
    }
    return u;
}
static void ftp_opts(CURL *k, const handle_t *c)
{
    curl_easy_setopt(k, CURLOPT_USERNAME, c->user && *c->user ? c->user : "anonymous");
    curl_easy_setopt(k, CURLOPT_PASSWORD, c->pass ? c->pass : "");
    if (!c->passive) curl_easy_setopt(k, CURLOPT_FTPPORT, "-");
    curl_easy_setopt(k, CURLOPT_CONNECTTIMEOUT, 30L);
}

API int InternetConnect(int hopen, const char *server, int port, const char *user, const char *pass, int service, int flags, int ctx)
{
    (void)ctx;
    handle_t *o = geth(hopen, H_OPEN);
    if (!o) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    if (!server || !*server) return fail(ERROR_INTERNET_INVALID_URL);
    int h = newh(H_CONNECT);
    handle_t *c = &g_h[h - 1];
    c->host = dup(server); c->port = port; c->user = dup(user); c->pass = dup(pass);
    c->service = service; c->passive = (flags & INTERNET_FLAG_PASSIVE) != 0;
    c->agent = dup(g_h[hopen - 1].agent);
    if (service == INTERNET_SERVICE_FTP) {
        /* WinINet logs in at once: a directory listing without body checks host and login */
        CURL *k = curl_easy_init();
        char *u = ftp_url(c, "");
        curl_easy_setopt(k, CURLOPT_URL, u);
        curl_easy_setopt(k, CURLOPT_NOBODY, 1L);
        ftp_opts(k, c);
        CURLcode r = curl_easy_perform(k);
        curl_easy_cleanup(k);
        free(u);
        if (r != CURLE_OK) {
            free(c->host); free(c->user); free(c->pass); free(c->agent);
            c->kind = H_FREE;
            return fail(curl_error(r));
        }
    }
    return h;
}
API int InternetConnectA(int, const char *, int, const char *, const char *, int, int, int) ALIAS(InternetConnect);

static void release(handle_t *x)
{
    free(x->agent); free(x->host); free(x->user); free(x->pass); free(x->verb); free(x->object);
    free(x->body); free(x->headers);
    memset(x, 0, sizeof *x);
}
API int InternetCloseHandle(int h)
{
    if (h <= 0 || h > g_nh || g_h[h - 1].kind == H_FREE) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    release(&g_h[h - 1]);
    return 1;
}

/* ------------------------------------------------------------------ HTTP */

API int HttpOpenRequest(int hconn, const char *verb, const char *object, const char *version, const char *referer,
                        void *accept, int flags, int ctx)
{
    (void)version; (void)referer; (void)accept; (void)ctx;
    handle_t *c = geth(hconn, H_CONNECT);
    if (!c || c->service != INTERNET_SERVICE_HTTP) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    int h = newh(H_REQUEST);
    c = &g_h[hconn - 1];
    handle_t *r = &g_h[h - 1];
    r->host = dup(c->host); r->port = c->port; r->user = dup(c->user); r->pass = dup(c->pass); r->agent = dup(c->agent);
    r->verb = dup(verb && *verb ? verb : "GET");
    r->object = dup(object && *object ? object : "/");
    r->secure = (flags & INTERNET_FLAG_SECURE) != 0 || c->port == 443;
    return h;
}
API int HttpOpenRequestA(int, const char *, const char *, const char *, const char *, void *, int, int) ALIAS(HttpOpenRequest);

static size_t to_body(char *p, size_t s, size_t n, void *ud)
{
    handle_t *r = ud;
    r->body = realloc(r->body, r->n + s * n + 1);
    memcpy(r->body + r->n, p, s * n);
    r->n += s * n;
    return s * n;
}
static size_t to_headers(char *p, size_t s, size_t n, void *ud)
{
    handle_t *r = ud;
    if (n * s >= 5 && !strncmp(p, "HTTP/", 5)) r->hn = 0; /* a new response (after a redirect or 100) */
    r->headers = realloc(r->headers, r->hn + s * n + 1);
    memcpy(r->headers + r->hn, p, s * n);
    r->hn += s * n;
    r->headers[r->hn] = 0;
    return s * n;
}
typedef struct { const char *p; size_t n, pos; } upload_t;
static size_t from_mem(char *buf, size_t s, size_t n, void *ud)
{
    upload_t *u = ud;
    size_t k = u->n - u->pos < s * n ? u->n - u->pos : s * n;
    memcpy(buf, u->p + u->pos, k);
    u->pos += k;
    return k;
}

API int HttpSendRequest(int hreq, const char *headers, int hlen, const char *data, int dlen)
{
    handle_t *r = geth(hreq, H_REQUEST);
    if (!r) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    free(r->body); r->body = NULL; r->n = r->pos = 0; r->hn = 0; r->status = 0;
    const char *obj = r->object[0] == '/' ? r->object + 1 : r->object;
    size_t un = strlen(r->host) + strlen(obj) + 32;
    char *url = malloc(un);
    int port = r->port ? r->port : (r->secure ? 443 : 80);
    snprintf(url, un, "%s://%s:%d/%s", r->secure ? "https" : "http", r->host, port, obj);
    CURL *k = curl_easy_init();
    curl_easy_setopt(k, CURLOPT_URL, url);
    curl_easy_setopt(k, CURLOPT_USERAGENT, r->agent ? r->agent : "");
    curl_easy_setopt(k, CURLOPT_WRITEFUNCTION, to_body);
    curl_easy_setopt(k, CURLOPT_WRITEDATA, r);
    curl_easy_setopt(k, CURLOPT_HEADERFUNCTION, to_headers);
    curl_easy_setopt(k, CURLOPT_HEADERDATA, r);
    curl_easy_setopt(k, CURLOPT_FOLLOWLOCATION, 1L);
    curl_easy_setopt(k, CURLOPT_CONNECTTIMEOUT, 30L);
    curl_easy_setopt(k, CURLOPT_HTTP_VERSION, CURL_HTTP_VERSION_1_0);
    struct curl_slist *hl = NULL;
    if (headers && hlen != 0) {
        /* CRLF-separated header lines; a length of -1 means up to the terminating zero */
        size_t n = hlen < 0 ? strlen(headers) : (size_t)hlen;
        char *all = strndup(headers, n), *save = NULL;
        for (char *line = strtok_r(all, "\r\n", &save); line; line = strtok_r(NULL, "\r\n", &save))
            if (*line) hl = curl_slist_append(hl, line);
        free(all);
        curl_easy_setopt(k, CURLOPT_HTTPHEADER, hl);
    }
    upload_t up = {data, data && dlen > 0 ? (size_t)dlen : 0, 0};
    if (!strcmp(r->verb, "GET")) curl_easy_setopt(k, CURLOPT_HTTPGET, 1L);
    else if (!strcmp(r->verb, "HEAD")) curl_easy_setopt(k, CURLOPT_NOBODY, 1L);
    else if (!strcmp(r->verb, "PUT")) {
        curl_easy_setopt(k, CURLOPT_UPLOAD, 1L);
        curl_easy_setopt(k, CURLOPT_READFUNCTION, from_mem);
        curl_easy_setopt(k, CURLOPT_READDATA, &up);
        curl_easy_setopt(k, CURLOPT_INFILESIZE_LARGE, (curl_off_t)up.n);
    } else {
        curl_easy_setopt(k, CURLOPT_POSTFIELDS, up.n ? data : "");
        curl_easy_setopt(k, CURLOPT_POSTFIELDSIZE, (long)up.n);
        if (strcmp(r->verb, "POST")) curl_easy_setopt(k, CURLOPT_CUSTOMREQUEST, r->verb);
    }
    CURLcode c = curl_easy_perform(k);
    if (c == CURLE_OK) curl_easy_getinfo(k, CURLINFO_RESPONSE_CODE, &r->status);
    curl_slist_free_all(hl);
    curl_easy_cleanup(k);
    free(url);
    if (c != CURLE_OK) return fail(curl_error(c));
    return 1;
}
API int HttpSendRequestA(int, const char *, int, const char *, int) ALIAS(HttpSendRequest);

/* Header value of the last response, or NULL. */
static const char *header(const handle_t *r, const char *name, size_t *len)
{
    size_t nl = strlen(name);
    for (const char *p = r->headers; p && *p;) {
        const char *e = strstr(p, "\r\n");
        if (!e) e = p + strlen(p);
        if ((size_t)(e - p) > nl && !strncasecmp(p, name, nl) && p[nl] == ':') {
            const char *v = p + nl + 1;
            while (*v == ' ' || *v == '\t') v++;
            *len = e - v;
            return v;
        }
        p = *e ? e + 2 : e;
    }
    return NULL;
}

/* Levels: 5 content length, 1 content type, 19 status code, 21 raw headers (CRLF),
 * 22 raw headers; with HTTP_QUERY_FLAG_NUMBER the answer is a 32-bit number. */
API int HttpQueryInfo(int hreq, int level, void *buffer, int *buflen, int *index)
{
    (void)index;
    handle_t *r = geth(hreq, H_REQUEST);
    if (!r) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    if (!buffer || !buflen) return fail(ERROR_INTERNET_INTERNAL_ERROR);
    int what = level & 0xFFFF, number = (level & HTTP_QUERY_FLAG_NUMBER) != 0;
    char tmp[32];
    const char *v = NULL;
    size_t n = 0;
    switch (what) {
    case 19: snprintf(tmp, sizeof tmp, "%ld", r->status); v = tmp; n = strlen(tmp); break;
    case 5: v = header(r, "Content-Length", &n); break;
    case 1: v = header(r, "Content-Type", &n); break;
    case 21: case 22: v = r->headers; n = r->hn; break;
    }
    if (!v) return fail(ERROR_HTTP_HEADER_NOT_FOUND);
    if (number) {
        if (*buflen < 4) return fail(122 /* ERROR_INSUFFICIENT_BUFFER */);
        char *s = strndup(v, n);
        int32_t x = (int32_t)strtol(s, NULL, 10);
        free(s);
        memcpy(buffer, &x, 4);
        *buflen = 4;
        return 1;
    }
    if ((size_t)*buflen <= n) { *buflen = (int)n + 1; return fail(122); }
    memcpy(buffer, v, n);
    ((char *)buffer)[n] = 0;
    *buflen = (int)n;
    return 1;
}
API int HttpQueryInfoA(int, int, void *, int *, int *) ALIAS(HttpQueryInfo);

API int InternetReadFile(int hreq, void *buf, int want, int *got)
{
    handle_t *r = geth(hreq, H_REQUEST);
    if (got) *got = 0;
    if (!r) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    if (!buf || want < 0) return fail(ERROR_INTERNET_INTERNAL_ERROR);
    size_t k = r->n - r->pos < (size_t)want ? r->n - r->pos : (size_t)want;
    memcpy(buf, r->body + r->pos, k);
    r->pos += k;
    if (got) *got = (int)k;
    return 1;
}

/* ------------------------------------------------------------------ FTP */

static size_t to_file(char *p, size_t s, size_t n, void *ud) { return fwrite(p, s, n, (FILE *)ud) * s; }
static size_t from_file(char *p, size_t s, size_t n, void *ud) { return fread(p, s, n, (FILE *)ud) * s; }

API int FtpGetFile(int hconn, const char *remote, const char *local, int failifexists, int attrs, int flags, int ctx)
{
    (void)attrs; (void)ctx;
    handle_t *c = geth(hconn, H_CONNECT);
    if (!c || c->service != INTERNET_SERVICE_FTP) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    if (!remote || !local) return fail(ERROR_INTERNET_INVALID_URL);
    if (failifexists) { FILE *t = fopen(local, "rb"); if (t) { fclose(t); return fail(ERROR_FILE_EXISTS); } }
    char *tmp = malloc(strlen(local) + 8);
    sprintf(tmp, "%s.part", local);
    FILE *f = fopen(tmp, "wb");
    if (!f) { free(tmp); return fail(ERROR_INTERNET_INTERNAL_ERROR); }
    CURL *k = curl_easy_init();
    char *u = ftp_url(c, remote);
    curl_easy_setopt(k, CURLOPT_URL, u);
    ftp_opts(k, c);
    curl_easy_setopt(k, CURLOPT_TRANSFERTEXT, (flags & 3) == 1 ? 1L : 0L); /* FTP_TRANSFER_TYPE_ASCII */
    curl_easy_setopt(k, CURLOPT_WRITEFUNCTION, to_file);
    curl_easy_setopt(k, CURLOPT_WRITEDATA, f);
    CURLcode r = curl_easy_perform(k);
    curl_easy_cleanup(k);
    free(u);
    int ok = fclose(f) == 0 && r == CURLE_OK && rename(tmp, local) == 0;
    if (!ok) remove(tmp);
    free(tmp);
    return ok ? 1 : fail(r != CURLE_OK ? curl_error(r) : ERROR_INTERNET_INTERNAL_ERROR);
}
API int FtpGetFileA(int, const char *, const char *, int, int, int, int) ALIAS(FtpGetFile);

API int FtpPutFile(int hconn, const char *local, const char *remote, int flags, int ctx)
{
    (void)ctx;
    handle_t *c = geth(hconn, H_CONNECT);
    if (!c || c->service != INTERNET_SERVICE_FTP) return fail(ERROR_INTERNET_INCORRECT_HANDLE_TYPE);
    if (!remote || !local) return fail(ERROR_INTERNET_INVALID_URL);
    FILE *f = fopen(local, "rb");
    if (!f) return fail(2 /* ERROR_FILE_NOT_FOUND */);
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    fseek(f, 0, SEEK_SET);
    CURL *k = curl_easy_init();
    char *u = ftp_url(c, remote);
    curl_easy_setopt(k, CURLOPT_URL, u);
    ftp_opts(k, c);
    curl_easy_setopt(k, CURLOPT_TRANSFERTEXT, (flags & 3) == 1 ? 1L : 0L);
    curl_easy_setopt(k, CURLOPT_UPLOAD, 1L);
    curl_easy_setopt(k, CURLOPT_READFUNCTION, from_file);
    curl_easy_setopt(k, CURLOPT_READDATA, f);
    curl_easy_setopt(k, CURLOPT_INFILESIZE_LARGE, (curl_off_t)size);
    CURLcode r = curl_easy_perform(k);
    curl_easy_cleanup(k);
    free(u);
    fclose(f);
    return r == CURLE_OK ? 1 : fail(curl_error(r));
}
API int FtpPutFileA(int, const char *, const char *, int, int) ALIAS(FtpPutFile);
