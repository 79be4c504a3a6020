/* Stand-in for the native GP image library (GP-x64.dll / GP-x86.dll): the three entry points
 * (CreateImage, ProcessImage, GetInfoFromFile), the image object, page info, raw tiles and
 * pixel-type conversion. Task data layouts: gp.h, after GPInterfaceNET.GPInterface. */
#include "gp.h"
#include <errno.h>
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#if defined(__i386__)
#define GPAPI __attribute__((visibility("default"), stdcall))
#else
#define GPAPI __attribute__((visibility("default")))
#endif

/* ---------- pages ---------- */
uint32_t page_alloc(page_t *p, int w, int h)
{
    memset(p, 0, sizeof *p);
    if (w <= 0 || h <= 0 || (int64_t)w * h > (1 << 28)) return RC_INVALID_PARAMETER;
    p->px = calloc((size_t)w * h, 4);
    if (!p->px) return RC_OUT_OF_MEMORY;
    p->w = w; p->h = h; p->xres = p->yres = 96.0f; p->pt = PT_RGBA_32;
    return RC_OK;
}

void page_free(page_t *p) { free(p->px); memset(p, 0, sizeof *p); }

void page_take(page_t *dst, page_t *src) { free(dst->px); *dst = *src; memset(src, 0, sizeof *src); }

uint32_t page_copy(page_t *dst, const page_t *src)
{
    *dst = *src;
    dst->px = malloc((size_t)src->w * src->h * 4);
    if (!dst->px) return RC_OUT_OF_MEMORY;
    memcpy(dst->px, src->px, (size_t)src->w * src->h * 4);
    return RC_OK;
}

void meta_free(meta_t *m) { free(m->exif); free(m->iptc); memset(m, 0, sizeof *m); m->orientation = 1; }

int progress(gp_image *img, int mode, double pos)
{
    if (!img || !img->clb) return 1;
    Data_CallbackData d = { pos, img->clbParam, mode };
    return img->clb(&d) != 0;
}

