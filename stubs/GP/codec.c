/* Stand-in for the native GP image library: reading JPEG, PNG, BMP, GIF and multi-page TIFF and
 * writing TIFF (page append, compression), JPEG (quality), PNG, BMP and GIF, over Debian's
 * libjpeg, libpng, libtiff and giflib. */
#include "gp.h"
#include <errno.h>
#include <stdio.h>
#include <gif_lib.h>
#include <jpeglib.h>
#include <math.h>
#include <png.h>
#include <setjmp.h>
#include <stdlib.h>
#include <string.h>
#include <tiffio.h>
#include <unistd.h>

#define PROGRESS_ROW(cb, y, h) ((cb) && ((y) & 63) == 0 && !progress((cb), 1, (double)(y) / (h)))

uint32_t read_file(const char *path, uint8_t **buf, size_t *len)
{
    FILE *f = fopen(path, "rb");
    if (!f) return errno == ENOENT || errno == ENOTDIR ? RC_FILE_NOT_FOUND : RC_READ_ERROR;
    uint32_t rc = RC_OK;
    long n = fseek(f, 0, SEEK_END) == 0 ? ftell(f) : -1;
    if (n < 0 || fseek(f, 0, SEEK_SET)) rc = RC_READ_ERROR;
    else if (!(*buf = malloc(n ? (size_t)n : 1))) rc = RC_OUT_OF_MEMORY;
    else if (fread(*buf, 1, (size_t)n, f) != (size_t)n) { free(*buf); *buf = NULL; rc = RC_READ_ERROR; }
    else *len = (size_t)n;
    fclose(f);
    return rc;
}

uint32_t detect_format(const uint8_t *b, size_t n, uint64_t *fmt)
{
    if (n >= 3 && b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF) *fmt = PF_JPEG;
    else if (n >= 8 && !memcmp(b, "\x89PNG\r\n\x1a\n", 8)) *fmt = PF_PNG;
    else if (n >= 4 && (!memcmp(b, "II*\0", 4) || !memcmp(b, "MM\0*", 4) || !memcmp(b, "II+\0", 4) || !memcmp(b, "MM\0+", 4))) *fmt = PF_TIFF;
    else if (n >= 6 && (!memcmp(b, "GIF87a", 6) || !memcmp(b, "GIF89a", 6))) *fmt = PF_GIF;
    else if (n >= 26 && b[0] == 'B' && b[1] == 'M') *fmt = PF_BMP;
    else return n ? RC_UNSUPPORTED_FILE_TYPE : RC_BAD_DATA;
    return RC_OK;
}

/* ---------- EXIF / IPTC ---------- */
static unsigned rd16(const uint8_t *p, int le) { return le ? p[0] | p[1] << 8 : p[0] << 8 | p[1]; }
static uint32_t rd32(const uint8_t *p, int le) { return le ? (uint32_t)p[0] | (uint32_t)p[1] << 8 | (uint32_t)p[2] << 16 | (uint32_t)p[3] << 24 : (uint32_t)p[0] << 24 | (uint32_t)p[1] << 16 | (uint32_t)p[2] << 8 | p[3]; }

/* t: a TIFF structure (EXIF block); returns the IFD0 orientation tag or 1. */
static int exif_orientation(const uint8_t *t, size_t n)
{
    if (n < 8 || (t[0] != 'I' && t[0] != 'M')) return 1;
    int le = t[0] == 'I';
    uint32_t off = rd32(t + 4, le);
    if ((size_t)off + 2 > n) return 1;
    unsigned cnt = rd16(t + off, le);
    for (unsigned i = 0; i < cnt && (size_t)off + 2 + 12 * (i + 1) <= n; i++) {
        const uint8_t *e = t + off + 2 + 12 * i;
        if (rd16(e, le) == 0x112) { unsigned v = rd16(e + 8, le); return v >= 1 && v <= 8 ? (int)v : 1; }
    }
    return 1;
}

static uint8_t *dup_bytes(const uint8_t *p, size_t n)
{
    uint8_t *d = malloc(n ? n : 1);
    if (d) memcpy(d, p, n);
    return d;
}

static void take_exif(meta_t *m, const uint8_t *t, size_t n)
{
    if (m->exif || !n) return;
    m->exif = dup_bytes(t, n); m->exiflen = m->exif ? (int)n : 0;
    m->orientation = exif_orientation(t, n);
}

/* Photoshop APP13: 8BIM resources; 0x0404 holds the IPTC-IIM block. */
static void take_iptc(meta_t *m, const uint8_t *p, size_t n)
{
    size_t i = 14;
    if (m->iptc || n < 14 || memcmp(p, "Photoshop 3.0", 14)) return;
    while (i + 12 <= n && !memcmp(p + i, "8BIM", 4)) {
        unsigned id = rd16(p + i + 4, 0), nl = p[i + 6];
        size_t j = i + 6 + ((nl + 2) & ~1u);
        if (j + 4 > n) return;
        uint32_t sz = rd32(p + j, 0);
        if (j + 4 + sz > n) return;
        if (id == 0x0404) { m->iptc = dup_bytes(p + j + 4, sz); m->iptclen = m->iptc ? (int)sz : 0; return; }
        i = j + 4 + ((sz + 1) & ~1u);
    }
}

/* ---------- JPEG ---------- */
struct jerr { struct jpeg_error_mgr pub; jmp_buf jb; };
static void jerr_exit(j_common_ptr c) { longjmp(((struct jerr *)c->err)->jb, 1); }
static void jerr_quiet(j_common_ptr c, int level) { (void)c; (void)level; }

