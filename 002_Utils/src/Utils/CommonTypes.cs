using System;
using System.Runtime.InteropServices;

namespace Utils
{
	public enum SourceTrayId
	{
		AsInPrinter = -1,			//User decided NOT to change source (tray) number
		PageSizeBased = -2,			//User decided to smartly select a source tray, depending on current page size
		AsInDocument = -3,			//Use source tray decided by the page settings inside of the document to print
	};


	public enum ScaleMode
	{
		Shrink,
		Fit,
		AsIs,
		Fill,
		/// <summary>
		/// Values 4 to 6 are not members. Booklet is 7 and ZoomLevel follows as 8.
		/// </summary>
		Booklet = 7,
		ZoomLevel,
		FitAllColumnsOnOnePage,
	};

	public enum ScaleType
	{
		NearestNeighbor,
		Bilinear,
		Bicubic,
		/// <summary>
		/// Values 3 to 7 are not members.
		/// </summary>
		Lanczos = 8
	};


	public enum TreatAttachments
	{
		Ignore,
		Separate,
		Combine,
		ConvertOnlyAttachments,
		Combine_BeforeMainDocument
	};


	public enum ReversePrintOrderMode
	{
		Direct,
		Reverse,
		ReverseDuplexSpecial
	};


	public enum RasterImageHelperId
	{
		GDIPlus,
		GP
	};

	public enum UnknownAttachmentAction
	{
		Ignore,					//Skip the attachment (no error)
		ReplaceWithPlaceholder,	//Replace an attachment by placeholder - text or blank page image
		TryToProcess
	};

	public enum RCFlags
	{
		/// <summary>
		/// Members run from 0 to 7 in this order. Inserting one shifts the value of every later
		/// member.
		/// </summary>
		Success = 0,
		Info,
		Internal,
		Reserved,
		Warning,
		Error,
		Critical,
		Fatal,
		//-1 to distinguish from 'uninitialized' 0
		Unknown = -1
	};
	public enum SortAttachments
	{
		Unsorted = 0,
		Name,
		Type,
		Size,
		Date,
		/// <summary>
		/// Descending members are the negated ascending ones, so the sign gives the direction and
		/// the absolute value gives the key. For example, -2 is TypeDescending and 2 is Type.
		/// </summary>
		NameDescending = -Name,
		TypeDescending = -Type,
		SizeDescending = -Size,
		DateDescending = -Date
	};
	
	public enum SplitMode
	{
		ByPages = 0,		// Split file into a set of files by 'N' pages each
		ByBookmarks			// Split file into set of files corresponding to its outline (bookmarks)

	};

	public enum XlsPrintCommentsLocation
	{
		PrintNoComments = -4142,
		PrintSheetEnd = 1,
		PrintInPlace = 16
	};
	
	public enum StdDPI
	{
		//mins and maxes
		Min			                    = 54,
		Max			                    = 16384,
		
		//Standard values
		Default		                    = 96,
		
		//defaults for different tasks
		Medium		                    = 200,
		/// <summary>
		/// Medium and OCRRasterization share the value 200. Converting 200 back to a name may give
		/// either one.
		/// </summary>
		OCRRasterization                = 200,
		Rasterization	                = 300
	};

	public enum SslMode
	{
		// Note: That order MUST BE KEEP! Where 'None' MUST BE FIRST
		None = 0,
		Implicit,
		Explicit,
		Auto = -1		// -1 to distinguish from 'uninitialized' 0
	};

	/// <summary>
	/// With Pack = 1 and three byte fields, the struct is exactly 3 bytes. An array of it steps 3
	/// bytes per element, with no padding.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct Uint24
	{
		public byte a;
		public byte b;
		public byte c;
	}

