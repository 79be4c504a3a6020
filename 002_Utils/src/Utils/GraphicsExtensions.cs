using System;
using System.Linq;

namespace Utils
{
#if false // see PixelType below
    /// <summary>
    /// The low 32 bits hold a four-character code, one ASCII letter per byte from bit 24 down;
    /// capability flags are ORed into the top bits. Every letter is below 0x80, so each shifted int
    /// stays non-negative and widens to ulong unchanged.
    /// </summary>
    public enum PictureFormat : ulong
    {
        MULTIPAGE = 0x8000000000000000UL,
        ANIMATING = 0x4000000000000000UL,
        VECTOR    = 0x2000000000000000UL,
        PAGINALMODE = 0x1000000000000000UL, // Page-oriented EMF can produce PAGINALMODE | VECTOR
        PAGESINMEM = 0x0800000000000000UL, // All pages are accessible in memory simultaniously
        pfJPEG = 'J' << 24 | 'P' << 16 | 'E' << 8 | 'G',
        pfTIFF = MULTIPAGE | PAGINALMODE | 'T' << 24 | 'I' << 16 | 'F' << 8 | 'F',
        pfGIF  = MULTIPAGE | ANIMATING | PAGESINMEM | 'G' << 24 | 'I' << 16 | 'F' << 8 | ' ',
        pfPNG  = 'P' << 24 | 'N' << 16 | 'G' << 8 | ' ',
        pfMNG  = MULTIPAGE | ANIMATING | PAGESINMEM | 'M' << 24 | 'N' << 16 | 'G' << 8 | ' ',
        pfJNG  = 'J' << 24 | 'N' << 16 | 'G' << 8 | ' ',
        pfTGA  = 'T' << 24 | 'G' << 16 | 'A' << 8 | ' ',
        pfPCX  = 'P' << 24 | 'C' << 16 | 'X' << 8 | ' ',
        pfDCX  = MULTIPAGE | PAGINALMODE | 'D' << 24 | 'C' << 16 | 'X' << 8 | ' ',
        pfBMP  = 'B' << 24 | 'M' << 16 | 'P' << 8 | ' ',
        pfPDF   = MULTIPAGE | VECTOR | PAGINALMODE | 'P' << 24 | 'D' << 16 | 'F' << 8 | ' ',
        pfXPS   = MULTIPAGE | VECTOR | PAGINALMODE | 'X' << 24 | 'P' << 16 | 'S' << 8 | ' ',
        pfPBM  = 'P' << 24 | 'B' << 16 | 'M' << 8 | ' ',
        pfPGM  = 'P' << 24 | 'G' << 16 | 'M' << 8 | ' ',
        pfPPM  = 'P' << 24 | 'P' << 16 | 'M' << 8 | ' ',
        pfPFM  = 'P' << 24 | 'F' << 16 | 'M' << 8 | ' ',
        pfPAM  = 'P' << 24 | 'A' << 16 | 'M' << 8 | ' ',
        pfHDRI   = 'H' << 24 | 'D' << 16 | 'R' << 8 | 'I',
        pfJXR   = 'J' << 24 | 'X' << 16 | 'R' << 8 | ' ',
        pfHEIF = MULTIPAGE | 'H' << 24 | 'E' << 16 | 'I' << 8 | 'F',
		pfFPX  = 'F' << 24 | 'P' << 16 | 'X' << 8 | ' ',
        pfANI   = MULTIPAGE | ANIMATING | 'A' << 24 | 'N' << 16 | 'I' << 8 | ' ',
        pfICO   = MULTIPAGE | 'I' << 24 | 'C' << 16 | 'O' << 8 | ' ',
        pfCUR   = MULTIPAGE | 'C' << 24 | 'U' << 16 | 'R' << 8 | ' ',
        pfCLP   = MULTIPAGE | PAGINALMODE | 'C' << 24 | 'L' << 16 | 'P' << 8 | ' ',
        pfPCD  = 'P' << 24 | 'C' << 16 | 'D' << 8 | ' ',
        pfWBMP = MULTIPAGE | ANIMATING | 'W' << 24 | 'B' << 16 | 'M' << 8 | 'P',
        pfGEM  = 'G' << 24 | 'E' << 16 | 'M' << 8 | ' ',
        pfIFF  = 'I' << 24 | 'F' << 16 | 'F' << 8 | ' ',
        pfRAS  = 'R' << 24 | 'A' << 16 | 'S' << 8 | ' ',
        pfSGI  = 'S' << 24 | 'G' << 16 | 'I' << 8 | ' ',
        pfXBM  = 'X' << 24 | 'B' << 16 | 'M' << 8 | ' ',
        pfXPM  = 'X' << 24 | 'P' << 16 | 'M' << 8 | ' ',
        pfPSD  = 'P' << 24 | 'S' << 16 | 'D' << 8 | ' ',
        pfPSP  = 'P' << 24 | 'S' << 16 | 'P' << 8 | ' ',
        pfRLE  = 'R' << 24 | 'L' << 16 | 'E' << 8 | ' ',
        pfCUT  = 'C' << 24 | 'U' << 16 | 'T' << 8 | ' ',
        pfOTA  = 'O' << 24 | 'T' << 16 | 'A' << 8 | ' ',
        pfJ2K  = 'J' << 24 | '2' << 16 | 'K' << 8 | ' ',
        pfRAW  = 'R' << 24 | 'A' << 16 | 'W' << 8 | ' ',
        pfJBIG = 'J' << 24 | 'B' << 16 | 'I' << 8 | 'G',
        pfJBG2 = MULTIPAGE | 'J' << 24 | 'B' << 16 | 'G' << 8 | '2',
        pfPIX  = 'P' << 24 | 'I' << 16 | 'X' << 8 | ' ',
        pfRLA  = 'R' << 24 | 'L' << 16 | 'A' << 8 | ' ',
        pfDCM  = MULTIPAGE | ANIMATING | 'D' << 24 | 'C' << 16 | 'M' << 8 | ' ',
        pfMSP  = 'M' << 24 | 'S' << 16 | 'P' << 8 | ' ',
        pfMAC  = 'M' << 24 | 'A' << 16 | 'C' << 8 | ' ',
        pfVIC  = 'V' << 24 | 'I' << 16 | 'C' << 8 | ' ',
        pfKOA  = 'K' << 24 | 'O' << 16 | 'A' << 8 | ' ',
        pfXWD  = 'X' << 24 | 'W' << 16 | 'D' << 8 | ' ',
        pfPDB  = 'P' << 24 | 'D' << 16 | 'B' << 8 | ' ',
        pfCALS = 'C' << 24 | 'A' << 16 | 'L' << 8 | 'S',
        pfSFF  = MULTIPAGE | PAGINALMODE | 'S' << 24 | 'F' << 16 | 'F' << 8 | ' ',
        pfSFW  = 'S' << 24 | 'F' << 16 | 'W' << 8 | ' ',
        pfFXM  = MULTIPAGE | 'F' << 24 | 'X' << 16 | 'M' << 8 | ' ',
        pfG3   = 'G' << 24 | '3' << 16 | ' ' << 8 | ' ',
        pfG4   = 'G' << 24 | '4' << 16 | ' ' << 8 | ' ',
        pfIOCA = MULTIPAGE | PAGINALMODE | PAGESINMEM | 'I' << 24 | 'O' << 16 | 'C' << 8 | 'A',
        pfDPX  = 'D' << 24 | 'P' << 16 | 'X' << 8 | ' ',
        pfPIC  = MULTIPAGE | PAGINALMODE | 'P' << 24 | 'I' << 16 | 'C' << 8 | ' ',
        pfICN  = 'I' << 24 | 'C' << 16 | 'N' << 8 | ' ',
        pfDDS  = MULTIPAGE | 'D' << 24 | 'D' << 16 | 'S' << 8 | ' ',
        pfEXR  = 'E' << 24 | 'X' << 16 | 'R' << 8 | ' ',
        pfDCR  = 'D' << 24 | 'C' << 16 | 'R' << 8 | ' ',
        pfWBC  = MULTIPAGE | PAGINALMODE | 'W' << 24 | 'B' << 16 | 'C' << 8 | ' ',
        pfSCT  = 'S' << 24 | 'C' << 16 | 'T' << 8 | ' ',
        pfPXR  = 'P' << 24 | 'X' << 16 | 'R' << 8 | ' ',
        pfPVR  = 'P' << 24 | 'V' << 16 | 'R' << 8 | ' ',
        pfMTV  = 'M' << 24 | 'T' << 16 | 'V' << 8 | ' ',
        pfPICT = MULTIPAGE | PAGESINMEM | 'P' << 24 | 'I' << 16 | 'C' << 8 | 'T',
        pfEPS  = VECTOR | 'E' << 24 | 'P' << 16 | 'S' << 8 | ' ',
        pfHPGL = VECTOR | 'H' << 24 | 'P' << 16 | 'G' << 8 | 'L',
        pfWMF  = VECTOR | 'W' << 24 | 'M' << 16 | 'F' << 8 | ' ',
        pfWPG  = VECTOR | 'W' << 24 | 'P' << 16 | 'G' << 8 | ' ',
        pfSNP  = MULTIPAGE | VECTOR | PAGINALMODE | 'S' << 24 | 'N' << 16 | 'P' << 8 | ' ',
        /// <summary>
        /// All bits are set, so pfUnknown also tests positive for every flag; check for it before
        /// testing MULTIPAGE, VECTOR and the others.
        /// </summary>
        pfUnknown = 0xFFFFFFFFFFFFFFFFUL
}
#endif
    /// <summary>
    /// The low six bits name the colour model and bits 64 and 128 match ExtraSampleType, so ST_RGBA
    /// is ST_RGB plus EX_ALPHA. ST_Unknown at 63 stays below both flag bits. Values must fit one
    /// byte because PixelType stores them in bits 24-31.
    /// </summary>
    public enum SampleColorType
    {
	    ST_GRAY       = 1,    // MINISBLACK
	    ST_GRAYA      = 1 | 128,
	    ST_INDEXED    = 2,    // PALETTE
	    ST_RGB        = 3,    // RGB
	    ST_RGBA       = 3 | 128,
        ST_RGBX       = 3 |  64,
	    ST_CMY        = 4,    // SEPARATED
	    ST_CMYA       = 4 | 128,
	    ST_CMYK       = 5,    // SEPARATED
	    ST_CMYKA      = 5 | 128,
	    ST_YCbCr      = 6,    // YCBCR
	    ST_YCbCrK     = 7,
	    ST_YCbCrA     = 6 | 128,
	    ST_HSV        = 8,    // HSV
        ST_HSL        = 9,    // HLS
        ST_XYZ        = 10,   // XYZ
	    ST_Lab        = 11,   // CIELAB, 16+ bits
	    ST_KYMC       = 12,   // ICCLABDEF
	    ST_Unknown    = 63
    }