static uint32_t decode_jpeg(const uint8_t *b, size_t n, const loadopt_t *o, page_t *out, meta_t *m, gp_image *cb)
{
    struct jpeg_decompress_struct ci;
    struct jerr je;
    JSAMPLE *volatile row = NULL;
    volatile uint32_t rc = RC_BAD_DATA;
    memset(out, 0, sizeof *out);
    ci.err = jpeg_std_error(&je.pub);
    je.pub.error_exit = jerr_exit;
    je.pub.emit_message = jerr_quiet;
    if (setjmp(je.jb)) { jpeg_destroy_decompress(&ci); free(row); page_free(out); return rc; }
    jpeg_create_decompress(&ci);
    jpeg_mem_src(&ci, b, (unsigned long)n);
    jpeg_save_markers(&ci, JPEG_APP0 + 1, 0xFFFF);
    jpeg_save_markers(&ci, JPEG_APP0 + 13, 0xFFFF);
    jpeg_read_header(&ci, TRUE);
    for (jpeg_saved_marker_ptr mk = ci.marker_list; mk; mk = mk->next) {
        if (mk->marker == JPEG_APP0 + 1 && mk->data_length > 6 && !memcmp(mk->data, "Exif\0\0", 6)) take_exif(m, mk->data + 6, mk->data_length - 6);
        else if (mk->marker == JPEG_APP0 + 13) take_iptc(m, mk->data, mk->data_length);
    }
    int cmyk = ci.jpeg_color_space == JCS_CMYK || ci.jpeg_color_space == JCS_YCCK;
    ci.out_color_space = cmyk ? JCS_CMYK : ci.jpeg_color_space == JCS_GRAYSCALE ? JCS_GRAYSCALE : JCS_RGB;
    jpeg_start_decompress(&ci);
    if ((rc = page_alloc(out, (int)ci.output_width, (int)ci.output_height))) longjmp(je.jb, 1);
    rc = RC_BAD_DATA;
    int nc = ci.output_components, inverted = ci.saw_Adobe_marker;
    if (!(row = malloc((size_t)out->w * nc))) { rc = RC_OUT_OF_MEMORY; longjmp(je.jb, 1); }
    while (ci.output_scanline < ci.output_height) {
        int y = (int)ci.output_scanline;
        if (PROGRESS_ROW(cb, y, out->h)) { rc = RC_USER_ABORT; longjmp(je.jb, 1); }
        JSAMPROW r = row;
        jpeg_read_scanlines(&ci, &r, 1);
        uint8_t *q = out->px + (size_t)y * out->w * 4;
        for (int x = 0; x < out->w; x++, q += 4) {
            const JSAMPLE *s = row + x * nc;
            if (nc == 1) q[0] = q[1] = q[2] = s[0];
            else if (nc == 3) { q[0] = s[0]; q[1] = s[1]; q[2] = s[2]; }
            else {
                int k = inverted ? s[3] : 255 - s[3];
                for (int c = 0; c < 3; c++) q[c] = (uint8_t)((inverted ? s[c] : 255 - s[c]) * k / 255);
            }
            q[3] = 255;
        }
    }
    if (ci.density_unit == 1 && ci.X_density && ci.Y_density) { out->xres = ci.X_density; out->yres = ci.Y_density; }
    else if (ci.density_unit == 2 && ci.X_density && ci.Y_density) { out->xres = ci.X_density * 2.54f; out->yres = ci.Y_density * 2.54f; }
    else out->xres = out->yres = 96.0f;
    set_pixel_type(out, nc == 1 ? PT_GRAY_8 : cmyk && o->raw ? PT_CMYK_32 : PT_RGB_24);
    jpeg_finish_decompress(&ci);
    jpeg_destroy_decompress(&ci);
    free(row);
    return RC_OK;
}

/* ---------- PNG ---------- */
struct memrd { const uint8_t *b; size_t n, pos; };
static void png_rd(png_structp ps, png_bytep d, png_size_t len)
{
    struct memrd *m = png_get_io_ptr(ps);
    if (m->pos + len > m->n) png_error(ps, "truncated");
    memcpy(d, m->b + m->pos, len);
    m->pos += len;
}
static void png_quiet(png_structp ps, png_const_charp msg) { (void)ps; (void)msg; }

static uint32_t decode_png(const uint8_t *b, size_t n, const loadopt_t *o, page_t *out, meta_t *m, gp_image *cb)
{
    struct memrd mr = { b, n, 0 };
    png_structp ps = png_create_read_struct(PNG_LIBPNG_VER_STRING, NULL, NULL, png_quiet);
    png_infop info = ps ? png_create_info_struct(ps) : NULL;
    png_bytep *volatile rows = NULL;
    volatile uint32_t rc = RC_BAD_DATA;
    memset(out, 0, sizeof *out);
    if (!info) { png_destroy_read_struct(&ps, NULL, NULL); return RC_OUT_OF_MEMORY; }
    if (setjmp(png_jmpbuf(ps))) { png_destroy_read_struct(&ps, &info, NULL); free(rows); page_free(out); return rc; }
    png_set_read_fn(ps, &mr, png_rd);
    png_read_info(ps, info);
    png_uint_32 w, h;
    int bd, ct, il;
    png_get_IHDR(ps, info, &w, &h, &bd, &ct, &il, NULL, NULL);
    if ((rc = page_alloc(out, (int)w, (int)h))) png_error(ps, "size");
    rc = RC_BAD_DATA;
    int trns = png_get_valid(ps, info, PNG_INFO_tRNS) != 0, deep = bd == 16 && o->keepdepth;
    uint32_t pt;
    switch (ct) {
    case PNG_COLOR_TYPE_GRAY: pt = trns ? (deep ? PT_GRAYA_32 : PT_GRAYA_16) : bd == 1 ? PT_MONO : deep ? PT_GRAY_16 : PT_GRAY_8; break;
    case PNG_COLOR_TYPE_GRAY_ALPHA: pt = deep ? PT_GRAYA_32 : PT_GRAYA_16; break;
    case PNG_COLOR_TYPE_PALETTE: pt = trns ? PT_RGBA_32 : PT_INDEXED(bd); break;
    case PNG_COLOR_TYPE_RGB: pt = trns ? (deep ? PT_RGBA_64 : PT_RGBA_32) : deep ? PT_RGB_48 : PT_RGB_24; break;
    default: pt = deep ? PT_RGBA_64 : PT_RGBA_32;
    }
    png_colorp plte;
    int np = 0;
    if (ct == PNG_COLOR_TYPE_PALETTE && png_get_PLTE(ps, info, &plte, &np))
        for (int i = 0; i < np && i < 256; i++) out->pal[i] = 0xFF000000u | (uint32_t)plte[i].red << 16 | (uint32_t)plte[i].green << 8 | plte[i].blue;
    out->npal = ct == PNG_COLOR_TYPE_PALETTE ? np : 0;
    png_uint_32 rx, ry;
    int unit;
    if (png_get_pHYs(ps, info, &rx, &ry, &unit) && unit == PNG_RESOLUTION_METER && rx && ry) {
        out->xres = (float)floor(rx * 0.0254 + 0.5); out->yres = (float)floor(ry * 0.0254 + 0.5);
    }
    png_uint_32 en;
    png_bytep ex;
    if (png_get_eXIf_1(ps, info, &en, &ex)) take_exif(m, ex, en);
    png_set_expand(ps);
    png_set_strip_16(ps);
    png_set_gray_to_rgb(ps);
    png_set_filler(ps, 0xFF, PNG_FILLER_AFTER);
    int passes = png_set_interlace_handling(ps);
    png_read_update_info(ps, info);
    if (!(rows = malloc(sizeof(png_bytep) * h))) { rc = RC_OUT_OF_MEMORY; png_error(ps, "memory"); }
    for (png_uint_32 y = 0; y < h; y++) rows[y] = out->px + (size_t)y * w * 4;
    if (passes > 1) png_read_image(ps, rows);
    else
        for (png_uint_32 y = 0; y < h; y++) {
            if (PROGRESS_ROW(cb, (int)y, (int)h)) { rc = RC_USER_ABORT; png_error(ps, "abort"); }
            png_read_row(ps, rows[y], NULL);
        }
    png_destroy_read_struct(&ps, &info, NULL);
    free(rows);
    set_pixel_type(out, pt);
    return RC_OK;
}