	/// <summary>
	/// Members run from 0 to 3 in this order.
	/// </summary>
	public enum UserResourceShareMode
	{
		OneForAllUsers,
		SeparateForEachUser,
		Auto,
	Reserved
}

namespace Controls
{
	public delegate void TimeSelectedChangedEventHandler(object sender, TimeSelectedChangedRoutedEventArgs e);
}
}
namespace Utils.Gfx
{
	public enum ExtraSampleType
	{
		ALPHA = 0x80,		//extra alpha-channel
		UNDEF = 0x40		//undefined type of extra channel start
	};

	} namespace Utils { // PixelType and PictureFormat are built once, here, in namespace Utils where their callers look

	/// <summary>
	/// default(PixelType) is AutoDetect (0), so a field left unset asks the loader to choose.
	/// Unknown is a separate non-zero value.
	/// </summary>
	public enum PixelType : uint
	{
		INDEXED_1 = 33620225u,
		INDEXED_2 = 33620226u,
		INDEXED_3 = 33620227u,
		INDEXED_4 = 33620228u,
		INDEXED_5 = 33620229u,
		INDEXED_6 = 33620230u,
		INDEXED_7 = 33620231u,
		INDEXED_8 = 33620232u,

		MONO = 16843009u,
		GRAY_2 = 16843010u,
		GRAY_3 = 16843011u,
		GRAY_4 = 16843012u,
		GRAY_5 = 16843013u,
		GRAY_6 = 16843014u,
		GRAY_7 = 16843015u,
		GRAY_8 = 16843016u,

		GRAYA_16 = 2164326920u,
		GRAY_12 = 16843020u,
		GRAY_12_BA = 25231628u,
		GRAY_16 = 16843024u,
		GRAYA_32 = 2164326928u,
		GRAY_32F = 16974112u,
		GRAYA_64F = 2164458016u,

		YCbCr_24 = 100729608u,
		YCbCr_36 = 100729612u,
		YCbCr_36_BA = 109118220u,
		YCbCrK_32 = 117507080u,
		YCbCrA_32 = 2248213512u,
		YCbCrK_48 = 117507084u,
		YCbCr_96F = 100860704u,
		YCbCrA_128F = 2248344608u,

		RGB_24 = 50397960u,
		RGBX_32 = 1124140040u,
		RGB_36 = 50397964u,
		RGB_48 = 50397968u,
		RGBA_16 = 2197881860u,
		RGBA_32 = 2197881864u,
		RGBA_48 = 2197881868u,
		RGBA_64 = 2197881872u,

		RGB_48H = 50529040u,
		RGBA_64H = 2198012944u,
		RGB_96F = 50529056u,
		RGBA_128F = 2198012960u,

		CMY_24 = 67175176u,
		CMYA_32 = 2214659080u,
		CMY_48 = 67175184u,
		CMYA_64 = 2214659088u,
		CMYK_32 = 83952648u,
		CMYKX_40 = 83952904u,
		CMYKA_40 = 2231436552u,
		CMYK_64 = 83952656u,
		CMYKA_80 = 2231436560u,
		Unknown = 1073676288u,	//unknown bitmap pixel type
		AutoDetect = 0,				//let imageloader choose best bitmap pixel type to output

		// The names the program's colour-space choices use: black and white, 24-bit and 32-bit colour.
		BW1 = MONO,
		RGB8 = RGB_24,
		ARGB8 = RGBA_32
	};

	} namespace Utils.Gfx {

	public enum BlendingMode
	{
		alphablend = 0,
		overdraw,
		invert,
		watermark,
		background,
	};


	public enum ColorspaceType
	{
		Rgb,
		Rgba,
		Gray,
		Indexed,
		Cmyk,
		Lab
	};


	public enum ColorProfileAction
	{
		IgnoreProfile,
		ApplyEmbeddedProfile,
		ApplyExternalProfile,
		ApplyEmbeddedProfileNonRGBOnly
	}


	} namespace Utils {
	/// <summary>
	/// The five top bits, 59 to 63, are structure flags. Format codes share the same 64 bits, and
	/// PDF and XPS OR in VECTOR, so a test for that flag picks them out.
	/// </summary>
	public enum PictureFormat : ulong
	{
		//
		//Flags. Define picture structure
		//
		MULTIPAGE = (1UL << 63),
		ANIMATING = (1UL << 62),
		VECTOR = (1UL << 61),
		PAGINALMODE = (1UL << 60),
		PAGESINMEM = (1UL << 59),
		//
		//Available bitmap formats:
		//

		JPEG = 1246774599,
		TIFF = 10376293542875711046,
		GIF = 14411518808781571616,
		PNG = 1347307296,
		APNG = 14411518808681369159,
		MNG = 14411518808882562848,
		JNG = 1246644000,
		TGA = 1413955872,
		PCX = 1346590752,
		DCX = 10376293542606886944,
		BMP = 1112363040,
		//
		//We can read some vector formats with raster-aware readers
		//
		PDF = (VECTOR | 12682136552021968416),
		XPS = (VECTOR | 12682136552156975904),
		PBM = 1346522400,
		PGM = 1346850080,
		PPM = 1347439904,
		PFM = 1346784544,
		PAM = 1346456864,
		HDRI = 1212437065,
		JXR = 1247302176,

		//
		//New Image Formats (extensions):
		//
		HEIF = 9223372038067276102,
		FPX = 1179670560,						// FlashPix
		ANI = 13835058056377813280,				// Animated cursor
		ICO = 9223372038083923744,				// Icon
		CUR = 9223372037984440864,				// Cursor
		CLP = 10376293542590697504,             // Windows Clipboard
		PCD = 1346585632,						// Kodak Photo CD 
		WBMP = 13835058056746126672,			// Wireless BMP 
		GEM = 1195724064,						// GEM Image
		IFF = 1229342240,
		RAS = 1380012832,						// Sun Raster
		SGI = 1397180704,						// SGI Image
		XBM = 1480740128,
		XPM = 1481657632,
		PSD = 1347634208,						// Adobe Photoshop Document
		PSP = 1347637280,						// Paint Shop Pro
		RLE = 1380730144,
		CUT = 1129665568,
		OTA = 1330921760,
		J2K = 1244810016,
		RAW = 1380013856,
		JBIG = 1245858119,
		JBG2 = 9223372038100633394,
		PIX = 1346983968,
		RLA = 1380729120,
		DCM = 13835058056427425056,
		MSP = 1297305632,
		MAC = 1296122656,
		VIC = 1447641888,
		KOA = 1263485216,
		XWD = 1482114080,
		PDB = 1346650656,
		CALS = 1128352851,
		SFF = 10376293542858737184,
		SFW = 1397118752,
		FXM = 9223372038034967840,
		G3 = 1194532896,
		G4 = 1194598432,
		IOCA = 10952754294994977601,
		DPX = 1146116128,						// Digital Picture Exchange
		PIC = 10376293542808601376,
		ICN = 1229147680,
		DDS = 9223372038000104224,
		EXR = 1163416096,
		DCR = 1145262624,
		WBC = 10376293542925583136,
		SCT = 1396921376,
		PXR = 1347965472,
		PVR = 1347834400,
		MTV = 1297372704,
		PICT = 9799832790505177940,
		WEBP = 9223372038318932560,
		EPS = 2305843010376586016,
		HPGL = 2305843010426914636,
		WMF = 2305843010678375968,
		WPG = 2305843010678572832,
		SNP = 12682136552072957984,
		/// <summary>
		/// All 64 bits are set, so any flag test on Unknown succeeds.
		/// </summary>
		Unknown = 18446744073709551615
	};

	} namespace Utils.Gfx {



	[StructLayout(LayoutKind.Explicit, Pack = 1)]
	public struct RGB96F
	{	//12 bytes length, no padding
		[FieldOffset(0)]
		public float r;

		[FieldOffset(4)]
		public float g;

		[FieldOffset(8)]
		public float b;
	};




	[StructLayout(LayoutKind.Explicit, Pack = 1)]
	public struct RGBA128F
	{	//16 bytes length, no padding
		[FieldOffset(0)]
		public float r;

		[FieldOffset(4)]
		public float g;

		[FieldOffset(8)]
		public float b;

		[FieldOffset(12)]
		public float a;
	};




	/// <summary>
	/// Every field sits at offset 0, so the struct holds one pointer and writing any member changes
	/// all the others. Pointer arithmetic steps by the size of the member used. For example, u8++
	/// advances 1 byte, f++ advances 4 and d++ advances 8.
	/// </summary>
	[StructLayout(LayoutKind.Explicit, Pack = 1)]
	public struct RgbMixPtr
	{
		//universal RGB pointer. can be used to access ONE pixel.
		[FieldOffset(0)]
		public unsafe RGB24* rgb24;

		[FieldOffset(0)]
		public unsafe RGB48* rgb48;

		[FieldOffset(0)]
		public unsafe RGB96F* rgb96f;

		[FieldOffset(0)]
		public unsafe RGBA32* rgba32;

		[FieldOffset(0)]
		public unsafe RGBA64* rgba64;

		[FieldOffset(0)]
		public unsafe RGBA128F* rgba128f;

		//generic pointers for iterations

		[FieldOffset(0)]
		public unsafe UInt64* u64;

		[FieldOffset(0)]
		public unsafe UInt32* u32;

		[FieldOffset(0)]
		public unsafe UInt16* u16;

		[FieldOffset(0)]
		public unsafe byte* u8;

		[FieldOffset(0)]
		public unsafe Int64* i64;

		[FieldOffset(0)]
		public unsafe Int32* i32;

		[FieldOffset(0)]
		public unsafe Int16* i16;

		[FieldOffset(0)]
		public unsafe sbyte* i8;

		[FieldOffset(0)]
		public unsafe double* d;

		[FieldOffset(0)]
		public unsafe float* f;

		[FieldOffset(0)]
		public unsafe void* ptr;

	}




	/// <summary>
	/// Y is scaled to 100, so these white points suit XYZ values on a 0 to 100 scale. Dividing a
	/// D65 white X of 95.047 by D65_X0 gives 1.
	/// </summary>
	public static class GfxConst	
	{
		//
		// The White Point tristimulus values.
		//
		public const float D50_X0	= 96.422f;
		public const float D50_Y0	= 100.000f;
		public const float D50_Z0	= 82.521f;
		//
		public const float D65_X0 = 95.047f;
		public const float D65_Y0 = 100.000f;
		public const float D65_Z0 = 108.8827f;
	};



	public enum JpegMode
	{
		/// <summary>
		/// The values are the SOFn marker bytes of the JPEG standard, so a mode can be compared
		/// directly with the marker byte read from a frame header. 0xC4, 0xC8 and 0xCC are not
		/// frame markers in that standard, so they have no member.
		/// </summary>
		mrSOF0 = 0xC0,			// start of frame indicator (baseline JPG)
		mrSOF1 = 0xC1,			// start of frame indicator (extended seq.)  
		mrSOF2 = 0xC2,			// start of frame indicator (progressive)  
		mrSOF3 = 0xC3,			// start of frame indicator (lossless)  
		mrSOF5 = 0xC5,			// start of frame indicator 
		mrSOF6 = 0xC6,			// start of frame indicator 
		mrSOF7 = 0xC7,			// start of frame indicator 
		mrSOF9 = 0xC9,			// start of frame indicator (Arithmetic coding) 
		mrSOF10 = 0xCA,			// start of frame indicator 
		mrSOF11 = 0xCB,			// start of frame indicator (Arithmetic coding) 
		mrSOF13 = 0xCD,			// start of frame indicator 
		mrSOF14 = 0xCE,			// start of frame indicator 
		mrSOF15 = 0xCF,			// start of frame indicator (Arithmetic coding) 
		mrSOF48 = 0xF7,			// JPEG Extensions

		// JPEG modes
		jmBaselineSequential = mrSOF0,		// Baseline sequential [default]
		jmExtendedSequential = mrSOF1,		// Extended sequential
		jmProgressive = mrSOF2,			// Progressive
		jmLosslessSequential = mrSOF3,		// Lossless sequential
		jmDifferentialSequential = mrSOF5,
		jmDifferentialProgressive = mrSOF6,
		jmDifferentialLossless = mrSOF7,
		jmExtendedSequentialAri = mrSOF9,		// Extended sequential
		jmProgressiveAri = mrSOF10,		// Progressive
		jmLosslessAri = mrSOF11,		// Lossless sequential
		jmDifferentialSequentialAri = mrSOF13,
		jmDifferentialProgressiveAri = mrSOF14,
		jmDifferentialLosslessAri = mrSOF15,
		jmLOCO = mrSOF48,     // JPEG LOCO extension

		/// <summary>
		/// -1 lies outside the byte range of every marker, so it can never equal a byte read from a
		/// header.
		/// </summary>
		jmUnknown = -1
	};

}