    /// <summary>
    /// Stored in bits 16-23 of PixelType, so no value may exceed 0xFF.
    /// </summary>
    public enum ESampleDataType
	{
	    SD_UINT    = 1,
	    SD_SINT    = 2,
	    SD_FLOAT   = 3,
	    SD_Unknown = 0xFF
    }

    public enum ExtraSampleType
    {
	    EX_ALPHA   = 128,   // Channel contains alpha data
	    EX_UNDEF   =  64    // Channel contains undefined data
    }



    public enum ColorspaceType
    {
	    Rgb     = 0,        // Red Green Blue color space
	    Rgba    = 1,        // Red Green Blue color space + Alpha
	    Gray    = 2,        // Black and White picture
	    Indexed = 3,        // 256 or fewer colored picture w/palette
	    Cmyk    = 4,        // Cyan Magenta Yellow Black color space
	    Lab     = 5
    }
    
    /// <summary>
    /// Each value is the byte that follows 0xFF in a JPEG start-of-frame marker. 0xC4, 0xC8 and
    /// 0xCC are absent because in JPEG those markers are DHT, JPG and DAC, not frame headers.
    /// jmUnknown at -1 can never be a marker byte.
    /// </summary>
    public enum JpegMode
    {
	    mrSOF0   = 0xC0,
	    mrSOF1   = 0xC1,
	    mrSOF2   = 0xC2,
	    mrSOF3   = 0xC3,
	    mrSOF5   = 0xC5,
	    mrSOF6   = 0xC6,
	    mrSOF7   = 0xC7,
	    mrSOF9   = 0xC9,
	    mrSOF10  = 0xCA,
	    mrSOF11  = 0xCB,
	    mrSOF13  = 0xCD,
	    mrSOF14  = 0xCE,
	    mrSOF15  = 0xCF,
	    mrSOF48  = 0xf7,
	    jmBaselineSequential         = mrSOF0,
	    jmExtendedSequential         = mrSOF1,
	    jmProgressive                = mrSOF2,
	    jmLosslessSequential         = mrSOF3,
	    jmDifferentialSequential     = mrSOF5,
	    jmDifferentialProgressive    = mrSOF6,
	    jmDifferentialLossless       = mrSOF7,
	    jmExtendedSequentialAri      = mrSOF9,
	    jmProgressiveAri             = mrSOF10,
	    jmLosslessAri                = mrSOF11,
	    jmDifferentialSequentialAri  = mrSOF13,
	    jmDifferentialProgressiveAri = mrSOF14,
	    jmDifferentialLosslessAri    = mrSOF15,
	    jmLOCO = mrSOF48,
	    jmUnknown = -1
    }

