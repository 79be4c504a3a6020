/*
 * Fixes the numbers that the converter's parts use for results, file types, helper programs, host
 * applications, image formats, OCR languages and page handling. No member carries behaviour: every
 * enum is plain data. Some values form a contract with code outside this file: DataTransfer casts
 * a helper's reply code straight to ERetcode, so the helper and this enum must agree on each
 * number. PictureFormat packs a four-letter tag and capability flags into one 64-bit value, and
 * JpegMode reuses JPEG frame marker bytes. Renumbering or reordering a member, including those
 * with implicit values, changes what stored or exchanged numbers mean.
 */
namespace Const
{
    /// <summary>
    /// Result codes are compared as exact numbers. Apart from rc_Ok (0), rc_Error (1) and the two
    /// rc_NoErr codes, each value is a large fixed constant and must stay as written, because a
    /// changed number no longer matches what another process sends. A cast from an integer that
    /// matches no member still yields an ERetcode, only without a name.
    /// </summary>
    public enum ERetcode : uint
    {
        rc_Ok = 0u,
        rc_Error = 1u,
        /// <summary>
        /// DataTransfer.Execute uses this as the fallback when the helper's result text has no
        /// readable Retcode. It also uses it as the marker for "no code found" when a restart
        /// request arrives.
        /// </summary>
        rc_UndefinedError = 1430614642u,
        /// <summary>
        /// Execute turns a helper reply of rc_Ok with an empty result string into this code.
        /// </summary>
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
        /// <summary>
        /// Execute returns this after IsCancelling reports true and the helper has been killed.
        /// </summary>
        rc_Cancel = 1131307884u,
        rc_UserAbort = 1096970868u,
        rc_UserRetry = 1383363193u,
        rc_InputFileMissing = 1229344105u,
        rc_AppendFileMissing = 1095126377u,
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
        /// <summary>
        /// Execute and AttachProcess return this in three cases: the helper does not announce its
        /// window within about 10 seconds, it stays silent to the ping for about 2 seconds, or no
        /// connection exists when a job is due.
        /// </summary>
        rc_ConnectFailed = 1131300460u,
        rc_ShellExecError = 1397048690u,
        /// <summary>
        /// AttachProcess returns this when Process.Start throws, or when the started helper exits
        /// before it announces its window.
        /// </summary>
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
        rc_OkLoadedAnotherFilter = 1332429126u,
        rc_ChangeFilter = 1128688756u,
        rc_ThumbnailMissing = 1414359411u,
        rc_ThumbnailNotSupported = 1414360691u,
        rc_BadImageFile = 1113678921u,
        rc_BadImageThumbnail = 1113678932u,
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
        /// <summary>
        /// Execute presets jobResultRc to this before every send. It is still the result when the
        /// job loop ends without a final reply, for example after ForceCloseProcess, and it makes
        /// Execute shut the helper down.
        /// </summary>
        rc_PluginTerminatedUnexpectedly = 1347704185u,
        /// <summary>
        /// Execute treats this the same way as rc_PluginTerminatedUnexpectedly: the helper is asked
        /// to close and is killed if it does not.
        /// </summary>
        rc_PluginMayBeDamaged = 1347240516u,
        rc_PluginInternalError = 1348946245u,
        rc_PluginParametersError = 1348948037u,
        /// <summary>
        /// Execute returns this when the silence since the send or since the last callback exceeds
        /// the configured timeout.
        /// </summary>
        rc_PluginTimeout = 1348949097u,
        /// <summary>
        /// On this code Execute substitutes the Retcode from the reply's result text, when one was
        /// found. It then closes the helper so the next call launches a fresh one.
        /// </summary>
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
        /// These two sit far below the large codes. DataTransfer reads rc_NoErr_CallbackData in a
        /// WM_COPYDATA reply as an intermediate message that keeps the job running; any other code
        /// ends the job.
        /// </summary>
        rc_NoErr_CallbackData = 0x1000,
        rc_NoErr_NothingToDo = 0x1001,
    }

    /// <summary>
    /// NotInstalled is 0, so a default AppStatus reads as NotInstalled; the three states are
    /// numbered 0 to 2 in declaration order.
    /// </summary>
    public enum AppStatus
    {
        NotInstalled = 0,
        WrongVersion = 1,
        CanUsed = 2,
    }