/* ---------- BMP ---------- */
static int mask_shift(uint32_t m) { int s = 0; if (!m) return 0; while (!(m & 1)) { m >>= 1; s++; } return s; }
static int mask_get(uint32_t v, uint32_t m)
{
    if (!m) return 0;
    int s = mask_shift(m);
    uint32_t max = m >> s;
    return (int)(((v & m) >> s) * 255 / max);
}

static uint32_t decode_bmp(const uint8_t *b, size_t n, page_t *out, gp_image *cb)
{
    memset(out, 0, sizeof *out);
    uint32_t off = rd32(b + 10, 1), hs = rd32(b + 14, 1), comp = 0, clrused = 0, xppm = 0, yppm = 0;
    int32_t w, h;
    int bpp, pale = 4;
    uint32_t mr = 0, mg = 0, mb = 0, ma = 0;
    if (hs == 12) { w = (int16_t)rd16(b + 18, 1); h = (int16_t)rd16(b + 20, 1); bpp = (int)rd16(b + 24, 1); pale = 3; }
    else if (hs >= 40 && n >= 14 + 40) {
        w = (int32_t)rd32(b + 18, 1); h = (int32_t)rd32(b + 22, 1); bpp = (int)rd16(b + 28, 1);
        comp = rd32(b + 30, 1); xppm = rd32(b + 38, 1); yppm = rd32(b + 42, 1); clrused = rd32(b + 46, 1);
    } else return RC_BAD_DATA;
    int topdown = h < 0;
    if (topdown) h = -h;
    if (comp == 1 || comp == 2 || comp > 6 || comp == 4 || comp == 5) return RC_UNSUPPORTED_FEATURE;
    size_t palpos = 14 + hs;
    if (comp == 3 || comp == 6) {
        const uint8_t *mp = hs >= 52 ? b + 54 : b + 14 + hs;
        if (mp + (comp == 6 || hs >= 56 ? 16 : 12) > b + n) return RC_BAD_DATA;
        mr = rd32(mp, 1); mg = rd32(mp + 4, 1); mb = rd32(mp + 8, 1);
        if (comp == 6 || hs >= 56) ma = rd32(mp + 12, 1);
        if (hs == 40) palpos += comp == 6 ? 16 : 12;
    } else if (bpp == 16) { mr = 0x7C00; mg = 0x3E0; mb = 0x1F; }
    else if (bpp == 32) { mr = 0xFF0000; mg = 0xFF00; mb = 0xFF; if (hs >= 56) ma = rd32(b + 66, 1); }
    if (bpp != 1 && bpp != 4 && bpp != 8 && bpp != 16 && bpp != 24 && bpp != 32) return RC_UNSUPPORTED_FEATURE;
    uint32_t rc = page_alloc(out, w, h);
    if (rc) return rc;
    int ncol = bpp <= 8 ? (clrused && clrused <= 256u ? (int)clrused : 1 << bpp) : 0;
    for (int i = 0; i < ncol; i++) {
        const uint8_t *e = b + palpos + (size_t)i * pale;
        if (e + 3 > b + n) break;
        out->pal[i] = 0xFF000000u | (uint32_t)e[2] << 16 | (uint32_t)e[1] << 8 | e[0];
    }
    out->npal = ncol;
    size_t stride = ((size_t)w * bpp + 31) / 32 * 4;
    if (off + stride * h > n) { page_free(out); return RC_BAD_DATA; }
    for (int y = 0; y < h; y++) {
        if (PROGRESS_ROW(cb, y, h)) { page_free(out); return RC_USER_ABORT; }
        const uint8_t *s = b + off + stride * (size_t)(topdown ? y : h - 1 - y);
        uint8_t *q = out->px + (size_t)y * w * 4;
        for (int x = 0; x < w; x++, q += 4) {
            if (bpp <= 8) {
                int bit = x * bpp, i = (s[bit >> 3] >> (8 - bpp - (bit & 7))) & ((1 << bpp) - 1);
                uint32_t c = out->pal[i];
                q[0] = (uint8_t)(c >> 16); q[1] = (uint8_t)(c >> 8); q[2] = (uint8_t)c; q[3] = 255;
            } else if (bpp == 24) { q[0] = s[x * 3 + 2]; q[1] = s[x * 3 + 1]; q[2] = s[x * 3]; q[3] = 255; }
            else {
                uint32_t v = bpp == 16 ? rd16(s + x * 2, 1) : rd32(s + x * 4, 1);
                q[0] = (uint8_t)mask_get(v, mr); q[1] = (uint8_t)mask_get(v, mg); q[2] = (uint8_t)mask_get(v, mb);
                q[3] = ma ? (uint8_t)mask_get(v, ma) : 255;
            }
        }
    }
    if (xppm && yppm) { out->xres = (float)floor(xppm * 0.0254 + 0.5); out->yres = (float)floor(yppm * 0.0254 + 0.5); }
    uint32_t pt = bpp == 1 ? (ncol == 2 && (out->pal[0] & 0xFFFFFF) == 0 && (out->pal[1] & 0xFFFFFF) == 0xFFFFFF ? PT_MONO : PT_INDEXED(1))
                : bpp <= 8 ? PT_INDEXED(bpp) : ma ? PT_RGBA_32 : PT_RGB_24;
    int npal = out->npal;
    set_pixel_type(out, pt);
    if (PT_CT(pt) == CT_INDEXED) out->npal = npal;
    return RC_OK;
}

/* ---------- GIF ---------- */
static int gif_rd(GifFileType *g, GifByteType *d, int len)
{
    struct memrd *m = g->UserData;
    size_t k = m->n - m->pos < (size_t)len ? m->n - m->pos : (size_t)len;
    memcpy(d, m->b + m->pos, k);
    m->pos += k;
    return (int)k;
}

static GifFileType *gif_open(struct memrd *m)
{
    int err;
    GifFileType *g = DGifOpen(m, gif_rd, &err);
    if (!g) return NULL;
    if (DGifSlurp(g) != GIF_OK && g->ImageCount == 0) { DGifCloseFile(g, &err); return NULL; }
    return g;
}

