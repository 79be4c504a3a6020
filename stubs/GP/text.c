/* Stand-in for the native GP image library: image and text watermarks (AddWatermark). Text is
 * drawn with FreeType from the font fontconfig finds for the family, weight and slant asked. */
#include "gp.h"
#include <fontconfig/fontconfig.h>
#include <ft2build.h>
#include FT_FREETYPE_H
#include FT_SYNTHESIS_H
#include <math.h>
#include <stdlib.h>
#include <string.h>

static char *find_font(const char *family, int bold, int italic, int *index)
{
    static int inited;
    if (!inited) inited = FcInit();
    FcPattern *pat = FcPatternCreate(), *match;
    FcResult res;
    char *path = NULL;
    FcPatternAddString(pat, FC_FAMILY, (const FcChar8 *)(family && *family ? family : "sans-serif"));
    FcPatternAddInteger(pat, FC_WEIGHT, bold ? FC_WEIGHT_BOLD : FC_WEIGHT_REGULAR);
    FcPatternAddInteger(pat, FC_SLANT, italic ? FC_SLANT_ITALIC : FC_SLANT_ROMAN);
    FcConfigSubstitute(NULL, pat, FcMatchPattern);
    FcDefaultSubstitute(pat);
    if ((match = FcFontMatch(NULL, pat, &res))) {
        FcChar8 *file;
        if (FcPatternGetString(match, FC_FILE, 0, &file) == FcResultMatch) path = strdup((const char *)file);
        if (FcPatternGetInteger(match, FC_INDEX, 0, index) != FcResultMatch) *index = 0;
        FcPatternDestroy(match);
    }
    FcPatternDestroy(pat);
    return path;
}

static size_t decode_utf16(const wchar16 *s, uint32_t *out)
{
    size_t n = 0;
    for (; *s; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (s[1] - 0xDC00); s++; }
        if (c != '\r') out[n++] = c;
    }
    return n;
}

static int load_glyph(FT_Face face, uint32_t c, int bold, int italic, int render)
{
    if (FT_Load_Char(face, c, FT_LOAD_DEFAULT)) return 0;
    if (bold && !(face->style_flags & FT_STYLE_FLAG_BOLD)) FT_GlyphSlot_Embolden(face->glyph);
    if (italic && !(face->style_flags & FT_STYLE_FLAG_ITALIC)) FT_GlyphSlot_Oblique(face->glyph);
    return !render || !FT_Render_Glyph(face->glyph, FT_RENDER_MODE_NORMAL);
}

/* The text (lines split at '\n') on its background colour; size: line height in pixels. */
static uint32_t render_text(const Data_AddWatermark *d, int size, page_t *out)
{
    size_t len = 0;
    while (d->text[len]) len++;
    uint32_t *cps = malloc(sizeof(uint32_t) * (len + 1)), rc = RC_OK;
    char *family = utf16_to_utf8(d->fontFamily), *file;
    int index = 0, bold = d->bold != 0, italic = d->italic != 0;
    FT_Library lib = NULL;
    FT_Face face = NULL;
    if (!cps) { free(family); return RC_OUT_OF_MEMORY; }
    size_t n = decode_utf16(d->text, cps);
    file = find_font(family, bold, italic, &index);
    if (!file || FT_Init_FreeType(&lib) || FT_New_Face(lib, file, index, &face) || FT_Set_Pixel_Sizes(face, 0, (FT_UInt)size)) rc = RC_UNSUPPORTED_FEATURE;
    int lines = 1, maxw = 1, linew = 0;
    for (size_t i = 0; !rc && i <= n; i++) {
        if (i == n || cps[i] == '\n') { if (linew > maxw) maxw = linew; linew = 0; if (i < n) lines++; continue; }
        if (load_glyph(face, cps[i], bold, italic, 0)) linew += (int)(face->glyph->advance.x >> 6);
    }
    int asc = rc ? 0 : (int)(face->size->metrics.ascender >> 6), lh = rc ? 0 : (int)(face->size->metrics.height >> 6), pad = size / 8 + 1;
    if (!rc) rc = page_alloc(out, maxw + 2 * pad, lines * lh + 2 * pad);
    if (!rc) {
        uint8_t back[4] = { (uint8_t)(d->textBackColor >> 16), (uint8_t)(d->textBackColor >> 8), (uint8_t)d->textBackColor, (uint8_t)(d->textBackColor >> 24) };
        uint8_t fore[3] = { (uint8_t)(d->textForeColor >> 16), (uint8_t)(d->textForeColor >> 8), (uint8_t)d->textForeColor };
        int fa = (int)(d->textForeColor >> 24);
        fill_rect(out, 0, 0, out->w, out->h, back);
        int ul = (int)(FT_MulFix(face->underline_position, face->size->metrics.y_scale) >> 6), ut = (int)(FT_MulFix(face->underline_thickness, face->size->metrics.y_scale) >> 6);
        if (ut < 1) ut = 1;
        int penx = pad, base = pad + asc;
        for (size_t i = 0; i <= n; i++) {
            if (i == n || cps[i] == '\n') {
                if (d->underline)
                    for (int y = base - ul; y < base - ul + ut && y < out->h; y++)
                        for (int x = pad; x < penx; x++) blend(out->px + ((size_t)y * out->w + x) * 4, fore, fa);
                penx = pad; base += lh;
                continue;
            }
            if (!load_glyph(face, cps[i], bold, italic, 1)) continue;
            FT_Bitmap *bm = &face->glyph->bitmap;
            for (unsigned gy = 0; gy < bm->rows; gy++)
                for (unsigned gx = 0; gx < bm->width; gx++) {
                    int x = penx + face->glyph->bitmap_left + (int)gx, y = base - face->glyph->bitmap_top + (int)gy;
                    if (x < 0 || y < 0 || x >= out->w || y >= out->h) continue;
                    blend(out->px + ((size_t)y * out->w + x) * 4, fore, bm->buffer[gy * (unsigned)bm->pitch + gx] * fa / 255);
                }
            penx += (int)(face->glyph->advance.x >> 6);
        }
    }
    if (face) FT_Done_Face(face);
    if (lib) FT_Done_FreeType(lib);
    free(file); free(family); free(cps);
    return rc;
}

