/*
 * Declares shared enumerations and a few default constants for result codes, printing, document
 * and image formats, helper and application identifiers, OCR languages and TIFF settings. It
 * closes and reopens namespace blocks, so some types land in Const and others in Utils. The types
 * hold no behaviour; Graphics adds extension methods that unpack PixelType values. Many enums use
 * -1 for an unknown or printer-default choice, but -1 also names ordinary members such as
 * Position.sub and PrinterResolution.Draft. Several enums number their members in blocks, so
 * inserting a member shifts every implicit value after it in that block.
 */
namespace Const
{
	/// <summary>
	/// Backed by uint. rc_Ok is 0, rc_Error is 1 and every other member is larger, so a range test
	/// such as code &gt; rc_Error catches every specific failure code and the two rc_NoErr_ members
	/// alike.
	/// </summary>
	public enum ERetcode : uint
	{
		rc_Ok = 0x0,
		rc_Error = 0x1,
		rc_UndefinedError = 1430614642u,
		rc_InternalError = 1229288050u,
		rc_UnsupportedFeature = 1433301830u,
		rc_DisabledFeature = 1147761478u,
		rc_ReadError = 1380282994u,
		rc_WriteError = 1464169074u,
		rc_OutOfMemory = 1330472301u,
		rc_NotInitialized = 1313435241u,
		rc_InvalidDataExchangePtr = 1229210960u,
		rc_EmptyRange = 1164801106u,
		rc_EmptyList = 1164801100u,
		rc_InvalidParameter = 1231976016u,
		rc_InvalidOperation = 1231976015u,
		rc_BadNumberOfParameters = 1113678926u,
		rc_UndefinedAction = 1433297985u,
		rc_IncorrectPassword = 1230009207u,
		rc_NeedsPassword = 1313895287u,
		rc_RejectNotEncryptFilePsw = 1380861254u,
		rc_FileIsEncryptedButPageIsnt = 1179206978u,
		rc_DifferentPermission = 1147758160u,
		rc_BadData = 1113678916u,
		rc_BadOpen = 1113678927u,
		rc_UnknownEncoding = 1433290094u,
		rc_UnsupportedEncoding = 1432634734u,
		rc_ItemNotFound = 1229866606u,
		rc_EndOfInputStream = 1162824019u,
		rc_OutputStreamOverflow = 1330859862u,
		rc_ObjectBusy = 1331839609u,
		rc_ProcessBusy = 1349665397u,
		rc_Cancel = 1131307884u,
		rc_UserAbort = 1096970868u,
		rc_UserRetry = 1383363193u,
		rc_InputFileMissing = 1229344105u,    // Input file missing
		rc_AppendFileMissing = 1095126377u,    // Appended file missing
		rc_FileNotExists = 1179534712u,
		rc_FileAlreadyExists = 1178682744u,
		rc_UnsupportedFileType = 1433618004u,
		rc_FileFormatNotSupported = 1179012691u,
		rc_MaxFileSizeExceeded = 1296454469u,
		rc_MaxFileSizeExceededAndTrunc = 1297303124u,
		rc_InvalidFileSize = 1229345658u,
		rc_BadFilename = 1111903841u,
		rc_FileIOError = 1179209541u,
		rc_FileHasZeroLength = 1179146828u,
		rc_FileNotFound = 1179534916u,
		rc_FilesNotFound = 1179864646u,
		rc_FileAccessDenied = 1178690372u,
		rc_CantCreateOutputFolder = 1128484678u,
		rc_FileLoadingFailed = 1179403873u,
		rc_FileConvertingFailed = 1178814049u,
		rc_FileTypeDisabled = 1179927657u,
		rc_InetError = 1231971653u,
		rc_HttpError = 1215590469u,
		rc_FtpError = 1182036037u,
		rc_ConnectFailed = 1131300460u,
		rc_ShellExecError = 1397048690u,
		rc_ExeLaunchError = 1165511749u,
		rc_PrintError = 1349676613u,
		rc_PrinterError = 1349666162u,
		rc_InvalidPrinterName = 1229999713u,
		rc_OpenPrinterError = 1330660722u,
		rc_NoPrintersFound = 1313895270u,
		rc_SomeDocumentsPrintError = 1399091269u,
		rc_AllDocumentsPrintError = 1097101381u,
		rc_SetSelectedPrinterError = 1397968965u,
		rc_COMExcept = 1131375941u,
		rc_COMServerLost = 1131375955u,
		rc_COMServerCreationFailed = 1131375939u,
		rc_COMServerConfigurationFailed = 1131375943u,
		rc_CreateDispatchError = 1148416069u,
		rc_DDEError = 1147430213u,
		rc_QueueIsEmpty = 1363768133u,
		rc_ConditionIsFalse = 1128875621u,
		rc_ConditionIsTrue = 1128879205u,
		rc_LaunchScriptError = 1280537157u,
		rc_ExecuteScriptError = 1163096645u,
		rc_OkLoadedAnotherFilter = 1332429126u,
		rc_ChangeFilter = 1128688756u,
		rc_ThumbnailMissing = 1414359411u,
		rc_ThumbnailNotSupported = 1414360691u,
		rc_BadImageFile = 1113678921u,    // "Несоответствующее или испорченное графическое изображение"
		rc_BadImageThumbnail = 1113678932u,    // "Несоответствующее или испорченное графическое изображение"
		rc_ImageDataMissing = 1229213033u,
		rc_BorderNotFound = 1114787430u,
		rc_SolidBorderColor = 1396863555u,
		rc_SizeOrPositionMismatch = 1397706829u,
		rc_IncompatibleAppVersion = 1229025366u,
		rc_UnsupportedAppVersion = 1430351958u,
		rc_UnsupportedFormatForApp = 1229342273u,
		rc_ApplicationIsNotInstalled = 1097879113u,
		rc_BadFileList = 1113671276u,
		rc_FileExtensionIsntInList = 1178945865u,
		rc_FileListIsEmpty = 1179404613u,
		rc_BadDocumentFile = 1113670726u,
		rc_UnsupportedDocumentType = 1433289812u,
		rc_BadOrMissingSettingsFile = 1112493395u,
		rc_InvalidConversion = 1229155958u,
		rc_ObjectIsOff = 1330204518u,
		rc_DocumentConversionError = 1147366981u,
		rc_DeleteDocumentError = 1145324914u,
		rc_StampFileLoadingFailed = 1397115974u,
		rc_InstallationError = 1232303173u,
		rc_NoPagesInRange = 1313884498u,
		rc_FailedToLoadProductDll = 1179406404u,
		rc_UnknownPlugin = 1433292903u,
		rc_PluginLaunchError = 1347175794u,
		rc_PluginTerminatedUnexpectedly = 1347704185u,
		rc_PluginMayBeDamaged = 1347240516u,
		rc_PluginInternalError = 1348946245u,
		rc_PluginParametersError = 1348948037u,
		rc_PluginTimeout = 1348949097u,
		rc_PluginRestartRequest = 1347572337u,
		rc_FolderWatcherError = 1181505349u,
		rc_QueueExtractError = 1363494258u,
		rc_AllActionsFailed = 1094796908u,
		rc_SomeActionsFailed = 1396786796u,
		rc_RulesChainBreakByCondition = 1380139586u,
		rc_Warning_RuleDisabled = 1380215127u,
		rc_Warning_RuleIdle = 1380541548u,
		rc_Warning_RuleStopped = 1381201008u,
		rc_MoveFromInputFolderError = 1296451910u,
		rc_PluginSettingsFileReadError = 1885819730u,
		rc_PluginSettingsFileWriteError = 1885819735u,
		rc_RuleLoadError = 1380730226u,
		/// <summary>
		/// 0x1000 is 4096 and 0x1001 is 4097. They are far below the large failure codes but
		/// nonzero, so a check that treats anything other than rc_Ok as failure also flags these
		/// two.
		/// </summary>
		rc_NoErr_CallbackData = 0x1000,
		rc_NoErr_NothingToDo = 0x1001
		
	};

	} namespace Utils { // the enums that no other file of namespace Utils holds; the rest stay in Const
	/// <summary>
	/// PrinterDefault is -1 and no member is 0, so default(DuplexMode) or an unset field holds an
	/// unnamed 0. The same holds for PrinterColorMode, PrinterResolution, PageOrientation,
	/// MultipageType, FileType, AppId and several other enums here.
	/// </summary>
	public enum DuplexMode
	{ 
		PrinterDefault = -1,
		Simplex = 1,
		Vertical = 2,
		Horizontal = 3
	}

	public enum CollationMode
	{
		Uncollated = 0,
		CollatePages = 1,
		CollateDocuments = 2
	}

	} namespace Const {
	public enum ColorspaceType
	{
		Rgb = 0,
		Rgba = 1,
		Gray = 2,
		Indexed = 3,
		Cmyk = 4,
		Lab = 5
	}

	//Списки элементов

	public enum BlendingMode
	{
		alphablend = 0,
		overdraw = 1,
		invert = 2,
		watermark = 3,
		background = 4
	}

	} namespace Utils {
	/// <summary>
	/// Numbered in blocks: each block starts at an explicit value and the rest count up by one, so
	/// Xls is 101 and XlsX 201. Html is 402 because the Pdf block starts at 401, leaving 400
	/// unused. A member inserted mid-block shifts every later member of that block and changes any
	/// number already stored or compared.
	/// </summary>
	public enum FileType
	{
		Doc = 100,
		Xls,
		Ppt,
		Pub,
		Vsd,
		Msg,
		Eml,
		One,
		Mpp,
		Wps,
		Xps,

		DocX = 200,
		XlsX,
		PptX,
		VsdX,

		Odt = 300,
		Ods,
		Odp,
		Odg,
		Odf,

		Pdf = 401,
		Html,
		Xml,
		Mht,
		Rtf,
		Wpd,
		Text,
		Csv,

		Dwg = 500,
		Dxf,

		/// <summary>
		/// This group spans 600 to 630.
		/// </summary>
		Eprt = 600,
		Eprtx,
		Easm,
		Easmx,
		Edrw,
		Edrwx,
		Sldprt,
		Sldasm,
		Slddrw,
		Prtdot,
		Asmdot,
		Drwdot,
		ThreeDxml,
		Stl,
		Cals,
		Prt,
		Xpr,
		Asm,
		Xas,
		Stp,
		Jt,
		Prc,
		CatPart,
		CatProduct,
		CatShape,
		Cgr,
		Dgn,
		Ofd,
		Model,
		Drw,
		/// <summary>
		/// ThreeDm is 630, the last value of the stated span; a member added after it would take
		/// 631.
		/// </summary>
		ThreeDm,

		Idw = 700,
		Ipt,
		Iam,
		Ipn,

		Svg = 800,
		Svgz,
		Wmf,
		Cgm,
		Ps,
		Snp,
		Pcl,
		Prn,

		Jpeg = 900,
		Tiff,
		Png,
		Gif,
		Bmp,
		Dcx,
		Pcx,
		Tga,
		Psd,
		J2k,
		Jbig,
		Jbig2,

		Dwf = 1000,
		Dwfx,
		Cdr,
		Swf,
		Hpgl,
		Zpl,
		Epl,
		Mcdx,
		Xmcd,
		Dft,
		Mctx,

		/// <summary>
		/// 0x8000 is 32768, so Rar is 32769, SevenZip 32770, Tar 32771 and GZip 32772, well clear
		/// of the blocks below.
		/// </summary>
		Zip = 0x8000,
		Rar,
		SevenZip,
		Tar,
		GZip,

		Unknown = -1
	}

	/// <summary>
	/// Values are explicit and leave gaps (0 to 6, 20 to 23, 30 to 49, then 100, 101 and -1). A
	/// HelperId cannot index an array sized by the member count, and Enum.IsDefined tells whether a
	/// number names a helper.
	/// </summary>
	public enum HelperId
	{
		Word = 0,
		Excel = 1,
		PowerPoint = 2,
		Visio = 3,
		Outlook = 4,
		Publisher = 5,
		Project = 6,
		OpenOffice = 20,
		SolidEdge = 21,
		SolidWorks = 22,
		GDIImage = 23,
		PatagamesPdfium = 30,
		ABCPDF = 31,
		Rebex = 32,
		PatagamesOCR = 33,
		SharpCompress = 34,
		ZebraHelper = 35,
		CorelDraw = 36,
		Acrobat = 37,
		GhostScript = 38,		//that helper will be created for working with any image-file dimensions if User temporary off of damaged "PatagamesPdfium" helper. Также неоходим для работаы с файлами типа PNG/GIF/BMP/TIFF/JPEG(in GIF89 format and CMYK color mode)
		GPHelper = 39,
		ChromeHelper = 40,
		CCadLibHelper = 41,
		ABCImageHelper = 42,
		GhostPCL = 43,			//Используется для конвертации формата PCL/PS/EPS в Image format
		XPSHelper = 44,
		EDrawingsHelper = 45,
		QT = 46,
		MCad = 47,
		XML = 48,
		TEXT = 49,
		AsposeWords = 100,
		AsposeCells = 101,
		Unknown = -1
	}

	/// <summary>
	/// Implicit members count on from each explicit start: after Word = 100, Excel is 101 and
	/// Notepad 110; after AutoCad = 200, AcrobatReader is 201.
	/// </summary>
	public enum AppId
	{
		//Office
		Word = 100,
		Excel,
		Visio,
		Outlook,
		PowerPoint,
		Publisher,
		OneNote,
		MsProject,
		IExplorer,
		WordPad,
		Notepad,

		//CAD
		AutoCad = 200,

		//Viewers & Publishers
		AcrobatReader,
		Acrobat,
		AutodeskInventor,
		AutodeskInventorView,
		CorelDRAW,
		DesignReview,
		EDrawings,
		NuancePDF,
		OpenOffice,
		GhostScript,
		SnapShotViewer,
		MathCAD,
		MathCADPrime,
		SolidEdge,
		SolidWorks,
		Chrome,
		Autodesk_TrueView,
		GhostPCL,
		/// <summary>
		/// QT lands at 219, so 220 is unused before the explicit InDesign = 221. Two more implicit
		/// members ahead of QT would push it to 221 and give two names one value.
		/// </summary>
		QT,
		InDesign = 221,
		KOMPAS = 222,
		Local_XIP = 223,	// the local OCR engine whose service pack DocuFreezer's load report checks

		Unknown = -1
	}

	public enum AppStatus
	{
		NotInstalled = 0,		//Программа не установлена
		WrongVersion = 1,		//Старая версия нашего продукта
		CanUsed = 2				//Версия определена. Есть возможность работать
	}

	} namespace Const {
	/// <summary>
	/// Values are JPEG start-of-frame marker codes, the byte after 0xFF that opens a frame header.
	/// 0xC4, 0xC8 and 0xCC are absent because JPEG uses those codes for other markers: Huffman
	/// tables, a reserved extension and arithmetic conditioning.
	/// </summary>
	public enum JpegMode
	{
		// markers at SOF0 (baseline DCT)
		mrSOF0 = 0xC0,
		// markers at SOF1 (extended sequential DCT)
		mrSOF1 = 0xC1,
		// markers at SOF2 (progressive DCT)
		mrSOF2 = 0xC2,
		// markers at SOF3 (lossless)
		mrSOF3 = 0xC3,
		// markers at SOF5 (differential sequential DCT)
		mrSOF5 = 0xC5,
		// markers at SOF6 (differential progressive DCT)
		mrSOF6 = 0xC6,
		// markers at SOF7 (differential lossless)
		mrSOF7 = 0xC7,
		// markers at SOF9 (extended sequential, arithmetic)
		mrSOF9 = 0xC9,
		// markers at SOF10 (progressive, arithmetic)
		mrSOF10 = 0xCA,
		// markers at SOF11 (lossless, arithmetic)
		mrSOF11 = 0xCB,
		// markers at SOF13 (differential sequential, arithmetic)
		mrSOF13 = 0xCD,
		// markers at SOF14 (differential progressive, arithmetic)
		mrSOF14 = 0xCE,
		// markers at SOF15 (differential lossless, arithmetic)
		mrSOF15 = 0xCF,
		// markers at SOF48 (LOCO-I lossless)
		mrSOF48 = 0xF7,
		/// <summary>
		/// Each jm member repeats an mr member's value (jmBaselineSequential and mrSOF0 are both
		/// 0xC0), so the pair are aliases. A cast marker byte compares equal to both, and ToString
		/// or Enum.GetName may return either name.
		/// </summary>
		jmBaselineSequential = 0xC0,
		jmExtendedSequential = 0xC1,
		jmProgressive = 0xC2,
		jmLosslessSequential = 0xC3,
		jmDifferentialSequential = 0xC5,
		jmDifferentialProgressive = 0xC6,
		jmDifferentialLossless = 0xC7,
		jmExtendedSequentialAri = 0xC9,
		jmProgressiveAri = 0xCA,
		jmLosslessAri = 0xCB,
		jmDifferentialSequentialAri = 0xCD,
		jmDifferentialProgressiveAri = 0xCE,
		jmDifferentialLosslessAri = 0xCF,
		jmLOCO = 0xF7,
		jmUnknown = -1
	}

	} namespace Utils {
	public enum MetadataType
	{
		Exif = 0,
		Iptc = 1,
		Icc = 2,
		Xmp = 3,
		Pdf = 4,
		Unknown = -1
	}

	/// <summary>
	/// Members run from 0 to 106 without a gap, so Last equals 107, the number of languages before
	/// it. It can bound a loop or size an array indexed by the enum as long as new languages go
	/// before Last.
	/// </summary>
	public enum OCRLanguage
	{
		Afrikaans = 0,
		Amharic = 1,
		Arabic = 2,
		Assamese = 3,
		Azerbaijani = 4,
		AzerbaijaniCyr = 5,
		Belarusian = 6,
		Bengali = 7,
		Tibetan = 8,
		Bosnian = 9,
		Bulgarian = 10,
		Catalan = 11,
		Cebuano = 12,
		Czech = 13,
		ChineseSimplified = 14,
		ChineseTraditional = 15,
		Cherokee = 16,
		Welsh = 17,
		Danish = 18,
		DanishFraktur = 19,
		German = 20,
		GermanFraktur = 21,
		Dzongkha = 22,
		Greek = 23,
		English = 24,
		MiddleEnglish = 25,
		Esperanto = 26,
		MathEquation = 27,
		Estonian = 28,
		Basque = 29,
		Persian = 30,
		Finnish = 31,
		French = 32,
		Frankish = 33,
		MiddleFrench = 34,
		Irish = 35,
		Galician = 36,
		AncientGreek = 37,
		Gujarati = 38,
		HaitianPrint = 39,
		Hebrew = 40,
		Hindi = 41,
		Croatian = 42,
		Hungarian = 43,
		Inuktitut = 44,
		Indonesian = 45,
		Icelandic = 46,
		Italian = 47,
		ItalianOld = 48,
		Javanese = 49,
		Japanese = 50,
		Kannada = 51,
		Georgian = 52,
		GeorgianOld = 53,
		Kazakh = 54,
		Khmer = 55,
		Kyrgyz = 56,
		Korean = 57,
		Kurdish = 58,
		Laotian = 59,
		Latin = 60,
		Latvian = 61,
		Lithuanian = 62,
		Malayalam = 63,
		Maharashtra = 64,
		Macedonian = 65,
		Maltese = 66,
		Malay = 67,
		Burmese = 68,
		Nepali = 69,
		Dutch = 70,
		Norwegian = 71,
		Oriya = 72,
		OrientationScriptDetection = 73,
		Panjabi = 74,
		Polish = 75,
		Portuguese = 76,
		Pushto = 77,
		Romanian = 78,
		Russian = 79,
		Sanskrit = 80,
		Singhalese = 81,
		Slovakian = 82,
		SlovakianFraktur = 83,
		Slovenian = 84,
		Spanish = 85,
		SpanishOld = 86,
		Albanian = 87,
		Serbian = 88,
		SerbianLatin = 89,
		Swahili = 90,
		Swedish = 91,
		Syriac = 92,
		Tamil = 93,
		Telugu = 94,
		Tajik = 95,
		Tagalog = 96,
		Thai = 97,
		Tigrinya = 98,
		Turkish = 99,
		Uighur = 100,
		Ukrainian = 101,
		Urdu = 102,
		Uzbek = 103,
		UzbekCyr = 104,
		Vietnamese = 105,
		Yiddish = 106,
		Last  // last item of LanguageList
	}

	public enum PageRangeSelection
	{
		All = 0,
		Even = 1,
		Odd = 2
	}

	/// <summary>
	/// Only two negative choices are named, with the same -1 and -2 values that SourceTrayId gives
	/// its members of the same names.
	/// </summary>
	public enum PaperSizeId	//"PageSizeBased" - выбирать лоток автоматически на основании размера страницы исходного документа
	{
		AsInPrinter = -1,
		PageSizeBased = -2
	}

	} namespace Const {
	/// <summary>
	/// The five highest bits are named flags, from MULTIPAGE at bit 63 down to PAGESINMEM at bit
	/// 59, and some format values include them: pfTIFF and pfICO both exceed 1UL &lt;&lt; 63. A
	/// flag is read with a bitwise AND, e.g. (pf &amp; PictureFormat.MULTIPAGE) != 0; the enum has
	/// no [Flags] attribute.
	/// </summary>
	public enum PictureFormat : ulong
	{
		MULTIPAGE = (1UL << 63),
		ANIMATING = (1UL << 62),
		VECTOR = (1UL << 61),
		PAGINALMODE = (1UL << 60),
		PAGESINMEM = (1UL << 59),
		pfJPEG = 1246774599ul,
		pfTIFF = 10376293542875711046ul,
		pfGIF = 14411518808781571616ul,
		pfPNG = 1347307296ul,
		pfMNG = 14411518808882562848ul,
		pfJNG = 1246644000ul,
		pfTGA = 1413955872ul,
		pfPCX = 1346590752ul,
		pfDCX = 10376293542606886944ul,
		pfBMP = 1112363040ul,
		pfPDF = 12682136552021968416ul,
		pfXPS = 12682136552156975904ul,
		pfPBM = 1346522400ul,
		pfPGM = 1346850080ul,
		pfPPM = 1347439904ul,
		pfPFM = 1346784544ul,
		pfPAM = 1346456864ul,
		pfHDRI = 1212437065ul,
		pfJXR = 1247302176ul,
		pfFPX = 1179670560ul,
		pfANI = 13835058056377813280ul,
		pfICO = 9223372038083923744ul,
		pfCUR = 9223372037984440864ul,
		pfCLP = 10376293542590697504ul,
		pfPCD = 1346585632ul,
		pfWBMP = 13835058056746126672ul,
		pfGEM = 1195724064ul,
		pfIFF = 1229342240ul,
		pfRAS = 1380012832ul,
		pfSGI = 1397180704ul,
		pfXBM = 1480740128ul,
		pfXPM = 1481657632ul,
		pfPSD = 1347634208ul,
		pfPSP = 1347637280ul,
		pfRLE = 1380730144ul,
		pfCUT = 1129665568ul,
		pfOTA = 1330921760ul,
		pfJ2K = 1244810016ul,
		pfRAW = 1380013856ul,
		pfJBIG = 1245858119ul,
		pfJBG2 = 9223372038100633394ul,
		pfPIX = 1346983968ul,
		pfRLA = 1380729120ul,
		pfDCM = 13835058056427425056ul,
		pfMSP = 1297305632ul,
		pfMAC = 1296122656ul,
		pfVIC = 1447641888ul,
		pfKOA = 1263485216ul,
		pfXWD = 1482114080ul,
		pfPDB = 1346650656ul,
		pfCALS = 1128352851ul,
		pfSFF = 10376293542858737184ul,
		pfSFW = 1397118752ul,
		pfFXM = 9223372038034967840ul,
		pfG3 = 1194532896ul,
		pfG4 = 1194598432ul,
		pfIOCA = 10952754294994977601ul,
		pfDPX = 1146116128ul,
		pfPIC = 10376293542808601376ul,
		pfICN = 1229147680ul,
		pfDDS = 9223372038000104224ul,
		pfEXR = 1163416096ul,
		pfDCR = 1145262624ul,
		pfWBC = 10376293542925583136ul,
		pfSCT = 1396921376ul,
		pfPXR = 1347965472ul,
		pfPVR = 1347834400ul,
		pfMTV = 1297372704ul,
		pfPICT = 9799832790505177940ul,
		pfEPS = 2305843010376586016ul,
		pfHPGL = 2305843010426914636ul,
		pfWMF = 2305843010678375968ul,
		pfWPG = 2305843010678572832ul,
		pfSNP = 12682136552072957984ul,

		/// <summary>
		/// unchecked((ulong)-1) is 0xFFFFFFFFFFFFFFFF with every bit set, so pfUnknown passes a
		/// bitwise test for each of the five flags.
		/// </summary>
		pfUnknown = unchecked((ulong)-1)
	};

	/// <summary>
	/// Graphics reads the low byte as bits per sample and the next byte as samples per pixel. For
	/// example, PT_RGB_24 is 50397960 = 0x03010308, giving 8 bits times 3 samples = 24 bits, or 3
	/// bytes per pixel.
	/// </summary>
	public enum PixelType : uint
	{
		PT_INDEXED_1 = 33620225u,
		PT_INDEXED_2 = 33620226u,
		PT_INDEXED_3 = 33620227u,
		PT_INDEXED_4 = 33620228u,
		PT_INDEXED_5 = 33620229u,
		PT_INDEXED_6 = 33620230u,
		PT_INDEXED_7 = 33620231u,
		PT_INDEXED_8 = 33620232u,

		/// <summary>
		/// PT_MONO is 0x01010101: one 1-bit sample, so BitsPerPixel is 1 and BytesPerPixel (a right
		/// shift by 3) is 0. The PT_INDEXED_ and PT_GRAY_ members under 8 bits also give 0 bytes.
		/// </summary>
		PT_MONO = 16843009u,

		PT_GRAY_2 = 16843010u,
		PT_GRAY_3 = 16843011u,
		PT_GRAY_4 = 16843012u,
		PT_GRAY_5 = 16843013u,
		PT_GRAY_6 = 16843014u,
		PT_GRAY_7 = 16843015u,
		PT_GRAY_8 = 16843016u,

		PT_GRAYA_16 = 2164326920u,

		PT_GRAY_12 = 16843020u,
		PT_GRAY_16 = 16843024u,

		PT_GRAYA_32 = 2164326928u,

		PT_GRAY_32F = 16974112u,
		PT_GRAYA_64F = 2164458016u,
		PT_YCbCr_24 = 100729608u,
		PT_YCbCr_36 = 100729612u,
		PT_YCbCrK_32 = 117507080u,
		PT_YCbCrA_32 = 2248213512u,
		PT_YCbCrK_48 = 117507084u,

		PT_YCbCr_96F = 100860704u,
		PT_YCbCrA_128F = 2248344608u,
		PT_RGB_24 = 50397960u,

		PT_RGBX_32 = 1124140040u,
		PT_RGB_36 = 50397964u,
		PT_RGB_48 = 50397968u,

		PT_RGBA_16 = 2197881860u,
		PT_RGBA_32 = 2197881864u,
		PT_RGBA_48 = 2197881868u,
		PT_RGBA_64 = 2197881872u,

		PT_RGB_48H = 50529040u,
		PT_RGBA_64H = 2198012944u,

		PT_RGB_96F = 50529056u,
		PT_RGBA_128F = 2198012960u,
		PT_CMY_24 = 67175176u,

		PT_CMYA_32 = 2214659080u,
		PT_CMY_48 = 67175184u,
		PT_CMYA_64 = 2214659088u,
		PT_CMYK_32 = 83952648u,
		PT_CMYKA_40 = 2231436552u,
		PT_CMYK_64 = 83952656u,
		PT_CMYKA_80 = 2231436560u,

		/// <summary>
		/// PT_Unknown is 0x3FFF0000, whose two low bytes are zero, so every Graphics size method
		/// returns 0 for it.
		/// </summary>
		PT_Unknown = 1073676288u
	};

	} namespace Utils {
	public enum Position
	{
		sub = -1,
		center = 0,
		super = 1,
	}

	public enum PrinterColorMode
	{ 
		Grayscale = 1,
		Color = 2,
		PrinterDefault = -1
	}

	/// <summary>
	/// All members are negative, with Draft at -1 and PrinterDefault far off at -999. This differs
	/// from PrinterColorMode and DuplexMode, where -1 is PrinterDefault.
	/// </summary>
	public enum PrinterResolution
	{
		Draft = -1,
		Low = -2,
		Medium = -3,
		High = -4,
		PrinterDefault = -999
	}

	/// <summary>
	/// GetDocInfo through CombineList count 0 to 6, the page operations count 100 to 106 from
	/// PageAutoRotate, and AddBarcode stands alone at 120. default(ProcId) is GetDocInfo, not
	/// Undefined.
	/// </summary>
	public enum ProcId
	{
		GetDocInfo,
		ConvertFile,
		ExtractEmbeddedFiles,
		OCR,
		Print,
		CopyFile,
		CombineList,
		PageAutoRotate = 100,
		PageSplit,
		AddTextWatermark,
		AddImageWatermark,
		AddTextAnnotation,
		PageResize,
		PageRotate,
		AddBarcode = 120,

		Undefined = -1
	}

	} namespace Const {
	public enum ReversePrintOrderMode
	{
		Direct = 0,         // Direct printing one side after the other
		Reverse = 1,        // Reverse printing one side after the other
		ReverseDuplexSpecial = 2    // Special case of reverse printing when simplex printer is printing to duplex (A4->Letter)
	}

	/// <summary>
	/// Shrink, Fit, AsIs and Fill take 0 to 3 and Booklet jumps to 7, so 4 to 6 are unnamed and a
	/// range check such as mode &lt;= Fill leaves Booklet out.
	/// </summary>
	public enum ScaleMode
	{
		Shrink,
		Fit,
		AsIs,
		Fill,
		Booklet = 7
	}

	public enum ScaleType
	{
		NearestNeighbor = 0,
		Bilinear = 1
	}

	// Tray selection for output
	public enum SourceTrayId   
	{
		AsInPrinter = -1,		//use printer tray default / current
		PageSizeBased = -2		//select tray automatically based on page size of text content
	}

	public enum StdDPI
	{
		Min = 54,
		Max = 6000,
		Default = 96,
		Rasterization = 300
	}

	/// <summary>
	/// cmprsNone to cmprsJPEG (1 to 7) and cmprsPackbits (0x8005, 32773) carry the codes the TIFF
	/// 6.0 Compression tag (259) uses for those schemes. cmprsAuto is -1, which that unsigned
	/// 16-bit tag cannot hold.
	/// </summary>
	public enum TiffCompression
	{
		cmprsNone = 1,
		cmprsFAX_MH = 2,
		cmprsFAX_T4 = 3,
		cmprsFAX_T6 = 4,
		cmprsLZW = 5,
		cmprsOJPEG = 6,
		cmprsJPEG = 7,
		cmprsAdobeFlate = 8,
		cmprsJBIG_FX_BW = 9,
		cmprsJBIG_FX_CLR = 10,
		cmprsABIC = 0x7D0A,
		cmprsNeXT = 0x7FFE,
		cmprsFAX_MH_WA = 0x8003,
		cmprsPackbits = 0x8005,
		cmprsThunderScan = 0x8029,
		cmprsKodakRADC = 0x8063,
		cmprsIT8CTPAD = 0x807F,
		cmprsIT8LW = 0x8080,
		cmprsIT8MP = 0x8081,
		cmprsIT8BL = 0x8082,
		cmprsPixarFilm = 0x808C,
		cmprsPixarLog = 0x808D,
		cmprsFlate = 0x80B2,
		cmprsDCS = 0x80B3,
		cmprsJBIG = 0x8765,
		cmprsSGILog = 0x8774,
		cmprsSGILog24 = 0x8775,
		cmprsJP2000 = 0x8798,
		cmprsJBIG2 = 0x879B,
		cmprsNikonCCD = 0x8799,
		cmprsMODI_BLC = 0x879E,
		cmprsMODI_VECTOR = 0x879F,
		cmprsMODI_PTC = 0x87A0,
		cmprsKodakCCD = 0xFDE8,
		cmprsPentaxCCD = 0xFFFF,
		cmprsAuto = -1
	};

	enum TiffPhotometricMONO
	{
		// as defined by the TIFF 6.0 specification
		AsIs = 0, // no adjustment
		ToMinIsWhite = 1, // min value = white (PHOTOMETRIC_MINISWHITE)
		ToMinIsBlack = 2, // min value = black (PHOTOMETRIC_MINISBLACK)
	};

	/// <summary>
	/// Mixes a TIFF tag number, FillOrder (266), with that tag's two values in one enum, so its
	/// members are not all one kind. Like TiffPhotometricMONO, it has no access modifier and is
	/// internal to this assembly.
	/// </summary>
	enum TiffTags
	{
		tagFillOrder = 266,
		fillorderMSB2LSB = 1,
		fillorderLSB2MSB = 2,
	};

	public enum TreatAttachments
	{
		Ignore,
		Separate,
		Combine,
		ConvertOnlyAttachments
	};

	public static class Const
	{
		/// <summary>
		/// 0x200 is 512 megabytes.
		/// </summary>
		public const int DefaultLeaksLimitMb = 0x200;

		//Параметры по умолчанию
		public const string AllPages = "all";
		/// <summary>
		/// Each name sits between '*' marks rather than the '{' and '}' that MacrosResolver
		/// defaults to, with a literal '.' before the extension name. TextWatermarkMacrosResolver
		/// matches SFNAME, WSNAME and DFEXT case-insensitively but has no case for SFMPAGENO.
		/// </summary>
		public const string OutFileNameTemplate = "*SFNAME**WSNAME**SFMPAGENO*.*DFEXT*";
	}

	} namespace Utils {
	public enum MergeType
	{
		Append = 0,
		Prepend = 1
	}

	public enum PageOrientation
	{
		Portrait = 1,
		Landscape = 2,
		AsInDocument = 3,
		AsInPrinter = -1
	}

	public enum MultipageType
	{
		Split = 1,
		AsIs = 2,
		Append = 3,
	}

	public enum Config : ulong
	{
		cfg_Default = 0,    //Default		- Месторасположение файла настройки - "%appfolder%\Settings.ini", путьТемп - "%APPFOLDER%\%GUID%"
		cfg_ABC,            //ABC(portable)	- Месторасположение файла настройки - "%appfolder%\Settings.ini", путьТемп - "c:\tmp\%GUID%"
		cfg_OCR				//OCR(portable)	- Месторасположение файла настройки - "%appfolder%\Settings.ini", путьТемп - "c:\tmp\%GUID%". Путь темп берется из переменной "%OCRDLL_PATH%"
	}
}