/* Page i is the logical screen after frames 0..i, with their disposal methods. */
static uint32_t decode_gif(const uint8_t *b, size_t n, int index, page_t *out)
{
    struct memrd mr = { b, n, 0 };
    int err;
    memset(out, 0, sizeof *out);
    GifFileType *g = gif_open(&mr);
    if (!g) return RC_BAD_DATA;
    uint32_t rc = page_alloc(out, g->SWidth > 0 ? g->SWidth : 1, g->SHeight > 0 ? g->SHeight : 1);
    int transparent = 0;
    uint8_t *prev = NULL;
    if (!rc && index >= g->ImageCount) rc = RC_INVALID_PARAMETER;
    for (int k = 0; !rc && k <= index; k++) {
        SavedImage *si = &g->SavedImages[k];
        GraphicsControlBlock gcb = { DISPOSAL_UNSPECIFIED, false, 0, NO_TRANSPARENT_COLOR };
        DGifSavedExtensionToGCB(g, k, &gcb);
        ColorMapObject *cm = si->ImageDesc.ColorMap ? si->ImageDesc.ColorMap : g->SColorMap;
        if (!cm || !si->RasterBits) { rc = RC_BAD_DATA; break; }
        if (gcb.DisposalMode == DISPOSE_PREVIOUS && k < index) {
            free(prev);
            if (!(prev = dup_bytes(out->px, (size_t)out->w * out->h * 4))) { rc = RC_OUT_OF_MEMORY; break; }
        }
        GifImageDesc *d = &si->ImageDesc;
        for (int y = 0; y < d->Height; y++)
            for (int x = 0; x < d->Width; x++) {
                int px = d->Left + x, py = d->Top + y, c = si->RasterBits[(size_t)y * d->Width + x];
                if (px >= out->w || py >= out->h || c == gcb.TransparentColor || c >= cm->ColorCount) continue;
                uint8_t *q = out->px + ((size_t)py * out->w + px) * 4;
                q[0] = cm->Colors[c].Red; q[1] = cm->Colors[c].Green; q[2] = cm->Colors[c].Blue; q[3] = 255;
            }
        if (k == index) {
            for (size_t i = 0, np = (size_t)out->w * out->h; i < np; i++) if (!out->px[i * 4 + 3]) { transparent = 1; break; }
            for (int i = 0; i < cm->ColorCount && i < 256; i++) out->pal[i] = 0xFF000000u | (uint32_t)cm->Colors[i].Red << 16 | (uint32_t)cm->Colors[i].Green << 8 | cm->Colors[i].Blue;
            out->npal = cm->ColorCount > 256 ? 256 : cm->ColorCount;
        } else if (gcb.DisposalMode == DISPOSE_BACKGROUND) {
            uint8_t clear[4] = { 0, 0, 0, 0 };
            uint32_t pt = out->pt;
            out->pt = PT_RGBA_32;
            fill_rect(out, d->Left, d->Top, d->Left + d->Width, d->Top + d->Height, clear);
            out->pt = pt;
        } else if (gcb.DisposalMode == DISPOSE_PREVIOUS && prev) memcpy(out->px, prev, (size_t)out->w * out->h * 4);
    }
    free(prev);
    DGifCloseFile(g, &err);
    if (rc) { page_free(out); return rc; }
    int npal = out->npal;
    set_pixel_type(out, transparent ? PT_RGBA_32 : index == 0 ? PT_INDEXED(8) : PT_RGB_24);
    if (!transparent && index == 0) out->npal = npal;
    return RC_OK;
}

/* ---------- TIFF ---------- */
struct memtif { const uint8_t *b; toff_t n, pos; };
static tmsize_t mt_read(thandle_t h, void *d, tmsize_t len)
{
    struct memtif *m = h;
    if (m->pos >= m->n) return 0;
    tmsize_t k = (tmsize_t)(m->n - m->pos) < len ? (tmsize_t)(m->n - m->pos) : len;
    memcpy(d, m->b + m->pos, (size_t)k);
    m->pos += (toff_t)k;
    return k;
}
static tmsize_t mt_write(thandle_t h, void *d, tmsize_t len) { (void)h; (void)d; (void)len; return 0; }
static toff_t mt_seek(thandle_t h, toff_t off, int whence)
{
    struct memtif *m = h;
    m->pos = whence == SEEK_SET ? off : whence == SEEK_CUR ? m->pos + off : m->n + off;
    return m->pos;
}
static int mt_close(thandle_t h) { (void)h; return 0; }
static toff_t mt_size(thandle_t h) { return ((struct memtif *)h)->n; }
static int mt_map(thandle_t h, void **base, toff_t *size) { *base = (void *)((struct memtif *)h)->b; *size = ((struct memtif *)h)->n; return 1; }
static void mt_unmap(thandle_t h, void *base, toff_t size) { (void)h; (void)base; (void)size; }

static TIFF *tif_open(struct memtif *m)
{
    TIFFSetWarningHandler(NULL);
    TIFFSetErrorHandler(NULL);
    return TIFFClientOpen("memory", "r", (thandle_t)m, mt_read, mt_write, mt_seek, mt_close, mt_size, mt_map, mt_unmap);
}

