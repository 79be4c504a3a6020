/* Stand-in for the native GP image library: per-page operations (scale, rotate, mirror, crop,
 * auto-crop, painter, grey scale, levels, contrast, gamma, brightness, sharpen, smoothing,
 * threshold) on the 8-bit RGBA pixels of the current page. */
#include "gp.h"
#include <math.h>
#include <stdlib.h>
#include <string.h>

static uint8_t clamp8(double v) { return v <= 0 ? 0 : v >= 255 ? 255 : (uint8_t)(v + 0.5); }

/* Pixel types whose palette cannot hold new colours turn into RGB first. */
static void promote_indexed(page_t *p)
{
    if (PT_CT(p->pt) == CT_INDEXED) set_pixel_type(p, PT_RGB_24);
}

/* ---------- resampling (Utils.ScaleType: 0 nearest, 1 bilinear, 2 bicubic, 8 Lanczos) ---------- */
static double kernel(int type, double x)
{
    x = fabs(x);
    if (type == 2) return x < 1 ? 1.5 * x * x * x - 2.5 * x * x + 1 : x < 2 ? -0.5 * x * x * x + 2.5 * x * x - 4 * x + 2 : 0;
    if (type == 8) return x < 1e-9 ? 1 : x < 3 ? 3 * sin(M_PI * x) * sin(M_PI * x / 3) / (M_PI * M_PI * x * x) : 0;
    return x < 1 ? 1 - x : 0;
}

typedef struct { int first, n; float *w; } contrib_t;

static contrib_t *contribs(int dst, int src0, int srcn, int type)
{
    double scale = (double)dst / srcn, fs = scale < 1 ? 1 / scale : 1, sup = (type == 2 ? 2 : type == 8 ? 3 : 1) * fs;
    contrib_t *c = calloc((size_t)dst, sizeof *c);
    if (!c) return NULL;
    for (int i = 0; i < dst; i++) {
        double center = (i + 0.5) / scale - 0.5;
        int lo = (int)floor(center - sup), hi = (int)ceil(center + sup);
        if (lo < 0) lo = 0;
        if (hi > srcn - 1) hi = srcn - 1;
        c[i].first = src0 + lo; c[i].n = hi - lo + 1;
        if (!(c[i].w = malloc(sizeof(float) * (size_t)c[i].n))) { for (int k = 0; k < i; k++) free(c[k].w); free(c); return NULL; }
        double sum = 0;
        for (int j = lo; j <= hi; j++) sum += c[i].w[j - lo] = (float)kernel(type, (j - center) / fs);
        if (fabs(sum) < 1e-12) { c[i].first = src0 + (int)(center < 0 ? 0 : center > srcn - 1 ? srcn - 1 : center + 0.5); c[i].n = 1; c[i].w[0] = 1; }
        else for (int j = 0; j < c[i].n; j++) c[i].w[j] = (float)(c[i].w[j] / sum);
    }
    return c;
}

static void free_contribs(contrib_t *c, int n) { if (c) for (int i = 0; i < n; i++) free(c[i].w); free(c); }