    /// <summary>
    /// Values are codes of the TIFF Compression tag. cmprsAuto at -1 lies outside the unsigned
    /// range of that tag and cannot appear in a file.
    /// </summary>
    public enum TiffCompression
    {
        cmprsNone            = 1,
        cmprsFAX_MH          = 2,    // CCITT modified Huffman RLE (bilevel only)
        cmprsFAX_T4          = 3,    //        T.4      FAX          (bilevel only)
        cmprsFAX_T6          = 4,    //        T.6      FAX          (bilevel only)
        cmprsLZW             = 5,
        cmprsOJPEG           = 6,    // 6.0 JPEG
        cmprsJPEG            = 7,    // JPEG DCT compression
        cmprsAdobeFlate      = 8,    // Adobe Deflate (zlib)
        cmprsJBIG_FX_BW      = 9,    // JBIG Black and white only
        cmprsJBIG_FX_CLR     = 10,   // JBIG full color encoding
        cmprsABIC            = 32010,// hardware encode assist
        cmprsNeXT            = 32766,// NeXT 2-bit encoding
        cmprsFAX_MH_WA       = 32771,// CCITT modified Huffman RLE (bilevel only)
        cmprsPackbits        = 32773,// Macintosh RLE
        cmprsThunderScan     = 32809,// IRIS ThunderScan RLE
        cmprsKodakRADC       = 32867,// Proprietery driven by Eastman-Kodak
        cmprsIT8CTPAD        = 32895,// hardware encode assist
        cmprsIT8LW           = 32896, 
        cmprsIT8MP           = 32897, 
        cmprsIT8BL           = 32898,
        cmprsPixarFilm       = 32908,// hardware encode assist
        cmprsPixarLog        = 32909,// hardware encode assist
        cmprsFlate           = 32946, // Deflate (zlib)
        cmprsDCS             = 32947,
        cmprsJBIG            = 34661,
        cmprsSGILog          = 34676,
        cmprsSGILog24        = 34677,
        cmprsJP2000          = 34712,
        cmprsJBIG2           = 34715,
        cmprsNikonCCD        = 34713,
        cmprsMODI_BLC        = 34718,
        cmprsMODI_VECTOR     = 34719,
        cmprsMODI_PTC        = 34720,
        cmprsKodakCCD        = 65000,
        cmprsPentaxCCD       = 65535,
        cmprsAuto            = -1
    }
    /// <summary>
    /// Tag 266 and its two values share this enum. Their numbers do not collide, so which one is
    /// meant depends on where it is used.
    /// </summary>
    public enum TiffTags
    {
        tagFillOrder      = 266,
        fillorderMSB2LSB  = 1,
        fillorderLSB2MSB  = 2
    }