static uint32_t decode_tiff(const uint8_t *b, size_t n, int index, const loadopt_t *o, page_t *out, meta_t *m)
{
    struct memtif mt = { b, n, 0 };
    memset(out, 0, sizeof *out);
    TIFF *t = tif_open(&mt);
    if (!t) return RC_BAD_DATA;
    if (!TIFFSetDirectory(t, (tdir_t)index)) { TIFFClose(t); return RC_INVALID_PARAMETER; }
    uint32_t w = 0, h = 0;
    uint16_t bps = 1, spp = 1, photo = PHOTOMETRIC_MINISBLACK, unit = RESUNIT_INCH, nextra = 0, *extra = NULL;
    float xr = 0, yr = 0;
    TIFFGetField(t, TIFFTAG_IMAGEWIDTH, &w);
    TIFFGetField(t, TIFFTAG_IMAGELENGTH, &h);
    TIFFGetFieldDefaulted(t, TIFFTAG_BITSPERSAMPLE, &bps);
    TIFFGetFieldDefaulted(t, TIFFTAG_SAMPLESPERPIXEL, &spp);
    TIFFGetField(t, TIFFTAG_PHOTOMETRIC, &photo);
    TIFFGetFieldDefaulted(t, TIFFTAG_EXTRASAMPLES, &nextra, &extra);
    TIFFGetFieldDefaulted(t, TIFFTAG_RESOLUTIONUNIT, &unit);
    uint32_t rc = page_alloc(out, (int)w, (int)h);
    uint32_t *raster = rc ? NULL : malloc((size_t)w * h * 4);
    if (!rc && !raster) rc = RC_OUT_OF_MEMORY;
    if (!rc && !TIFFReadRGBAImageOriented(t, w, h, raster, ORIENTATION_TOPLEFT, 0)) rc = RC_BAD_DATA;
    if (rc) { free(raster); page_free(out); TIFFClose(t); return rc; }
    for (size_t i = 0, np = (size_t)w * h; i < np; i++) {
        uint32_t v = raster[i];
        uint8_t *q = out->px + i * 4;
        int a = (int)TIFFGetA(v);
        q[0] = (uint8_t)TIFFGetR(v); q[1] = (uint8_t)TIFFGetG(v); q[2] = (uint8_t)TIFFGetB(v); q[3] = (uint8_t)a;
        if (a && a < 255) /* the RGBA reader premultiplies */
            for (int c = 0; c < 3; c++) { int x = q[c] * 255 / a; q[c] = (uint8_t)(x > 255 ? 255 : x); }
    }
    free(raster);
    if (TIFFGetField(t, TIFFTAG_XRESOLUTION, &xr) && TIFFGetField(t, TIFFTAG_YRESOLUTION, &yr) && xr > 0 && yr > 0 && unit != RESUNIT_NONE) {
        out->xres = unit == RESUNIT_CENTIMETER ? xr * 2.54f : xr; out->yres = unit == RESUNIT_CENTIMETER ? yr * 2.54f : yr;
    }
    int alpha = 0;
    for (int i = 0; i < nextra; i++) if (extra[i] == EXTRASAMPLE_ASSOCALPHA || extra[i] == EXTRASAMPLE_UNASSALPHA) alpha = 1;
    int deep = bps == 16 && o->keepdepth;
    uint32_t pt;
    if (photo == PHOTOMETRIC_MINISBLACK || photo == PHOTOMETRIC_MINISWHITE)
        pt = alpha ? (deep ? PT_GRAYA_32 : PT_GRAYA_16) : bps == 1 ? PT_MONO : deep ? PT_GRAY_16 : PT_GRAY_8;
    else if (photo == PHOTOMETRIC_PALETTE) {
        uint16_t *r, *g, *bl;
        pt = PT_INDEXED(bps == 1 || bps == 2 || bps == 4 ? bps : 8);
        if (bps <= 8 && TIFFGetField(t, TIFFTAG_COLORMAP, &r, &g, &bl)) {
            int nc = 1 << bps, shift = 0;
            for (int i = 0; i < nc; i++) if (r[i] > 255 || g[i] > 255 || bl[i] > 255) shift = 8;
            for (int i = 0; i < nc; i++) out->pal[i] = 0xFF000000u | (uint32_t)(r[i] >> shift) << 16 | (uint32_t)(g[i] >> shift) << 8 | (uint32_t)(bl[i] >> shift);
            out->npal = nc;
        }
    } else if (photo == PHOTOMETRIC_SEPARATED && spp - nextra == 4) pt = alpha ? PT_RGBA_32 : o->raw ? PT_CMYK_32 : PT_RGB_24;
    else pt = alpha ? (deep ? PT_RGBA_64 : PT_RGBA_32) : deep ? PT_RGB_48 : PT_RGB_24;
    uint32_t cnt = 0;
    void *iptc = NULL;
    const TIFFField *fi = TIFFFieldWithTag(t, TIFFTAG_RICHTIFFIPTC);
    if (fi && TIFFGetField(t, TIFFTAG_RICHTIFFIPTC, &cnt, &iptc) && iptc && cnt) {
        size_t sz = (size_t)cnt * (size_t)TIFFFieldSetGetSize(fi);
        if ((m->iptc = dup_bytes(iptc, sz))) m->iptclen = (int)sz;
    }
    TIFFClose(t);
    int npal = out->npal;
    set_pixel_type(out, pt);
    if (PT_CT(pt) == CT_INDEXED && npal) out->npal = npal;
    return RC_OK;
}

uint32_t count_pages(const uint8_t *b, size_t n, uint64_t fmt, int *pages)
{
    *pages = 1;
    if (fmt == PF_TIFF) {
        struct memtif mt = { b, n, 0 };
        TIFF *t = tif_open(&mt);
        if (!t) return RC_BAD_DATA;
        *pages = (int)TIFFNumberOfDirectories(t);
        TIFFClose(t);
    } else if (fmt == PF_GIF) {
        struct memrd mr = { b, n, 0 };
        int err;
        GifFileType *g = gif_open(&mr);
        if (!g) return RC_BAD_DATA;
        *pages = g->ImageCount;
        DGifCloseFile(g, &err);
    }
    return *pages > 0 ? RC_OK : RC_BAD_DATA;
}

uint32_t decode_page(const uint8_t *b, size_t n, uint64_t fmt, int index, const loadopt_t *o, page_t *out, meta_t *m, gp_image *cb)
{
    uint32_t rc;
    meta_free(m);
    memset(out, 0, sizeof *out);
    if (fmt != PF_TIFF && fmt != PF_GIF && index != 0) return RC_INVALID_PARAMETER;
    switch (fmt) {
    case PF_JPEG: rc = decode_jpeg(b, n, o, out, m, cb); break;
    case PF_PNG: rc = decode_png(b, n, o, out, m, cb); break;
    case PF_BMP: rc = decode_bmp(b, n, out, cb); break;
    case PF_GIF: rc = decode_gif(b, n, index, out); break;
    case PF_TIFF: rc = decode_tiff(b, n, index, o, out, m); break;
    default: rc = RC_UNSUPPORTED_FILE_TYPE;
    }
    if (!rc && o->autorotate && m->orientation > 1) rc = op_exif_orient(out, m->orientation);
    if (rc) page_free(out);
    return rc;
}

/* ---------- writing ---------- */
enum { K_MONO, K_GRAY, K_GRAYA, K_INDEXED, K_RGB, K_RGBA, K_CMYK };

static int kind_of(uint32_t pt)
{
    int ct = PT_CT(pt);
    if (ct == CT_GRAY) return PT_HAS_ALPHA(pt) ? K_GRAYA : PT_BPS(pt) == 1 ? K_MONO : K_GRAY;
    if (ct == CT_INDEXED) return K_INDEXED;
    if (PT_HAS_ALPHA(pt)) return K_RGBA;
    return ct == CT_CMY || ct == CT_CMYK || ct == CT_YCCK ? K_CMYK : K_RGB;
}

/* One row of samples: packed bits for MONO (1 = white unless minwhite) and INDEXED, 8 or 16 bits
 * (host order) per sample otherwise. The page is already normalized to its pixel type. */