/* The rectangle (sx, sy, sw, sh) of src, resized into a new w x h page with src's pixel type. */
uint32_t resample(const page_t *src, int sx, int sy, int sw, int sh, page_t *dst, int w, int h, int type, gp_image *cb)
{
    uint32_t rc = page_alloc(dst, w, h);
    if (rc) return rc;
    dst->pt = src->pt; dst->npal = src->npal; memcpy(dst->pal, src->pal, sizeof dst->pal);
    dst->xres = src->xres; dst->yres = src->yres;
    if (type == 0) {
        for (int y = 0; y < h; y++)
            for (int x = 0; x < w; x++) {
                int xs = sx + (int)((x + 0.5) * sw / w), ys = sy + (int)((y + 0.5) * sh / h);
                memcpy(dst->px + ((size_t)y * w + x) * 4, src->px + ((size_t)ys * src->w + xs) * 4, 4);
            }
        return RC_OK;
    }
    contrib_t *cx = contribs(w, sx, sw, type), *cy = contribs(h, sy, sh, type);
    float *tmp = malloc(sizeof(float) * 4 * (size_t)w * sh);
    if (!cx || !cy || !tmp) rc = RC_OUT_OF_MEMORY;
    for (int y = 0; !rc && y < sh; y++) { /* horizontal pass, premultiplied alpha */
        const uint8_t *row = src->px + (size_t)(sy + y) * src->w * 4;
        float *t = tmp + (size_t)y * w * 4;
        for (int x = 0; x < w; x++, t += 4) {
            float acc[4] = { 0, 0, 0, 0 };
            for (int j = 0; j < cx[x].n; j++) {
                const uint8_t *s = row + (size_t)(cx[x].first + j) * 4;
                float a = s[3] * cx[x].w[j];
                acc[0] += s[0] * a; acc[1] += s[1] * a; acc[2] += s[2] * a; acc[3] += a;
            }
            memcpy(t, acc, sizeof acc);
        }
    }
    for (int y = 0; !rc && y < h; y++) {
        if (cb && (y & 63) == 0 && !progress(cb, 1, (double)y / h)) { rc = RC_USER_ABORT; break; }
        uint8_t *d = dst->px + (size_t)y * w * 4;
        for (int x = 0; x < w; x++, d += 4) {
            float acc[4] = { 0, 0, 0, 0 };
            for (int j = 0; j < cy[y].n; j++) {
                const float *t = tmp + ((size_t)(cy[y].first - sy + j) * w + x) * 4;
                for (int c = 0; c < 4; c++) acc[c] += t[c] * cy[y].w[j];
            }
            if (acc[3] <= 0.5f) { d[0] = d[1] = d[2] = d[3] = 0; continue; }
            for (int c = 0; c < 3; c++) d[c] = clamp8(acc[c] / acc[3]);
            d[3] = clamp8(acc[3]);
        }
    }
    free(tmp);
    free_contribs(cx, w);
    free_contribs(cy, h);
    if (rc) page_free(dst);
    return rc;
}

uint32_t op_scale(gp_image *img, int w, int h, int type)
{
    page_t *p = &img->pg, n;
    if (w <= 0 || h <= 0) return RC_INVALID_PARAMETER;
    if (w == p->w && h == p->h) return RC_OK;
    if (!progress(img, 0, 0)) return RC_USER_ABORT;
    uint32_t rc = resample(p, 0, 0, p->w, p->h, &n, w, h, type == 0 || type == 2 || type == 8 ? type : 1, img);
    if (rc) return rc;
    page_take(p, &n);
    normalize(p, 0);
    progress(img, 2, 1);
    return RC_OK;
}

/* ---------- geometry ---------- */
static uint32_t turn(page_t *p, int quarter) /* clockwise quarter turns */
{
    page_t n;
    int w = quarter == 2 ? p->w : p->h, h = quarter == 2 ? p->h : p->w;
    uint32_t rc = page_alloc(&n, w, h);
    if (rc) return rc;
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            int xs = quarter == 1 ? y : quarter == 2 ? p->w - 1 - x : p->w - 1 - y;
            int ys = quarter == 1 ? p->h - 1 - x : quarter == 2 ? p->h - 1 - y : x;
            memcpy(n.px + ((size_t)y * w + x) * 4, p->px + ((size_t)ys * p->w + xs) * 4, 4);
        }
    n.pt = p->pt; n.npal = p->npal; memcpy(n.pal, p->pal, sizeof n.pal);
    n.xres = quarter == 2 ? p->xres : p->yres; n.yres = quarter == 2 ? p->yres : p->xres;
    page_take(p, &n);
    return RC_OK;
}