    public static class GraphicsExtensions
    {

        /// <summary>
        /// Default JPEG encoding quality is 85 
        /// </summary>
        public const int DefaultJpegQuality = 85;

        /// <summary>
        /// Tests the EX_ALPHA bit (128) of the colour-type byte. ST_RGBX carries 64 (EX_UNDEF)
        /// instead, so an RGBX pixel reports no alpha.
        /// </summary>
        public static bool HasALpha(this PixelType pt) { 
         return (pt.SampleColorType() & (int)ExtraSampleType.EX_ALPHA) != 0;
        }

        /// <summary>
        /// Returns the top byte with its flag bits included, so compare it with the (uint)
        /// SampleColorType values, not with the base model alone.
        /// </summary>
        public static uint SampleColorType(this PixelType pt)
        {
            return (((uint)pt) >> 24) & 0xFF;
        }

        public static uint SampleDataType(this PixelType pt)
        {
            return (((uint)pt) >> 16) & 0xFF;
        }

        public static uint SamplesPerPixel(this PixelType pt)
        {
            return (((uint)pt) >> 8) & 0xFF;
        }

        public static uint BitsPerSample(this PixelType pt)
        {
            return ((uint)pt) & 0xFF;
        }

        public static uint BitsPerPixel(this PixelType pt)
        {
            // Example: PT_RGBA_16 is 4 samples x 4 bits = 16.
            return ((uint)pt.BitsPerSample() * pt.SamplesPerPixel());
        }

