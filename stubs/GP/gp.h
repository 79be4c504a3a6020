/* Stand-in for the native GP image library (GP-x64.dll / GP-x86.dll) that 004_GPInterfaceNET
 * calls: the task ids and task data layouts below follow GPInterfaceNET.GPInterface
 * (004_GPInterfaceNET/src/GPInterface.cs) field by field. Pixels are kept as 8-bit RGBA
 * per page, with the pixel type the caller sees beside them. */
#ifndef GP_H
#define GP_H
#include <stdint.h>
#include <stddef.h>

#define FOURCC(a, b, c, d) ((uint32_t)(a) << 24 | (uint32_t)(b) << 16 | (uint32_t)(c) << 8 | (uint32_t)(d))

/* Result codes: the numbers of Utils.RC. */
#define RC_OK 0u
#define RC_INVALID_PARAMETER FOURCC('I', 'n', 'v', 'P')
#define RC_OUT_OF_MEMORY FOURCC('O', 'M', 'e', 'm')
#define RC_NOT_INITIALIZED FOURCC('N', 'I', 'n', 'i')
#define RC_READ_ERROR FOURCC('R', 'E', 'r', 'r')
#define RC_WRITE_ERROR FOURCC('W', 'E', 'r', 'r')
#define RC_BAD_DATA FOURCC('B', 'a', 'd', 'D')
#define RC_USER_ABORT FOURCC('A', 'b', 'r', 't')
#define RC_FILE_NOT_FOUND FOURCC('F', 'N', 'F', 'D')
#define RC_CANT_CREATE_FILE FOURCC('C', 'C', 'F', 'i')
#define RC_UNSUPPORTED_FILE_TYPE FOURCC('U', 's', 'F', 'T')
#define RC_UNSUPPORTED_FEATURE FOURCC('U', 'n', 's', 'F')
#define RC_ITEM_NOT_FOUND FOURCC('I', 'N', 'F', 'n')

/* Pixel types (Utils.PixelType): colour type << 24 | sample data type << 16 | samples << 8 | bits. */
#define PT_CT(pt) (((pt) >> 24) & 0x3F)
#define PT_HAS_ALPHA(pt) (((pt) >> 24) & 0x80)
#define PT_SPP(pt) (((pt) >> 8) & 0xFF)
#define PT_BPS(pt) ((pt) & 0xFF)
enum { CT_GRAY = 1, CT_INDEXED = 2, CT_RGB = 3, CT_CMY = 4, CT_CMYK = 5, CT_YCC = 6, CT_YCCK = 7 };
#define PT_MONO 0x01010101u
#define PT_GRAY_8 0x01010108u
#define PT_GRAY_16 0x01010110u
#define PT_GRAYA_16 0x81010208u
#define PT_GRAYA_32 0x81010210u
#define PT_INDEXED(bits) (0x02010100u | (bits))
#define PT_RGB_24 0x03010308u
#define PT_RGBX_32 0x43010408u
#define PT_RGBA_32 0x83010408u
#define PT_RGB_48 0x03010310u
#define PT_RGBA_64 0x83010410u
#define PT_CMYK_32 0x05010408u

/* Picture formats (Utils.PictureFormat): flags in the top bits, a four-letter code below. */
#define PF_JPEG 0x4A504547ull
#define PF_PNG 0x504E4720ull
#define PF_BMP 0x424D5020ull
#define PF_GIF (0xC800000000000000ull | 0x47494620ull)
#define PF_TIFF (0x9000000000000000ull | 0x54494646ull)
#define PF_CODE(pf) ((uint32_t)((pf) & 0xFFFFFFFFull))