/* Clockwise by angle degrees; the page grows to hold the turned image, the corners get bg. */
uint32_t op_rotate(page_t *p, double angle, uint64_t bg, int interpolate)
{
    angle = fmod(angle, 360);
    if (angle < 0) angle += 360;
    if (fabs(angle) < 1e-9 || fabs(angle - 360) < 1e-9) return RC_OK;
    for (int q = 1; q < 4; q++) if (fabs(angle - 90 * q) < 1e-9) return turn(p, q);
    double r = angle * M_PI / 180, c = cos(r), s = sin(r);
    int w = (int)ceil(fabs(p->w * c) + fabs(p->h * s) - 1e-6), h = (int)ceil(fabs(p->w * s) + fabs(p->h * c) - 1e-6);
    page_t n;
    uint32_t rc = page_alloc(&n, w, h);
    if (rc) return rc;
    n.pt = p->pt; n.npal = p->npal; memcpy(n.pal, p->pal, sizeof n.pal); n.xres = p->xres; n.yres = p->yres;
    if (PT_CT(n.pt) == CT_INDEXED && interpolate) promote_indexed(&n);
    uint8_t b[4];
    color64(bg, b);
    if (!PT_HAS_ALPHA(n.pt)) b[3] = 255;
    double cxs = p->w / 2.0, cys = p->h / 2.0, cxd = w / 2.0, cyd = h / 2.0;
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++) {
            double dx = x + 0.5 - cxd, dy = y + 0.5 - cyd, xs = c * dx + s * dy + cxs - 0.5, ys = -s * dx + c * dy + cys - 0.5;
            uint8_t *d = n.px + ((size_t)y * w + x) * 4;
            if (!interpolate) {
                int xi = (int)floor(xs + 0.5), yi = (int)floor(ys + 0.5);
                memcpy(d, xi >= 0 && yi >= 0 && xi < p->w && yi < p->h ? p->px + ((size_t)yi * p->w + xi) * 4 : b, 4);
                continue;
            }
            int x0 = (int)floor(xs), y0 = (int)floor(ys);
            double fx = xs - x0, fy = ys - y0, acc[4] = { 0, 0, 0, 0 };
            for (int k = 0; k < 4; k++) {
                int xi = x0 + (k & 1), yi = y0 + (k >> 1);
                double wgt = ((k & 1) ? fx : 1 - fx) * ((k >> 1) ? fy : 1 - fy);
                const uint8_t *sp = xi >= 0 && yi >= 0 && xi < p->w && yi < p->h ? p->px + ((size_t)yi * p->w + xi) * 4 : b;
                double a = sp[3] * wgt;
                for (int ch = 0; ch < 3; ch++) acc[ch] += sp[ch] * a;
                acc[3] += a;
            }
            if (acc[3] < 0.5) { d[0] = d[1] = d[2] = d[3] = 0; continue; }
            for (int ch = 0; ch < 3; ch++) d[ch] = clamp8(acc[ch] / acc[3]);
            d[3] = clamp8(acc[3]);
        }
    page_take(p, &n);
    normalize(p, 0);
    return RC_OK;
}

/* flip: 1 left-right, 2 top-bottom, 3 both. */
uint32_t op_mirror(page_t *p, int flip)
{
    if (flip < 1 || flip > 3) return RC_INVALID_PARAMETER;
    for (int y = 0; y < ((flip & 2) ? p->h / 2 : p->h); y++)
        for (int x = 0; x < ((flip & 2) ? p->w : p->w / 2); x++) {
            int x2 = (flip & 1) ? p->w - 1 - x : x, y2 = (flip & 2) ? p->h - 1 - y : y;
            uint8_t t[4], *a = p->px + ((size_t)y * p->w + x) * 4, *b = p->px + ((size_t)y2 * p->w + x2) * 4;
            memcpy(t, a, 4); memcpy(a, b, 4); memcpy(b, t, 4);
        }
    if (flip == 3 && (p->h & 1)) { /* middle row of a both-ways flip */
        int y = p->h / 2;
        for (int x = 0; x < p->w / 2; x++) {
            uint8_t t[4], *a = p->px + ((size_t)y * p->w + x) * 4, *b = p->px + ((size_t)y * p->w + p->w - 1 - x) * 4;
            memcpy(t, a, 4); memcpy(a, b, 4); memcpy(b, t, 4);
        }
    }
    return RC_OK;
}

/* GPCropX1Y1Behavior: Leave (0) keeps x1, y1 as the width and height of the rectangle at x0, y0;
 * Assume (1) takes them as the right and bottom margins. Parts outside the page get bg. */
uint32_t op_crop(page_t *p, int64_t x0, int64_t y0, int64_t x1, int64_t y1, uint64_t bg, int assume)
{
    int64_t w = assume ? p->w - x1 - x0 : x1, h = assume ? p->h - y1 - y0 : y1;
    if (w <= 0 || h <= 0 || w > 1 << 20 || h > 1 << 20) return RC_INVALID_PARAMETER;
    page_t n;
    uint32_t rc = page_alloc(&n, (int)w, (int)h);
    if (rc) return rc;
    n.pt = p->pt; n.npal = p->npal; memcpy(n.pal, p->pal, sizeof n.pal); n.xres = p->xres; n.yres = p->yres;
    uint8_t b[4];
    color64(bg, b);
    fill_rect(&n, 0, 0, n.w, n.h, b);
    for (int y = 0; y < n.h; y++) {
        int64_t ys = y0 + y;
        if (ys < 0 || ys >= p->h) continue;
        for (int x = 0; x < n.w; x++) {
            int64_t xs = x0 + x;
            if (xs >= 0 && xs < p->w) memcpy(n.px + ((size_t)y * n.w + x) * 4, p->px + ((size_t)ys * p->w + xs) * 4, 4);
        }
    }
    page_take(p, &n);
    normalize(p, 0);
    return RC_OK;
}