        public static uint BytesPerPixel(this PixelType pt)
        {
            // Truncates: 1-bit PT_MONO gives 0 and 36-bit PT_RGB_36 gives 4, so depths that are
            // not whole bytes need bit arithmetic such as GetLineBytes.
            return pt.BitsPerPixel() >> 3;
        }

        /// <summary>
        /// Builds uint value of [AA:RR:GG:BB] pattern
        /// </summary>
        /// <param name="a"></param>
        /// <param name="r"></param>
        /// <param name="g"></param>
        /// <param name="b"></param>
        /// <returns></returns>
        public static uint ARGB(byte a, byte r, byte g, byte b)
        {
            // Each byte is widened to uint before shifting, because a byte shifted as int would go
            // negative for values of 0x80 and up.
            return (uint)a << 24 | (uint)r << 16 | (uint)g << 8 | (uint)b;
        }
        public static ulong ARGB64(ushort a, ushort r, ushort g, ushort b)
        {
            // Same layout as ARGB with 16-bit channels: alpha in bits 48-63, blue in bits 0-15.
            return (ulong)a << 48 | (ulong)r << 32 | (ulong)g << 16 | (ulong)b;
        }

        /// <summary>
        /// Extracts Blue channel from uint value encoded in [AA:RR:GG:BB] pattern
        /// </summary>
        /// <param name="rgba"></param>
        /// <returns></returns>
        public static byte GetBlue(this uint rgba)
        {
            return (byte)(rgba & 0xFF);
        }
        /// <summary>
        /// Extracts Green channel from uint value encoded in [AA:RR:GG:BB] pattern
        /// </summary>
        /// <param name="rgba"></param>
        /// <returns></returns>
        public static byte GetGreen(this uint rgba)
        {
            // The byte cast drops the higher channels, so no mask is needed; GetRed and the ulong
            // overloads rely on the same cast.
            return (byte)(rgba >> 8);
        }
        /// <summary>
        /// Extracts Red channel from uint value encoded in [AA:RR:GG:BB] pattern
        /// </summary>
        /// <param name="rgba"></param>
        /// <returns></returns>
        public static byte GetRed(this uint rgba)
        {
            return (byte)(rgba >> 16);
        }
        public static byte GetAlpha(this uint rgba)
        {
            return (byte)(rgba >> 24);
        }

        public static ushort GetBlue(this ulong rgba)
        {
            return (ushort)(rgba & 0xFFFF);
        }
        public static ushort GetGreen(this ulong rgba)
        {
            return (ushort)(rgba >> 16);
        }
        public static ushort GetRed(this ulong rgba)
        {
            return (ushort)(rgba >> 32);
        }
        public static ushort GetAlpha(this ulong rgba)
        {
            return (ushort)(rgba >> 48);
        }