    /// <summary>
    /// Codes come in blocks of one hundred, with related formats sharing a block. No member is 0,
    /// so default(FileType) matches none of them, including Unknown, which is -1.
    /// </summary>
    public enum FileType
    {
        Doc = 100,
        Xls = 101,
        Ppt = 102,
        Pub = 103,
        Vsd = 104,
        Msg = 105,
        Eml = 106,
        One = 107,
        Mpp = 108,
        Wps = 109,
        Xps = 110,

        DocX = 200,
        XlsX = 201,
        PptX = 202,
        VsdX = 203,

        Odt = 300,
        Ods = 301,
        Odp = 302,
        Odg = 303,
        Odf = 304,

        Pdf = 401,
        Html = 402,
        Xml = 403,
        Mht = 404,
        Rtf = 405,
        Wpd = 406,
        Text = 407,
        Csv = 408,

        Dwg = 500,
        Dxf = 501,

        Eprt = 600,
        Eprtx = 601,
        Easm = 602,
        Easmx = 603,
        Edrw = 604,
        Edrwx = 605,
        Sldprt = 606,
        Sldasm = 607,
        Slddrw = 608,
        Prtdot = 609,
        Asmdot = 610,
        Drwdot = 611,
        ThreeDxml = 612,
        Stl = 613,
        Cals = 614,
        Prt = 615,
        Xpr = 616,
        Asm = 617,
        Xas = 618,

        Idw = 700,
        Ipt = 701,
        Iam = 702,
        Ipn = 703,

        Svg = 800,
        Svgz = 801,
        Wmf = 802,
        Cgm = 803,
        Ps = 804,
        Snp = 805,
        Pcl = 806,

        Jpeg = 900,
        Tiff = 901,
        Png = 902,
        Gif = 903,
        Bmp = 904,
        Dcx = 905,
        Pcx = 906,
        Tga = 907,
        Psd = 908,
        J2k = 909,
        Jbig = 910,
        Jbig2 = 911,

        Dwf = 1000,
        Dwfx = 1001,
        Cdr = 1002,
        Swf = 1003,
        Hpgl = 1004,
        Zpl = 1005,
        Epl = 1006,

        Mcdx = 1007,
        Xmcd = 1008,
        Dft = 1009,
        Mctx = 1010,

        /// <summary>
        /// The archive formats start at 0x8000 (32768), far above every numbered block, so the
        /// blocks can grow without colliding with them.
        /// </summary>
        Zip = 0x00008000,
        Rar = 0x00008001,
        SevenZip = 0x00008002,
        Tar = 0x00008003,
        GZip = 0x00008004,

        //user type
        Unknown = -1,
    }

    /// <summary>
    /// Prepend takes 1 implicitly; inserting a member before it would change its stored value.
    /// </summary>
    public enum MergeType
    {
        Append = 0,
        Prepend,
    }

    /// <summary>
    /// No member is 0, so a default value is not a valid orientation. AsInPrinter is -1 and lies
    /// outside the 1 to 3 range of the others.
    /// </summary>
    internal enum PageOrientation
    {
        Portrait = 1,
        Landscape = 2,
        AsInDocument = 3,
        AsInPrinter = -1,
    }

    /// <summary>
    /// Values start at 1, which leaves default(MultipageType), 0, without a name.
    /// </summary>
    public enum MultipageType
    {
        Split = 1,
        AsIs = 2,
        Append = 3,
    }

    /// <summary>
    /// Numbering has gaps (7 to 19 and 24 to 29). Word is 0, so an uninitialised HelperId reads as
    /// Word, not as Unknown.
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
        ABCPDF = 31, //PDF
        Rebex = 32,
        PatagamesOCR = 33, //PDF
        SharpCompress = 34,
        ZebraHelper = 35,
        CorelDraw = 36,

        Acrobat = 37,
        GhostScript = 38,

        GPHelper = 39,

        ChromeHelper = 40, // html to pdf
        CCadLibHelper = 41,

        //Win.Image
        ABCImageHelper = 42,

        //PJL+PS.GhostPCL
        GhostPCL = 43,