/* Trims the borders whose pixels (over bg) differ from bg by no more than tolerance percent. */
uint32_t op_autocrop(page_t *p, uint64_t bg, double tol)
{
    uint8_t b[4];
    color64(bg, b);
    int thr = (int)(tol * 255 / 100 + 0.5), l = p->w, t = p->h, r = -1, bt = -1;
    for (int y = 0; y < p->h; y++)
        for (int x = 0; x < p->w; x++) {
            const uint8_t *s = p->px + ((size_t)y * p->w + x) * 4;
            int d = 0;
            for (int c = 0; c < 3; c++) {
                int v = (s[c] * s[3] + b[c] * (255 - s[3])) / 255 - b[c];
                if (abs(v) > d) d = abs(v);
            }
            if (d > thr) { if (x < l) l = x; if (x > r) r = x; if (y < t) t = y; if (y > bt) bt = y; }
        }
    if (r < 0) return RC_OK; /* nothing but background */
    return op_crop(p, l, t, r - l + 1, bt - t + 1, bg, 0);
}

/* ---------- painter (GPInterface.PainterCommand) ---------- */
static int in_round_rect(double px, double py, double l, double t, double r, double b, double rr)
{
    if (px < l || px >= r || py < t || py >= b) return 0;
    if (rr <= 0) return 1;
    if (rr > (r - l) / 2) rr = (r - l) / 2;
    if (rr > (b - t) / 2) rr = (b - t) / 2;
    double cx = px < l + rr ? l + rr : px > r - rr ? r - rr : px, cy = py < t + rr ? t + rr : py > b - rr ? b - rr : py;
    return (px - cx) * (px - cx) + (py - cy) * (py - cy) <= rr * rr;
}

/* cmd 0 fills the rectangle with the brush, 1 draws its frame with the pen, 2 does both; the
 * colours replace the pixels. Width or height -1 reaches the page edge. */
uint32_t op_painter(page_t *p, const Data_Painter *d)
{
    if (d->cmd < 0 || d->cmd > 2) return RC_INVALID_PARAMETER;
    double pc = d->unitInPercents ? 1 : 0, mean = (p->w + p->h) / 2.0;
    double x = pc ? p->w * d->x / 100.0 : d->x, y = pc ? p->h * d->y / 100.0 : d->y;
    double w = d->width < 0 ? p->w - x : pc ? p->w * d->width / 100.0 : d->width;
    double h = d->height < 0 ? p->h - y : pc ? p->h * d->height / 100.0 : d->height;
    double pw = pc ? mean * d->penWidth / 100 : d->penWidth, rr = pc ? mean * d->roundRadius / 100 : d->roundRadius;
    if (w <= 0 || h <= 0) return RC_INVALID_PARAMETER;
    promote_indexed(p);
    uint8_t brush[4], pen[4];
    color64(d->brushColor, brush);
    color64(d->penColor, pen);
    if (!PT_HAS_ALPHA(p->pt)) brush[3] = pen[3] = 255;
    int fill = d->cmd != 1, frame = d->cmd != 0 && pw > 0;
    double m = frame ? pw / 2 : 0;
    int ys0 = (int)floor(y - m), ys1 = (int)ceil(y + h + m), xs0 = (int)floor(x - m), xs1 = (int)ceil(x + w + m);
    for (int yy = ys0 < 0 ? 0 : ys0; yy < ys1 && yy < p->h; yy++)
        for (int xx = xs0 < 0 ? 0 : xs0; xx < xs1 && xx < p->w; xx++) {
            double cx = xx + 0.5, cy = yy + 0.5;
            uint8_t *q = p->px + ((size_t)yy * p->w + xx) * 4;
            if (frame && in_round_rect(cx, cy, x - m, y - m, x + w + m, y + h + m, rr > 0 ? rr + m : 0) &&
                !in_round_rect(cx, cy, x + m, y + m, x + w - m, y + h - m, rr > m ? rr - m : 0))
                memcpy(q, pen, 4);
            else if (fill && in_round_rect(cx, cy, x, y, x + w, y + h, rr)) memcpy(q, brush, 4);
        }
    normalize(p, 0);
    return RC_OK;
}