/* GPInterface.TaskId */
enum {
    TASK_DESTROY_IMAGE = 1, TASK_SET_CALLBACK = 2, TASK_IMAGE_SETTINGS = 3,
    TASK_LOAD_FROM_FILE = 10, TASK_SEEK_TO_PAGE = 11, TASK_GET_INFO = 12, TASK_CREATE_FROM_MEMORY_PIXMAP = 13,
    TASK_SAVE_TO_FILE = 20,
    TASK_GET_RAW_TILE = 30, TASK_GET_TILE = 31, TASK_SET_RAW_TILE = 32,
    TASK_CONVERT_COLORSPACE = 40, TASK_OPAQUE = 41, TASK_PAINTER = 42, TASK_SCALE = 43,
    TASK_ROTATE = 50, TASK_MIRROR = 51, TASK_CROP_SIZE_TO = 52, TASK_AUTO_CROP = 53,
    TASK_GRAYSCALE = 60, TASK_LEVELS = 61, TASK_CONTRAST = 62, TASK_GAMMA = 63, TASK_BRIGHTNESS = 64,
    TASK_SHARPEN = 65, TASK_SMOOTHING_NOISE = 66, TASK_BINARY_THRESHOLD = 67,
    TASK_ADD_WATERMARK = 70
};

typedef uint16_t wchar16; /* LPWStr arrives as UTF-16 under Mono and .NET alike */

typedef struct { void *buffer; size_t bufferSize; } Data_IO;
typedef struct { void *scan0; int32_t width, height, stride; uint32_t pixelType; } Data_MemoryPixmap;
typedef struct { double pos; void *userData; int32_t mode; } Data_CallbackData;
typedef int32_t (*GPCallback)(Data_CallbackData *data); /* nonzero: go on */
typedef struct { GPCallback clbFun; void *clbParam; } Data_SetCallback;
typedef struct { const wchar16 *spoolFilePath; } Data_ImageSettings;
typedef struct {
    Data_IO io;
    const wchar16 *filePath;
    int32_t sampleDepthBehavior, colorProfileAction;
    uint8_t autoRotateByExifOrientationTag, makeRawOutput;
    wchar16 lastError[260];
} Data_LoadFromFile;
typedef struct { void *iptc, *exif; int32_t iptcSize, exifSize; uint8_t expandBinaryToReadable; } Data_Metadata;
typedef struct {
    uint64_t pictureFormat;
    intptr_t width, height, pages, pageIdx;
    Data_Metadata meta;
    uint32_t pixelType;
    float xres, yres;
    int32_t orientationAngle;
    uint32_t pal[256];
} Data_GetInfo;
typedef struct { int32_t pageIdx; } Data_SeekToPage;
typedef struct {
    uint64_t pictureFormat;
    void *formatDetails;
    const wchar16 *filePath;
    uint32_t pixelType;
    float xres, yres;
    uint8_t dither, appendToFile;
} Data_SaveToFile;
typedef struct { int32_t process, quality; } JPEG_Details;
typedef struct { int32_t compression; } TIFF_Details;
typedef struct { uint64_t backgroundColor; Data_MemoryPixmap mpx; float xres, yres; } Data_CreateImage;
typedef struct { Data_MemoryPixmap mpx; } Data_GetRawTile;
typedef struct { Data_MemoryPixmap mpx; int32_t x0, y0, width, height; } Data_GetTile;
typedef struct { Data_MemoryPixmap mpx; int32_t x0, y0; } Data_SetRawTile;
typedef struct { uint32_t pixelType; uint8_t dither; } Data_ConvertColorspace;
typedef struct { int32_t width, height, scaleType; } Data_Scale;
typedef struct {
    uint64_t brushColor, penColor;
    double penWidth, roundRadius;
    int32_t cmd, x, y, width, height;
    uint8_t unitInPercents;
} Data_Painter;
typedef struct { uint16_t alpha; } Data_Opaque;
typedef struct { double angle; uint64_t backgroundColor; uint8_t interpolate; } Data_Rotate;
typedef struct { int32_t flip; } Data_Mirror;
typedef struct { int64_t x0, y0, x1, y1; uint64_t backgroundColor; int32_t x1y1mode; } Data_CropSizeTo;
typedef struct { uint64_t backgroundColor; double tolerance; } Data_AutoCrop;
typedef struct { double radius; int32_t amount, threshold; } Data_Sharpen;
typedef struct { int32_t percent; uint8_t autoContrast; } Data_Contrast;
typedef struct { int32_t percent; } Data_Gamma, Data_Brightness;
typedef struct { int32_t type; } Data_SmoothingNoise;
typedef struct { uint8_t threshold; } Data_BinaryThreshold;
typedef struct {
    Data_IO io;
    double textSizePercent, imageSizePercent, rotationAngle, xOffset, yOffset;
    const wchar16 *text, *filePath, *fontFamily;
    uint32_t textForeColor, textBackColor;
    int32_t xpos, ypos, opacity;
    uint8_t bold, italic, underline, offsetUnitInPercents, setOpacity;
} Data_AddWatermark;