static void pack_row(const page_t *p, int y, int kind, int bits, int minwhite, nearest_t *nc, uint8_t *out)
{
    const uint8_t *s = p->px + (size_t)y * p->w * 4;
    int deep = bits == 16;
    uint16_t *o16 = (uint16_t *)out;
    if (kind == K_MONO || kind == K_INDEXED) memset(out, 0, (size_t)(p->w * bits + 7) / 8);
    for (int x = 0; x < p->w; x++, s += 4) {
        uint8_t v[4];
        int nv;
        switch (kind) {
        case K_MONO: if ((s[0] >= 128) != (minwhite != 0)) out[x >> 3] |= (uint8_t)(0x80 >> (x & 7)); continue;
        case K_INDEXED: out[(x * bits) >> 3] |= (uint8_t)(nearest(nc, s[0], s[1], s[2]) << (8 - bits - ((x * bits) & 7))); continue;
        case K_GRAY: v[0] = s[0]; nv = 1; break;
        case K_GRAYA: v[0] = s[0]; v[1] = s[3]; nv = 2; break;
        case K_RGB: v[0] = s[0]; v[1] = s[1]; v[2] = s[2]; nv = 3; break;
        case K_RGBA: memcpy(v, s, 4); nv = 4; break;
        default: {
            int k = 255 - (s[0] > s[1] ? (s[0] > s[2] ? s[0] : s[2]) : (s[1] > s[2] ? s[1] : s[2]));
            for (int c = 0; c < 3; c++) v[c] = (uint8_t)(k == 255 ? 0 : (255 - s[c] - k) * 255 / (255 - k));
            v[3] = (uint8_t)k; nv = 4;
        }
        }
        for (int c = 0; c < nv; c++) {
            if (deep) o16[x * nv + c] = (uint16_t)(v[c] * 257);
            else out[x * nv + c] = v[c];
        }
    }
}

static int channels(int kind) { return kind == K_GRAYA ? 2 : kind == K_RGB ? 3 : kind == K_RGBA || kind == K_CMYK ? 4 : 1; }

static int row_bits(const page_t *p, int kind)
{
    if (kind == K_MONO) return 1;
    if (kind == K_INDEXED) { int b = PT_BPS(p->pt); return b == 1 || b == 2 || b == 4 ? b : 8; }
    return PT_BPS(p->pt) == 16 && kind != K_CMYK ? 16 : 8;
}

static uint32_t save_tiff(const page_t *p, const char *path, const TIFF_Details *det, int append, gp_image *cb)
{
    int kind = kind_of(p->pt), bits = row_bits(p, kind), nch = channels(kind);
    int comp = det ? det->compression : COMPRESSION_ADOBE_DEFLATE;
    if (comp == -1) comp = kind == K_MONO ? COMPRESSION_CCITTFAX4 : COMPRESSION_LZW;
    int ccitt = comp == COMPRESSION_CCITTRLE || comp == COMPRESSION_CCITTFAX3 || comp == COMPRESSION_CCITTFAX4;
    if (!TIFFIsCODECConfigured((uint16_t)comp) || (ccitt && kind != K_MONO) ||
        (comp == COMPRESSION_JPEG && (bits != 8 || (kind != K_GRAY && kind != K_RGB))) || comp == COMPRESSION_OJPEG)
        comp = COMPRESSION_LZW; /* this compression cannot hold these pixels */
    TIFFSetWarningHandler(NULL);
    TIFFSetErrorHandler(NULL);
    TIFF *t = TIFFOpen(path, append && access(path, F_OK) == 0 ? "a" : "w");
    if (!t) return RC_CANT_CREATE_FILE;
    TIFFSetField(t, TIFFTAG_IMAGEWIDTH, (uint32_t)p->w);
    TIFFSetField(t, TIFFTAG_IMAGELENGTH, (uint32_t)p->h);
    TIFFSetField(t, TIFFTAG_BITSPERSAMPLE, (uint16_t)bits);
    TIFFSetField(t, TIFFTAG_SAMPLESPERPIXEL, (uint16_t)nch);
    TIFFSetField(t, TIFFTAG_PLANARCONFIG, PLANARCONFIG_CONTIG);
    TIFFSetField(t, TIFFTAG_ORIENTATION, ORIENTATION_TOPLEFT);
    TIFFSetField(t, TIFFTAG_COMPRESSION, (uint16_t)comp);
    TIFFSetField(t, TIFFTAG_XRESOLUTION, p->xres);
    TIFFSetField(t, TIFFTAG_YRESOLUTION, p->yres);
    TIFFSetField(t, TIFFTAG_RESOLUTIONUNIT, RESUNIT_INCH);
    uint16_t ua = EXTRASAMPLE_UNASSALPHA;
    switch (kind) {
    case K_MONO: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_MINISWHITE); break;
    case K_GRAY: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_MINISBLACK); break;
    case K_GRAYA: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_MINISBLACK); TIFFSetField(t, TIFFTAG_EXTRASAMPLES, 1, &ua); break;
    case K_RGB: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_RGB); break;
    case K_RGBA: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_RGB); TIFFSetField(t, TIFFTAG_EXTRASAMPLES, 1, &ua); break;
    case K_CMYK: TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_SEPARATED); TIFFSetField(t, TIFFTAG_INKSET, INKSET_CMYK); break;
    case K_INDEXED: {
        uint16_t cm[3][256] = { { 0 } };
        for (int i = 0; i < p->npal && i < 256; i++) {
            cm[0][i] = (uint16_t)((p->pal[i] >> 16 & 255) * 257); cm[1][i] = (uint16_t)((p->pal[i] >> 8 & 255) * 257); cm[2][i] = (uint16_t)((p->pal[i] & 255) * 257);
        }
        TIFFSetField(t, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_PALETTE);
        TIFFSetField(t, TIFFTAG_COLORMAP, cm[0], cm[1], cm[2]);
        break;
    }
    }
    TIFFSetField(t, TIFFTAG_ROWSPERSTRIP, TIFFDefaultStripSize(t, 0));
    uint32_t rc = RC_OK;
    uint8_t *row = malloc((size_t)p->w * nch * 2 + 8);
    nearest_t *nc = malloc(sizeof *nc);
    if (!row || !nc) rc = RC_OUT_OF_MEMORY;
    else nearest_init(nc, p->pal, p->npal);
    for (int y = 0; !rc && y < p->h; y++) {
        if (PROGRESS_ROW(cb, y, p->h)) { rc = RC_USER_ABORT; break; }
        pack_row(p, y, kind, bits, kind == K_MONO, nc, row);
        if (TIFFWriteScanline(t, row, (uint32_t)y, 0) < 0) rc = RC_WRITE_ERROR;
    }
    free(row);
    free(nc);
    if (!rc && !TIFFWriteDirectory(t)) rc = RC_WRITE_ERROR;
    TIFFClose(t);
    return rc;
}