char *utf16_to_utf8(const wchar16 *s)
{
    if (!s) return NULL;
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *o = out;
    if (!out) return NULL;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = (char)(0xC0 | c >> 6); *o++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *o++ = (char)(0xE0 | c >> 12); *o++ = (char)(0x80 | ((c >> 6) & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
        else { *o++ = (char)(0xF0 | c >> 18); *o++ = (char)(0x80 | ((c >> 12) & 0x3F)); *o++ = (char)(0x80 | ((c >> 6) & 0x3F)); *o++ = (char)(0x80 | (c & 0x3F)); }
    }
    *o = 0;
    return out;
}

/* A 64-bit colour is A:R:G:B with 16 bits each (Utils.GraphicsExtensions.ARGB64). */
void color64(uint64_t c, uint8_t rgba[4])
{
    rgba[0] = (uint8_t)(c >> 40); rgba[1] = (uint8_t)(c >> 24); rgba[2] = (uint8_t)(c >> 8); rgba[3] = (uint8_t)(c >> 56);
}

int luma(const uint8_t *p) { return (p[0] * 299 + p[1] * 587 + p[2] * 114 + 500) / 1000; }

/* Straight-alpha "over": s with coverage a (0..255, already including s's own alpha). */
void blend(uint8_t *d, const uint8_t *s, int a)
{
    if (a <= 0) return;
    if (a >= 255) { d[0] = s[0]; d[1] = s[1]; d[2] = s[2]; d[3] = 255; return; }
    int da = d[3] * (255 - a) / 255, oa = a + da;
    for (int c = 0; c < 3; c++) d[c] = (uint8_t)((s[c] * a + d[c] * da + oa / 2) / oa);
    d[3] = (uint8_t)oa;
}

/* A colour given for a page without alpha is taken as opaque. */
void fill_rect(page_t *p, int x0, int y0, int x1, int y1, const uint8_t rgba[4])
{
    uint8_t c[4] = { rgba[0], rgba[1], rgba[2], PT_HAS_ALPHA(p->pt) ? rgba[3] : 255 };
    if (x0 < 0) x0 = 0;
    if (y0 < 0) y0 = 0;
    if (x1 > p->w) x1 = p->w;
    if (y1 > p->h) y1 = p->h;
    for (int y = y0; y < y1; y++)
        for (int x = x0; x < x1; x++) memcpy(p->px + ((size_t)y * p->w + x) * 4, c, 4);
}

/* ---------- palettes ---------- */
static void default_palette(page_t *p, int bits)
{
    if (bits < 1 || bits > 8) bits = 8;
    if (bits == 8) {
        int n = 0;
        for (int r = 0; r < 6; r++)
            for (int g = 0; g < 6; g++)
                for (int b = 0; b < 6; b++) p->pal[n++] = 0xFF000000u | (uint32_t)(r * 51) << 16 | (uint32_t)(g * 51) << 8 | (uint32_t)(b * 51);
        for (int i = 0; i < 40; i++) { uint32_t v = (uint32_t)((i + 1) * 255 / 41); p->pal[n++] = 0xFF000000u | v << 16 | v << 8 | v; }
        p->npal = 256;
    } else {
        int n = 1 << bits;
        for (int i = 0; i < n; i++) { uint32_t v = (uint32_t)(i * 255 / (n - 1)); p->pal[i] = 0xFF000000u | v << 16 | v << 8 | v; }
        p->npal = n;
    }
}

void nearest_init(nearest_t *c, const uint32_t *pal, int n) { memset(c, 0, sizeof *c); c->pal = pal; c->n = n; }

int nearest(nearest_t *c, int r, int g, int b)
{
    uint32_t k = (uint32_t)r << 16 | (uint32_t)g << 8 | (uint32_t)b, h = (k * 2654435761u) >> 20;
    for (int i = 0; i < 4096; i++, h = (h + 1) & 4095) {
        if (c->key[h] == k + 1) return c->idx[h];
        if (!c->key[h]) break;
    }
    int best = 0, bd = 1 << 30;
    for (int i = 0; i < c->n; i++) {
        int dr = r - (int)(c->pal[i] >> 16 & 255), dg = g - (int)(c->pal[i] >> 8 & 255), db = b - (int)(c->pal[i] & 255);
        int d = dr * dr * 3 + dg * dg * 4 + db * db * 2;
        if (d < bd) { bd = d; best = i; if (!d) break; }
    }
    if (c->used > 3000) { memset(c->key, 0, sizeof c->key); c->used = 0; h = (k * 2654435761u) >> 20; }
    while (c->key[h]) h = (h + 1) & 4095;
    c->key[h] = k + 1; c->idx[h] = (uint8_t)best; c->used++;
    return best;
}

/* ---------- pixel types ---------- */
static int pt_valid(uint32_t pt)
{
    int ct = PT_CT(pt), bps = PT_BPS(pt), spp = PT_SPP(pt);
    return ct >= CT_GRAY && ct <= CT_YCCK && spp >= 1 && spp <= 5 &&
           (bps == 1 || bps == 2 || bps == 4 || bps == 8 || bps == 12 || bps == 16 || bps == 32);
}

void set_pixel_type(page_t *p, uint32_t pt)
{
    p->pt = pt;
    if (PT_CT(pt) == CT_INDEXED) {
        if (p->npal == 0 || p->npal > (1 << PT_BPS(pt))) default_palette(p, PT_BPS(pt));
    } else if (PT_CT(pt) == CT_GRAY && PT_BPS(pt) == 1 && !PT_HAS_ALPHA(pt)) {
        p->pal[0] = 0xFF000000u; p->pal[1] = 0xFFFFFFFFu; p->npal = 2;
    } else p->npal = 0;
}

/* Brings the RGBA pixels of a rectangle into what the page's pixel type can hold: alpha dropped
 * (over white) where the type has none, grey levels, black and white (threshold or
 * Floyd-Steinberg), palette colours. */
static void normalize_rect(page_t *p, int x0, int y0, int x1, int y1, int dither)
{
    uint32_t pt = p->pt;
    int ct = PT_CT(pt), mono = ct == CT_GRAY && PT_BPS(pt) == 1;
    int w = x1 - x0;
    if (w <= 0 || y1 <= y0) return;
    int *err = NULL;
    nearest_t *nc = NULL;
    if (ct == CT_INDEXED) {
        if (!p->npal) default_palette(p, PT_BPS(pt));
        nc = malloc(sizeof *nc);
        if (!nc) return;
        nearest_init(nc, p->pal, p->npal);
    }
    if (dither && (mono || ct == CT_INDEXED)) err = calloc((size_t)(w + 2) * 2 * 3, sizeof(int));
    for (int y = y0; y < y1; y++) {
        int *cur = err ? err + ((y - y0) & 1) * (w + 2) * 3 : NULL, *nxt = err ? err + (((y - y0) & 1) ^ 1) * (w + 2) * 3 : NULL;
        if (nxt) memset(nxt, 0, (size_t)(w + 2) * 3 * sizeof(int));
        for (int x = x0; x < x1; x++) {
            uint8_t *q = p->px + ((size_t)y * p->w + x) * 4;
            if (!PT_HAS_ALPHA(pt) && q[3] != 255) {
                for (int c = 0; c < 3; c++) q[c] = (uint8_t)((q[c] * q[3] + 255 * (255 - q[3]) + 127) / 255);
                q[3] = 255;
            }
            if (ct == CT_GRAY) {
                int l = luma(q);
                if (mono) {
                    if (cur) {
                        int v = l + cur[(x - x0 + 1) * 3] / 16, o = v >= 128 ? 255 : 0, e = v - o, i = (x - x0 + 1) * 3;
                        cur[i + 3] += e * 7; nxt[i - 3] += e * 3; nxt[i] += e * 5; nxt[i + 3] += e;
                        l = o;
                    } else l = l >= 128 ? 255 : 0;
                }
                q[0] = q[1] = q[2] = (uint8_t)l;
            } else if (nc) {
                int v[3];
                for (int c = 0; c < 3; c++) {
                    v[c] = q[c] + (cur ? cur[(x - x0 + 1) * 3 + c] / 16 : 0);
                    v[c] = v[c] < 0 ? 0 : v[c] > 255 ? 255 : v[c];
                }
                uint32_t e = p->pal[nearest(nc, v[0], v[1], v[2])];
                uint8_t o[3] = { (uint8_t)(e >> 16), (uint8_t)(e >> 8), (uint8_t)e };
                if (cur) {
                    int i = (x - x0 + 1) * 3;
                    for (int c = 0; c < 3; c++) {
                        int d = v[c] - o[c];
                        cur[i + 3 + c] += d * 7; nxt[i - 3 + c] += d * 3; nxt[i + c] += d * 5; nxt[i + 3 + c] += d;
                    }
                }
                q[0] = o[0]; q[1] = o[1]; q[2] = o[2];
            }
        }
    }
    free(err);
    free(nc);
}

void normalize(page_t *p, int dither) { normalize_rect(p, 0, 0, p->w, p->h, dither); }

uint32_t set_pixel_type_checked(page_t *p, uint32_t pt, int dither)
{
    if (!pt_valid(pt)) return RC_INVALID_PARAMETER;
    if (PT_CT(pt) == CT_INDEXED && PT_CT(p->pt) != CT_INDEXED) p->npal = 0;
    set_pixel_type(p, pt);
    normalize(p, dither);
    return RC_OK;
}

/* ---------- raw tiles: memory layout of each pixel type (as System.Drawing's formats) ---------- */
/* MONO: 1 bit, MSB first, 1 = white; INDEXED_1/2/4/8: packed indices; GRAY_8/16, GRAYA (grey,
 * alpha); RGB_24 B,G,R; RGBX_32/RGBA_32 B,G,R,A; RGB_48/RGBA_64 the same in 16 bits; CMYK_32
 * C,M,Y,K. 16-bit samples little-endian. Rows are stride bytes apart (-1: 4-byte aligned). */
static int wire_ok(uint32_t pt)
{
    int ct = PT_CT(pt), spp = PT_SPP(pt), bps = PT_BPS(pt);
    if (((pt >> 16) & 0xFF) != 1) return 0;
    switch (ct) {
    case CT_GRAY: return (spp == 1 && (bps == 1 || bps == 8 || bps == 16)) || (spp == 2 && (bps == 8 || bps == 16));
    case CT_INDEXED: return spp == 1 && (bps == 1 || bps == 2 || bps == 4 || bps == 8);
    case CT_RGB: return (spp == 3 || spp == 4) && (bps == 8 || bps == 16);
    case CT_CMYK: return spp == 4 && bps == 8;
    }
    return 0;
}

static long line_bytes(int w, uint32_t pt) { return ((long)w * PT_SPP(pt) * PT_BPS(pt) + 31) / 32 * 4; }

static void put16(uint8_t *d, int v8) { int v = v8 * 257; d[0] = (uint8_t)v; d[1] = (uint8_t)(v >> 8); }

static uint32_t to_wire(const page_t *p, int sx, int sy, int w, int h, uint32_t pt, uint8_t *dst, long stride)
{
    int ct = PT_CT(pt), spp = PT_SPP(pt), bps = PT_BPS(pt), alpha = PT_HAS_ALPHA(pt);
    page_t pal;
    nearest_t *nc = NULL;
    if (ct == CT_INDEXED) {
        memset(&pal, 0, sizeof pal);
        if (PT_CT(p->pt) == CT_INDEXED && p->npal <= (1 << bps)) { memcpy(pal.pal, p->pal, sizeof pal.pal); pal.npal = p->npal; }
        else default_palette(&pal, bps);
        if (!(nc = malloc(sizeof *nc))) return RC_OUT_OF_MEMORY;
        nearest_init(nc, pal.pal, pal.npal);
    }
    for (int y = 0; y < h; y++) {
        uint8_t *d = dst + y * stride;
        if (bps < 8) memset(d, 0, (size_t)((w * bps + 7) / 8));
        for (int x = 0; x < w; x++) {
            const uint8_t *s0 = p->px + ((size_t)(sy + y) * p->w + sx + x) * 4;
            uint8_t s[4] = { s0[0], s0[1], s0[2], s0[3] };
            if (!alpha && s[3] != 255) {
                for (int c = 0; c < 3; c++) s[c] = (uint8_t)((s[c] * s[3] + 255 * (255 - s[3]) + 127) / 255);
                s[3] = 255;
            }
            if (ct == CT_GRAY) {
                int l = luma(s);
                if (bps == 1) { if (l >= 128) d[x >> 3] |= (uint8_t)(0x80 >> (x & 7)); }
                else if (bps == 8) { d[x * spp] = (uint8_t)l; if (spp == 2) d[x * 2 + 1] = s[3]; }
                else { put16(d + x * spp * 2, l); if (spp == 2) put16(d + x * 4 + 2, s[3]); }
            } else if (ct == CT_INDEXED) {
                int i = nearest(nc, s[0], s[1], s[2]), bit = x * bps;
                d[bit >> 3] |= (uint8_t)(i << (8 - bps - (bit & 7)));
            } else if (ct == CT_RGB) {
                uint8_t v[4] = { s[2], s[1], s[0], alpha ? s[3] : 255 };
                for (int c = 0; c < spp; c++) {
                    if (bps == 8) d[x * spp + c] = v[c];
                    else put16(d + (x * spp + c) * 2, v[c]);
                }
            } else {
                int k = 255 - (s[0] > s[1] ? (s[0] > s[2] ? s[0] : s[2]) : (s[1] > s[2] ? s[1] : s[2]));
                uint8_t *q = d + x * 4;
                for (int c = 0; c < 3; c++) q[c] = (uint8_t)(k == 255 ? 0 : (255 - s[c] - k) * 255 / (255 - k));
                q[3] = (uint8_t)k;
            }
        }
    }
    free(nc);
    return RC_OK;
}

static uint32_t from_wire(page_t *p, int dx, int dy, int w, int h, uint32_t pt, const uint8_t *src, long stride)
{
    int ct = PT_CT(pt), spp = PT_SPP(pt), bps = PT_BPS(pt), alpha = PT_HAS_ALPHA(pt);
    page_t pal;
    memset(&pal, 0, sizeof pal);
    if (ct == CT_INDEXED) {
        if (PT_CT(p->pt) == CT_INDEXED && p->npal) { memcpy(pal.pal, p->pal, sizeof pal.pal); pal.npal = p->npal; }
        else default_palette(&pal, bps);
    }
    for (int y = 0; y < h; y++) {
        if (dy + y < 0 || dy + y >= p->h) continue;
        const uint8_t *s = src + y * stride;
        for (int x = 0; x < w; x++) {
            if (dx + x < 0 || dx + x >= p->w) continue;
            uint8_t *q = p->px + ((size_t)(dy + y) * p->w + dx + x) * 4;
            int step = bps / 8;
            if (ct == CT_GRAY) {
                int l, a = 255;
                if (bps == 1) l = (s[x >> 3] >> (7 - (x & 7)) & 1) ? 255 : 0;
                else { l = s[x * spp * step + step - 1]; if (spp == 2) a = s[(x * 2 + 1) * step + step - 1]; }
                q[0] = q[1] = q[2] = (uint8_t)l; q[3] = (uint8_t)a;
            } else if (ct == CT_INDEXED) {
                int bit = x * bps, i = (s[bit >> 3] >> (8 - bps - (bit & 7))) & ((1 << bps) - 1);
                uint32_t c = i < pal.npal ? pal.pal[i] : 0xFF000000u;
                q[0] = (uint8_t)(c >> 16); q[1] = (uint8_t)(c >> 8); q[2] = (uint8_t)c; q[3] = 255;
            } else if (ct == CT_RGB) {
                const uint8_t *v = s + (size_t)x * spp * step + step - 1; /* high byte of each sample */
                q[0] = v[2 * step]; q[1] = v[step]; q[2] = v[0]; q[3] = (spp == 4 && alpha) ? v[3 * step] : 255;
            } else {
                const uint8_t *v = s + x * 4;
                for (int c = 0; c < 3; c++) q[c] = (uint8_t)((255 - v[c]) * (255 - v[3]) / 255);
                q[3] = 255;
            }
        }
    }
    return RC_OK;
}

/* ---------- loading ---------- */
static void set_last_error(Data_LoadFromFile *d, const char *msg, const char *path)
{
    char buf[600];
    snprintf(buf, sizeof buf, "%s: '%s'", msg, path ? path : "(memory)");
    /* UTF-8 to UTF-16, at most 259 units */
    int n = 0;
    for (const unsigned char *s = (const unsigned char *)buf; *s && n < 258;) {
        uint32_t c = *s++;
        if (c >= 0xF0 && s[0] && s[1] && s[2]) { c = (c & 7) << 18 | (s[0] & 63u) << 12 | (s[1] & 63u) << 6 | (s[2] & 63u); s += 3; }
        else if (c >= 0xE0 && s[0] && s[1]) { c = (c & 15) << 12 | (s[0] & 63u) << 6 | (s[1] & 63u); s += 2; }
        else if (c >= 0xC0 && s[0]) { c = (c & 31) << 6 | (s[0] & 63u); s += 1; }
        if (c >= 0x10000) { c -= 0x10000; d->lastError[n++] = (wchar16)(0xD800 + (c >> 10)); d->lastError[n++] = (wchar16)(0xDC00 + (c & 1023)); }
        else d->lastError[n++] = (wchar16)c;
    }
    d->lastError[n] = 0;
}

static const char *rc_text(uint32_t rc)
{
    switch (rc) {
    case RC_FILE_NOT_FOUND: return "File not found";
    case RC_READ_ERROR: return "Read error";
    case RC_UNSUPPORTED_FILE_TYPE: return "Unsupported file type";
    case RC_UNSUPPORTED_FEATURE: return "Unsupported feature of the file";
    case RC_OUT_OF_MEMORY: return "Out of memory";
    case RC_USER_ABORT: return "User abort";
    default: return "Bad data";
    }
}

static void image_clear(gp_image *img)
{
    page_free(&img->pg);
    free(img->src); img->src = NULL; img->srclen = 0;
    meta_free(&img->meta);
    img->pages = img->cur = 0; img->fmt = 0;
}

static uint32_t load(gp_image *img, Data_LoadFromFile *d)
{
    image_clear(img);
    d->lastError[0] = 0;
    char *path = NULL;
    uint32_t rc;
    if (d->io.buffer) {
        if (!(img->src = malloc(d->io.bufferSize ? d->io.bufferSize : 1))) return RC_OUT_OF_MEMORY;
        memcpy(img->src, d->io.buffer, d->io.bufferSize);
        img->srclen = d->io.bufferSize;
        rc = RC_OK;
    } else {
        if (!(path = unix_path(utf16_to_utf8(d->filePath))) || !*path) { free(path); return RC_INVALID_PARAMETER; }
        rc = read_file(path, &img->src, &img->srclen);
    }
    img->opt.autorotate = d->autoRotateByExifOrientationTag != 0;
    img->opt.raw = d->makeRawOutput != 0;
    img->opt.keepdepth = d->sampleDepthBehavior == 0;
    if (!rc) rc = detect_format(img->src, img->srclen, &img->fmt);
    if (!rc) rc = count_pages(img->src, img->srclen, img->fmt, &img->pages);
    if (!rc && !progress(img, 0, 0)) rc = RC_USER_ABORT;
    if (!rc) rc = decode_page(img->src, img->srclen, img->fmt, 0, &img->opt, &img->pg, &img->meta, img);
    if (!rc) progress(img, 2, 1);
    if (rc) { set_last_error(d, rc_text(rc), path); image_clear(img); }
    free(path);
    return rc;
}

static void fill_info(Data_GetInfo *d, const page_t *p, uint64_t fmt, int pages, int idx, const meta_t *m, int withmeta)
{
    d->pictureFormat = fmt;
    d->width = p->w; d->height = p->h; d->pages = pages; d->pageIdx = idx;
    d->pixelType = p->pt; d->xres = p->xres; d->yres = p->yres;
    static const int angle[9] = { 0, 0, 0, 180, 180, 270, 90, 90, 270 };
    d->orientationAngle = m && m->orientation >= 1 && m->orientation <= 8 ? angle[m->orientation] : 0;
    memset(d->pal, 0, sizeof d->pal);
    memcpy(d->pal, p->pal, sizeof(uint32_t) * (size_t)p->npal);
    d->meta.iptc = withmeta && m ? m->iptc : NULL; d->meta.iptcSize = withmeta && m ? m->iptclen : 0;
    d->meta.exif = withmeta && m ? m->exif : NULL; d->meta.exifSize = withmeta && m ? m->exiflen : 0;
}

static uint32_t get_info(gp_image *img, Data_GetInfo *d)
{
    if (!img->pg.px) return RC_NOT_INITIALIZED;
    int idx = (int)d->pageIdx;
    if (idx < 0 || idx == img->cur) { fill_info(d, &img->pg, img->fmt, img->pages, img->cur, &img->meta, 1); return RC_OK; }
    if (idx >= img->pages || !img->src) return RC_INVALID_PARAMETER;
    page_t p; meta_t m = { 0 };
    uint32_t rc = decode_page(img->src, img->srclen, img->fmt, idx, &img->opt, &p, &m, NULL);
    if (!rc) fill_info(d, &p, img->fmt, img->pages, idx, &m, 0);
    page_free(&p); meta_free(&m);
    return rc;
}

/* ---------- entry points ---------- */
GPAPI void *CreateImage(void)
{
    gp_image *img = calloc(1, sizeof *img);
    if (img) img->meta.orientation = 1;
    return img;
}

GPAPI int32_t GetInfoFromFile(const wchar16 *filepath, Data_GetInfo *d)
{
    if (!d) return (int32_t)RC_INVALID_PARAMETER;
    char *path = unix_path(utf16_to_utf8(filepath));
    if (!path || !*path) { free(path); return (int32_t)RC_INVALID_PARAMETER; }
    uint8_t *buf = NULL; size_t len = 0; uint64_t fmt = 0; int pages = 0;
    loadopt_t o = { 1, 0, 0 };
    page_t p = { 0 }; meta_t m = { 0 };
    uint32_t rc = read_file(path, &buf, &len);
    if (!rc) rc = detect_format(buf, len, &fmt);
    if (!rc) rc = count_pages(buf, len, fmt, &pages);
    if (!rc) rc = decode_page(buf, len, fmt, 0, &o, &p, &m, NULL);
    if (!rc) fill_info(d, &p, fmt, pages, 0, &m, 0);
    page_free(&p); meta_free(&m); free(buf); free(path);
    return (int32_t)rc;
}

GPAPI int32_t ProcessImage(void *handle, int32_t task, void *data)
{
    gp_image *img = handle;
    if (!img) return (int32_t)RC_NOT_INITIALIZED;
    if (task == TASK_DESTROY_IMAGE) { image_clear(img); free(img->spool); free(img); return 0; }
    if (!data && task != TASK_GRAYSCALE && task != TASK_LEVELS) return (int32_t)RC_INVALID_PARAMETER;
    page_t *p = &img->pg;
    int needpage = task != TASK_SET_CALLBACK && task != TASK_IMAGE_SETTINGS && task != TASK_LOAD_FROM_FILE &&
                   task != TASK_CREATE_FROM_MEMORY_PIXMAP && task != TASK_GET_INFO;
    if (needpage && !p->px) return (int32_t)RC_NOT_INITIALIZED;
    uint32_t rc = RC_OK;
    switch (task) {
    case TASK_SET_CALLBACK: { Data_SetCallback *d = data; img->clb = d->clbFun; img->clbParam = d->clbParam; break; }
    case TASK_IMAGE_SETTINGS: free(img->spool); img->spool = unix_path(utf16_to_utf8(((Data_ImageSettings *)data)->spoolFilePath)); break;
    case TASK_LOAD_FROM_FILE: rc = load(img, data); break;
    case TASK_GET_INFO: rc = get_info(img, data); break;
    case TASK_SEEK_TO_PAGE: {
        int idx = ((Data_SeekToPage *)data)->pageIdx;
        if (idx == img->cur) break;
        if (idx < 0 || idx >= img->pages || !img->src) return (int32_t)RC_INVALID_PARAMETER;
        page_t np; meta_t nm = { 0 };
        if (!progress(img, 0, 0)) return (int32_t)RC_USER_ABORT;
        rc = decode_page(img->src, img->srclen, img->fmt, idx, &img->opt, &np, &nm, img);
        if (!rc) { page_take(p, &np); meta_free(&img->meta); img->meta = nm; img->cur = idx; progress(img, 2, 1); }
        break;
    }
    case TASK_CREATE_FROM_MEMORY_PIXMAP: {
        Data_CreateImage *d = data;
        uint32_t pt = d->mpx.pixelType ? d->mpx.pixelType : PT_RGBA_32;
        if (!pt_valid(pt) || (d->mpx.scan0 && !wire_ok(pt))) return (int32_t)RC_INVALID_PARAMETER;
        page_t np;
        if ((rc = page_alloc(&np, d->mpx.width, d->mpx.height))) return (int32_t)rc;
        image_clear(img);
        page_take(p, &np);
        set_pixel_type(p, pt);
        uint8_t bg[4];
        color64(d->backgroundColor, bg);
        if (d->mpx.scan0) rc = from_wire(p, 0, 0, p->w, p->h, pt, d->mpx.scan0, d->mpx.stride > 0 ? d->mpx.stride : line_bytes(p->w, pt));
        else fill_rect(p, 0, 0, p->w, p->h, bg);
        normalize(p, 0);
        if (d->xres > 0 && d->yres > 0) { p->xres = d->xres; p->yres = d->yres; }
        img->pages = 1; img->cur = 0;
        break;
    }
    case TASK_SAVE_TO_FILE: rc = save_page(img, data); break;
    case TASK_GET_RAW_TILE:
    case TASK_GET_TILE: {
        Data_MemoryPixmap *m = data;
        uint32_t pt = m->pixelType ? m->pixelType : p->pt;
        if (!m->scan0 || m->width <= 0 || m->height <= 0 || !wire_ok(pt)) return (int32_t)(m->scan0 && m->width > 0 ? RC_UNSUPPORTED_FEATURE : RC_INVALID_PARAMETER);
        long stride = m->stride > 0 ? m->stride : line_bytes(m->width, pt);
        if (task == TASK_GET_RAW_TILE) {
            int w = m->width < p->w ? m->width : p->w, h = m->height < p->h ? m->height : p->h;
            rc = to_wire(p, 0, 0, w, h, pt, m->scan0, stride);
        } else {
            Data_GetTile *d = data;
            int x0 = d->x0 < 0 ? 0 : d->x0, y0 = d->y0 < 0 ? 0 : d->y0;
            int w = d->width > 0 ? d->width : p->w - x0, h = d->height > 0 ? d->height : p->h - y0;
            if (x0 + w > p->w) w = p->w - x0;
            if (y0 + h > p->h) h = p->h - y0;
            if (w <= 0 || h <= 0) return (int32_t)RC_INVALID_PARAMETER;
            if (w == m->width && h == m->height) rc = to_wire(p, x0, y0, w, h, pt, m->scan0, stride);
            else {
                page_t t;
                if (!(rc = resample(p, x0, y0, w, h, &t, m->width, m->height, 1, NULL))) rc = to_wire(&t, 0, 0, t.w, t.h, pt, m->scan0, stride);
                page_free(&t);
            }
        }
        break;
    }
    case TASK_SET_RAW_TILE: {
        Data_SetRawTile *d = data;
        uint32_t pt = d->mpx.pixelType ? d->mpx.pixelType : p->pt;
        if (!d->mpx.scan0 || d->mpx.width <= 0 || d->mpx.height <= 0) return (int32_t)RC_INVALID_PARAMETER;
        if (!wire_ok(pt)) return (int32_t)RC_UNSUPPORTED_FEATURE;
        rc = from_wire(p, d->x0, d->y0, d->mpx.width, d->mpx.height, pt, d->mpx.scan0, d->mpx.stride > 0 ? d->mpx.stride : line_bytes(d->mpx.width, pt));
        int x1 = d->x0 + d->mpx.width, y1 = d->y0 + d->mpx.height;
        normalize_rect(p, d->x0 < 0 ? 0 : d->x0, d->y0 < 0 ? 0 : d->y0, x1 > p->w ? p->w : x1, y1 > p->h ? p->h : y1, 0);
        break;
    }
    case TASK_CONVERT_COLORSPACE: rc = set_pixel_type_checked(p, ((Data_ConvertColorspace *)data)->pixelType, ((Data_ConvertColorspace *)data)->dither); break;
    case TASK_OPAQUE: {
        if (!PT_HAS_ALPHA(p->pt)) set_pixel_type(p, PT_CT(p->pt) == CT_GRAY ? PT_GRAYA_16 : PT_RGBA_32);
        unsigned a = ((Data_Opaque *)data)->alpha;
        for (size_t i = 0, n = (size_t)p->w * p->h; i < n; i++) p->px[i * 4 + 3] = (uint8_t)((p->px[i * 4 + 3] * a + 32767) / 65535);
        break;
    }
    case TASK_PAINTER: rc = op_painter(p, data); break;
    case TASK_SCALE: rc = op_scale(img, ((Data_Scale *)data)->width, ((Data_Scale *)data)->height, ((Data_Scale *)data)->scaleType); break;
    case TASK_ROTATE: rc = op_rotate(p, ((Data_Rotate *)data)->angle, ((Data_Rotate *)data)->backgroundColor, ((Data_Rotate *)data)->interpolate); break;
    case TASK_MIRROR: rc = op_mirror(p, ((Data_Mirror *)data)->flip); break;
    case TASK_CROP_SIZE_TO: {
        Data_CropSizeTo *d = data;
        rc = op_crop(p, d->x0, d->y0, d->x1, d->y1, d->backgroundColor, d->x1y1mode == 1);
        break;
    }
    case TASK_AUTO_CROP: rc = op_autocrop(p, ((Data_AutoCrop *)data)->backgroundColor, ((Data_AutoCrop *)data)->tolerance); break;
    case TASK_GRAYSCALE: case TASK_LEVELS: case TASK_CONTRAST: case TASK_GAMMA: case TASK_BRIGHTNESS:
    case TASK_SHARPEN: case TASK_SMOOTHING_NOISE: case TASK_BINARY_THRESHOLD:
        rc = op_filter(p, task, data); break;
    case TASK_ADD_WATERMARK: rc = op_watermark(img, data); break;
    default: rc = RC_UNSUPPORTED_FEATURE;
    }
    return (int32_t)rc;
}