/* ---- internal ---- */
typedef struct {
    int w, h;
    uint8_t *px; /* R, G, B, A per pixel, straight alpha */
    uint32_t pt;
    float xres, yres;
    uint32_t pal[256]; /* ARGB */
    int npal;
} page_t;

typedef struct {
    int autorotate, raw, keepdepth;
} loadopt_t;

typedef struct {
    uint8_t *exif, *iptc;
    int exiflen, iptclen, orientation; /* EXIF orientation 1..8 */
} meta_t;

typedef struct gp_image {
    page_t pg;
    uint8_t *src; size_t srclen; /* the loaded file, kept for seeking */
    uint64_t fmt;
    int pages, cur;
    loadopt_t opt;
    meta_t meta;
    GPCallback clb; void *clbParam;
    char *spool;
} gp_image;

/* gp.c */
typedef struct { const uint32_t *pal; int n; uint32_t key[4096]; uint8_t idx[4096]; int used; } nearest_t;
void nearest_init(nearest_t *c, const uint32_t *pal, int n);
int nearest(nearest_t *c, int r, int g, int b);
uint32_t page_alloc(page_t *p, int w, int h);
void page_free(page_t *p);
void page_take(page_t *dst, page_t *src);
uint32_t page_copy(page_t *dst, const page_t *src);
void meta_free(meta_t *m);
int progress(gp_image *img, int mode, double pos);
char *utf16_to_utf8(const wchar16 *s);
void color64(uint64_t c, uint8_t rgba[4]);
int luma(const uint8_t *p);
void normalize(page_t *p, int dither);
void set_pixel_type(page_t *p, uint32_t pt);
uint32_t set_pixel_type_checked(page_t *p, uint32_t pt, int dither);
void fill_rect(page_t *p, int x0, int y0, int x1, int y1, const uint8_t rgba[4]);
void blend(uint8_t *d, const uint8_t *s, int a);
/* codec.c */
uint32_t detect_format(const uint8_t *b, size_t n, uint64_t *fmt);
uint32_t count_pages(const uint8_t *b, size_t n, uint64_t fmt, int *pages);
uint32_t decode_page(const uint8_t *b, size_t n, uint64_t fmt, int index, const loadopt_t *o, page_t *out, meta_t *meta, gp_image *cb);
uint32_t save_page(gp_image *img, const Data_SaveToFile *d);
uint32_t read_file(const char *path, uint8_t **buf, size_t *len);
/* ops.c */
uint32_t op_scale(gp_image *img, int w, int h, int type);
uint32_t resample(const page_t *src, int sx, int sy, int sw, int sh, page_t *dst, int w, int h, int type, gp_image *cb);
uint32_t op_rotate(page_t *p, double angle, uint64_t bg, int interpolate);
uint32_t op_mirror(page_t *p, int flip);
uint32_t op_crop(page_t *p, int64_t x0, int64_t y0, int64_t x1, int64_t y1, uint64_t bg, int assume);
uint32_t op_autocrop(page_t *p, uint64_t bg, double tol);
uint32_t op_painter(page_t *p, const Data_Painter *d);
uint32_t op_filter(page_t *p, int task, const void *data);
uint32_t op_exif_orient(page_t *p, int orientation);
/* text.c */
uint32_t op_watermark(gp_image *img, const Data_AddWatermark *d);
/* The engine builds Windows paths ("\\" between folders): file paths get "/" instead. */
static inline char *unix_path(char *p) { if (p) for (char *q = p; *q; q++) if (*q == '\\') *q = '/'; return p; }
#endif