static uint32_t save_jpeg(const page_t *p, const char *path, const JPEG_Details *det, gp_image *cb)
{
    int kind = kind_of(p->pt);
    FILE *volatile f = fopen(path, "wb");
    if (!f) return RC_CANT_CREATE_FILE;
    struct jpeg_compress_struct ci;
    struct jerr je;
    JSAMPLE *volatile row = NULL;
    ci.err = jpeg_std_error(&je.pub);
    je.pub.error_exit = jerr_exit;
    je.pub.emit_message = jerr_quiet;
    if (setjmp(je.jb)) { jpeg_destroy_compress(&ci); free(row); fclose(f); return RC_WRITE_ERROR; }
    jpeg_create_compress(&ci);
    jpeg_stdio_dest(&ci, f);
    int gray = kind == K_MONO || kind == K_GRAY || kind == K_GRAYA, cmyk = kind == K_CMYK;
    ci.image_width = (JDIMENSION)p->w; ci.image_height = (JDIMENSION)p->h;
    ci.input_components = gray ? 1 : cmyk ? 4 : 3;
    ci.in_color_space = gray ? JCS_GRAYSCALE : cmyk ? JCS_CMYK : JCS_RGB;
    jpeg_set_defaults(&ci);
    jpeg_set_quality(&ci, det && det->quality > 0 && det->quality <= 100 ? det->quality : 85, TRUE);
    if (det && det->process == 0xC2) jpeg_simple_progression(&ci);
    ci.density_unit = 1;
    ci.X_density = (UINT16)(p->xres + 0.5f); ci.Y_density = (UINT16)(p->yres + 0.5f);
    jpeg_start_compress(&ci, TRUE);
    if (!(row = malloc((size_t)p->w * 4))) longjmp(je.jb, 1);
    uint32_t rc = RC_OK;
    for (int y = 0; y < p->h; y++) {
        if (PROGRESS_ROW(cb, y, p->h)) { rc = RC_USER_ABORT; break; }
        const uint8_t *s = p->px + (size_t)y * p->w * 4;
        for (int x = 0; x < p->w; x++, s += 4) {
            uint8_t bg[3];
            for (int c = 0; c < 3; c++) bg[c] = (uint8_t)((s[c] * s[3] + 255 * (255 - s[3]) + 127) / 255);
            if (gray) row[x] = (JSAMPLE)luma(bg);
            else if (!cmyk) memcpy(row + x * 3, bg, 3);
            else { /* Adobe CMYK is stored inverted */
                int k = 255 - (bg[0] > bg[1] ? (bg[0] > bg[2] ? bg[0] : bg[2]) : (bg[1] > bg[2] ? bg[1] : bg[2]));
                for (int c = 0; c < 3; c++) row[x * 4 + c] = (JSAMPLE)(255 - (k == 255 ? 0 : (255 - bg[c] - k) * 255 / (255 - k)));
                row[x * 4 + 3] = (JSAMPLE)(255 - k);
            }
        }
        JSAMPROW r = row;
        jpeg_write_scanlines(&ci, &r, 1);
    }
    if (!rc) jpeg_finish_compress(&ci);
    jpeg_destroy_compress(&ci);
    free(row);
    if (fclose(f) && !rc) rc = RC_WRITE_ERROR;
    return rc;
}

static uint32_t save_png(const page_t *p, const char *path, gp_image *cb)
{
    const int kind = kind_of(p->pt) == K_CMYK ? K_RGB : kind_of(p->pt), bits = row_bits(p, kind), nch = channels(kind);
    FILE *volatile f = fopen(path, "wb");
    if (!f) return RC_CANT_CREATE_FILE;
    png_structp ps = png_create_write_struct(PNG_LIBPNG_VER_STRING, NULL, NULL, png_quiet);
    png_infop info = ps ? png_create_info_struct(ps) : NULL;
    uint8_t *volatile row = NULL;
    nearest_t *volatile nc = NULL;
    volatile uint32_t rc = RC_WRITE_ERROR;
    if (!info || setjmp(png_jmpbuf(ps))) { png_destroy_write_struct(&ps, &info); free(row); free(nc); fclose(f); return rc; }
    png_init_io(ps, f);
    int ct = kind == K_MONO || kind == K_GRAY ? PNG_COLOR_TYPE_GRAY : kind == K_GRAYA ? PNG_COLOR_TYPE_GRAY_ALPHA
           : kind == K_INDEXED ? PNG_COLOR_TYPE_PALETTE : kind == K_RGB ? PNG_COLOR_TYPE_RGB : PNG_COLOR_TYPE_RGB_ALPHA;
    png_set_IHDR(ps, info, (png_uint_32)p->w, (png_uint_32)p->h, bits, ct, PNG_INTERLACE_NONE, PNG_COMPRESSION_TYPE_DEFAULT, PNG_FILTER_TYPE_DEFAULT);
    if (kind == K_INDEXED) {
        png_color pl[256];
        for (int i = 0; i < p->npal; i++) { pl[i].red = (png_byte)(p->pal[i] >> 16); pl[i].green = (png_byte)(p->pal[i] >> 8); pl[i].blue = (png_byte)p->pal[i]; }
        png_set_PLTE(ps, info, pl, p->npal > (1 << bits) ? 1 << bits : p->npal);
    }
    png_set_pHYs(ps, info, (png_uint_32)(p->xres / 0.0254 + 0.5), (png_uint_32)(p->yres / 0.0254 + 0.5), PNG_RESOLUTION_METER);
    png_write_info(ps, info);
    if (bits == 16) png_set_swap(ps);
    if (!(row = malloc((size_t)p->w * nch * 2 + 8)) || !(nc = malloc(sizeof *nc))) { rc = RC_OUT_OF_MEMORY; png_error(ps, "memory"); }
    nearest_init(nc, p->pal, p->npal);
    for (int y = 0; y < p->h; y++) {
        if (PROGRESS_ROW(cb, y, p->h)) { rc = RC_USER_ABORT; png_error(ps, "abort"); }
        pack_row(p, y, kind, bits, 0, nc, row);
        png_write_row(ps, row);
    }
    png_write_end(ps, NULL);
    png_destroy_write_struct(&ps, &info);
    free(row);
    free(nc);
    return fclose(f) ? RC_WRITE_ERROR : RC_OK;
}

static void wr16(uint8_t *d, unsigned v) { d[0] = (uint8_t)v; d[1] = (uint8_t)(v >> 8); }
static void wr32(uint8_t *d, uint32_t v) { wr16(d, v & 0xFFFF); wr16(d + 2, v >> 16); }