        XPSHelper = 44,

        EDrawingsHelper = 45,

        QT = 46,

        //user type
        Unknown = -1,
    }

    /// <summary>
    /// Codes are grouped by hundreds, as the group comments show. No member is 0, so a default
    /// AppId matches none of them.
    /// </summary>
    public enum AppId
    {
        //Microsoft Office group
        Word = 100,
        Excel = 101,
        Visio = 102,
        Outlook = 103,
        PowerPoint = 104,
        Publisher = 105,
        OneNote = 106,
        MsProject = 107,

        //MS Others
        IExplorer = 108,
        WordPad = 109,
        Notepad = 110,

        //Others
        AutoCad = 200,
        AcrobatReader = 201,
        Acrobat = 202,
        AutodeskInventor = 203,
        AutodeskInventorView = 204,
        CorelDRAW = 205,
        DesignReview = 206,
        EDrawings = 207,
        NuancePDF = 208,
        OpenOffice = 209,
        GhostScript = 210,
        SnapShotViewer = 211,
        MathCAD = 212,
        MathCADPrime = 213,
        SolidEdge = 214,
        SolidWorks = 215,
        Chrome = 216,
        Autodesk_TrueView = 217,
        GhostPCL = 218,

        QT = 219,

        //user type
        Unknown = -1,
    }

    /// <summary>
    /// Each value equals the second byte of the matching JPEG start-of-frame marker (0xFF followed
    /// by the value), so a marker byte read from a file can be cast directly. 0xC4, 0xC8 and 0xCC
    /// are absent because in the JPEG standard those markers are not frame types.
    /// </summary>
    public enum JpegMode
    {
        mrSOF0 = 0xC0,          // Baseline sequential
        mrSOF1 = 0xC1,          // Extended sequential, Huffman
        mrSOF2 = 0xC2,          // Progressive, Huffman
        mrSOF3 = 0xC3,          // Lossless, Huffman
        mrSOF5 = 0xC5,          // Differential sequential, Huffman
        mrSOF6 = 0xC6,          // Differential progressive, Huffman
        mrSOF7 = 0xC7,          // Differential lossless, Huffman
        mrSOF9 = 0xC9,          // Extended sequential, arithmetic
        mrSOF10 = 0xCA,         // Progressive, arithmetic
        mrSOF11 = 0xCB,         // Lossless, arithmetic
        mrSOF13 = 0xCD,         // Differential sequential, arithmetic
        mrSOF14 = 0xCE,         // Differential progressive, arithmetic
        mrSOF15 = 0xCF,         // Differential lossless, arithmetic
        mrSOF48 = 0xF7,         // Lossless JPEG (LOCO)

        // JPEG Mode
        jmBaselineSequential = mrSOF0,
        jmExtendedSequential = mrSOF1,
        jmProgressive = mrSOF2,
        jmLosslessSequential = mrSOF3,
        jmDifferentialSequential = mrSOF5,
        jmDifferentialProgressive = mrSOF6,
        jmDifferentialLossless = mrSOF7,
        jmExtendedSequentialAri = mrSOF9,
        jmProgressiveAri = mrSOF10,
        jmLosslessAri = mrSOF11,
        jmDifferentialSequentialAri = mrSOF13,
        jmDifferentialProgressiveAri = mrSOF14,
        jmDifferentialLosslessAri = mrSOF15,
        jmLOCO = mrSOF48,

        //user type
        jmUnknown = -1,
    }

    /// <summary>
    /// Bits 0 to 31 hold four ASCII characters, with the first character in the highest byte. Bits
    /// 59 to 63 hold the capability flags declared first, and no member sets bits 32 to 58.
    /// Example: pfTIFF is 0x54494646 ('T','I','F','F') plus MULTIPAGE (bit 63) and PAGINALMODE (bit
    /// 60), giving 0x9000000054494646.
    /// </summary>
    public enum PictureFormat : ulong     //uint64
    {
        /// <summary>
        /// Flags are tested with a bitwise AND, for example (format &amp; MULTIPAGE) != 0.
        /// Comparing a whole value to a flag only matches the bare flag.
        /// </summary>
        MULTIPAGE = ((ulong) 1 << 63),
        ANIMATING = ((ulong) 1 << 62),
        VECTOR = ((ulong) 1 << 61),
        PAGINALMODE = ((ulong) 1 << 60),
        PAGESINMEM = ((ulong) 1 << 59),

        /// <summary>
        /// pfJPEG is 0x4A504547 with no flag bits, so its tag is its whole value.
        /// </summary>
        pfJPEG = (((ulong) 'J' << 24) | ((ulong) 'P' << 16) | ((ulong) 'E' << 8) | ((ulong) 'G')),
        pfTIFF = (((ulong) 'T' << 24) | ((ulong) 'I' << 16) | ((ulong) 'F' << 8) | ((ulong) 'F') |
                  ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfGIF = (((ulong) 'G' << 24) | ((ulong) 'I' << 16) | ((ulong) 'F' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) ANIMATING) | ((ulong) PAGESINMEM)),
        /// <summary>
        /// Tags shorter than four characters are padded with spaces: pfPNG ends in 0x20, and pfG3
        /// below ends in two spaces. Masking a value with 0xFFFFFFFF leaves only the tag and drops
        /// the flags.
        /// </summary>
        pfPNG = (((ulong) 'P' << 24) | ((ulong) 'N' << 16) | ((ulong) 'G' << 8) | ((ulong) ' ')),
        pfMNG = (((ulong) 'M' << 24) | ((ulong) 'N' << 16) | ((ulong) 'G' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) ANIMATING) | ((ulong) PAGESINMEM)),
        pfJNG = (((ulong) 'J' << 24) | ((ulong) 'N' << 16) | ((ulong) 'G' << 8) | ((ulong) ' ')),
        pfTGA = (((ulong) 'T' << 24) | ((ulong) 'G' << 16) | ((ulong) 'A' << 8) | ((ulong) ' ')),
        pfPCX = (((ulong) 'P' << 24) | ((ulong) 'C' << 16) | ((ulong) 'X' << 8) | ((ulong) ' ')),
        pfDCX = (((ulong) 'D' << 24) | ((ulong) 'C' << 16) | ((ulong) 'X' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfBMP = (((ulong) 'B' << 24) | ((ulong) 'M' << 16) | ((ulong) 'P' << 8) | ((ulong) ' ')),
        pfPDF = (((ulong) 'P' << 24) | ((ulong) 'D' << 16) | ((ulong) 'F' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) VECTOR) | ((ulong) PAGINALMODE)),
        pfXPS = (((ulong) 'X' << 24) | ((ulong) 'P' << 16) | ((ulong) 'S' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) VECTOR) | ((ulong) PAGINALMODE)),
        pfPBM = (((ulong) 'P' << 24) | ((ulong) 'B' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfPGM = (((ulong) 'P' << 24) | ((ulong) 'G' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfPPM = (((ulong) 'P' << 24) | ((ulong) 'P' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfPFM = (((ulong) 'P' << 24) | ((ulong) 'F' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfPAM = (((ulong) 'P' << 24) | ((ulong) 'A' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfHDRI = (((ulong) 'H' << 24) | ((ulong) 'D' << 16) | ((ulong) 'R' << 8) | ((ulong) 'I')),
        pfJXR = (((ulong) 'J' << 24) | ((ulong) 'X' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ')),
        pfFPX = (((ulong) 'F' << 24) | ((ulong) 'P' << 16) | ((ulong) 'X' << 8) | ((ulong) ' ')),
        pfANI = (((ulong) 'A' << 24) | ((ulong) 'N' << 16) | ((ulong) 'I' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) ANIMATING)),
        pfICO = (((ulong) 'I' << 24) | ((ulong) 'C' << 16) | ((ulong) 'O' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE)),
        pfCUR = (((ulong) 'C' << 24) | ((ulong) 'U' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE)),
        pfCLP = (((ulong) 'C' << 24) | ((ulong) 'L' << 16) | ((ulong) 'P' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfPCD = (((ulong) 'P' << 24) | ((ulong) 'C' << 16) | ((ulong) 'D' << 8) | ((ulong) ' ')),
        /// <summary>
        /// pfWBMP fills all four tag bytes like pfJPEG, but unlike pfBMP it also carries MULTIPAGE
        /// and ANIMATING.
        /// </summary>
        pfWBMP = (((ulong) 'W' << 24) | ((ulong) 'B' << 16) | ((ulong) 'M' << 8) | ((ulong) 'P') |
                  ((ulong) MULTIPAGE) | ((ulong) ANIMATING)),
        pfGEM = (((ulong) 'G' << 24) | ((ulong) 'E' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfIFF = (((ulong) 'I' << 24) | ((ulong) 'F' << 16) | ((ulong) 'F' << 8) | ((ulong) ' ')),
        pfRAS = (((ulong) 'R' << 24) | ((ulong) 'A' << 16) | ((ulong) 'S' << 8) | ((ulong) ' ')),
        pfSGI = (((ulong) 'S' << 24) | ((ulong) 'G' << 16) | ((ulong) 'I' << 8) | ((ulong) ' ')),
        pfXBM = (((ulong) 'X' << 24) | ((ulong) 'B' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfXPM = (((ulong) 'X' << 24) | ((ulong) 'P' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ')),
        pfPSD = (((ulong) 'P' << 24) | ((ulong) 'S' << 16) | ((ulong) 'D' << 8) | ((ulong) ' ')),
        pfPSP = (((ulong) 'P' << 24) | ((ulong) 'S' << 16) | ((ulong) 'P' << 8) | ((ulong) ' ')),
        pfRLE = (((ulong) 'R' << 24) | ((ulong) 'L' << 16) | ((ulong) 'E' << 8) | ((ulong) ' ')),
        pfCUT = (((ulong) 'C' << 24) | ((ulong) 'U' << 16) | ((ulong) 'T' << 8) | ((ulong) ' ')),
        pfOTA = (((ulong) 'O' << 24) | ((ulong) 'T' << 16) | ((ulong) 'A' << 8) | ((ulong) ' ')),
        pfJ2K = (((ulong) 'J' << 24) | ((ulong) '2' << 16) | ((ulong) 'K' << 8) | ((ulong) ' ')),
        pfRAW = (((ulong) 'R' << 24) | ((ulong) 'A' << 16) | ((ulong) 'W' << 8) | ((ulong) ' ')),
        pfJBIG = (((ulong) 'J' << 24) | ((ulong) 'B' << 16) | ((ulong) 'I' << 8) | ((ulong) 'G')),
        pfJBG2 = (((ulong) 'J' << 24) | ((ulong) 'B' << 16) | ((ulong) 'G' << 8) | ((ulong) '2') |
                  ((ulong) MULTIPAGE)),
        pfPIX = (((ulong) 'P' << 24) | ((ulong) 'I' << 16) | ((ulong) 'X' << 8) | ((ulong) ' ')),
        pfRLA = (((ulong) 'R' << 24) | ((ulong) 'L' << 16) | ((ulong) 'A' << 8) | ((ulong) ' ')),
        pfDCM = (((ulong) 'D' << 24) | ((ulong) 'C' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) ANIMATING)),
        pfMSP = (((ulong) 'M' << 24) | ((ulong) 'S' << 16) | ((ulong) 'P' << 8) | ((ulong) ' ')),
        pfMAC = (((ulong) 'M' << 24) | ((ulong) 'A' << 16) | ((ulong) 'C' << 8) | ((ulong) ' ')),
        pfVIC = (((ulong) 'V' << 24) | ((ulong) 'I' << 16) | ((ulong) 'C' << 8) | ((ulong) ' ')),
        pfKOA = (((ulong) 'K' << 24) | ((ulong) 'O' << 16) | ((ulong) 'A' << 8) | ((ulong) ' ')),
        pfXWD = (((ulong) 'X' << 24) | ((ulong) 'W' << 16) | ((ulong) 'D' << 8) | ((ulong) ' ')),
        pfPDB = (((ulong) 'P' << 24) | ((ulong) 'D' << 16) | ((ulong) 'B' << 8) | ((ulong) ' ')),
        pfCALS = (((ulong) 'C' << 24) | ((ulong) 'A' << 16) | ((ulong) 'L' << 8) | ((ulong) 'S')),
        pfSFF = (((ulong) 'S' << 24) | ((ulong) 'F' << 16) | ((ulong) 'F' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfSFW = (((ulong) 'S' << 24) | ((ulong) 'F' << 16) | ((ulong) 'W' << 8) | ((ulong) ' ')),
        pfFXM = (((ulong) 'F' << 24) | ((ulong) 'X' << 16) | ((ulong) 'M' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE)),
        pfG3 = (((ulong) 'G' << 24) | ((ulong) '3' << 16) | ((ulong) ' ' << 8) | ((ulong) ' ')),
        pfG4 = (((ulong) 'G' << 24) | ((ulong) '4' << 16) | ((ulong) ' ' << 8) | ((ulong) ' ')),
        pfIOCA = (((ulong) 'I' << 24) | ((ulong) 'O' << 16) | ((ulong) 'C' << 8) | ((ulong) 'A') |
                  ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE) | ((ulong) PAGESINMEM)),
        pfDPX = (((ulong) 'D' << 24) | ((ulong) 'P' << 16) | ((ulong) 'X' << 8) | ((ulong) ' ')),
        pfPIC = (((ulong) 'P' << 24) | ((ulong) 'I' << 16) | ((ulong) 'C' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfICN = (((ulong) 'I' << 24) | ((ulong) 'C' << 16) | ((ulong) 'N' << 8) | ((ulong) ' ')),
        pfDDS = (((ulong) 'D' << 24) | ((ulong) 'D' << 16) | ((ulong) 'S' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE)),
        pfEXR = (((ulong) 'E' << 24) | ((ulong) 'X' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ')),
        pfDCR = (((ulong) 'D' << 24) | ((ulong) 'C' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ')),
        pfWBC = (((ulong) 'W' << 24) | ((ulong) 'B' << 16) | ((ulong) 'C' << 8) | ((ulong) ' ') |
                 ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        pfSCT = (((ulong) 'S' << 24) | ((ulong) 'C' << 16) | ((ulong) 'T' << 8) | ((ulong) ' ')),
        pfPXR = (((ulong) 'P' << 24) | ((ulong) 'X' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ')),
        pfPVR = (((ulong) 'P' << 24) | ((ulong) 'V' << 16) | ((ulong) 'R' << 8) | ((ulong) ' ')),
        pfMTV = (((ulong) 'M' << 24) | ((ulong) 'T' << 16) | ((ulong) 'V' << 8) | ((ulong) ' ')),
        /// <summary>
        /// pfPICT and pfPIC share their first three letters and differ in the fourth, 'T' against a
        /// space, so a tag comparison must use all four bytes.
        /// </summary>
        pfPICT = (((ulong) 'P' << 24) | ((ulong) 'I' << 16) | ((ulong) 'C' << 8) | ((ulong) 'T') |
                  ((ulong) MULTIPAGE) | ((ulong) PAGESINMEM)),
        pfEPS = (((ulong) 'E' << 24) | ((ulong) 'P' << 16) | ((ulong) 'S' << 8) | ((ulong) ' ') |
                 ((ulong) VECTOR)),
        pfHPGL = (((ulong) 'H' << 24) | ((ulong) 'P' << 16) | ((ulong) 'G' << 8) | ((ulong) 'L') |
                 ((ulong) VECTOR)),
        pfWMF = (((ulong) 'W' << 24) | ((ulong) 'M' << 16) | ((ulong) 'F' << 8) | ((ulong) ' ') |
                 ((ulong) VECTOR)),
        pfWPG = (((ulong) 'W' << 24) | ((ulong) 'P' << 16) | ((ulong) 'G' << 8) | ((ulong) ' ') |
                 ((ulong) VECTOR)),
        pfSNP = (((ulong) 'S' << 24) | ((ulong) 'N' << 16) | ((ulong) 'P' << 8) | ((ulong) ' ') |
                 ((ulong) VECTOR) | ((ulong) MULTIPAGE) | ((ulong) PAGINALMODE)),
        /// <summary>
        /// pfUnknown has every bit set, so every flag test above reports true for it. Check for
        /// pfUnknown before testing flags.
        /// </summary>
        pfUnknown = ulong.MaxValue,
    }

    /// <summary>
    /// Values run from 0 to 4, and alphablend is the default value.
    /// </summary>
    internal enum BlendingMode
    {
        alphablend = 0,
        overdraw = 1,
        invert = 2,
        watermark = 3,
        background = 4,
    }

    /// <summary>
    /// Each named option is a single bit, so options can be combined with OR. cfg_Default, 0, is
    /// the combination with no bit set.
    /// </summary>
    public enum Config : ulong
    {
        cfg_Default = 0x0000000000000000,
        cfg_ABC = 0x0000000000000001,
        cfg_OCR = 0x0000000000000002,
    }

    /// <summary>
    /// Values are implicit and start at Afrikaans = 0, so each member's number is its position.
    /// Inserting or reordering shifts the numbers of all later members.
    /// </summary>
    public enum OCRLanguage
    {
        Afrikaans = 0,
        Amharic,
        Arabic,
        Assamese,
        Azerbaijani,
        AzerbaijaniCyr,
        Belarusian,
        Bengali,
        Tibetan,
        Bosnian,
        Bulgarian,
        Catalan,
        Cebuano,
        Czech,
        ChineseSimplified,
        ChineseTraditional,
        Cherokee,
        Welsh,
        Danish,
        DanishFraktur,
        German,
        GermanFraktur,
        Dzongkha,
        Greek,
        English,
        MiddleEnglish,
        Esperanto,
        MathEquation,
        Estonian,
        Basque,
        Persian,
        Finnish,
        French,
        Frankish,
        MiddleFrench,
        Irish,
        Galician,
        AncientGreek,
        Gujarati,
        HaitianPrint,
        Hebrew,
        Hindi,
        Croatian,
        Hungarian,
        Inuktitut,
        Indonesian,
        Icelandic,
        Italian,
        ItalianOld,
        Javanese,
        Japanese,
        Kannada,
        Georgian,
        GeorgianOld,
        Kazakh,
        Khmer,
        Kyrgyz,
        Korean,
        Kurdish,
        Laotian,
        Latin,
        Latvian,
        Lithuanian,
        Malayalam,
        Maharashtra,
        Macedonian,
        Maltese,
        Malay,
        Burmese,
        Nepali,
        Dutch,
        Norwegian,
        Oriya,
        OrientationScriptDetection,
        Panjabi,
        Polish,
        Portuguese,
        Pushto,
        Romanian,
        Russian,
        Sanskrit,
        Singhalese,
        Slovakian,
        SlovakianFraktur,
        Slovenian,
        Spanish,
        SpanishOld,
        Albanian,
        Serbian,
        SerbianLatin,
        Swahili,
        Swedish,
        Syriac,
        Tamil,
        Telugu,
        Tajik,
        Tagalog,
        Thai,
        Tigrinya,
        Turkish,
        Uighur,
        Ukrainian,
        Urdu,
        Uzbek,
        UzbekCyr,
        Vietnamese,
        Yiddish,
        /// <summary>
        /// Last is one more than the member before it, so it equals the count of languages declared
        /// above it and can bound a loop over them.
        /// </summary>
        Last,
    }

    /// <summary>
    /// Values are implicit, 0 to 5 in declaration order.
    /// </summary>
    public enum ColorspaceType
    {
        Rgb = 0,
        Rgba,
        Gray,
        Indexed,
        Cmyk,
        Lab,
    }

    /// <summary>
    /// These are compile-time constants, so C# copies their values into every assembly that uses
    /// them. Changing one takes effect only after those assemblies are rebuilt.
    /// </summary>
    public static class Const
    {
        /// <summary>
        /// The limit is in megabytes, as the name says: 512 MB.
        /// </summary>
        public const int DefaultLeaksLimitMb = 512;
        /// <summary>
        /// As a string constant it matches only the exact lower-case text under an ordinal
        /// comparison.
        /// </summary>
        public const string AllPages = "all";
        /// <summary>
        /// The template is built from asterisk-delimited tokens: three before the dot and one after
        /// it. The tokens sit directly next to each other, so any separator in the result must come
        /// from the token values themselves.
        /// </summary>
        public const string OutFileNameTemplate = "*SFNAME**WSNAME**SFMPAGENO*.*DFEXT*";
    }
}