/* An image (file or memory) scaled to imageSizePercent of the page (-1: as it is), or a text
 * whose line height is textSizePercent of the page height; turned by rotationAngle degrees
 * clockwise and placed by xpos/ypos (-1 left/top, 0 centre, 1 right/bottom) moved inwards by the
 * offsets (pixels, or percent of the page size). */
uint32_t op_watermark(gp_image *img, const Data_AddWatermark *d)
{
    page_t *p = &img->pg, st;
    uint32_t rc;
    if (d->io.buffer || (d->filePath && d->filePath[0])) {
        uint8_t *buf = d->io.buffer;
        size_t len = d->io.bufferSize;
        uint64_t fmt;
        meta_t m = { 0 };
        loadopt_t o = { 1, 0, 0 };
        char *path = NULL;
        if (!buf) {
            if (!(path = unix_path(utf16_to_utf8(d->filePath)))) return RC_OUT_OF_MEMORY;
            rc = read_file(path, &buf, &len);
            free(path);
            if (rc) return rc;
        }
        rc = detect_format(buf, len, &fmt);
        if (!rc) rc = decode_page(buf, len, fmt, 0, &o, &st, &m, NULL);
        meta_free(&m);
        if (buf != d->io.buffer) free(buf);
        if (rc) return rc;
        if (d->imageSizePercent > 0) {
            double s = fmin(p->w * d->imageSizePercent / 100 / st.w, p->h * d->imageSizePercent / 100 / st.h);
            int w = (int)(st.w * s + 0.5), h = (int)(st.h * s + 0.5);
            page_t sc;
            if ((rc = resample(&st, 0, 0, st.w, st.h, &sc, w < 1 ? 1 : w, h < 1 ? 1 : h, 2, NULL))) { page_free(&st); return rc; }
            page_take(&st, &sc);
        }
        if (d->setOpacity) {
            int op = d->opacity < 0 ? 0 : d->opacity > 100 ? 100 : d->opacity;
            for (size_t i = 0, np = (size_t)st.w * st.h; i < np; i++) st.px[i * 4 + 3] = (uint8_t)(st.px[i * 4 + 3] * op / 100);
        }
    } else if (d->text && d->text[0]) {
        int size = (int)(p->h * (d->textSizePercent > 0 ? d->textSizePercent : 5) / 100 + 0.5);
        if ((rc = render_text(d, size < 4 ? 4 : size, &st))) return rc;
    } else return RC_INVALID_PARAMETER;
    st.pt = PT_RGBA_32;
    if (fmod(d->rotationAngle, 360) != 0 && (rc = op_rotate(&st, d->rotationAngle, 0, 1))) { page_free(&st); return rc; }
    double ox = d->offsetUnitInPercents ? p->w * d->xOffset / 100 : d->xOffset, oy = d->offsetUnitInPercents ? p->h * d->yOffset / 100 : d->yOffset;
    int x0 = (int)floor((d->xpos < 0 ? ox : d->xpos > 0 ? p->w - st.w - ox : (p->w - st.w) / 2.0 + ox) + 0.5);
    int y0 = (int)floor((d->ypos < 0 ? oy : d->ypos > 0 ? p->h - st.h - oy : (p->h - st.h) / 2.0 + oy) + 0.5);
    if (PT_CT(p->pt) == CT_INDEXED) set_pixel_type(p, PT_RGB_24);
    for (int y = 0; y < st.h; y++)
        for (int x = 0; x < st.w; x++) {
            int px = x0 + x, py = y0 + y;
            if (px < 0 || py < 0 || px >= p->w || py >= p->h) continue;
            const uint8_t *s = st.px + ((size_t)y * st.w + x) * 4;
            blend(p->px + ((size_t)py * p->w + px) * 4, s, s[3]);
        }
    page_free(&st);
    normalize(p, 0);
    return RC_OK;
}