static uint32_t save_bmp(const page_t *p, const char *path, gp_image *cb)
{
    int kind = kind_of(p->pt), bpp, npal = 0;
    uint32_t pal[256];
    if (kind == K_MONO) { bpp = 1; npal = 2; pal[0] = 0; pal[1] = 0xFFFFFF; }
    else if (kind == K_INDEXED) { bpp = row_bits(p, kind) == 2 ? 4 : row_bits(p, kind); npal = p->npal; memcpy(pal, p->pal, sizeof pal); }
    else if (kind == K_GRAY) { bpp = 8; npal = 256; for (uint32_t i = 0; i < 256; i++) pal[i] = i << 16 | i << 8 | i; }
    else bpp = kind == K_RGBA || kind == K_GRAYA ? 32 : 24;
    size_t stride = ((size_t)p->w * bpp + 31) / 32 * 4, off = 14 + 40 + (size_t)npal * 4, size = off + stride * p->h;
    FILE *f = fopen(path, "wb");
    if (!f) return RC_CANT_CREATE_FILE;
    uint8_t hd[54] = { 'B', 'M' };
    wr32(hd + 2, (uint32_t)size); wr32(hd + 10, (uint32_t)off); wr32(hd + 14, 40);
    wr32(hd + 18, (uint32_t)p->w); wr32(hd + 22, (uint32_t)p->h); wr16(hd + 26, 1); wr16(hd + 28, (unsigned)bpp);
    wr32(hd + 34, (uint32_t)(stride * p->h));
    wr32(hd + 38, (uint32_t)(p->xres / 0.0254 + 0.5)); wr32(hd + 42, (uint32_t)(p->yres / 0.0254 + 0.5));
    wr32(hd + 46, (uint32_t)npal);
    uint32_t rc = fwrite(hd, 1, 54, f) == 54 ? RC_OK : RC_WRITE_ERROR;
    for (int i = 0; !rc && i < npal; i++) { uint8_t e[4]; wr32(e, pal[i] & 0xFFFFFF); if (fwrite(e, 1, 4, f) != 4) rc = RC_WRITE_ERROR; }
    uint8_t *row = calloc(stride + 8, 1);
    nearest_t *nc = malloc(sizeof *nc);
    if (!row || !nc) rc = RC_OUT_OF_MEMORY;
    else nearest_init(nc, pal, npal);
    for (int y = p->h - 1; !rc && y >= 0; y--) {
        if (PROGRESS_ROW(cb, p->h - 1 - y, p->h)) { rc = RC_USER_ABORT; break; }
        if (bpp <= 8) {
            if (kind == K_GRAY) for (int x = 0; x < p->w; x++) row[x] = p->px[((size_t)y * p->w + x) * 4];
            else pack_row(p, y, kind, bpp, 0, nc, row);
        } else
            for (int x = 0; x < p->w; x++) {
                const uint8_t *s = p->px + ((size_t)y * p->w + x) * 4;
                uint8_t *d = row + x * (bpp / 8);
                d[0] = s[2]; d[1] = s[1]; d[2] = s[0];
                if (bpp == 32) d[3] = s[3];
            }
        if (fwrite(row, 1, stride, f) != stride) rc = RC_WRITE_ERROR;
    }
    free(row);
    free(nc);
    if (fclose(f) && !rc) rc = RC_WRITE_ERROR;
    return rc;
}

static uint32_t save_gif(const page_t *p, const char *path)
{
    size_t np = (size_t)p->w * p->h;
    GifByteType *idx = malloc(np ? np : 1);
    GifColorType cols[256];
    int ncol = 256, err;
    if (!idx) return RC_OUT_OF_MEMORY;
    if (kind_of(p->pt) == K_INDEXED || kind_of(p->pt) == K_MONO) {
        ncol = kind_of(p->pt) == K_MONO ? 2 : p->npal;
        for (int i = 0; i < ncol; i++) { cols[i].Red = (GifByteType)(p->pal[i] >> 16); cols[i].Green = (GifByteType)(p->pal[i] >> 8); cols[i].Blue = (GifByteType)p->pal[i]; }
        nearest_t *nc = malloc(sizeof *nc);
        if (!nc) { free(idx); return RC_OUT_OF_MEMORY; }
        nearest_init(nc, p->pal, ncol);
        for (size_t i = 0; i < np; i++) idx[i] = (GifByteType)nearest(nc, p->px[i * 4], p->px[i * 4 + 1], p->px[i * 4 + 2]);
        free(nc);
    } else {
        GifByteType *pl = malloc(np * 3 + 3);
        if (!pl) { free(idx); return RC_OUT_OF_MEMORY; }
        for (size_t i = 0; i < np; i++) for (int c = 0; c < 3; c++) pl[c * np + i] = p->px[i * 4 + c];
        int ok = GifQuantizeBuffer((unsigned)p->w, (unsigned)p->h, &ncol, pl, pl + np, pl + 2 * np, idx, cols) == GIF_OK;
        free(pl);
        if (!ok) { free(idx); return RC_BAD_DATA; }
    }
    int bits = 1;
    while ((1 << bits) < ncol) bits++;
    ColorMapObject *cm = GifMakeMapObject(1 << bits, NULL);
    GifFileType *g = cm ? EGifOpenFileName(path, false, &err) : NULL;
    uint32_t rc = RC_OK;
    if (!g) rc = cm ? RC_CANT_CREATE_FILE : RC_OUT_OF_MEMORY;
    else {
        memset(cm->Colors, 0, sizeof(GifColorType) * (size_t)(1 << bits));
        memcpy(cm->Colors, cols, sizeof(GifColorType) * (size_t)ncol);
        if (EGifPutScreenDesc(g, p->w, p->h, bits, 0, cm) != GIF_OK || EGifPutImageDesc(g, 0, 0, p->w, p->h, false, NULL) != GIF_OK) rc = RC_WRITE_ERROR;
        for (int y = 0; !rc && y < p->h; y++) if (EGifPutLine(g, idx + (size_t)y * p->w, p->w) != GIF_OK) rc = RC_WRITE_ERROR;
        if (EGifCloseFile(g, &err) != GIF_OK && !rc) rc = RC_WRITE_ERROR;
    }
    GifFreeMapObject(cm);
    free(idx);
    return rc;
}

uint32_t save_page(gp_image *img, const Data_SaveToFile *d)
{
    char *path = unix_path(utf16_to_utf8(d->filePath));
    if (!path || !*path) { free(path); return RC_INVALID_PARAMETER; }
    page_t c;
    uint32_t rc = page_copy(&c, &img->pg);
    if (!rc) {
        if (d->xres > 0) c.xres = d->xres;
        if (d->yres > 0) c.yres = d->yres;
        rc = d->pixelType ? set_pixel_type_checked(&c, d->pixelType, d->dither) : RC_OK;
        if (!rc && !progress(img, 0, 0)) rc = RC_USER_ABORT;
        if (!rc) switch (PF_CODE(d->pictureFormat)) {
            case PF_CODE(PF_TIFF): rc = save_tiff(&c, path, d->formatDetails, d->appendToFile, img); break;
            case PF_CODE(PF_JPEG): rc = save_jpeg(&c, path, d->formatDetails, img); break;
            case PF_CODE(PF_PNG): rc = save_png(&c, path, img); break;
            case PF_CODE(PF_BMP): rc = save_bmp(&c, path, img); break;
            case PF_CODE(PF_GIF): rc = save_gif(&c, path); break;
            default: rc = RC_UNSUPPORTED_FILE_TYPE;
            }
        if (!rc) progress(img, 2, 1);
        page_free(&c);
    }
    free(path);
    return rc;
}
