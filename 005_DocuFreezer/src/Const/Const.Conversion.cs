using System.Linq;

namespace Const
{
    /// <summary>
    /// PROGID, numeric values of ProgID in common task  
    /// </summary>
    public enum ProcId
    {
        GetDocInfo = 0,
        ConvertFile = 1,
        /// <summary>
        /// Takes 2 from ConvertFile = 1; adding a member above it would renumber everything up to
        /// CopyFile.
        /// </summary>
        ExtractEmbeddedFiles,
        OCR,
        Print,
        CopyFile,
        /// <summary>
        /// Skips to 101 so the page operations keep fixed numbers, and each one after it takes the
        /// previous value plus one.
        /// </summary>
        PageAutoRotate = CopyFile + 95,
        PageSplit,
        AddTextWatermark,
        AddImageWatermark,
        AddTextAnnotation,
        PageResize,
        PageRotate,
        /// <summary>
        /// Negative, so it can never collide with a real step number.
        /// </summary>
        Undefined = -1
    }

    public enum ScaleType
    {
        NearestNeighbor,
        Bilinear
    }  

    /// <summary>
    /// Treat Attachments while converting the file. 
    /// For pdf - extract them as separate files 
    /// For the other file formats:
    /// Ignore, 
    /// Separate - process every attachment as ordinary file and create a separate output,
    /// Combine - add the attachments to the original file and convert it into ONE output
    /// </summary>
    public enum TreatAttachments
    {
        Ignore,
        Separate,
        Combine,
        /// <summary>
        /// Unlike the others, this one drops the main document and converts its attachments alone.
        /// </summary>
        ConvertOnlyAttachments
    }

    public enum StdRasterization
    {
        /// <summary>
        /// Input resolutions are expected to lie within dpiMin..dpiMax inclusive, 54 to 6000.
        /// </summary>
        dpiMin = 54,
        dpiMax = 6000,
        dpiDefault = 96,
        /// <summary>
        /// Used for rasterizing, well above dpiDefault: a page 8.5 inches wide becomes 2550 pixels
        /// here against 816 at 96.
        /// </summary>
        dpiRasterization = 300
    }
    
    /// <summary>
    /// Values of TIFF tag "Compression"
    /// </summary>
    public enum TiffCompression
    {
        //*************************************************
        //*    Values for CompressionScheme                *
        //*************************************************
        cmprsNone = 1,
        /// <summary>
        /// Not a TIFF tag value; -1 sits outside the tag's 16-bit range, so it can't clash with a
        /// code found in a file.
        /// </summary>
        cmprsAuto = -1,

        cmprsFAX_MH = 2,
        cmprsFAX_T4 = 3,
        cmprsFAX_T6 = 4,

        cmprsLZW = 5,
        cmprsOJPEG = 6,
        cmprsJPEG = 7,
        cmprsAdobeFlate = 8,  // as used by the Adobe

        cmprsJBIG_FX_BW = 9,
        cmprsJBIG_FX_CLR = 10,

        /// <summary>
        /// Codes 32768 and above are private TIFF values, so their meaning depends on the writer
        /// rather than the baseline spec.
        /// </summary>
        cmprsFAX_MH_WA = 32771,  // Windows Adobe
        // Adobe Acrobat Capture, VRS?
        cmprsABIC = 32010, //AbicProf.tif (printed on Oce 9300 as fax2) 

        //  ThunderScan, XL Driver of Fast, Fast DMS, Transtrend, Fast Q-RTIFF
        cmprsThunderScan = 32809,
        // Nikon
        cmprsNikonCCD = 34713,
        // NeXT 2-bit RLE  //LeadTools, OK
        cmprsNeXT = 32766,
        //ORA's Flate method: (HOC)  //LeadTools, OK
        cmprsFlate = 32946,
        cmprsPackbits = 32773,
        cmprsPentaxCCD = 65535,
        cmprsKodakCCD = 65000,
        cmprsPixarLog = 32909,
        cmprsPixarFilm = 32908,
        cmprsAichiMK210 = 34298,
        cmprsJBIG = 34661,
        // Corel 6.0:
        cmprsJBIG2 = 34715,
        cmprsJP2000 = 34712,
        cmprsMODI_BLC = 34718,
        cmprsMODI_PTC = 34720,
        cmprsMODI_VECTOR = 34719,
        cmprsDCS = 32947,