/* ---------- filters ---------- */
static void histogram_bounds(const page_t *p, int ch, int *lo, int *hi) /* ch 3: luminance */
{
    unsigned long hist[256] = { 0 }, n = 0, cut, acc = 0;
    for (size_t i = 0, np = (size_t)p->w * p->h; i < np; i++) {
        const uint8_t *s = p->px + i * 4;
        if (!s[3]) continue;
        hist[ch == 3 ? luma(s) : s[ch]]++; n++;
    }
    cut = n / 200;
    *lo = 0; *hi = 255;
    for (int v = 0; v < 256; v++) { acc += hist[v]; if (acc > cut) { *lo = v; break; } }
    acc = 0;
    for (int v = 255; v >= 0; v--) { acc += hist[v]; if (acc > cut) { *hi = v; break; } }
}

static void apply_lut(page_t *p, const uint8_t lut[3][256])
{
    for (size_t i = 0, np = (size_t)p->w * p->h; i < np; i++)
        for (int c = 0; c < 3; c++) p->px[i * 4 + c] = lut[c][p->px[i * 4 + c]];
}

static uint32_t blur(const page_t *p, double sigma, uint8_t **out) /* separable Gaussian */
{
    int r = (int)ceil(sigma * 3), w = p->w, h = p->h;
    if (r < 1) r = 1;
    if (r > 100) r = 100;
    float *k = malloc(sizeof(float) * (size_t)(2 * r + 1)), *tmp = malloc(sizeof(float) * 4 * (size_t)w * h);
    uint8_t *o = malloc((size_t)w * h * 4);
    if (!k || !tmp || !o) { free(k); free(tmp); free(o); return RC_OUT_OF_MEMORY; }
    double sum = 0;
    for (int i = -r; i <= r; i++) sum += k[i + r] = (float)exp(-(double)i * i / (2 * sigma * sigma));
    for (int i = 0; i <= 2 * r; i++) k[i] = (float)(k[i] / sum);
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++)
            for (int c = 0; c < 4; c++) {
                float a = 0;
                for (int i = -r; i <= r; i++) { int xi = x + i < 0 ? 0 : x + i >= w ? w - 1 : x + i; a += p->px[((size_t)y * w + xi) * 4 + c] * k[i + r]; }
                tmp[((size_t)y * w + x) * 4 + c] = a;
            }
    for (int y = 0; y < h; y++)
        for (int x = 0; x < w; x++)
            for (int c = 0; c < 4; c++) {
                float a = 0;
                for (int i = -r; i <= r; i++) { int yi = y + i < 0 ? 0 : y + i >= h ? h - 1 : y + i; a += tmp[((size_t)yi * w + x) * 4 + c] * k[i + r]; }
                o[((size_t)y * w + x) * 4 + c] = clamp8(a);
            }
    free(k); free(tmp);
    *out = o;
    return RC_OK;
}

static int cmp_u8(const void *a, const void *b) { return *(const uint8_t *)a - *(const uint8_t *)b; }