        public static ulong RGBA32_2_RGBA64(uint rgba32)
        {
            // Repeating the byte in both halves multiplies it by 257, so 0x00 maps to 0x0000, 0x80
            // to 0x8080 and 0xFF to 0xFFFF; full intensity stays full.
            ushort U16(byte v) => (ushort)(v | (v << 8));

            byte a = rgba32.GetAlpha();
            byte r = rgba32.GetRed();
            byte g = rgba32.GetGreen();
            byte b = rgba32.GetBlue();
            return ARGB64(U16(a), U16(r), U16(g), U16(b));
        }
        
        public static uint RGBA64_2_RGBA32(ulong rgba64)
        {
            // Only the high byte of each channel is kept, truncating rather than rounding: 0x12FF
            // becomes 0x12. A 32-to-64-to-32 round trip returns the original value.
            byte a = (byte)(rgba64.GetAlpha() >> 8);
            byte r = (byte)(rgba64.GetRed() >> 8);
            byte g = (byte)(rgba64.GetGreen() >> 8);
            byte b = (byte)(rgba64.GetBlue()  >> 8);
            return ARGB(a, r, g, b);
        }

        /// <summary>
        /// Calculate line bytes. <br/>
        /// If <paramref name="gap"/> is <see langword="false"/> - line size <b/>do not</b> include gaps 
        /// that can be introduces for 16/32 bit line alignment. Used for ICO and JXR formats <br/>
        /// If <paramref name="gap"/> is <see langword="true"/> - line size <b/>do</b> include gaps 
        /// for the line alignment. Used for most image formats.
        /// </summary>
        /// <param name="width"></param>
        /// <param name="bpp"></param>
        /// <param name="gap"></param>
        /// <returns></returns>
        public static int GetLineBytes(int width, int bpp, bool gap)
        {
            // With gap, the bit count is rounded up to a multiple of 32 and returned in bytes, so
            // every line is padded to 4 bytes. Without it, the count is rounded up only to whole
            // bytes. Example: width 10 at 1 bpp gives 4 bytes with gap and 2 without; width 3 at
            // 24 bpp gives 12 and 9.
            return gap 
                ? (width * bpp + 31) >> 5 << 2
                : (width * bpp +  7) >> 3;
        }

        //////////////////////////////////////////////////////////////////////
        // Scaling helper functions for thumbnail creation from another programs
        //////////////////////////////////////////////////////////////////////