        cmprsSGILog = 34676,
        cmprsSGILog24 = 34677,
        cmprsKodakRADC = 32867,
        cmprsIT8CTPAD = 32895,
        cmprsIT8LW = 32896,
        cmprsIT8MP = 32897,
        cmprsIT8BL = 32898
    }

    #region Tiff struct
    /// <summary>
    /// Members keep their implicit values 0, 1 and 2, which the documentation comments state;
    /// reordering them changes those numbers.
    /// </summary>
    internal enum TiffPhotometricMONO 
    {
      /// <summary>
      /// AsIs - 0
      /// </summary>
      AsIs,
      /// <summary>
      /// ToMinIsWhite - 1
      /// </summary>
      ToMinIsWhite,
      /// <summary>
      /// ToMinIsBlack - 2
      /// </summary>
      ToMinIsBlack
    }

    internal enum Position
    {
        /// <summary>
        /// Signed offset: sub lies below the center line and super above it.
        /// </summary>
        sub = -1,
        center = 0,
        super = 1,
    }

    /// <summary>
    /// PixelType  
    /// </summary>
    public enum PixelType : uint
    {
        /// <summary>
        /// Values are bit-packed: 33620225 is 0x02010101, so the low byte holds the bits per
        /// channel, 1 here, rising to 8 for PT_INDEXED_8.
        /// </summary>
        PT_INDEXED_1 = 33620225, //(2 CXL_INDEXED or 1 CXL_INDEXED_NEG) 1 bit - 2 indeces
        PT_INDEXED_2 = 33620226, //2 bita -  4 indexces - got from TIFF PT_INDEXED_2
        PT_INDEXED_3 = 33620227, //3 bits
        PT_INDEXED_4 = 33620228, //4 bit indices - 16 different indices - got from TIFF
        PT_INDEXED_5 = 33620229,
        PT_INDEXED_6 = 33620230,
        PT_INDEXED_7 = 33620231,
        PT_INDEXED_8 = 33620232, //(1 CXL_INDEXED or 1 CXL_INDEXED_NEG) 8bits - 256 indexes
        PT_MONO = 16843009, // PT_GRAY1 (1 CXL_GRAY or 1 CXL_GRAY_NEG)
        PT_GRAY_2 = 16843010,
        PT_GRAY_3 = 16843011,
        PT_GRAY_4 = 16843012,
        PT_GRAY_5 = 16843013,
        PT_GRAY_6 = 16843014,
        PT_GRAY_7 = 16843015,
        PT_GRAY_8 = 16843016,			/* (1 CXL_GRAY or 1 CXL_GRAY_NEG )*/
        /// <summary>
        /// Alpha formats set the top bit (0x80000000), which is why the enum is based on uint
        /// rather than int.
        /// </summary>
        PT_GRAYA_16 = 2164326920, /* 16bpp gray with 8bit alpha channel (2 CXL_GRAY)          */
        PT_GRAY_12 = 16843020,
        PT_GRAY_16 = 16843024,		/* 16bits per pixel (1 CXL_GRAY or 1 CXL_GRAY_NEG )*/
        PT_GRAYA_32 = 2164326928, /* 32bpp gray with 16bit alpha channel (2 CXL_GRAY) */
        PT_GRAY_32F = 16974112,		/* 32bit floating point per pixel (1 CXL_GRAY or 1 CXL_GRAY_NEG )*/
        PT_GRAYA_64F = 2164458016,/* 64bpp gray with 32bit floating point alpha (2 CXL_GRAY) */
        PT_YCbCr_24 = 100729608,		/* YCbCr 8 bit/channel (3 CXL_Y, _Cb, _Cr ) */
        PT_YCbCr_36 = 100729612, /* YCbCr 12 bit/channel (3 CXL_Y, _Cb, _Cr )*/
        PT_YCbCrK_32 = 117507080,	/* YCbCrK 8 bit/channel (4 CXL_Y, _Cb, _Cr, _K ) */
        PT_YCbCrA_32 = 2248213512,/* YCbCrA 8 bit/channel + 8 bit alpha (4 CXL_Y, _Cb, _Cr, _A ) */
        PT_YCbCrK_48 = 117507084,/* YCbCrK 12 bit/channel (4 CXL_Y, _Cb, _Cr, _K ) */
        PT_YCbCr_96F = 100860704,	/* YCbCr 32bit floating point per channel (3 CXL_Y, _Cb, _Cr ) */
        PT_YCbCrA_128F = 2248344608,/* YCbCrA 32 bit/channel +32 bit floating point alpha (4 CXL_Y, _Cb, _Cr, _A) */
        PT_RGB_24 = 50397960,		/* RGB 8 bit/channel (3 CXL_BLUE, _GREEN, _RED ) */
        PT_RGBX_32 = 1124140040, /* RGB 8 bit/channel + 8 bit pad (4 CXL_BLUE, _GREEN, _RED, _X ) */
        PT_RGB_36 = 50397964,	/* RGB 12 bit/channel (3 CXL_BLUE, _GREEN, _RED )*/
        PT_RGB_48 = 50397968,		/* RGB 16 bit/channel (3 CXL_BLUE, _GREEN, _RED )*/
        PT_RGBA_16 = 2197881860, /* Win Bmp 16 bpp - always 555 - X5R5G5B5 + 8 bit alpha (4 CXL_BLUE, _GREEN, _RED, _A ) */
        PT_RGBA_32 = 2197881864,	/* RGB 8 bit/channel + 8 bit alpha (4 CXL_BLUE, _GREEN, _RED, _A ) */
        PT_RGBA_48 = 2197881868,	/* RGB 12 bit/channel + 12 bit alpha (4 CXL_BLUE, _GREEN, _RED, _A )*/
        PT_RGBA_64 = 2197881872,	/* RGB 16 bit/channel + 16 bit alpha (4 CXL_BLUE, _GREEN, _RED, _A ) */
        PT_RGB_48H = 50529040,	/* halftone pixel format (3 CXL_BLUE, _GREEN, _RED )*/
        PT_RGBA_64H = 2198012944,/* RGB 16 bit halftone + 16 bit alpha (4 CXL_BLUE, _GREEN, _RED, _A ) */
        PT_RGB_96F = 50529056,	/* RGB 32 bit/channel floating point (3 CXL_BLUE, _GREEN, _RED)*/
        PT_RGBA_128F = 2198012960,/* RGB 32 bit/channel floating point +32 bit floating point alpha (4 CXL_BLUE, _GREEN, _RED, _A) */
        PT_CMY_24 = 67175176,		/* CMY 8 bit/channel (3 CXL_CYAN, _MAGENTA, _YELLOW ) */
        PT_CMYA_32 = 2214659080, /* CMY 8 bit/channel + 8 bit alpha (4 CXL_CYAN, _MAGENTA, _YELLOW, _A ) */
        PT_CMY_48 = 67175184,		/* CMY 16 bit/channel (3 CXL_CYAN, _MAGENTA, _YELLOW ) */
        PT_CMYA_64 = 2214659088, /*CMY 16 bit/channel + 16 bit alpha (4 CXL_CYAN, _MAGENTA, _YELLOW, _A ) */
        PT_CMYK_32 = 83952648,		/* CMYK 8 bit/channel (4 CXL_CYAN, _MAGENTA, _YELLOW, _BLACK ) */
        PT_CMYKA_40 = 2231436552,/* CMYK 8 bit/channel + 8 bit alpha (4 CXL_CYAN, _MAGENTA, _YELLOW, _BLACK, _A ) */
        PT_CMYK_64 = 83952656,		/* CMYK 16 bit/channel (4 CXL_CYAN, _MAGENTA, _YELLOW, _BLACK) */
        PT_CMYKA_80 = 2231436560,	/* CMYK 16 bit/channel + 16 bit alpha (4 CXL_CYAN, _MAGENTA, _YELLOW, _BLACK, _A ) */
        /// <summary>
        /// 1073676288 is 0x3FFF0000, clear of the pattern used by the valid formats.
        /// </summary>
        PT_Unknown = 1073676288	/* Pixel type is unknown */
    }
    #endregion

    #region Tiff tags
    /// <summary>
    /// Tiff tags
    /// </summary>
    internal enum TiffTags 
    {
        tagFillOrder = 266,
        /// <summary>
        /// These two are values of tagFillOrder (tag 266), not tags of their own.
        /// </summary>
        fillorderMSB2LSB = 1,
        fillorderLSB2MSB = 2
    }
    #endregion
}