uint32_t op_filter(page_t *p, int task, const void *data)
{
    uint8_t lut[3][256];
    size_t np = (size_t)p->w * p->h;
    if (task != TASK_BINARY_THRESHOLD && task != TASK_GRAYSCALE) promote_indexed(p);
    switch (task) {
    case TASK_GRAYSCALE:
        for (size_t i = 0; i < np; i++) { uint8_t *s = p->px + i * 4; s[0] = s[1] = s[2] = (uint8_t)luma(s); }
        if (PT_CT(p->pt) != CT_GRAY) set_pixel_type(p, PT_HAS_ALPHA(p->pt) ? PT_GRAYA_16 : PT_BPS(p->pt) == 16 ? PT_GRAY_16 : PT_GRAY_8);
        break;
    case TASK_LEVELS: /* each channel stretched from its 0.5% .. 99.5% range */
        for (int c = 0; c < 3; c++) {
            int lo, hi;
            histogram_bounds(p, c, &lo, &hi);
            for (int v = 0; v < 256; v++) lut[c][v] = hi > lo ? clamp8((v - lo) * 255.0 / (hi - lo)) : (uint8_t)v;
        }
        apply_lut(p, lut);
        break;
    case TASK_CONTRAST: {
        const Data_Contrast *d = data;
        if (d->autoContrast) {
            int lo, hi;
            histogram_bounds(p, 3, &lo, &hi);
            for (int v = 0; v < 256; v++) lut[0][v] = lut[1][v] = lut[2][v] = hi > lo ? clamp8((v - lo) * 255.0 / (hi - lo)) : (uint8_t)v;
        } else {
            int pc = d->percent < -100 ? -100 : d->percent > 100 ? 100 : d->percent;
            double f = pc >= 0 ? (pc >= 100 ? 255 : 100.0 / (100 - pc)) : (100 + pc) / 100.0;
            for (int v = 0; v < 256; v++) lut[0][v] = lut[1][v] = lut[2][v] = clamp8((v - 127.5) * f + 127.5);
        }
        apply_lut(p, lut);
        break;
    }
    case TASK_GAMMA: { /* percent 100 leaves the page as it is; 200 brightens with gamma 2 */
        int pc = ((const Data_Gamma *)data)->percent;
        if (pc <= 0) return RC_INVALID_PARAMETER;
        for (int v = 0; v < 256; v++) lut[0][v] = lut[1][v] = lut[2][v] = clamp8(255 * pow(v / 255.0, 100.0 / pc));
        apply_lut(p, lut);
        break;
    }
    case TASK_BRIGHTNESS: { /* -100 .. 100 percent of full scale added */
        int pc = ((const Data_Brightness *)data)->percent;
        for (int v = 0; v < 256; v++) lut[0][v] = lut[1][v] = lut[2][v] = clamp8(v + 255.0 * pc / 100);
        apply_lut(p, lut);
        break;
    }
    case TASK_SHARPEN: { /* unsharp mask: radius (sigma, pixels), amount (percent), threshold (levels) */
        const Data_Sharpen *d = data;
        uint8_t *bl;
        if (d->radius <= 0 || d->amount < 0) return RC_INVALID_PARAMETER;
        uint32_t rc = blur(p, d->radius, &bl);
        if (rc) return rc;
        for (size_t i = 0; i < np; i++)
            for (int c = 0; c < 3; c++) {
                int v = p->px[i * 4 + c], diff = v - bl[i * 4 + c];
                if (abs(diff) > d->threshold) p->px[i * 4 + c] = clamp8(v + diff * d->amount / 100.0);
            }
        free(bl);
        break;
    }
    case TASK_SMOOTHING_NOISE: { /* type 0: 3x3 median; otherwise a 3x3 Gaussian */
        uint8_t *o = malloc(np * 4);
        if (!o) return RC_OUT_OF_MEMORY;
        int type = ((const Data_SmoothingNoise *)data)->type;
        for (int y = 0; y < p->h; y++)
            for (int x = 0; x < p->w; x++)
                for (int c = 0; c < 4; c++) {
                    uint8_t v[9];
                    int k = 0, acc = 0;
                    for (int dy = -1; dy <= 1; dy++)
                        for (int dx = -1; dx <= 1; dx++) {
                            int xi = x + dx < 0 ? 0 : x + dx >= p->w ? p->w - 1 : x + dx, yi = y + dy < 0 ? 0 : y + dy >= p->h ? p->h - 1 : y + dy;
                            v[k] = p->px[((size_t)yi * p->w + xi) * 4 + c];
                            acc += v[k++] * (dx ? 1 : 2) * (dy ? 1 : 2);
                        }
                    if (type == 0) qsort(v, 9, 1, cmp_u8);
                    o[((size_t)y * p->w + x) * 4 + c] = type == 0 ? v[4] : (uint8_t)((acc + 8) / 16);
                }
        memcpy(p->px, o, np * 4);
        free(o);
        break;
    }
    case TASK_BINARY_THRESHOLD: { /* luminance at or above the threshold turns white, the rest black */
        int t = ((const Data_BinaryThreshold *)data)->threshold;
        normalize(p, 0);
        for (size_t i = 0; i < np; i++) { uint8_t *s = p->px + i * 4; s[0] = s[1] = s[2] = luma(s) >= t ? 255 : 0; s[3] = 255; }
        set_pixel_type(p, PT_MONO);
        return RC_OK;
    }
    default: return RC_UNSUPPORTED_FEATURE;
    }
    normalize(p, 0);
    return RC_OK;
}

/* EXIF orientation 2..8 turned into the upright picture. */
uint32_t op_exif_orient(page_t *p, int o)
{
    uint32_t rc = RC_OK;
    if (o == 2 || o == 4 || o == 5 || o == 7) rc = op_mirror(p, o == 4 ? 2 : 1);
    if (!rc && o >= 5) rc = turn(p, o == 5 || o == 8 ? 3 : 1);
    else if (!rc && o == 3) rc = turn(p, 2);
    return rc;
}