        /// <summary>
        /// Подгоняем <paramref name="width"/> и <paramref name="height"/> под такие значения,
        /// при которых изображение будет иметь размер до указанного в <paramref name="width"/> и <paramref name="height"/>, 
        /// но с сохранением пропорционального соотношения сторон.
        /// Таким образом, результатом работы функции может быть одно из следующих значений: 
        /// <list type="bullet">
        /// <item><paramref name="width"/> &lt; <paramref name="height"/></item>
        /// <item><paramref name="width"/> = <paramref name="height"/></item>
        /// <item><paramref name="width"/> &gt;<paramref name="height"/></item>
        /// </list>
        /// Если при расчетах не будет обнаружено никаких ошибок, функция возвращает значение <see langword="true" />.
        /// Если расчет не может быть выполнен по какой-либо причине, <paramref name="width"/> и <paramref name="height"/> 
        /// остаются без изменений и возвращается значение <see langword="false" />. <br />
        /// В функции используется безо-пасный для целочисленного переполнения способ расчетов.
        /// </summary>
        /// 
        /// <param name="width">Ширина уменьшенного изображения.</param>
        /// <param name="height">Высота уменьшенного изображения.</param>
        /// 
        /// <param name="srcWidth">Ширина исходного изображения.</param>
        /// <param name="srcHeight">Высота исходного изображения (также может принимать и отрицательные значения).</param>
        /// 
        ///<returns>Если при расчетах не будет обнаружено никаких ошибок, функция возвращает значение <see langword="true" />.
        /// Если расчет не может быть выполнен по какой-либо причине, <paramref name="width"/> и <paramref name="height"/> 
        /// остаются без изменений и возвращается значение <see langword="false" />.</returns>
        public static bool MakeProportionalSize(ref int width, ref int height, int srcWidth, int srcHeight)
        {
            // Only a zero source dimension fails, and width and height are then left as passed in.
            // The division runs in double, so width/tempWidth keeps its fraction and no int
            // product is formed.
            if (srcWidth == 0 || srcHeight == 0) return false;
            double scaleFactor;
            double tempWidth  = srcWidth;
            double tempHeight = Math.Abs((double)srcHeight);
            // A landscape source fits the width first; a portrait or square source fits the height
            // first. Either way the other side is checked afterwards.
            if (tempWidth > tempHeight)
            {
                // Example: 4000x3000 into 200x200 scales by 0.05 to 200x150, which already fits
                // the height.
                scaleFactor	 = width/tempWidth;
                tempWidth	*= scaleFactor;
                tempHeight	*= scaleFactor;
                // The width is fitted, but the height can still exceed a box that is not square,
                // so shrink again. Example: 400x300 into 200x100 gives 200x150 first, then
                // 133x100.
                if (tempHeight > height)
                {
                    scaleFactor = height/tempHeight;
				    tempWidth  *= scaleFactor;
				    tempHeight *= scaleFactor;
                };
            }
            else
            {
                // Example: 3000x4000 into 200x200 scales by 0.05 to 150x200.
                scaleFactor = height/tempHeight;
			    tempWidth  *= scaleFactor;
			    tempHeight *= scaleFactor;
			    if (tempWidth > width) 
                {
                    scaleFactor = width/tempWidth;
				    tempWidth  *= scaleFactor;
				    tempHeight *= scaleFactor;
			    };
            };
	   	    // This rounds half up and never returns 0, so an extreme aspect ratio still yields a
	   	    // usable size. Example: 10000x1 into 100x100 gives 100x0.01, which becomes 100x1; a
	   	    // 0x0 box gives 1x1.
	   	    width  = Math.Max(1, (int)(tempWidth  + .5));
		    height = Math.Max(1, (int)(tempHeight + .5));
		    return true;
        }
    }
    
    public enum BlendingMode
    {
        alphablend = 0,		//Alpha-channel has priority
        overdraw,			//Image has priority
        invert,				//Inverted Image has priority
        watermark,			//Apply watermark
        background			//overdraw where image is transparent
    };

#if false
    public enum ColorProfileAction
    {
        IgnoreProfile,                 // Use default sRGB
        ApplyEmbeddedProfile,          // Apply profile embedded in picture, otherwise sRGB
        ApplyExternalProfile,          // Apply profile from file
        ApplyEmbeddedProfileNonRGBOnly // Apply profile embedded to non-RGB images, otherwise sRGB
    };
#endif

    public enum TiffPhotometricMONO
    {
        AsIs,           // Do not change existing value
        ToMinIsWhite,   // Invert picture
        ToMinIsBlack    // Do not invert picture
    }

#if false // PixelType, PictureFormat and ColorProfileAction are built once, from CommonTypes.cs (the names their callers use)
    // Values for data type nibble after AND 0xFF
    public enum PixelType : uint
    {
        /// <summary>
        /// Layout: bits 24-31 hold SampleColorType, 16-23 ESampleDataType, 8-15 samples per pixel
        /// and 0-7 bits per sample; the GraphicsExtensions accessors decode these bytes. Example:
        /// PT_RGB_24 is 3 samples of 8 bits, 24 bits per pixel.
        /// </summary>
        PT_INDEXED_1 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  1,
	    PT_INDEXED_2 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  2,
	    PT_INDEXED_3 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  3,
	    PT_INDEXED_4 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  4,
	    PT_INDEXED_5 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  5,
	    PT_INDEXED_6 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  6,
	    PT_INDEXED_7 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  7,
	    PT_INDEXED_8 = (uint)SampleColorType.ST_INDEXED << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  8,
        PT_MONO      = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  1,
        PT_GRAY_2    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  2,
        PT_GRAY_3    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  3,
        PT_GRAY_4    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  4,
        PT_GRAY_5    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  5,
        PT_GRAY_6    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  6,
        PT_GRAY_7    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  7,
        PT_GRAY_8    = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 |  8,
        /// <summary>
        /// The number in each name is the total bits per pixel, samples times bits per sample: here
        /// 2 x 8 = 16.
        /// </summary>
        PT_GRAYA_16  = (uint)SampleColorType.ST_GRAYA   << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x02 << 8 |  8,
        PT_GRAY_12   = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 | 12,
        PT_GRAY_16   = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x01 << 8 | 16,
        PT_GRAYA_32  = (uint)SampleColorType.ST_GRAYA   << 24 | (uint)ESampleDataType.SD_UINT << 16 | 0x02 << 8 | 16,
        PT_GRAY_32F  = (uint)SampleColorType.ST_GRAY    << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x01 << 8 | 32,
        PT_GRAYA_64F = (uint)SampleColorType.ST_GRAYA   << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x02 << 8 | 32,
        PT_YCbCr_24  = (uint)SampleColorType.ST_YCbCr   << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 |  8, 
        PT_YCbCr_36  = (uint)SampleColorType.ST_YCbCr   << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 | 12,
        PT_YCbCrK_32 = (uint)SampleColorType.ST_YCbCrK  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        PT_YCbCrA_32 = (uint)SampleColorType.ST_YCbCrA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        PT_YCbCrK_48 = (uint)SampleColorType.ST_YCbCrK  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 | 12,
        PT_YCbCr_96F = (uint)SampleColorType.ST_YCbCr   << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x03 << 8 | 32,
        PT_YCbCrA_128F = (uint)SampleColorType.ST_YCbCrA << 24 | (uint)ESampleDataType.SD_FLOAT  << 16 | 0x04 << 8 | 32,
        PT_RGB_24	 = (uint)SampleColorType.ST_RGB	  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 |  8,
        PT_RGBX_32	 = (uint)SampleColorType.ST_RGBX  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        PT_RGB_36	 = (uint)SampleColorType.ST_RGB	  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 | 12,
        PT_RGB_48	 = (uint)SampleColorType.ST_RGB	  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 | 16,
        PT_RGBA_16	 = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  4,
        PT_RGBA_32	 = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        PT_RGBA_48	 = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 | 12,
        PT_RGBA_64	 = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 | 16,
        PT_RGB_48H   = (uint)SampleColorType.ST_RGB   << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x03 << 8 | 16,
        PT_RGBA_64H  = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x04 << 8 | 16,
        PT_RGB_96F   = (uint)SampleColorType.ST_RGB   << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x03 << 8 | 32,
        PT_RGBA_128F = (uint)SampleColorType.ST_RGBA  << 24 | (uint)ESampleDataType.SD_FLOAT << 16 | 0x04 << 8 | 32,
        PT_CMY_24  	 = (uint)SampleColorType.ST_CMY   << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 |  8,
        PT_CMYA_32 	 = (uint)SampleColorType.ST_CMYA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        PT_CMY_48	 = (uint)SampleColorType.ST_CMY   << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x03 << 8 | 16,
        PT_CMYA_64 	 = (uint)SampleColorType.ST_CMYA  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 | 16,
        PT_CMYK_32 	 = (uint)SampleColorType.ST_CMYK  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 |  8,
        /// <summary>
        /// A fifth sample on plain ST_CMYK carries no alpha flag, so HasALpha is false here, unlike
        /// PT_CMYKA_40.
        /// </summary>
        PT_CMYKX_40	 = (uint)SampleColorType.ST_CMYK  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x05 << 8 |  8,
        PT_CMYKA_40	 = (uint)SampleColorType.ST_CMYKA << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x05 << 8 |  8,
        PT_CMYK_64	 = (uint)SampleColorType.ST_CMYK  << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x04 << 8 | 16,
        PT_CMYKA_80	 = (uint)SampleColorType.ST_CMYKA << 24 | (uint)ESampleDataType.SD_UINT  << 16 | 0x05 << 8 | 16,
        /// <summary>
        /// Samples per pixel and bits per sample are zero here, so BitsPerPixel and BytesPerPixel
        /// both return 0.
        /// </summary>
        PT_Unknown   = (uint)SampleColorType.ST_Unknown   << 24  | (uint)ESampleDataType.SD_Unknown << 16 // 0xFF
    }
#endif
}
