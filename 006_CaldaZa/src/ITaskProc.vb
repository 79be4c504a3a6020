' Declares the contract of a document task processor and every type that moves through it. The
' ITaskProc members cover document info, conversion with per-page edits, embedded-file extraction,
' OCR, printing, combining, file and print lists, mail over IMAP, POP3 and SMTP, FTP and SFTP
' transfer, HTTP upload and PDF signing. Each member takes one ByRef exchange object whose fields
' carry the inputs in and the results out, and returns a Utils.RC code. Init receives a
' CGlobalSettings with the timeout, temp and log paths and callback, and LoadingSettings exposes
' helper options as a keyed dictionary. Most data classes have a copy constructor, and each one
' copies only the fields it names, some deeply and some by reference.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Collections.Generic
Imports System.Linq
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Threading
Imports Logging
Imports System.IO
Imports System.Drawing
Imports System.Windows
Imports TaskProcessor.Communicator


''' <summary>
''' Every operation passes its exchange object ByRef. An implementation can therefore fill in the
''' object's output fields, and it can also replace the caller's reference with a different object.
''' The Utils.RC return value reports the outcome separately from those fields.
''' </summary>
Public Interface ITaskProc

#Region "Enums"
    ''' <summary>
    ''' Members without an explicit value take the previous value plus one, so each group fills a
    ''' fixed block. GetDocInfo through CombineList are 0 to 6, PageSplit is 101 after
    ''' PageAutoRotate's 100, and the print group runs from 200 to 211. Inserting a member inside a
    ''' block renumbers every implicit member after it. New entries therefore belong at the end of
    ''' their block or need an explicit value.
    ''' </summary>
    Enum EProcID
        Undefined = -1

#Region "Single file processing"
        'no per page edit
        GetDocInfo
        ConvertFile
        ExtractEmbeddedFiles
        OCR
        Print
        CopyFile
        CombineList

        'per page editing action
        PageAutoRotate = 100
        PageSplit
        AddTextWatermark
        AddImageWatermark
        AddTextAnnotation
        PageResize
        PageRotate
        ''' <summary>
        ''' The explicit 108 leaves 107 unassigned after PageRotate, which is 106. Counting resumes
        ''' from 108, so PageBinaryThreshold is 109 and PagePainter is 110.
        ''' </summary>
        PageGrayscale = 108
        PageBinaryThreshold
        PagePainter
        ''' <summary>
        ''' Pinning PageAutoCrop to 112 leaves 111 unused. The implicit values continue from there,
        ''' so PageRasterize at the end of the block comes out as 124.
        ''' </summary>
        PageAutoCrop = 112
        PageMirror
        PageSharpen
        PageLevels
        PageContrast
        PageGamma
        PageBrightness
        PageSmoothingNoise
        AddBarcode
        PageCropMargins
        PageCanvasRectangle
        InsertEmptyPages
        PageRasterize

        ' CTaskPrinter
        PrintAsImage = 200
        PrintDuplex
        PrintSelectSrcTray
        PrintSelectSrcTrayByPaperSize
        PrintInGrayscale
        PrintAsCollage
        PrintPaperSizeID
        PrintOnSeveralSrcTrays
        PrintZoomLevel
        PrintInColor
        PrintDifferentPagesInDifferentColorMode
        CanPrintWatermark
#End Region

#Region "Transfer mechanism processing"
        ''' <summary>
        ''' The transfer IDs are explicit and sit far above the single-file, per-page and print
        ''' blocks. Those blocks can grow by appending members without colliding with these values,
        ''' unless a block climbs past 1000.
        ''' </summary>
        GetFilesList = 1001
        PrintList = 1101
        FilesList2INI = 1201
#End Region
    End Enum 'TaskProc_ProcID

    ''' <summary>
    ''' The EHelperID enumeration defines what helper object can be initialized in CTaskHelper.CreateHelper()
    ''' Any helper can do the same or similar tasks in the same or different ways. If helper can't perform some tasks or perform them not the best way - there is different helpers
    ''' for the same file type. 
    ''' </summary>
    Enum EHelperID
        'common helpers based on CTaskHelper
        Unknown = -1 'default enum value used for uninitialized object describing c helper
        ''' <summary>
        ''' Every member has an explicit value. The values 7 to 19, 24 to 29 and 64 to 99 are
        ''' unused, so a new helper can take a free number in its group without shifting any other
        ''' member.
        ''' </summary>
        Word = 0
        Excel = 1
        PowerPoint = 2
        Visio = 3
        Outlook = 4
        Publisher = 5
        Project = 6
        OpenOffice = 20
        SolidEdge = 21
        SolidWorks = 22
        GDIImage = 23


        'helpers for the specific file format(s) based on CTaskHelper
        PatagamesPdfium = 30
        ABCPDF = 31
        Rebex = 32
        PatagamesOCR = 33
        SharpCompress = 34
        ZebraHelper = 35
        CorelDraw = 36
        Acrobat = 37
        GhostScript = 38
        GPHelper = 39
        ChromeHelper = 40
        CCadLibHelper = 41
        ABCImageHelper = 42
        GhostPCL = 43
        XPSHelper = 44
        EDrawingsHelper = 45
        QT = 46
        MCad = 47
        XML = 48
        TEXT = 49
        Notepad = 50
        PST = 51
        InventorViewHelper = 52
        Wordpad = 53
        P7M = 54
        EOPdf = 55
        DirectPrintHelper = 56
        PdfSharpHelper = 57
        WBHelper = 58
        InDesign = 59
        KOMPAS = 60
        DesignReviewHelper = 61
        VCardHelper = 62
        VCalHelper = 63


        'helpers for the specific file format(s) based on CTaskHelperWOPrinting
        AsposeWords = 100
        AsposeCells = 101


        'helpers works with the specific groups of the files
        PatagamesPdfiumList = 1000
        ''' <summary>
        ''' The network helpers start at 1100. They are the starting helperID values of
        ''' IMAP_DataExchange, POP3_DataExchange, FTP_DataExchange, SFTP_DataExchange,
        ''' SMTP_SendMessages_DataExchange and HTTP_Upload_DataExchange further down.
        ''' </summary>
        imapHelper = 1100
        pop3Helper = 1101
        ftpHelper = 1110
        sftpHelper = 1111
        smtpHelper = 1112
        httpHelper = 1113
    End Enum

    ''' <summary>
    ''' These external application IDs appear in CHelperInfo.externalAppsIDs. The first group is
    ''' numbered explicitly from 100 to 110. The second group starts at 200 and counts up
    ''' implicitly, so its last implicit member gets 219, and the explicit 221 after it leaves 220
    ''' unused. Unknown is declared last, but its explicit -1 means its position has no effect on
    ''' the numbering.
    ''' </summary>
    Enum EAppID
#Region "Common helpers"
        Word = 100
        Excel = 101
        Visio = 102
        Outlook = 103
        PowerPoint = 104
        Publisher = 105
        OneNote = 106
        MsProject = 107
        IExplorer = 108
        WordPad = 109
        Notepad = 110

        AutoCad = 200
        AcrobatReader = 201
        Acrobat = 202
        AutodeskInventor
        AutodeskInventorView
        CorelDRAW
        DesignReview
        EDrawings
        NuancePDF
        OpenOffice
        GhostScript
        SnapShotViewer
        MathCAD
        MathCADPrime
        SolidEdge
        SolidWorks
        Chrome
        Autodesk_TrueView
        GhostPCL
        QT
        InDesign = 221
#End Region

#Region "Has dialogs"
        KOMPAS = 222
#End Region

#Region "No UI"
        Unknown = -1
#End Region
    End Enum

    ''' <summary>
    ''' Used by CPrintSettings.nAutoRotate, which starts at Clockwise. Clockwise and
    ''' CounterClockwise carry the same numbers as in ERotationDirection, and this enumeration adds
    ''' None as 0.
    ''' </summary>
    Enum EAutoRotation
        None = 0
        Clockwise = 1
        CounterClockwise = 2
    End Enum

    ''' <summary>
    ''' Every member except All_1D is a distinct power of two, so formats can be joined with Or and
    ''' tested with And. All_1D is a ready-made combination of bits rather than a single bit.
    ''' CBarcodeGenData.fmt holds a format (CODE_128 by default), while
    ''' GetInfo_DataExchange.naAcceptableBarcodeFormats stores plain Integers.
    ''' </summary>
    Enum EBarcodeFormat
        AZTEC = 1
        CODABAR = 2
        CODE_39 = 4
        CODE_93 = 8
        CODE_128 = 16
        DATA_MATRIX = 32
        EAN_8 = 64
        EAN_13 = 128
        ITF = 256
        MAXICODE = 512
        PDF_417 = 1024
        QR_CODE = 2048
        RSS_14 = 4096
        RSS_EXPANDED = 8192
        UPC_A = 16384
        UPC_E = 32768
        All_1D = 61918
        UPC_EAN_EXTENSION = 65536
        MSI = 131072
        PLESSEY = 262144
        IMB = 524288
        PHARMA_CODE = 1048576
    End Enum

    ''' <summary>
    ''' CPrintSettings.nCollate starts at ByDocuments (1), not at AsInPrinter (-1).
    ''' </summary>
    Enum ECollationMode
        ByPages = 0
        ByDocuments = 1
        AsInPrinter = -1
    End Enum

    ''' <summary>
    ''' CSearchParameter.nConcatenationMode starts at eOr.
    ''' </summary>
    Enum EConcatenationMode
        eAnd = 0
        eOr = 1
    End Enum

    Enum EConvertSubDocsToFiles
        eNone = 0
    End Enum

    ''' <summary>
    ''' CLoadingSettings stores wdExportCreateWordBookmarks (2) under DOC_ExportCreateBookmarks as
    ''' its starting value.
    ''' </summary>
    Enum EDOCExportCreateBookmarks
        wdExportCreateNoBookmarks = 0
        wdExportCreateHeadingBookmarks = 1
        wdExportCreateWordBookmarks = 2
    End Enum

    ''' <summary>
    ''' AsIs (-1) is the starting value stored under DOC_MarkupMode in CLoadingSettings. The three
    ''' other members are numbered 0 to 2.
    ''' </summary>
    Enum EDOCMarkupMode
        AsIs = -1
        wdBalloonRevisions = 0
        wdInLineRevisions = 1
        wdMixedRevisions = 2
    End Enum

    Enum EDOCRevisionsView
        wdRevisionsViewFinal = 0
        wdRevisionsViewOriginal = 1
    End Enum

    ''' <summary>
    ''' Yes is 0 and No is 1, so Boolean casts give misleading results here. In Visual Basic,
    ''' CInt(True) is -1, which lands on AsInDocument, and False gives 0, which is Yes. AsInDocument
    ''' is the starting value stored under CAD_DisplayLineWeight.
    ''' </summary>
    Enum EDisplayLineWeight
        Yes = 0
        No = 1
        AsInDocument = -1
    End Enum

    ''' <summary>
    ''' Simplex, Vertical and Horizontal have the same numbers as in System.Drawing.Printing.Duplex
    ''' (1, 2 and 3), and AsInPrinter matches Duplex.Default at -1. CPrintSettings and
    ''' GetInfo_DataExchange both start at AsInPrinter.
    ''' </summary>
    Enum EDuplexMode
        AsInPrinter = -1
        Simplex = 1
        Vertical = 2
        Horizontal = 3
    End Enum

    ''' <summary>
    ''' CFTPItemData.nType starts at Unknown (-1) until a listing sets it.
    ''' </summary>
    Enum EFTPItemType
        isDirectory = 0
        isFile = 1
        isLink = 2
        Unknown = -1
    End Enum

    ''' <summary>
    ''' Codes are grouped by hundreds per family, and the archive types sit at 32768 and up. All
    ''' values are explicit, so the gaps do no harm and a new type can take a free code in its
    ''' group. Pst, Ost and the 1200 group are declared after the archives, but their explicit
    ''' values still place them in numeric order.
    ''' </summary>
    Enum EFileType
        unknown = -1
        Doc = 100
        Xls = 101
        Ppt = 102
        Pub = 103
        Vsd = 104
        Msg = 105
        Eml = 106
        One = 107
        Mpp = 108
        Wps = 109
        Xps = 110
        OXps = 111
        Ics = 112
        DocX = 200
        XlsX = 201
        PptX = 202
        VsdX = 203
        EmlX = 230
        Odt = 300
        Ods = 301
        Odp = 302
        Odg = 303
        Odf = 304
        Pdf = 401
        Html = 402
        Xml = 403
        Mht = 404
        Rtf = 405
        Wpd = 406
        Text = 407
        Csv = 408
        Epub = 409
        Dwg = 500
        Dxf = 501
        Eprt = 600
        Eprtx = 601
        Easm = 602
        Easmx = 603
        Edrw = 604
        Edrwx = 605
        Sldprt = 606
        Sldasm = 607
        Slddrw = 608
        Prtdot = 609
        Asmdot = 610
        Drwdot = 611
        threeDxml = 612
        Stl = 613
        Cals = 614
        Prt = 615
        Xpr = 616
        Asm = 617
        Xas = 618
        Stp = 619
        Idw = 700
        Ipt = 701
        Iam = 702
        Ipn = 703
        Svg = 800
        Svgz = 801
        Wmf = 802
        Cgm = 803
        Ps = 804
        Snp = 805
        Pcl = 806
        Prn = 807
        Jpeg = 900
        Tiff = 901
        Png = 902
        Gif = 903
        Bmp = 904
        Dcx = 905
        Pcx = 906
        Tga = 907
        Psd = 908
        J2k = 909
        Jbig = 910
        Jbig2 = 911
        Dicom = 912
        CalsRaster = 913
        Heif = 914
        Dwf = 1000
        Dwfx = 1001
        Cdr = 1002
        Swf = 1003
        Hpgl = 1004
        Zpl = 1005
        Epl = 1006
        Mcdx = 1007
        Xmcd = 1008
        Dft = 1009
        Mctx = 1010
        iNdd = 1011
        vcf = 1020
        Zip = 32768
        Rar = 32769
        SevenZip = 32770
        Tar = 32771
        GZip = 32772
        p7m = 32773
        Pst = 1100
        Ost = 1101
        Cdw = 1200
        Spw = 1201
        Kdw = 1202
    End Enum

    ''' <summary>
    ''' FTP_DataExchange.nTransferMode starts at Stream (1). The enumeration has no zero member.
    ''' </summary>
    Enum EFtpTransferMode
        Stream = 1
        Zlib = 2
        Block = 3
    End Enum

    ''' <summary>
    ''' Each member other than Undefined is a single bit, so modes combine. GetPages Or
    ''' GetColorPages gives 3, and (nMode And GetColorPages) &lt;&gt; 0 picks one mode out. The
    ''' values 128 and 512 to 32768 are unused. The enumeration has no Flags attribute, so ToString
    ''' on a combined value prints the number, such as "3", rather than the member names.
    ''' </summary>
    Enum EGetInfoMode
        Undefined = 0
        GetPages = 1
        GetColorPages = 2
        GetPageSizes = 4
        GetNotEmptyPages = 8
        GetBarcodes = 16
        ConvertPageRange = 32
        GetBookmarkList = 64
        GetEmbeddedFilesList = 256
        GetFileTypeByExt = 65536
        GetFileTypeBySignature = 131072
        GetFileMetadata = 262144
        GetDocumentIdMetadata = 524288
    End Enum

    ''' <summary>
    ''' Left, Center and Right are -1, 0 and 1, in step with Top, Center and Bottom in EVAlign.
    ''' CPrintSettings centres on both axes by default, while CPerPageWatermark starts at Right and
    ''' Bottom.
    ''' </summary>
    Enum EHAlign
        Left = -1
        Center = 0
        Right = 1
    End Enum

    ''' <summary>
    ''' CLoadingSettings starts HTML_AutoFitX at ShrinkToFit and HTML_AutoFitY at None.
    ''' </summary>
    Enum EHtmlToPdfAutoFitMode
        None = 0
        ShrinkToFit = 1
        ScaleToFit = 2
    End Enum

    ''' <summary>
    ''' Login is 4 and OAuth20 is 10, the same numbers as in ESmtpAuthentication. POP3_DataExchange
    ''' uses this enumeration too. Every exchange class that uses it also has an sAccessToken field
    ''' beside the password.
    ''' </summary>
    Enum EImapAuthentication
        Login = 4
        OAuth20 = 10
        None = -1
    End Enum

    ''' <summary>
    ''' These members are the keys of CMessageAction.acts. Because dictionary keys are unique, a
    ''' message can carry each action at most once, each with its own String value.
    ''' </summary>
    Enum EMessageAction
        eMarkAsRead = 0
        eMarkAsUnread = 1
        eRemove = 2
        eMoveToServersFolder = 3
    End Enum

    ''' <summary>
    ''' FTP_DataExchange and SFTP_DataExchange both start nMoveMode at All.
    ''' </summary>
    Enum EMoveMode
        All = 0
        FilesOnly = 1
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a member. CMultipageSaveSettings sets AsIs (2)
    ''' explicitly, and a variable of this type left at its default would hold 0, which matches no
    ''' member.
    ''' </summary>
    Enum EMultipageMode
        Split = 1
        AsIs = 2
        Append = 3
    End Enum

    ''' <summary>
    ''' Each value is the PDF version times ten, so v17 is 17 for version 1.7. CPDFSaveSettings
    ''' starts at v13.
    ''' </summary>
    Enum EPDFFileVersion
        v13 = 13
        v14 = 14
        v15 = 15
        v16 = 16
        v17 = 17
    End Enum

    ''' <summary>
    ''' CGlobalSettings.m_nPDFPrintMode starts at ePrintDocument (1).
    ''' </summary>
    Enum EPDFPrintAPI
        ePrintDocument = 1
        eRichFramework = 2
    End Enum

    ''' <summary>
    ''' AsIs (-1) is the starting value stored under PPT_PrintNotes in CLoadingSettings.
    ''' </summary>
    Enum EPPTNotesMode
        AsIs = -1
        pptPrintNotes = 0
        pptSkipNotes = 1
    End Enum

    ''' <summary>
    ''' Implicit numbering runs from Unknown at 0 to TShirtTransfer at 28, so the explicit None = 29
    ''' equals the value it would have had anyway. Inserting a member above None would push
    ''' TShirtTransfer up to 29, the same number as None. AsInPrinter (-1) is the starting value of
    ''' CPrintSettings.m_nPageMediaType.
    ''' </summary>
    Enum EPageMediaType
        Unknown = 0
        AutoSelect
        Archival
        BackPrintFilm
        Bond
        CardStock
        Continuous
        EnvelopePlain
        EnvelopeWindow
        Fabric
        HighResolution
        Label
        MultiLayerForm
        MultiPartForm
        Photographic
        PhotographicFilm
        PhotographicGlossy
        PhotographicHighGloss
        PhotographicMatte
        PhotographicSatin
        PhotographicSemiGloss
        Plain
        Screen
        ScreenPaged
        Stationery
        TabStockFull
        TabStockPreCut
        Transparency
        TShirtTransfer
        None = 29
        AsInPrinter = -1
    End Enum

    ''' <summary>
    ''' CPrintSettings.nPageOrientation and CPageAutoRotate.nOrientation both start at AsInDocument
    ''' (3).
    ''' </summary>
    Enum EPageOrientation
        Portrait = 1
        Landscape = 2
        AsInDocument = 3
        AsInPrinter = -1
    End Enum

    ''' <summary>
    ''' Both CSaveSettings and CPerPageAction start at All, alongside their sPageRange strings.
    ''' </summary>
    Enum EPageRangeSelection
        All = 0
        Even = 1
        Odd = 2
    End Enum

    ''' <summary>
    ''' Only the two negative markers are members. CPrintSettings.nPaperSizeID is an Integer, so it
    ''' can hold any other paper size number as well, and it starts at PageSizeBased (-2).
    ''' </summary>
    Enum EPaperSizeId
        AsInPrinter = -1
        PageSizeBased = -2
    End Enum

    ''' <summary>
    ''' Every member has an explicit value, so reordering the list changes nothing. The numbers
    ''' themselves must stay exactly as they are.
    ''' </summary>
    Enum EPixelType
        PT_INDEXED_1 = 33620225
        PT_INDEXED_2 = 33620226
        PT_INDEXED_3 = 33620227
        PT_INDEXED_4 = 33620228
        PT_INDEXED_5 = 33620229
        PT_INDEXED_6 = 33620230
        PT_INDEXED_7 = 33620231
        PT_INDEXED_8 = 33620232
        PT_MONO = 16843009
        PT_GRAY_2 = 16843010
        PT_GRAY_3 = 16843011
        PT_GRAY_4 = 16843012
        PT_GRAY_5 = 16843013
        PT_GRAY_6 = 16843014
        PT_GRAY_7 = 16843015
        PT_GRAY_8 = 16843016
        PT_GRAYA_16 = -2130640376
        PT_GRAY_12 = 16843020
        PT_GRAY_16 = 16843024
        PT_GRAYA_32 = -2130640368
        PT_GRAY_32F = 16974112
        PT_GRAYA_64F = -2130509280
        PT_YCbCr_24 = 100729608
        PT_YCbCr_36 = 100729612
        PT_YCbCrK_32 = 117507080
        PT_YCbCrA_32 = -2046753784
        PT_YCbCrK_48 = 117507084
        PT_YCbCr_96F = 100860704
        PT_YCbCrA_128F = -2046622688
        PT_RGB_24 = 50397960
        PT_RGBX_32 = 1124140040
        PT_RGB_36 = 50397964
        PT_RGB_48 = 50397968
        PT_RGBA_16 = -2097085436
        PT_RGBA_32 = -2097085432
        PT_RGBA_48 = -2097085428
        PT_RGBA_64 = -2097085424
        PT_RGB_48H = 50529040
        PT_RGBA_64H = -2096954352
        PT_RGB_96F = 50529056
        PT_RGBA_128F = -2096954336
        PT_CMY_24 = 67175176
        PT_CMYA_32 = -2080308216
        PT_CMY_48 = 67175184
        PT_CMYA_64 = -2080308208
        PT_CMYK_32 = 83952648
        PT_CMYKA_40 = -2063530744
        PT_CMYK_64 = 83952656
        PT_CMYKA_80 = -2063530736
        PT_Unknown = 1073676288
    End Enum

    ''' <summary>
    ''' The first three members are single bits. Fast (7) equals SequenceNumber Or UniqueId Or
    ''' Length, and FullHeaders (15) adds the 8 bit, which has no member of its own.
    ''' </summary>
    Enum EPop3ListFields
        SequenceNumber = 1
        UniqueId = 2
        Length = 4
        Fast = 7
        FullHeaders = 15
    End Enum

    ''' <summary>
    ''' CPrintSettings.nReverseOrder holds this three-value enumeration despite its n prefix, while
    ''' CSaveSettings.bReverseOrder is a plain Boolean. Direct (0) is the start value.
    ''' </summary>
    Enum EPrintOrder
        Direct = 0
        Reverse = 1
        ReverseDuplexSpecial = 2
    End Enum

    ''' <summary>
    ''' Unknown (-10) is kept apart from AsInPrinter (-1). CPrintSettings.ColorModeForPages stores
    ''' these values per String key, next to the single nColorMode.
    ''' </summary>
    Enum EPrinterColorMode
        Grayscale = 1
        Color = 2
        AsInPrinter = -1
        Unknown = -10
    End Enum

    ''' <summary>
    ''' Draft through High are -1 to -4, the same numbers as
    ''' System.Drawing.Printing.PrinterResolutionKind, and AsInPrinter is pushed out to -999.
    ''' CPrintSettings.nResolutionID is an Integer, so it can also hold values outside this
    ''' enumeration.
    ''' </summary>
    Enum EPrinterResolution
        Draft = -1
        Low = -2
        Medium = -3
        High = -4
        AsInPrinter = -999
    End Enum

    ''' <summary>
    ''' Used for CPerPageWatermark.rotDirection, which starts at Clockwise. Its numbers match the
    ''' same-named members of EAutoRotation.
    ''' </summary>
    Enum ERotationDirection
        Clockwise = 1
        CounterClockwise = 2
    End Enum

    Enum EScaleCondition
        Always = 0
        Downscale = 1
        Upscale = 2
    End Enum

    ''' <summary>
    ''' Values 0 to 3 are consecutive, then ZoomLevel jumps to 7 and 8, leaving 4 to 6 unused.
    ''' CPrintSettings starts at Shrink, while XLS_ExportScaleMode in CLoadingSettings starts at
    ''' AsIs.
    ''' </summary>
    Enum EScaleMode
        Shrink = 0
        Fit = 1
        AsIs = 2
        Fill = 3
        Booklet = 7
        ZoomLevel = 8
    End Enum

    ''' <summary>
    ''' SMTP_SendMessages_DataExchange starts at Login (4).
    ''' </summary>
    Enum ESmtpAuthentication
        Login = 4
        OAuth20 = 10
        None = -1
    End Enum

    ''' <summary>
    ''' Like EPaperSizeId, this lists only negative markers. CPrintSettings.nSourceTrayID is an
    ''' Integer that starts at PageSizeBased (-2), and the values in TrayIDForPages are Integers as
    ''' well.
    ''' </summary>
    Enum ESourceTrayId
        AsInPrinter = -1
        PageSizeBased = -2
        AsInDocument = -3
    End Enum

    ''' <summary>
    ''' Unknown through None are numbered explicitly from 0 to 10. AsInPrinter (-1) is the starting
    ''' value of CPrintSettings.m_nStaplingMode.
    ''' </summary>
    Enum EStapling
        Unknown = 0
        SaddleStitch = 1
        StapleBottomLeft = 2
        StapleBottomRight = 3
        StapleDualLeft = 4
        StapleDualRight = 5
        StapleDualTop = 6
        StapleDualBottom = 7
        StapleTopLeft = 8
        StapleTopRight = 9
        None = 10
        AsInPrinter = -1
    End Enum

    ''' <summary>
    ''' CFTPItem and CFTPUploadItem both start at Copy (0).
    ''' </summary>
    Enum ETransferMethod
        Copy = 0
        Move = 1
    End Enum

    ''' <summary>
    ''' CFTPItem and CFTPUploadItem set NonRecursive (1) explicitly. A field of this type left at
    ''' its default would instead be Recursive (0).
    ''' </summary>
    Enum ETraversalMode
        Recursive = 0
        NonRecursive = 1
        MatchFilesShallow = 2
        MatchFilesDeep = 3
    End Enum

    ''' <summary>
    ''' points72 is 5 and points100 is 7, and 6 has no member. Sizes in most per-page actions start
    ''' in percents, watermark offsets in points100 and watermark font sizes in points72. The same
    ''' number therefore means different lengths depending on which unit field it is paired with.
    ''' </summary>
    Enum EUnitMeasure
        pixels = 0
        percents = 1
        inches = 2
        millimeters = 3
        centimeter = 4
        points72 = 5
        points100 = 7
    End Enum

    Enum EVAlign
        Top = -1
        Center = 0
        Bottom = 1
    End Enum

    ''' <summary>
    ''' CreateNewFile (0) is the starting value in CSaveSettings, PDFSign_DataExchange,
    ''' IMAP_Messages_DataExchange, POP3_Messages_DataExchange, CFTPItem and CFTPUploadItem.
    ''' </summary>
    Enum ExistingFileActions
        CreateNewFile = 0
        Overwrite = 1
        Skip = 2
    End Enum

    Enum ImapFolderListMode
        All = 0
        Subscribed = 1
    End Enum

    ''' <summary>
    ''' The languages run without gaps from Afrikaans at 0 to Yiddish at 106, and Last = 107 is one
    ''' past the final language. A loop from 0 while the value stays below Last therefore visits
    ''' each language once. A new language has to go before Last, and Last must then rise by one;
    ''' otherwise the new member would take 107 and share it with Last.
    ''' </summary>
    Enum OCRLanguage
        Afrikaans = 0
        Amharic
        Arabic
        Assamese
        Azerbaijani
        AzerbaijaniCyr
        Belarusian
        Bengali
        Tibetan
        Bosnian
        Bulgarian
        Catalan
        Cebuano
        Czech
        ChineseSimplified
        ChineseTraditional
        Cherokee
        Welsh
        Danish
        DanishFraktur
        German
        GermanFraktur
        Dzongkha
        Greek
        English
        MiddleEnglish
        Esperanto
        MathEquation
        Estonian
        Basque
        Persian
        Finnish
        French
        Frankish
        MiddleFrench
        Irish
        Galician
        AncientGreek
        Gujarati
        HaitianPrint
        Hebrew
        Hindi
        Croatian
        Hungarian
        Inuktitut
        Indonesian
        Icelandic
        Italian
        ItalianOld
        Javanese
        Japanese
        Kannada
        Georgian
        GeorgianOld
        Kazakh
        Khmer
        Kyrgyz
        Korean
        Kurdish
        Laotian
        Latin
        Latvian
        Lithuanian
        Malayalam
        Maharashtra
        Macedonian
        Maltese
        Malay
        Burmese
        Nepali
        Dutch
        Norwegian
        Oriya
        OrientationScriptDetection
        Panjabi
        Polish
        Portuguese
        Pushto
        Romanian
        Russian
        Sanskrit
        Singhalese
        Slovakian
        SlovakianFraktur
        Slovenian
        Spanish
        SpanishOld
        Albanian
        Serbian
        SerbianLatin
        Swahili
        Swedish
        Syriac
        Tamil
        Telugu
        Tajik
        Tagalog
        Thai
        Tigrinya
        Turkish
        Uighur
        Ukrainian
        Urdu
        Uzbek
        UzbekCyr
        Vietnamese
        Yiddish
        Last = 107
    End Enum

    ''' <summary>
    ''' CPDFSaveSettings.nPDFType starts at regular (0).
    ''' </summary>
    Enum PDFType
        regular = 0
        pdfa = 1
        pdfe = 2
        pdfx = 3
    End Enum

    ''' <summary>
    ''' The IMAP, POP3 and FTP exchanges start at None, while SMTP_SendMessages_DataExchange starts
    ''' at Explicit together with port 587, the standard mail submission port.
    ''' </summary>
    Enum SslMode
        None = 0
        Implicit = 1
        Explicit = 2
    End Enum
#End Region

#Region "Delegates Definitions"
    ''' <summary>
    ''' The callback receives the CDataCallback object ByRef, so it can read the stage and grain
    ''' list and could even replace the object. It returns a Boolean to its caller.
    ''' CGlobalSettings.Callback is the field that holds one.
    ''' </summary>
    Delegate Function TPCallback(ByRef cbData As CDataCallback) As Boolean
#End Region

#Region "General API call interfaces"
    ''' <summary>
    ''' The main API method with the global settings object.
    ''' </summary>
    ''' <param name="gs">Global settings</param>
    Sub Init(Optional gs As CGlobalSettings = Nothing)

    ''' <summary>
    ''' Release the global settings and can call the garbage collector
    ''' </summary>
    Sub Release()

    ''' <summary>
    ''' Get information about the document.
    ''' </summary>
    ''' <param name="dataExchange">Container for the input and output data.</param>
    ''' <returns></returns>
    Function GetDocInfo(ByRef dataExchange As GetInfo_DataExchange) As Utils.RC

    ''' <summary>
    ''' Deprecated function name.
    ''' </summary>
    Function GetFileInfo(ByRef dataExchange As GetInfo_DataExchange) As Utils.RC

    ''' <summary>
    ''' Main method with the source file as input and result file as out put.
    ''' 1. Copy the input file. 
    ''' 2. Perform the per page editing actions.
    ''' 2. Save the edited result to the (vector or raster) file.
    ''' 3. Save result to out folder
    ''' </summary>
    ''' <param name="dataExchange">Contains Input parameters (source file path, CSaveSettings objects, list of CPerPageaction). And output {Saved result file(s)}</param>
    ''' <returns>RC Result enumeration</returns>
    Function ConvertFile(ByRef dataExchange As Convert_DataExchange) As Utils.RC

    ''' <summary>
    ''' Test documents for the embedded files (EmbeddedFiles, AttachedFiles, Attachments)
    ''' If the document contains the embedded files - extract files to the out folder.
    ''' </summary>
    ''' <param name="dataExchange">Contains Input parameters (source file path, out folder). And output (list of extracted files). Embedded files extracted and saved to the out folder.</param>
    ''' <returns>RC Result enumeration</returns>
    Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange) As Utils.RC


    ''' <summary>
    ''' Get information about the helper.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="dataExchange"></param>
    ''' <returns></returns>
    Function GetHelperInfo(id As EHelperID, ByRef dataExchange As CHelperInfo) As Utils.RC

#End Region

#Region "Convert & Convert2"
    ''' <summary>
    ''' Performs the OCR of the file.
    ''' </summary>
    ''' <param name="dataExchange">Contains input: src path and OCR params, output - out file list and result sign.</param>
    ''' <returns></returns>
    Function OCRFile(ByRef dataExchange As OCR_DataExchange) As Utils.RC
#End Region

#Region "Print"
    ''' <summary>
    ''' Print the file
    ''' </summary>
    ''' <param name="dataExchange">Contains input: src path, Pring settings, |- </param>
    ''' <returns></returns>
    Function PrintFile(ByRef dataExchange As Print_DataExchange) As Utils.RC
#End Region

#Region "Combine & Collage"
    ''' <summary>
    ''' Combine input files together and save as out file
    ''' </summary>
    ''' <param name="dataExchange">Input: file list, out file path. Output: out file path and result sign.</param>
    ''' <returns>RC</returns>
    Function CombineFilesList(ByRef dataExchange As Combine_DataExchange) As Utils.RC

    ''' <summary>
    ''' Collage input files together and save as out file
    ''' </summary>
    ''' <param name="dataExchange">Input: file list, out file path. Output: out file path and result sign.</param>
    ''' <returns>RC</returns>
    Function CollageFilesList(ByRef dataExchange As Collage_DataExchange) As Utils.RC

#End Region

#Region "Get list, print list t.p."
    ''' <summary>
    ''' Process the FilesList.ini and create list of existing files.
    ''' </summary>
    ''' <param name="dataExchange">Contains input: ini file path. Output: list of files.</param>
    ''' <returns>RC</returns>
    Function GetFilesList(ByRef dataExchange As ITaskProc.GetList_DataExchange) As Utils.RC

    ''' <summary>
    ''' Process the PrintList.ini and create queue of print of the files.
    ''' </summary>
    ''' <param name="dataExchange">Contains input: ini file path. Output: list printed files and etc.</param>
    ''' <returns>RC</returns>
    Function PrintFiles(ByRef dataExchange As ITaskProc.PrintList_DataExchange) As Utils.RC

#End Region

#Region "IMAP"
    ''' <summary>
    ''' Connection to IMAP server by the credentials.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection string, root dir, listing mode)</param>
    ''' <returns></returns>
    Function CheckIMAPConnection(ByRef dataExchange As IMAP_CheckConnection_DataExchange) As Utils.RC

    ''' <summary>
    ''' Get the folders list from the IMAP server.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection string, root dir, listing mode).
    ''' Requested information (recurse or not). Result - list of serfer folders for processing</param>
    ''' <returns></returns>
    Function GetIMAPFoldersList(ByRef dataExchange As IMAP_FoldersList_DataExchange) As Utils.RC

    ''' <summary>
    ''' Get the messages list from the IMAP server.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection string, root dir, listing mode, recurse or not).
    ''' Requested information: only unread messages, arrived since, arrived before, from contains something, subject contains something.
    ''' No body search.
    ''' Result - List of messages (unique id, subject, from, has attachement is recent is seen length date)</param>
    ''' <returns></returns>
    Function GetIMAPMessagesList(ByRef dataExchange As IMAP_MessagesList_DataExchange) As Utils.RC

    ''' <summary>
    ''' Get messages from the IMAP server. Output messages as the tiff files. Include or not the attachements.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection string, root dir, listing mode, recurse or not).
    ''' Output folder. Overwrite mode. Keep unread or mark as read.
    ''' List of messages to be extracted.</param>
    ''' <returns></returns>
    Function GetIMAPMessages(ByRef dataExchange As IMAP_Messages_DataExchange) As Utils.RC

    ''' <summary>
    ''' Makes some action with the messages on the IMAP server.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection string, root dir, listing mode, recurse or not).
    ''' List of messages folders and actions to be performed on them.</param>
    ''' <returns></returns>
    Function DoIMAPMessageActions(ByRef dataExchange As IMAP_MessagesActions_DataExchange) As Utils.RC

#End Region

#Region "POP3"
    ''' <summary>
    ''' Connection to POP3 server by the credentials.
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection port, host name)</param>
    ''' <returns></returns>
    Function CheckPOP3MailBoxSettings(ByRef dataExchange As POP3_CheckMailBoxSettings_DataExchange) As Utils.RC

    ''' <summary>
    ''' Get list of messages from the POP3 server
    ''' </summary>
    ''' <param name="dataExchange">Credentials and connection settings (User name, password, auth mode, ssl mode, connection port, host name) and filters.</param>
    ''' <returns></returns>
    Function GetPOP3MessageInfoList(ByRef dataExchange As POP3_MessageInfoList_DataExchange) As Utils.RC

    ''' <summary>
    ''' The exchange adds filters, an output folder, an overwrite rule and a set of message unique
    ''' IDs to the POP3 connection fields. Its saOutFilesList holds CMessageFileData entries, which
    ''' can carry a message ID next to the file data.
    ''' </summary>
    Function GetPOP3Messages(ByRef dataExchange As POP3_Messages_DataExchange) As Utils.RC

    ''' <summary>
    ''' Apart from the connection fields, the exchange holds only a HashSet of unique IDs, so each
    ''' ID appears once however often it was added.
    ''' </summary>
    Function DeletePOP3Messages(ByRef dataExchange As POP3_MessagesDelete_DataExchange) As Utils.RC

#End Region

#Region "Certificates and encryption"
    ''' <summary>
    ''' PDFSign_DataExchange starts its helperID at EHelperID.ABCPDF rather than Unknown. Its
    ''' signData field may hold a CCertData or either of its image and text subclasses.
    ''' </summary>
    Function SignFile(ByRef dataExchange As PDFSign_DataExchange) As Utils.RC
#End Region

    ''' <summary>
    ''' On top of the CDataExchange fields, the exchange holds only a mode and three page counters,
    ''' all starting at zero.
    ''' </summary>
    Function GetDocToBePrintedInfo(ByRef dataExchange As GetToBePrintedInfo_DataExchange) As Utils.RC


#Region "FTP Client"
    ''' <summary>
    ''' Fills itemsList with CFTPItemData entries. Each entry can hold its own subitemsList, so a
    ''' listing with bRecurseSubFolders set can form a tree.
    ''' </summary>
    Function GetFTPItemsList(ByRef dataExchange As FTP_ItemsList_DataExchange) As Utils.RC
    ''' <summary>
    ''' Each CFTPItem supplies a mask, an output folder, a copy-or-move method, a traversal mode and
    ''' an overwrite rule. The exchange itself also has an sOutFolder.
    ''' </summary>
    Function GetFTPItems(ByRef dataExchange As FTP_Items_DataExchange) As Utils.RC
    ''' <summary>
    ''' Same result shape as GetFTPItemsList. The SFTP exchange has no ssl or transfer-mode fields
    ''' and carries a Tp_FtpSettings object in fts instead.
    ''' </summary>
    Function GetSFTPItemsList(ByRef dataExchange As SFTP_ItemsList_DataExchange) As Utils.RC
    Function GetSFTPItems(ByRef dataExchange As SFTP_Items_DataExchange) As Utils.RC
    ''' <summary>
    ''' Each CFTPUploadItem pairs a local file mask with a directory on the server.
    ''' </summary>
    Function UploadFTPItems(ByRef dataExchange As FTP_UploadItems_DataExchange) As Utils.RC
    Function UploadSFTPItems(ByRef dataExchange As SFTP_UploadItems_DataExchange) As Utils.RC
#End Region

#Region "SMTP Client"
    ''' <summary>
    ''' The exchange does not derive from CDataExchange. It carries the server, port, SSL mode,
    ''' credentials or access token, a sender address and a list of CMSGItemData messages.
    ''' </summary>
    Function SendSMTPMessages(ByRef dataExchange As SMTP_SendMessages_DataExchange) As Utils.RC
#End Region

#Region "HTTP Client"
    ''' <summary>
    ''' Takes the same exchange type as SendSMTPMessages, so one populated object can serve both
    ''' calls.
    ''' </summary>
    Function CheckSMTPConnection(ByRef dataExchange As SMTP_SendMessages_DataExchange) As Utils.RC
#End Region

    ''' <summary>
    ''' itemsList may mix CStringTobeUploaded and CFileTobeUploaded entries through their shared
    ''' base class. The exchange has serverReturn for raw bytes and errorDetails for text.
    ''' </summary>
    Function UploadHTTPItems(ByRef dataExchange As HTTP_Upload_DataExchange) As Utils.RC

    ''' <summary>
    ''' Holds the implementer's CLoadingSettings, the string-keyed dictionary of helper options
    ''' defined near the end of the interface.
    ''' </summary>
    Property LoadingSettings As CLoadingSettings

    ''' <summary>
    ''' Dispose has an empty body, so placing an instance in a Using block releases nothing.
    ''' </summary>
    Class CDataCallback
        Implements IDisposable


        ''' <summary>
        ''' The members are implicitly 0 to 4. Because BeginDoc is 0, the ps field below starts as
        ''' BeginDoc.
        ''' </summary>
        Enum EProcStage
            BeginDoc
            EndDoc
            StartGrain
            InProcess
            Alive
        End Enum

        ''' <summary>
        ''' nTotal starts at -1 while nActual starts at 0. bProgressIsValid is declared without a
        ''' type, so it is an Object field holding a boxed True.
        ''' </summary>
        Class CGrain
            Public pid As EProcID
            Public duration As Decimal = 0.00
            Public nActual As Integer = 0
            Public nTotal As Integer = -1
            Public bProgressIsValid = True
        End Class


        Public ps As EProcStage
        Public grains As New List(Of CGrain)
        ''' <summary>
        ''' Starts at -1 while the grains list is still empty.
        ''' </summary>
        Public nActualGrain As Integer = -1

        Sub New()

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

#Region "Save Settings"
    ''' <summary>
    ''' Base of every save-settings class. It has no copy constructor. Its sPageRange starts as
    ''' Nothing, whereas CPerPageAction.sPageRange starts as "all".
    ''' </summary>
    MustInherit Class CSaveSettings
        Public sOutFolder As String = Nothing 'target folder path. If null - the target folder is the same as the source one
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile
        Public sPageRange As String = Nothing
        Public nPageRangeSelection As EPageRangeSelection = EPageRangeSelection.All
        Public bReverseOrder As Boolean = False
        ''' <summary>
        ''' Can hold any FileMetadataBase subclass, such as FileMetadataPdf or FileMetadataDocX.
        ''' </summary>
        Public metadataList As List(Of FileMetadataBase) = Nothing
    End Class 'CSaveSettings


    ''' <summary>
    ''' insertTo, pageCreationWidth and pageCreationHeight start at -1 and splitStep at 1; the
    ''' constructor adds nothing to these starting values.
    ''' </summary>
    MustInherit Class CMultipageSaveSettings
        Inherits CSaveSettings

        Public nMultipageMode As EMultipageMode = EMultipageMode.AsIs
        Public insertTo As Integer = -1
        Public splitStep As Integer = 1
        Public pageCreationWidth As Decimal = -1.0
        Public pageCreationHeight As Decimal = -1.0

        Sub New()
            MyBase.New()

        End Sub

    End Class

    MustInherit Class CRasterSaveSettings
        Inherits CMultipageSaveSettings

        ''' <summary>
        ''' The 300 here matches the default OCR resolution in OCR_DataExchange, while
        ''' CPageRasterize starts at 72.
        ''' </summary>
        Public nResolution As Integer = 300
        Public bUseAntialiasing As Boolean = True

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSRaster

    ''' <summary>
    ''' Adds PDF-specific switches to the multipage fields. Every new instance builds its own
    ''' Communicator.Pdf_SaveSettings through the ps initializer.
    ''' </summary>
    Class CPDFSaveSettings
        Inherits CMultipageSaveSettings

        Public bGrayScale As Boolean = False
        Public sDstPassword As String = Nothing
        Public nPDFType As PDFType = PDFType.regular
        Public bText2Curves As Boolean = False
        Public bMinSize As Boolean = False
        Public bKeepBookmarks As Boolean = True
        Public sNewFileBookmarksTitleTemplate As String = Nothing
        Public nPDFFileVersion As EPDFFileVersion = EPDFFileVersion.v13
        ''' <summary>
        ''' The name ps is reused with unrelated types in CPNGSaveSettings and CDataCallback, so
        ''' code that reads ps has to know which class it holds.
        ''' </summary>
        Public ps As TaskProcessor.Communicator.Pdf_SaveSettings = New TaskProcessor.Communicator.Pdf_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSPDF

    ''' <summary>
    ''' Like CPDFSaveSettings, it has bText2Curves and bMinSize, but the format options sit in an
    ''' Xps_SaveSettings object.
    ''' </summary>
    Class CXPSSaveSettings
        Inherits CMultipageSaveSettings

        Public xs As TaskProcessor.Communicator.Xps_SaveSettings = New TaskProcessor.Communicator.Xps_SaveSettings
        Public bText2Curves As Boolean = False
        Public bMinSize As Boolean = False

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSPDF

    ''' <summary>
    ''' Each raster format class adds one Communicator settings object, created with the instance.
    ''' The resolution and antialiasing fields come from CRasterSaveSettings.
    ''' </summary>
    Class CJPEGSaveSettings
        Inherits CRasterSaveSettings

        Public js As TaskProcessor.Communicator.Jpeg_SaveSettings = New TaskProcessor.Communicator.Jpeg_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSJPEG

    Class CBMPSaveSettings
        Inherits CRasterSaveSettings

        Public bs As TaskProcessor.Communicator.Bmp_SaveSettings = New TaskProcessor.Communicator.Bmp_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSBMP

    Class CPNGSaveSettings
        Inherits CRasterSaveSettings

        Public ps As TaskProcessor.Communicator.Png_SaveSettings = New TaskProcessor.Communicator.Png_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSPNG

    Class CGIFSaveSettings
        Inherits CRasterSaveSettings

        Public gs As TaskProcessor.Communicator.Gif_SaveSettings = New TaskProcessor.Communicator.Gif_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSGIF


    Class CTIFFSaveSettings
        Inherits CRasterSaveSettings

        ''' <summary>
        ''' The field name ts is reused in CTEXTSaveSettings with a Text_SaveSettings type.
        ''' </summary>
        Public ts As TaskProcessor.Communicator.Tiff_SaveSettings = New TaskProcessor.Communicator.Tiff_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSTIFF

    Class CDOCXSaveSettings
        Inherits CMultipageSaveSettings

        Public ds As TaskProcessor.Communicator.DocX_SaveSettings = New TaskProcessor.Communicator.DocX_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSDOCX

    Class CTEXTSaveSettings
        Inherits CMultipageSaveSettings

        Public ts As TaskProcessor.Communicator.Text_SaveSettings = New TaskProcessor.Communicator.Text_SaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSDOCX

    ''' <summary>
    ''' This class and the four after it add no fields, so they differ from each other only by type.
    ''' </summary>
    Class CXLSXSaveSettings
        Inherits CMultipageSaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSDOCX

    Class CMSGSaveSettings
        Inherits CMultipageSaveSettings

        Sub New()
            MyBase.New()

        End Sub
    End Class 'SSDOCX

    Class CPPTXSaveSettings
        Inherits CMultipageSaveSettings

        Sub New()
            MyBase.New()

        End Sub

    End Class 'SSDOCX

    Class CRTFSaveSettings
        Inherits CMultipageSaveSettings

        Sub New()
            MyBase.New()

        End Sub

    End Class 'SSDOCX

    Class CXMLSaveSettings
        Inherits CMultipageSaveSettings

        Sub New()
            MyBase.New()

        End Sub

    End Class 'SSDOCX

#End Region


#Region "CPerPageAction"
    ''' <summary>
    ''' Base of every per-page edit. The copy constructor copies the page range, the range selection
    ''' and bIgnoreAnyError, and the copy's tpobj stays Nothing. Non-watermark subclasses call the
    ''' parameterless base constructor, so they copy nothing.
    ''' </summary>
    MustInherit Class CPerPageAction
        Public sPageRange As String = "all" 'List of comma separated groups of digits and dash
        Public nPageRangeSelection As EPageRangeSelection = EPageRangeSelection.All
        Public bIgnoreAnyError As Boolean = False
        ''' <summary>
        ''' Holds a Communicator Tp_Base object. No copy constructor in this interface carries it
        ''' over.
        ''' </summary>
        Public tpobj As TaskProcessor.Communicator.Tp_Base = Nothing

        Sub New(Optional x As CPerPageAction = Nothing)
            If Not IsNothing(x) Then
                sPageRange = x.sPageRange
                nPageRangeSelection = x.nPageRangeSelection
                bIgnoreAnyError = x.bIgnoreAnyError
            End If

        End Sub
    End Class

    ''' <summary>
    ''' The constructor takes the four margins in left, top, right, bottom order and converts no
    ''' units. For example, TEXT_PageMargins in CLoadingSettings passes 25, 20, 25, 20 millimetres
    ''' through MM2Inch times 100, so left and right get the 25 and top and bottom get the 20.
    ''' </summary>
    Class CPageMargins
        Public left As Decimal
        Public top As Decimal
        Public right As Decimal
        Public bottom As Decimal
        Sub New(l As Decimal, t As Decimal, r As Decimal, b As Decimal)
            left = l
            top = t
            right = r
            bottom = b
        End Sub
    End Class

    Class CBarcodeGenData
        Public sContents As String = Nothing
        Public fmt As EBarcodeFormat = EBarcodeFormat.CODE_128
        ''' <summary>
        ''' Assigning Nothing to a Decimal gives 0, so width, height and margin start at zero.
        ''' </summary>
        Public width As Decimal = Nothing
        Public height As Decimal = Nothing
        Public margin As Decimal = Nothing
        Public bPureBarcode As Boolean = False
        Public bGS1Format As Boolean = False
        Public fontSize As Decimal = 12.0
        Public fontStyle As Drawing.FontStyle = FontStyle.Regular
        Public sFontName As String = "Arial"
        Public clrBackground As Color = Color.White
        Public clrForeground As Color = Color.Black
        ''' <summary>
        ''' Copies every field. The colours are Color structures and are copied by value. With no
        ''' argument, all fields keep their initial values, such as CODE_128 and Arial at size 12.
        ''' </summary>
        Sub New(Optional x As CBarcodeGenData = Nothing)
            If Not IsNothing(x) Then
                sContents = x.sContents
                fmt = x.fmt
                width = x.width
                height = x.height
                margin = x.margin
                bPureBarcode = x.bPureBarcode
                bGS1Format = x.bGS1Format
                fontSize = x.fontSize
                fontStyle = x.fontStyle
                sFontName = x.sFontName
                clrBackground = x.clrBackground
                clrForeground = x.clrForeground
            End If
        End Sub
    End Class

#Region "CPerPageWatermark"
    ''' <summary>
    ''' width and height start at -1, the offsets start at 0 in points100, and the rotation angle is
    ''' an Integer whose direction is held separately in rotDirection.
    ''' </summary>
    MustInherit Class CPerPageWatermark
        Inherits CPerPageAction

        Public bIgnoreHardMarginsOnPage As Boolean = False
        Public bZOrderForeground As Boolean = True
        Public nRotAngleGrad As Integer = 0

        Public rotDirection As ERotationDirection = ERotationDirection.Clockwise
        Public offsetSizeUnit As EUnitMeasure = EUnitMeasure.points100
        Public horOffset As Decimal = 0.0
        Public verOffset As Decimal = 0.0
        Public width As Decimal = -1
        Public height As Decimal = -1
        Public nHorPosition As EHAlign = EHAlign.Right
        Public nVertPosition As EVAlign = EVAlign.Bottom
        Public sURL As String = Nothing

        ''' <summary>
        ''' First lets CPerPageAction copy the page range and error flag, then copies every
        ''' watermark field listed here, including sURL.
        ''' </summary>
        Sub New(Optional x As CPerPageWatermark = Nothing)
            MyBase.New(x)
            If Not IsNothing(x) Then
                bIgnoreHardMarginsOnPage = x.bIgnoreHardMarginsOnPage
                bZOrderForeground = x.bZOrderForeground
                nRotAngleGrad = x.nRotAngleGrad
                rotDirection = x.rotDirection
                offsetSizeUnit = x.offsetSizeUnit
                horOffset = x.horOffset
                verOffset = x.verOffset
                width = x.width
                height = x.height
                nVertPosition = x.nVertPosition
                nHorPosition = x.nHorPosition
                sURL = x.sURL
            End If
        End Sub
    End Class 'CPerPageWatermark

    MustInherit Class CImageOnPageWatermarkBase
        Inherits CPerPageWatermark

        Public setOpacity As Boolean = False
        Public opacity As Integer = 100
        ''' <summary>
        ''' The default of 10 is a percentage value, not a fraction.
        ''' </summary>
        Public imageSizePercentOfPageSize As Decimal = 10 '(e.g. 10%)

        Sub New(Optional x As CImageOnPageWatermarkBase = Nothing)
            MyBase.New(x)
            If Not IsNothing(x) Then
                setOpacity = x.setOpacity
                opacity = x.opacity
                imageSizePercentOfPageSize = x.imageSizePercentOfPageSize
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The copy constructor copies only sImageFilePath. embedImage, embeddedImageData and
    ''' PrepareWatermark stay at their initial values in the copy.
    ''' </summary>
    Class CImageFileOnPageWatermark
        Inherits CImageOnPageWatermarkBase

        Public sImageFilePath As String = Nothing
        Public embedImage As Boolean = False
        Public embeddedImageData As Byte() = Nothing 'NOT FOR JSON SERIALIZATION
        ''' <summary>
        ''' A function that receives this watermark and a Utils.MacrosWrapper and returns a Boolean.
        ''' It starts as Nothing.
        ''' </summary>
        Public PrepareWatermark As Func(Of CImageFileOnPageWatermark, Utils.MacrosWrapper, Boolean) = Nothing 'NOT FOR JSON SERIALIZATION

        Sub New(Optional x As CImageFileOnPageWatermark = Nothing)
            MyBase.New(x)
            If Not IsNothing(x) Then
                sImageFilePath = x.sImageFilePath
            End If
        End Sub
    End Class 'CaddImageOnPageWatermark

    Class CBarcodeOnPageWatermark
        Inherits CImageOnPageWatermarkBase

        Public bcGenData As CBarcodeGenData = Nothing

        ''' <summary>
        ''' Creates a new CBarcodeGenData for the copy, so later changes to one object's barcode
        ''' data do not touch the other. If the source's bcGenData is Nothing, the copy gets a
        ''' default CBarcodeGenData rather than Nothing.
        ''' </summary>
        Sub New(Optional x As CBarcodeOnPageWatermark = Nothing)
            MyBase.New(x)
            If Not IsNothing(x) Then
                bcGenData = New CBarcodeGenData(x.bcGenData)
            End If
        End Sub
    End Class 'CaddBarcodeOnPageWatermark
#End Region

#Region "CTextOnPageWatermark"
    ''' <summary>
    ''' fontColor and backColor are declared without a type, so they are Object fields holding boxed
    ''' Color values. The copy constructor shares lFont by reference, while the other fields are
    ''' plain values or strings.
    ''' </summary>
    MustInherit Class CTextOnPageWatermarkBase
        Inherits CPerPageWatermark

        Public sTemplate As String = Nothing
        Public lFont As CLogFont = Nothing
        Public sFontName As String = "Arial"
        Public fontSize As Decimal = 0
        Public fontSizeUnit As EUnitMeasure = EUnitMeasure.points72
        Public fontColor = Color.Black
        Public backColor = Color.White
        Public lineSpacing As Decimal = 3 '% of of the font height
        Public underline As Boolean = False

        Sub New(Optional x As CTextOnPageWatermarkBase = Nothing)
            MyBase.New(x)
            If Not IsNothing(x) Then
                sTemplate = x.sTemplate
                lFont = x.lFont
                sFontName = x.sFontName
                fontSize = x.fontSize
                fontSizeUnit = x.fontSizeUnit
                fontColor = x.fontColor
                backColor = x.backColor
                lineSpacing = x.lineSpacing
                underline = x.underline
            End If
        End Sub
    End Class 'CaddTextOnPageWatermark

    ''' <summary>
    ''' Adds nothing to its base; CTextOnPageAnnotation below has the same shape, so the two differ
    ''' only by type.
    ''' </summary>
    Class CTextOnPageWatermark
        Inherits CTextOnPageWatermarkBase
        Sub New(Optional x As CTextOnPageWatermark = Nothing)
            MyBase.New(x)
        End Sub
    End Class 'CaddTextOnPageWatermark
    ''' <summary>
    ''' A text printed on each sheet (Tp_PrintTextWatermark): font, brushes, turn, place and offset
    ''' in the host's terms.
    ''' </summary>
    Class CPrintTextWatermark
        Public sTemplate As String = Nothing
        Public sFontName As String = "Arial"
        Public nFontSize As Integer = 10
        ''' <summary>
        ''' Starts as the shared Brushes.Black instance. SetFontBrush replaces it with a new
        ''' SolidBrush.
        ''' </summary>
        Public fontBrush As Brush = Brushes.Black
        Public backgroundBrush As Brush = Nothing
        Public nRotAngle As Integer = 0
        ''' <summary>
        ''' Both positions start at Utils.Position.super, which is not the EHAlign or EVAlign used
        ''' by CPerPageWatermark.
        ''' </summary>
        Public nHorPosition As Utils.Position = Utils.Position.super
        Public nVertPosition As Utils.Position = Utils.Position.super
        Public nHorOffset As Integer = 0
        Public nVerOffset As Integer = 0
        Public bIgnoreHardMarginsOnPage As Boolean = False

        ''' <summary>
        ''' Each call creates a new SolidBrush and drops the reference to the previous one.
        ''' </summary>
        Public Sub SetFontBrush(c As Color)
            fontBrush = New SolidBrush(c)
        End Sub

        ''' <summary>A fully transparent colour leaves the background unpainted.</summary>
        Public Sub SetBackgroundBrush(c As Color)
            ' Color.Transparent has an alpha of 0 and yields Nothing, while any alpha from 1 to
            ' 255, for example Color.FromArgb(128, Color.Yellow), yields a SolidBrush.
            backgroundBrush = If(c.A = 0, Nothing, New SolidBrush(c))
        End Sub
    End Class

#End Region
#Region "CaddTextOnPageAnnotation"
    Class CTextOnPageAnnotation
        Inherits CTextOnPageWatermarkBase

        Sub New(Optional x As CTextOnPageAnnotation = Nothing)
            MyBase.New(x)
        End Sub

    End Class
#End Region
#Region "PageAutoRotate"
    Class CPageAutoRotate
        Inherits CPerPageAction

        ''' <summary>
        ''' Starts at AsInDocument and clockwise rotation.
        ''' </summary>
        Public nOrientation As EPageOrientation = EPageOrientation.AsInDocument
        Public bClockwiseRotation As Boolean = True
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageRotate"
    Class CPageRotate
        Inherits CPerPageAction

        Public angle As Decimal = 0.0
        Public interpolate As Boolean = True
        ''' <summary>
        ''' ULong.MaxValue has every bit set, and CPageAutoCrop uses the same starting value.
        ''' </summary>
        Public backgroundColor As ULong = ULong.MaxValue
        Public bClockwiseRotation As Boolean = True

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageSplit"
    Class CPageSplit
        Inherits CPerPageAction
        ''' <summary>
        ''' Both part counts start at 0.
        ''' </summary>
        Public nHorParts As Integer = 0
        Public nVertParts As Integer = 0
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PagePainter"
    Class CPagePainter
        Inherits CPerPageAction
        ''' <summary>
        ''' cmd is a bare Integer that starts at 0. Position and size use units, which starts in
        ''' percents.
        ''' </summary>
        Public cmd As Integer = 0
        Public units As EUnitMeasure = EUnitMeasure.percents
        Public x As Decimal = 0.0
        Public y As Decimal = 0.0
        Public width As Decimal = 0.0
        Public height As Decimal = 0.0
        Public roundRadius As Decimal = 0.0
        Public penWidth As Decimal = 1.0
        ''' <summary>
        ''' The pen colour starts at &amp;HFF000000 (only the top byte set) and the brush colour at
        ''' UInt32.MaxValue (all bits set). These are 32-bit values, while CPageRotate and
        ''' CPageAutoCrop use 64-bit ULong colours, and ULong.MaxValue is too large to convert to a
        ''' UInt32 without overflow.
        ''' </summary>
        Public penColor As UInt32 = &HFF000000UI
        Public brushColor As UInt32 = UInt32.MaxValue
        Public bZOrderForeground As Boolean = True
        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region
#Region "PageResize"
    Class CPageResize
        Inherits CPerPageAction

        Public width As Decimal = 0
        Public height As Decimal = 0
        Public units As EUnitMeasure = EUnitMeasure.percents
        ''' <summary>
        ''' Starts at the GDI+ HighQualityBicubic interpolation mode.
        ''' </summary>
        Public nScaleMethod As Drawing2D.InterpolationMode = InterpolationMode.HighQualityBicubic
        ''' <summary>
        ''' Assigning Nothing gives Utils.FitMode its type's default value.
        ''' </summary>
        Public nFitMode As Utils.FitMode = Nothing

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageCropMargings"
    Class CPageCropMargins
        Inherits CPerPageAction

        ''' <summary>
        ''' The four margins start at 0 in percents.
        ''' </summary>
        Public left As Decimal = 0.0
        Public top As Decimal = 0.0
        Public right As Decimal = 0.0
        Public bottom As Decimal = 0.0
        Public units As EUnitMeasure = EUnitMeasure.percents
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageCanvasRectangle"
    Class CPageCanvasRectangle
        Inherits CPerPageAction

        ''' <summary>
        ''' Assigning Nothing to a RectangleF gives an all-zero rectangle, equal to
        ''' RectangleF.Empty.
        ''' </summary>
        Public rect As RectangleF = Nothing
        Public units As EUnitMeasure = EUnitMeasure.percents
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageAutoCrop"
    Class CPageAutoCrop
        Inherits CPerPageAction

        Public backgroundColor As ULong = ULong.MaxValue
        ''' <summary>
        ''' tolerance starts at 0 and the render resolution at 100.
        ''' </summary>
        Public tolerance As Decimal = 0.0
        Public nPDFPageRenderResolution As Integer = 100
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region
#Region "PageMirror"
    Class CPageMirror
        Inherits CPerPageAction

        ''' <summary>
        ''' flip is a bare Integer that starts at 1.
        ''' </summary>
        Public flip As Integer = 1
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region

#Region "PageGrayscale"
    Class CPageGrayscale
        Inherits CPerPageAction

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region

#Region "PageSharpen"
    Class CPageSharpen
        Inherits CPerPageAction

        ''' <summary>
        ''' radius is a Double that starts at 5, amount an Integer at 100 and threshold an Integer
        ''' at 3.
        ''' </summary>
        Public radius As Double = 5
        Public amount As Integer = 100
        Public threshold As Integer = 3

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region

#Region "PageLevels"
    Class CPageLevels
        Inherits CPerPageAction

        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region

#Region "PageContrast"
    Class CPageContrast
        Inherits CPerPageAction

        ''' <summary>
        ''' Automatic contrast starts switched on with a percent of 0.
        ''' </summary>
        Public autoContrast As Boolean = True
        Public percent As Double = 0
        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region

#Region "PageGamma"
    Class CPageGamma
        Inherits CPerPageAction

        ''' <summary>
        ''' percent starts at 1, not 100, and CPageBrightness uses the same starting value.
        ''' </summary>
        Public percent As Double = 1
        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region

#Region "Page brightness"
    Class CPageBrightness
        Inherits CPerPageAction

        Public percent As Double = 1
        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region

#Region "PageSmoothingNoise"
    Class CPageSmoothingNoise
        Inherits CPerPageAction

        ''' <summary>
        ''' type is a bare Integer that starts at 0.
        ''' </summary>
        Public type As Integer = 0
        Sub New()
            MyBase.New()
        End Sub

    End Class
#End Region

#Region "PageBinaryThreshold"
    Class CPageBinaryThreshold
        Inherits CPerPageAction

        ''' <summary>
        ''' Being a Byte, the threshold can only range from 0 to 255, and it starts at 127.
        ''' </summary>
        Public threshold As Byte = 127
        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region


#Region "CInsertEmptyPages"
    ''' <summary>
    ''' The parameterless constructor leaves every field at its initial value.
    ''' </summary>
    Class CPageSizeToInsert 'the page will be insert BEFORE page with index nPageIndex 
        Public bUseExistingPageSize As Boolean = False  'Use the page size from the existing page
        Public nExistingPageIndex As Integer = 0
        ''' <summary>
        ''' Assigning Nothing to a SizeF gives a 0 by 0 size.
        ''' </summary>
        Public userDefined As SizeF = Nothing

        Sub New()

        End Sub

    End Class

    Class CInsertEmptyPages
        Inherits CPerPageAction

        ''' <summary>
        ''' Starts as Nothing, so a caller must create the dictionary before adding to it. Because
        ''' keys are unique, several pages inserted at one index go into that key's single list.
        ''' </summary>
        Public pagesToInsert As Dictionary(Of Integer, List(Of CPageSizeToInsert)) = Nothing

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region

#Region "PageRasterize"
    Class CPageRasterize
        Inherits CPerPageAction

        ''' <summary>
        ''' Starts at JPEG quality 75 and 72 dpi, well below the 300 dpi default of
        ''' CRasterSaveSettings.
        ''' </summary>
        Public nJPEGQuality As Integer = 75
        Public nResolution As Integer = 72
        Public bUseAntialiasing As Boolean = True
        Sub New()
            MyBase.New()
        End Sub
    End Class
#End Region

#End Region

#Region "CPrinter"
    ''' <summary>
    ''' The default of one page across and one down puts a single page on each sheet, framed by a
    ''' rectangle drawn with the frame brush.
    ''' </summary>
    Class CPagesCollage
        Public nHorPagesOnTheSheet As Integer = 1
        Public nVerPagesOnTheSheet As Integer = 1
        Public horSpace As Decimal = 0.5 'in % of the total document width
        Public verSpace As Decimal = 0.5 'in % of the total document height
        Public bDrawFrameRect As Boolean = True
        ''' <summary>
        ''' Starts as the shared Brushes.Black instance, cast to SolidBrush.
        ''' </summary>
        Public sbFrameRectBrush As SolidBrush = CType(Brushes.Black, SolidBrush)
        Public printInWatermarks As List(Of CPerPageWatermark) = Nothing


        ''' <summary>
        ''' With Nothing, every field keeps its initial value. Otherwise the numbers and flags are
        ''' copied, the brush is rebuilt from its colour, and the watermark list is rebuilt.
        ''' </summary>
        Sub New(Optional pc As CPagesCollage = Nothing)
            If Not IsNothing(pc) Then
                nHorPagesOnTheSheet = pc.nHorPagesOnTheSheet
                nVerPagesOnTheSheet = pc.nVerPagesOnTheSheet
                horSpace = pc.horSpace
                verSpace = pc.verSpace
                bDrawFrameRect = pc.bDrawFrameRect
                ' The copy gets its own SolidBrush of the same colour. This line needs the
                ' source's sbFrameRectBrush to be non-Nothing, because reading .Color on Nothing
                ' throws.
                sbFrameRectBrush = New SolidBrush(pc.sbFrameRectBrush.Color)

                If Not IsNothing(pc.printInWatermarks) Then
                    printInWatermarks = New List(Of CPerPageWatermark)
                    ' The list is new, but its entries are the same watermark objects, so changing
                    ' a watermark inside the copy also changes it for the source.
                    For Each wtmk In pc.printInWatermarks
                        printInWatermarks.Add(wtmk)
                    Next
                End If
            End If
        End Sub
    End Class

    Class CPrintSettings
        Public sPrinterName As String = Nothing
        Public nColorMode As EPrinterColorMode = EPrinterColorMode.AsInPrinter
        Public bPrintAsImage As Boolean = False
        Public bVectorizeText As Boolean = False

        Public sPageRange As String = Nothing
        Public nPageRangeSelection As EPageRangeSelection = EPageRangeSelection.All
        Public nReverseOrder As EPrintOrder = EPrintOrder.Direct
        Public nCollate As ECollationMode = ECollationMode.ByDocuments
        Public nCopies As Integer = 1
        Public nPageOrientation As EPageOrientation = EPageOrientation.AsInDocument

        Public nDuplexMode As EDuplexMode = EDuplexMode.AsInPrinter
        ''' <summary>
        ''' Both fields are Integers, so they can carry a printer's own paper or tray number as well
        ''' as the negative markers. Both start at PageSizeBased (-2).
        ''' </summary>
        Public nPaperSizeID As Integer = EPaperSizeId.PageSizeBased 'PageSizeBased
        Public nSourceTrayID As Integer = ESourceTrayId.PageSizeBased 'PageSizeBased 
        ''' <summary>
        ''' TrayIDForPages and ColorModeForPages start as empty dictionaries. The copy constructor
        ''' adds the source entries into these fresh instances, so the copy and the source never
        ''' share a dictionary.
        ''' </summary>
        Public TrayIDForPages As New Dictionary(Of String, Integer)
        Public ColorModeForPages As New Dictionary(Of String, EPrinterColorMode)

        Public nResolutionID As Integer = EPrinterResolution.AsInPrinter
        Public nAutoRotate As EAutoRotation = EAutoRotation.Clockwise
        Public nVerAlign As EVAlign = EVAlign.Center
        Public nHorAlign As EHAlign = EHAlign.Center
        Public nScaleMode As EScaleMode = EScaleMode.Shrink
        Public nZoomPercent As Integer = 100
        Public nHorOffset As Integer = 0
        Public nVerOffset As Integer = 0
        Public printInWatermarks As List(Of CPerPageWatermark) = Nothing
        Public bDisplayPrintArea As Boolean = False
        Public bPrintCutMarks As Boolean = False
        Public bOverprint As Boolean = False
        ''' <summary>
        ''' Starts as a default one-by-one collage.
        ''' </summary>
        Public PagesCollage As New CPagesCollage(Nothing)
        Public m_nStaplingMode As EStapling = (EStapling.AsInPrinter)
        Public m_nPageMediaType As EPageMediaType = (EPageMediaType.AsInPrinter)

        ''' <summary>
        ''' Starts at 0.
        ''' </summary>
        Public m_nPagesPerPrintJob As Integer = 0


        ''' <summary>
        ''' Passing Nothing gives an object with all initial values, which is what CListItemData
        ''' relies on. Otherwise scalar fields are copied, the dictionaries get their own entries,
        ''' and PagesCollage is rebuilt through its own copy constructor.
        ''' </summary>
        Sub New(Optional ps As CPrintSettings = Nothing)
            If Not IsNothing(ps) Then
                sPrinterName = ps.sPrinterName
                nColorMode = ps.nColorMode
                bPrintAsImage = ps.bPrintAsImage
                bVectorizeText = ps.bVectorizeText

                sPageRange = ps.sPageRange
                nPageRangeSelection = ps.nPageRangeSelection
                nReverseOrder = ps.nReverseOrder
                nCollate = ps.nCollate
                nCopies = ps.nCopies
                nPageOrientation = ps.nPageOrientation

                nDuplexMode = ps.nDuplexMode
                nPaperSizeID = ps.nPaperSizeID
                nSourceTrayID = ps.nSourceTrayID

                If Not IsNothing(ps.TrayIDForPages) Then
                    ' Dictionary.Add throws on a duplicate key, but the target starts empty and
                    ' the source keys are unique, so copying cannot hit one.
                    For Each kvp In ps.TrayIDForPages
                        TrayIDForPages.Add(kvp.Key, kvp.Value)
                    Next
                End If

                nResolutionID = ps.nResolutionID
                nAutoRotate = ps.nAutoRotate
                nVerAlign = ps.nVerAlign
                nHorAlign = ps.nHorAlign
                nScaleMode = ps.nScaleMode
                nZoomPercent = ps.nZoomPercent
                nHorOffset = ps.nHorOffset
                nVerOffset = ps.nVerOffset


                If Not IsNothing(ps.printInWatermarks) Then
                    printInWatermarks = New List(Of CPerPageWatermark)
                    ' Only the list is new; the watermark objects are shared with the source.
                    For Each wtmk In ps.printInWatermarks
                        printInWatermarks.Add(wtmk)
                    Next
                End If
                bDisplayPrintArea = ps.bDisplayPrintArea
                bPrintCutMarks = ps.bPrintCutMarks
                bOverprint = ps.bOverprint
                ' If the source's PagesCollage is Nothing, the copy still gets a default collage.
                PagesCollage = New CPagesCollage(ps.PagesCollage)
                m_nStaplingMode = ps.m_nStaplingMode
                m_nPageMediaType = ps.m_nPageMediaType
                If Not IsNothing(ps.ColorModeForPages) Then
                    For Each kvp In ps.ColorModeForPages
                        ColorModeForPages.Add(kvp.Key, kvp.Value)
                    Next
                End If
                m_nPagesPerPrintJob = ps.m_nPagesPerPrintJob

            End If
        End Sub
    End Class
#End Region

#Region "Data Exchange"

    ''' <summary>
    ''' Base of the single-file exchanges. Because saPassword is a HashSet, adding the same password
    ''' twice keeps one entry.
    ''' </summary>
    Class CDataExchange
        Public sFile As String = Nothing
        Public saPassword As New HashSet(Of String)()

        ''' <summary>
        ''' The copy constructor does not copy this field, so a copy starts with Nothing.
        ''' </summary>
        Public jobIniFile As IniFile = Nothing
        Public mw As Utils.MacrosWrapper = New Utils.MacrosWrapper()
        ''' <summary>
        ''' The copy constructor does not carry this flag, so every copy starts at True whatever the
        ''' source held.
        ''' </summary>
        Public bCanTryAnotherHelper As Boolean = True
        Public bStartNewPrintSession As Boolean = False

        ''' <summary>
        ''' Copies the file path, each password into a new set, a Clone of mw and
        ''' bStartNewPrintSession. The source's saPassword and mw must not be Nothing, because
        ''' iterating over Nothing or calling Clone on it throws.
        ''' </summary>
        Sub New(Optional dataExchange As CDataExchange = Nothing)
            If Not IsNothing(dataExchange) Then
                sFile = dataExchange.sFile
                For Each pswd In dataExchange.saPassword
                    saPassword.Add(pswd)
                Next
                mw = dataExchange.mw.Clone
                bStartNewPrintSession = dataExchange.bStartNewPrintSession
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Carries the path of the list file plus a set of headers. The constructor copies nothing.
    ''' </summary>
    Class GetList_DataExchange
        Inherits CDataExchange

        Public headers As HashSet(Of String) = Nothing
        Public helperID As EHelperID = EHelperID.Unknown
        Public sINIFilePath As String = Nothing 'file list ini file

        Sub New()
            MyBase.New(Nothing)

        End Sub
    End Class 'GetFilesList_DataExchange

#Region "GetInfo_DataExchange"

    Class GetInfo_DataExchange
        Inherits CDataExchange

        Public helperID As EHelperID = EHelperID.Unknown
        ''' <summary>
        ''' Holds a single EGetInfoMode value, or several modes combined with Or, such as GetPages
        ''' Or GetPageSizes giving 5.
        ''' </summary>
        Public nMode As EGetInfoMode = EGetInfoMode.Undefined
        Public nPages As Integer = 0
        Public nColorPages As Integer = 0
        Public nGrayPages As Integer = 0
        Public getPageSizeUnits As EUnitMeasure = EUnitMeasure.inches
        Public sNotEmptyPages As String = Nothing
        Public saEmbeddedFilesList As New List(Of CFileData)()
        Public sPageRange As String = Nothing
        Public nFileType As EFileType = EFileType.unknown
        Public metadataList As List(Of FileMetadataBase) = Nothing
        ''' <summary>
        ''' The three percentage thresholds start at 0. The copy constructor copies only the first
        ''' two.
        ''' </summary>
        Public minColorPixelsQtyPercentThreshold As Decimal = 0
        Public minColorChannelsDifferencePercentThreshold As Decimal = 0
        Public minEmptyPagePixelsQtyPercentThreshold As Decimal = 0

        Public nPaperSheets As Integer = 0
        Public nDuplexMode As EDuplexMode = EDuplexMode.AsInPrinter


        ' INPUT for the getting the dx10           item.sPrinterName = dst file (copy of the src file)
        Public sPrinterName As String = Nothing

        ' OUTPUT for the getting the dx10
        Public pageSizesList As List(Of Tuple(Of Integer, System.Drawing.SizeF)) = Nothing

        ' INPUT for the DIR.TPP
        Public saPagesWithBarcodes As List(Of Tuple(Of Integer, List(Of String))) = Nothing
        Public naAcceptableBarcodeFormats As List(Of Integer) = Nothing
        ' OUTPUT of GetBookmarkList: the outline titles, depth first
        Public bookmarkList As List(Of String) = Nothing
        ' OUTPUT of GetColorPages: (page number, page is colour) per page counted
        Public colorInfoPageList As List(Of Tuple(Of Integer, Boolean)) = Nothing

        ''' <summary>
        ''' Copies the mode, the counters, the range, the file type, two thresholds, the sheet and
        ''' duplex values and the printer name. The embedded-file list and page sizes are rebuilt as
        ''' new objects. helperID, sNotEmptyPages, metadataList, the barcode lists and the bookmark
        ''' and colour lists are not copied.
        ''' </summary>
        Sub New(Optional dataExchange As GetInfo_DataExchange = Nothing)
            MyBase.New(dataExchange)
            If Not IsNothing(dataExchange) Then
                nMode = dataExchange.nMode
                nPages = dataExchange.nPages
                nColorPages = dataExchange.nColorPages
                nGrayPages = dataExchange.nGrayPages
                sPageRange = dataExchange.sPageRange
                nFileType = dataExchange.nFileType
                minColorPixelsQtyPercentThreshold = dataExchange.minColorPixelsQtyPercentThreshold
                minColorChannelsDifferencePercentThreshold = dataExchange.minColorChannelsDifferencePercentThreshold
                nPaperSheets = dataExchange.nPaperSheets
                nDuplexMode = dataExchange.nDuplexMode
                sPrinterName = dataExchange.sPrinterName

                ' Each CFileData is rebuilt through its copy constructor, so a CMessageFileData
                ' entry comes back as a plain CFileData. The source list must not be Nothing.
                For Each item In dataExchange.saEmbeddedFilesList
                    saEmbeddedFilesList.Add(New CFileData(item))
                Next

                If Not IsNothing(dataExchange.pageSizesList) Then
                    pageSizesList = New List(Of Tuple(Of Integer, SizeF))
                    For Each ps In dataExchange.pageSizesList
                        ' New tuples are built, so the copy's list can be edited on its own; SizeF
                        ' itself is a value type.
                        pageSizesList.Add(New Tuple(Of Integer, Drawing.SizeF)(ps.Item1, New Drawing.SizeF(ps.Item2)))
                    Next
                End If

            End If
        End Sub

    End Class 'GetFileInfo_DataExchange

    ''' <summary>
    ''' A smaller version of GetInfo_DataExchange with only a mode and three counters. Its
    ''' constructor copies nothing.
    ''' </summary>
    Class GetToBePrintedInfo_DataExchange
        Inherits CDataExchange


        Public nMode As EGetInfoMode = EGetInfoMode.Undefined
        Public nPages As Integer = 0
        Public nColorPages As Integer = 0
        Public nGrayPages As Integer = 0

        Sub New()
            MyBase.New(Nothing)

        End Sub

    End Class 'GetFileInfo_DataExchange
#End Region

    Class Convert_DataExchange
        Inherits CDataExchange
        ''' <summary>
        ''' Typed Object, so any save-settings class, or any other object, can be assigned. The
        ''' exchange itself checks nothing about it.
        ''' </summary>
        Public SaveSettings As Object = Nothing
        Public helperID As EHelperID = EHelperID.Unknown
        ''' <summary>
        ''' Created empty with each instance. Neither copy constructor carries it over, so a copy
        ''' starts with no edit operations.
        ''' </summary>
        Public EditOperationsList As New List(Of CPerPageAction)
        Public _sMessageHeader As String = Nothing
        Public lastError As String = Nothing
        Public saOutFilesList As New List(Of CFileData)()

        Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>
        ''' The argument must not be Nothing, because its fields are read without a check.
        ''' SaveSettings is shared by reference, the out-file list is rebuilt, and
        ''' EditOperationsList and lastError are not copied.
        ''' </summary>
        Sub New(dataExchange As Convert_DataExchange)
            MyBase.New(dataExchange)
            SaveSettings = dataExchange.SaveSettings
            helperID = dataExchange.helperID
            _sMessageHeader = dataExchange._sMessageHeader

            For Each item In dataExchange.saOutFilesList
                saOutFilesList.Add(New CFileData(item))
            Next
        End Sub

        ''' <summary>
        ''' Builds a conversion exchange from an OCR exchange by taking its save settings, helper
        ''' and out-file list, on top of the base fields.
        ''' </summary>
        Sub New(dataExchange As OCR_DataExchange)
            MyBase.New(dataExchange)
            SaveSettings = dataExchange.SaveSettings
            helperID = dataExchange.helperID

            For Each item In dataExchange.saOutFilesList
                saOutFilesList.Add(New CFileData(item))
            Next
        End Sub

    End Class 'ConvertFile_DataExchange

    Class Print_DataExchange
        Inherits CDataExchange

        ''' <summary>
        ''' Starts as Nothing, so printing needs a CPrintSettings assigned first.
        ''' </summary>
        Public PrintSettings As CPrintSettings = Nothing
        Public helperID As EHelperID = EHelperID.Unknown
        Public nPrintedPages As Integer = 0

        Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

    Class OCR_DataExchange
        Inherits CDataExchange

        Public nOCRResolution As Integer = 300
        Public OCRLanguages As HashSet(Of OCRLanguage) = Nothing
        Public SaveSettings As Object = Nothing
        ''' <summary>
        ''' helperID has no initializer, so it starts at 0, which is EHelperID.Word, not Unknown as
        ''' in most other exchanges.
        ''' </summary>
        Public helperID As EHelperID
        Public saOutFilesList As New List(Of CFileData)()

        ''' <summary>
        ''' OCRLanguages stays Nothing in the copy when the source has none, and otherwise gets its
        ''' own set. SaveSettings is shared by reference.
        ''' </summary>
        Public Sub New(Optional dataExchange As OCR_DataExchange = Nothing)
            MyBase.New(dataExchange)
            If Not IsNothing(dataExchange) Then
                nOCRResolution = dataExchange.nOCRResolution
                If Not IsNothing(dataExchange.OCRLanguages) Then
                    OCRLanguages = New HashSet(Of OCRLanguage)
                    For Each language In dataExchange.OCRLanguages
                        OCRLanguages.Add(language)
                    Next
                End If
                SaveSettings = dataExchange.SaveSettings
                helperID = dataExchange.helperID
                For Each item In dataExchange.saOutFilesList
                    saOutFilesList.Add(New CFileData(item))
                Next

            End If
        End Sub
    End Class

    Class Extract_DataExchange
        Inherits CDataExchange

        Public sOutFolder As String = Nothing
        ''' <summary>
        ''' Both mask sets start as Nothing rather than empty.
        ''' </summary>
        Public saAttachmentFilesIncludeMasks As HashSet(Of String) = Nothing
        Public saAttachmentFilesExcludeMasks As HashSet(Of String) = Nothing

        ''' <summary>
        ''' As in OCR_DataExchange, helperID has no initializer and starts at 0, which is
        ''' EHelperID.Word.
        ''' </summary>
        Public helperID As EHelperID
        Public saExtractedFilesList As New List(Of CFileData)()

        ''' <summary>
        ''' Only the base fields are copied. The output folder, masks and extracted list keep their
        ''' initial values.
        ''' </summary>
        Sub New(Optional dataExchange As CDataExchange = Nothing)
            MyBase.New(dataExchange)

        End Sub

    End Class 'ExtractEmbeddedFiles_DataExchange

    Class Combine_DataExchange
        Inherits CDataExchange

        ''' <summary>
        ''' The array has no initializer, so it starts as Nothing. Collage_DataExchange below has
        ''' the same fields.
        ''' </summary>
        Public saFilesList() As String
        Public SaveSettings As Object = Nothing
        Public helperID As EHelperID = EHelperID.Unknown
        Public saOutFilesList As New List(Of CFileData)()
        Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

    Class Collage_DataExchange
        Inherits CDataExchange

        Public saFilesList() As String
        Public SaveSettings As Object = Nothing
        Public helperID As EHelperID = EHelperID.Unknown
        Public saOutFilesList As New List(Of CFileData)()

        Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

#Region "PrintList_DataExchange"
    Class CListItemData
        Public sFilePath As String = Nothing
        Public PrintSettings As CPrintSettings = Nothing
        Public nPrintedPages As Integer = 0
        ''' <summary>
        ''' nSrcListItemIndex starts at -1 and printRetcode at UndefinedError until printing sets
        ''' them.
        ''' </summary>
        Public nSrcListItemIndex As Integer = -1
        Public printRetcode As Utils.RC = Utils.RC.UndefinedError
        Public fileMacros As Dictionary(Of String, String) = Nothing
        Public bStartPrintingOnFrontSide As Boolean = False

        ''' <summary>
        ''' PrintSettings is rebuilt through CPrintSettings' copy constructor, so a copy holds
        ''' default print settings even when the source held Nothing. fileMacros gets its own
        ''' dictionary when the source has one.
        ''' </summary>
        Sub New(Optional item As CListItemData = Nothing)
            If Not IsNothing(item) Then
                sFilePath = item.sFilePath
                PrintSettings = New CPrintSettings(item.PrintSettings)
                nPrintedPages = item.nPrintedPages
                nSrcListItemIndex = item.nSrcListItemIndex
                printRetcode = item.printRetcode

                If Not IsNothing(item.fileMacros) Then
                    fileMacros = New Dictionary(Of String, String)
                    For Each kvp In item.fileMacros
                        fileMacros.Add(kvp.Key, kvp.Value)
                    Next
                End If

                bStartPrintingOnFrontSide = item.bStartPrintingOnFrontSide
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Does not derive from CDataExchange. It has its own mw, and saPasswords starts as Nothing
    ''' rather than an empty set. itemsList has no initializer, so it must be created before items
    ''' are added.
    ''' </summary>
    Class PrintList_DataExchange
        Public helperID As EHelperID = EHelperID.Unknown
        Public mw As Utils.MacrosWrapper = New Utils.MacrosWrapper
        Public sPrintJobName As String = "Solid print job"
        Public CommonPrintSettings As CPrintSettings = Nothing
        Public bPrintExtraEmptyEvenPageInDuplex As Boolean = False
        Public bStartNewPrintSession As Boolean = False
        Public itemsList As List(Of CListItemData)
        Public saPasswords As HashSet(Of String) = Nothing
        Public nPrintedPages As Integer = 0
        Public nPrintedFiles As Integer = 0
    End Class
    ''' <summary>
    ''' A file list printed onto shared sheets: PrintSettings (with its PagesCollage) holds for the
    ''' whole list.
    ''' </summary>
    Class CombineAndPrintList_DataExchange
        Public helperID As EHelperID = EHelperID.Unknown
        Public mw As Utils.MacrosWrapper = New Utils.MacrosWrapper
        Public sPrintJobName As String = "Solid print job"
        ''' <summary>
        ''' Holds a single PrintSettings instead of CommonPrintSettings, and it has no flag for an
        ''' extra empty even page.
        ''' </summary>
        Public PrintSettings As CPrintSettings = Nothing
        Public bStartNewPrintSession As Boolean = False
        Public itemsList As List(Of CListItemData)
        Public saPasswords As HashSet(Of String) = Nothing
        Public nPrintedPages As Integer = 0
        Public nPrintedFiles As Integer = 0
    End Class
#End Region

#Region "Acrobat [ABCPDF]"
    Class PDFSign_DataExchange
        Inherits CDataExchange

        ''' <summary>
        ''' The only exchange here whose helperID starts at a concrete helper rather than Unknown.
        ''' </summary>
        Public helperID As EHelperID = EHelperID.ABCPDF
        Public sOutFolder As String = Nothing
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile

        Public sDstPassword As String = Nothing
        Public signData As CCertData = Nothing
        Public saOutFilesList As New List(Of CFileData)()
        Sub New()
            MyBase.New(Nothing)
        End Sub

    End Class

#End Region

#Region "IMAP"
    ''' <summary>
    ''' Base of the IMAP exchanges. It does not derive from CDataExchange and holds its own
    ''' credentials, token, server, start folder and port (starting at -1), plus text fields for
    ''' errors and warnings.
    ''' </summary>
    Class IMAP_DataExchange
        Public helperID As EHelperID = EHelperID.imapHelper

        Public sUserName As String = Nothing
        Public sPassword As String = Nothing
        Public authentication As EImapAuthentication = EImapAuthentication.Login
        Public sImapSrv As String = Nothing
        Public sImapStartFolder As String = Nothing
        Public errorDetails As String = Nothing
        Public connectionWarning As String = Nothing
        Public ssl As SslMode = SslMode.None
        Public nServerPort As Integer = -1

        Public sAccessToken As String = Nothing
    End Class

    ''' <summary>
    ''' The three counters start at 0.
    ''' </summary>
    Class CIMAPFolder
        Public sName As String = Nothing
        Public nNotSeenMessages As Integer = 0
        Public nRecentMessages As Integer = 0
        Public nTotalMessages As Integer = 0
        Sub New()

        End Sub
    End Class

    Class IMAP_FoldersList_DataExchange
        Inherits IMAP_DataExchange
        Public bRecursive As Boolean = True
        Public folderListMode As ImapFolderListMode = ImapFolderListMode.All
        ''' <summary>
        ''' Created empty with each instance, so results can be added without a Nothing check.
        ''' </summary>
        Public foldersList As List(Of CIMAPFolder) = New List(Of CIMAPFolder)
    End Class

    ''' <summary>
    ''' Inherits the folder-list fields as well as the connection fields, and adds a message count
    ''' and a Tp_IncomingEMailSettings object.
    ''' </summary>
    Class IMAP_CheckConnection_DataExchange
        Inherits IMAP_FoldersList_DataExchange
        Public messageCount As Integer = 0
        Public ims As Tp_IncomingEMailSettings = Nothing

    End Class


#Region "CMessageData"
    Class CMessageData

        Public sUniqueID As String = Nothing
        Public sSubject As String = Nothing
        Public sFrom As String = Nothing
        Public bHasAttachment As Boolean = False
        Public bIsRecent As Boolean = False
        Public bIsSeen As Boolean = False
        Public nLength As Long = 0
        ''' <summary>
        ''' Both dates start at DateTime.MinValue, so a message with no date can be told apart by
        ''' comparing against that value.
        ''' </summary>
        Public msgDate As DateTime = DateTime.MinValue
        Public msgReceivedDate As DateTime = DateTime.MinValue

        Public Sub New()
        End Sub
    End Class
#End Region
#Region "IMAP_MessagesList_DataExchange"
    Class CSearchParameter
        ''' <summary>
        ''' The string list starts as Nothing and the combining mode as eOr.
        ''' </summary>
        Public saStrings As List(Of String) = Nothing
        Public nConcatenationMode As EConcatenationMode = EConcatenationMode.eOr

    End Class
    Class IMAP_MessagesList_DataExchange
        Inherits IMAP_DataExchange

        Public bOnlyUnreadMessages As Boolean = False
        ''' <summary>
        ''' These are plain DateTime fields that start at DateTime.MinValue, whereas
        ''' MailInputFilters uses nullable dates that start with no value.
        ''' </summary>
        Public arrivedSince As DateTime = DateTime.MinValue
        Public arrivedBefore As DateTime = DateTime.MinValue
        Public sFromContains As String = Nothing
        Public sSubjectContains As String = Nothing

        Public saBodyContains As CSearchParameter = Nothing
        Public saBodyNotContains As CSearchParameter = Nothing

        Public messagesList As List(Of CMessageData) = New List(Of CMessageData)

    End Class
#End Region

#Region "IMAP_Messages_DataExchange"
    Class IMAP_Messages_DataExchange
        Inherits IMAP_DataExchange


        Public mw As Utils.MacrosWrapper = New Utils.MacrosWrapper
        Public sOutFolder As String = Nothing
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile

        ''' <summary>
        ''' A HashSet, so each unique ID is requested once however often it is added. The output
        ''' list holds CMessageFileData entries.
        ''' </summary>
        Public saMessageUniqueIDs As HashSet(Of String) = New HashSet(Of String)()
        Public saOutFilesList As List(Of CMessageFileData) = New List(Of CMessageFileData)
        Public bKeepMessageUnread As Boolean = False

    End Class

#End Region

#Region "IMAP_MessagesActions_DataExchange"
    Class CMessageAction
        Public sUniqueID As String = 0
        ''' <summary>
        ''' Has no initializer, so it starts as Nothing.
        ''' </summary>
        Public acts As Dictionary(Of EMessageAction, String)
    End Class

    Class IMAP_MessagesActions_DataExchange
        Inherits IMAP_DataExchange

        Public msgsActions As List(Of CMessageAction) = New List(Of CMessageAction)
    End Class

#End Region

#End Region

#Region "POP3"

    ''' <summary>
    ''' Every filter starts with no value: the nullable dates and hasAttachment lack a value, and
    ''' the strings and lists are Nothing. An unset hasAttachment can therefore be told apart from
    ''' an explicit False.
    ''' </summary>
    Class MailInputFilters
        Public arrivedSince? As Date = Nothing
        Public arrivedBefore? As Date = Nothing
        Public from As String = Nothing
        Public subject As String = Nothing
        Public hasTheWords As List(Of String) = Nothing
        Public doesntHaveWords As List(Of String) = Nothing
        Public hasAttachment? As Boolean = Nothing
    End Class


    ''' <summary>
    ''' Mirrors IMAP_DataExchange but uses a host name instead of a server string and start folder.
    ''' Its authentication field is typed as the IMAP enumeration.
    ''' </summary>
    Class POP3_DataExchange
        Public helperID As EHelperID = EHelperID.pop3Helper

        Public sUserName As String = Nothing
        Public sPassword As String = Nothing
        Public authentication As EImapAuthentication = EImapAuthentication.Login
        Public sHostName As String = Nothing
        Public errorDetails As String = Nothing
        Public ssl As SslMode = SslMode.None
        Public nServerPort As Integer = -1

        Public sAccessToken As String = Nothing


    End Class

    Class POP3_MessageInfoList_DataExchange
        Inherits POP3_DataExchange

        Public filters As MailInputFilters = Nothing
        Public messageInfoList As List(Of CMessageData) = New List(Of CMessageData)

    End Class

    ''' <summary>
    ''' totalMessageCount starts at 0.
    ''' </summary>
    Class POP3_CheckMailBoxSettings_DataExchange
        Inherits POP3_DataExchange
        Public totalMessageCount As Integer = 0
    End Class


    Class POP3_Messages_DataExchange
        Inherits POP3_DataExchange


        ''' <summary>
        ''' Extends the connection fields with a macros wrapper, filters, an output folder, an
        ''' overwrite rule, a set of unique IDs and an output list.
        ''' </summary>
        Public mw As Utils.MacrosWrapper = New Utils.MacrosWrapper
        Public filters As MailInputFilters = Nothing
        Public sOutFolder As String = Nothing
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile

        Public saMessageUniqueIDs As HashSet(Of String) = New HashSet(Of String)()
        Public saOutFilesList As List(Of CMessageFileData) = New List(Of CMessageFileData)


    End Class

    Class POP3_MessagesDelete_DataExchange
        Inherits POP3_DataExchange


        Public saMessageUniqueIDs As HashSet(Of String) = New HashSet(Of String)()


    End Class

#End Region

#Region "FTP"


    ''' <summary>
    ''' Base of the FTP exchanges. The port starts at 21, the standard FTP control port, with no
    ''' SSL, Stream transfer and move mode All.
    ''' </summary>
    Class FTP_DataExchange
        Public helperID As EHelperID = EHelperID.ftpHelper
        Public sUserName As String = Nothing
        Public sPassword As String = Nothing
        Public sHostName As String = Nothing
        Public nServerPort As Integer = 21
        Public loginErrorDetails As String = Nothing
        Public ssl As SslMode = SslMode.None
        Public bSslAcceptAllCertificates As Boolean = False

        Public nTransferMode As EFtpTransferMode = EFtpTransferMode.Stream
        Public nMoveMode As EMoveMode = EMoveMode.All
    End Class

    ''' <summary>
    ''' subitemsList starts as Nothing and can hold child entries, so a listing can form a tree of
    ''' any depth.
    ''' </summary>
    Class CFTPItemData
        Public sName As String = Nothing
        Public nLength As Long = 0
        Public dt As DateTime = DateTime.MinValue
        Public nType As EFTPItemType = EFTPItemType.Unknown
        Public subitemsList As List(Of CFTPItemData) = Nothing
    End Class


    Class FTP_ItemsList_DataExchange
        Inherits FTP_DataExchange

        Public sActualDir As String = Nothing
        Public bRecurseSubFolders As Boolean = False
        Public itemsList As List(Of CFTPItemData) = New List(Of CFTPItemData)
    End Class


    ''' <summary>
    ''' Describes one download by mask, with its own output folder, copy-or-move method, traversal
    ''' mode and overwrite rule.
    ''' </summary>
    Class CFTPItem
        Public sMaskToFindItems As String = Nothing
        Public sOutFolder As String = Nothing
        Public nTransferMethod As ETransferMethod = ETransferMethod.Copy
        Public nTraversalMode As ETraversalMode = ETraversalMode.NonRecursive
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile

    End Class

    Class FTP_Items_DataExchange
        Inherits FTP_DataExchange

        Public sOutFolder As String = Nothing
        Public itemsList As List(Of CFTPItem) = Nothing
        Public saOutFilesList As New List(Of CFileData)()

        Sub New()
            MyBase.New()

        End Sub
    End Class

    ''' <summary>
    ''' The upload counterpart of CFTPItem: a local file mask and a target directory on the server,
    ''' with the same method, traversal and overwrite fields.
    ''' </summary>
    Class CFTPUploadItem
        Public sMaskToFindLocalItems As String = Nothing
        Public sDirOnServer As String = Nothing
        Public nTransferMethod As ETransferMethod = ETransferMethod.Copy
        Public nTraversalMode As ETraversalMode = ETraversalMode.NonRecursive
        Public nOverwriteExistingFile As ExistingFileActions = ExistingFileActions.CreateNewFile

    End Class

    Class FTP_UploadItems_DataExchange
        Inherits FTP_DataExchange
        Public itemsList As List(Of CFTPUploadItem) = Nothing
        Public saOutFilesList As New List(Of CFileData)()
        Sub New()
            MyBase.New()

        End Sub
    End Class

#End Region
#Region "SFTP"

    ''' <summary>
    ''' Base of the SFTP exchanges. Unlike FTP_DataExchange, its port starts at -1 and it has no ssl
    ''' or transfer-mode fields, but it adds a Tp_FtpSettings object.
    ''' </summary>
    Class SFTP_DataExchange
        Public helperID As EHelperID = EHelperID.sftpHelper
        Public sUserName As String = Nothing
        Public sPassword As String = Nothing
        Public sHostName As String = Nothing
        Public nServerPort As Integer = -1
        Public loginErrorDetails As String = Nothing

        Public nMoveMode As EMoveMode = EMoveMode.All
        Public fts As Tp_FtpSettings = Nothing

    End Class

    Class SFTP_Items_DataExchange
        Inherits SFTP_DataExchange

        Public sOutFolder As String = Nothing
        Public itemsList As List(Of CFTPItem) = Nothing
        Public saOutFilesList As New List(Of CFileData)

        Sub New()
            MyBase.New()

        End Sub
    End Class

    Class SFTP_ItemsList_DataExchange
        Inherits SFTP_DataExchange

        Public sActualDir As String = Nothing
        Public bRecurseSubFolders As Boolean = False
        Public itemsList As List(Of CFTPItemData) = New List(Of CFTPItemData)
        Sub New()
            MyBase.New()

        End Sub
    End Class

    Class SFTP_UploadItems_DataExchange
        Inherits SFTP_DataExchange
        Public itemsList As List(Of CFTPUploadItem) = Nothing
        Public saOutFilesList As New List(Of CFileData)

        Sub New()
            MyBase.New()

        End Sub

    End Class
#End Region

#Region "SMTP Client"

    Class CMailMSGAddress
        Public sEmail As String = Nothing
        Public sPersonName As String = Nothing
    End Class

    ''' <summary>
    ''' The recipient lists, attachment list and text fields all start as Nothing.
    ''' </summary>
    Class CMSGItemData
        Public targets As List(Of CMailMSGAddress) = Nothing
        Public cc As List(Of CMailMSGAddress) = Nothing
        Public bcc As List(Of CMailMSGAddress) = Nothing
        Public sSubject As String = Nothing
        Public sMessageTXTBody As String = Nothing
        Public sMessageFilePath As String = Nothing
        Public saAttachments As List(Of String) = Nothing
    End Class


    Class SMTP_SendMessages_DataExchange
        Public helperID As EHelperID = EHelperID.smtpHelper
        Public sServerName As String = Nothing
        Public ssl As SslMode = SslMode.Explicit
        ''' <summary>
        ''' Port 587 paired with Explicit SSL is the standard mail submission setup.
        ''' </summary>
        Public nServerPort As Integer = 587


        Public sUserName As String = Nothing
        Public sPassword As String = Nothing
        Public authentication As ESmtpAuthentication = ESmtpAuthentication.Login
        Public sAccessToken As String = Nothing 'for OAuth2

        Public loginErrorDetails As String = Nothing

        Public messagesList As List(Of CMSGItemData) = Nothing


        Public from As CMailMSGAddress = Nothing
    End Class

#End Region

#Region "HTTP Client"
    ''' <summary>
    ''' Base of the upload items. It carries only the form field name, and the two subclasses add a
    ''' string value or a file path with a content type.
    ''' </summary>
    Class CItemTobeUploaded
        Public sName As String = Nothing
    End Class

    Class CStringTobeUploaded
        Inherits CItemTobeUploaded
        Public sValue As String = Nothing

        Sub New()

        End Sub
    End Class
    Class CFileTobeUploaded
        Inherits CItemTobeUploaded

        Public sContentType As String = Nothing
        Public sFilePath As String = Nothing
        Sub New()

        End Sub
    End Class

    Class HTTP_Upload_DataExchange
        Public helperID As EHelperID = EHelperID.httpHelper
        Public sURL As String = Nothing
        Public itemsList As List(Of CItemTobeUploaded) = Nothing
        ''' <summary>
        ''' The server's response is kept as raw bytes, and errorDetails holds text.
        ''' </summary>
        Public serverReturn As Byte() = Nothing
        Public errorDetails As String = Nothing
    End Class
#End Region


#Region "Metadata"
    ''' <summary>
    ''' Base of every metadata kind. The four empty subclasses below carry nothing beyond these raw
    ''' bytes.
    ''' </summary>
    MustInherit Class FileMetadataBase
        Public binaryData As Byte() = Nothing 'Not for Json

    End Class

    Class FileMetadataPdf
        Inherits FileMetadataBase

        ''' <summary>
        ''' A key/value map whose keys are the "PDF."-prefixed constants below. It starts as
        ''' Nothing.
        ''' </summary>
        Public info As Dictionary(Of String, String) = Nothing
#Region "Document Information Dictionary"

        Public Const PDF_Author As String = "PDF.Author"
        Public Const PDF_CreationDate As String = "PDF.CreationDate"
        Public Const PDF_Creator As String = "PDF.Creator"
        Public Const PDF_Keywords As String = "PDF.Keywords"
        Public Const PDF_ModificationDate As String = "PDF.ModificationDate"
        Public Const PDF_Producer As String = "PDF.Producer"
        Public Const PDF_Subject As String = "PDF.Subject"
        Public Const PDF_Title As String = "PDF.Title"
        Public Const PDF_Trapped As String = "PDF.Trapped"
        Public Const PDF_Version As String = "PDF.Version"
#End Region
    End Class

    Class FileMetadataExif
        Inherits FileMetadataBase

    End Class

    Class FileMetadataIptc
        Inherits FileMetadataBase

    End Class

    Class FileMetadataIcc
        Inherits FileMetadataBase

    End Class

    Class FileMetadataXmp
        Inherits FileMetadataBase

    End Class

    ''' <summary>
    ''' Same shape as FileMetadataPdf, with "MSG."-prefixed keys.
    ''' </summary>
    Class FileMetadataMSG
        Inherits FileMetadataBase
        Public Const MSG_MessageDeliveryTime As String = "MSG.MessageDeliveryTime" 'PR_MESSAGE_DELIVERY_TIME.UUID
        Public Const MSG_FromAddress As String = "MSG.FromAddress"
        Public Const MSG_FromName As String = "MSG.FromName"
        Public Const MSG_ToAddress As String = "MSG.ToAddress"
        Public Const MSG_ToName As String = "MSG.ToName"
        Public Const MSG_Subject As String = "MSG.Subject"

        Public info As Dictionary(Of String, String) = Nothing
    End Class

    Class FileMetadataDocX
        Inherits FileMetadataBase
        ''' <summary>
        ''' SharePointID is the one key constant this class defines for its info map.
        ''' </summary>
        Public Const SharePointID As String = "SharePointID"

        Public info As Dictionary(Of String, String) = Nothing
    End Class

#End Region

#Region "Certificate and signature"
    ''' <summary>
    ''' Assigning Nothing to the Integer and Boolean fields gives 0 and False. rc has no
    ''' initializer, so it is an all-zero Rectangle.
    ''' </summary>
    Class CCertData
        Public xCert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        Public sPassword As String = Nothing
        Public nPagesNo As Integer = Nothing
        Public rc As Drawing.Rectangle
        Public bLockPDF As Boolean = Nothing
        Public sTimestampServiceUrl As String = Nothing
    End Class

    ''' <summary>
    ''' Adds an image path to the certificate data, while CTextSignatureData adds a reason and a
    ''' location.
    ''' </summary>
    Class CImageSignatureData
        Inherits CCertData
        Public sImagePath As String = Nothing
    End Class

    Class CTextSignatureData
        Inherits CCertData
        Public sReason As String = Nothing
        Public sLocation As String = Nothing
    End Class
#End Region

#Region "Loading settings"
    Class CGlobalSettings
        ''' <summary>
        ''' 600000 milliseconds is 600 seconds, which is ten minutes.
        ''' </summary>
        Public nTimeoutInMilliseconds As Integer = 600000
        Public m_sLogFilePath As String = Nothing
        Public m_sTempFolderPath As String = Nothing
        Public Callback As TPCallback = Nothing
        Public m_bUseABC As Boolean = False
        Public m_bUseTesseract As Boolean = False
        Public m_bUseCopyOfTheSourceFile As Boolean = False
        Public m_nPDFPrintMode As EPDFPrintAPI = EPDFPrintAPI.ePrintDocument
    End Class

    ''' <summary>
    ''' Both sides start at -1. Each CLoadingSettings instance holds two such objects, under
    ''' PDF_FromHtmlPageSize and PDF_FromMailPageSize.
    ''' </summary>
    Class CPageSize
        Public width As Decimal = -1
        Public height As Decimal = -1
    End Class

    ''' <summary>
    ''' Helper options are held as Object values under the string keys below. HTML_WBHelperPath,
    ''' FileList2IniHelperId and OcrHelperId are declared but not seeded, so GetValue returns
    ''' Nothing for them until SetValue stores something.
    ''' </summary>
    Class CLoadingSettings
        Public Const PDF_DrawAnnotations As String = "PDF.DrawAnnotations"
        Public Const PDF_ValidateSign As String = "PDF.ValidateSign"
        Public Const PDF_PortfolioFilesSorting As String = "PDF.PortfolioFilesSorting"
        Public Const PDF_FromHtmlPageSize As String = "PDF.FromHtmlPageSize"
        Public Const PDF_FromMailPageSize As String = "PDF.FromMailPageSize"
        Public Const PDF_LoadImageAsJPEG As String = "PDF.LoadImageAsJPEG"
        Public Const PDF_LoadImageAsJPEGQuality As String = "PDF.LoadImageAsJPEGQuality"
        Public Const CAD_PaperSizeLimit As String = "CAD.PaperSizeLimit"
        Public Const CAD_FontsFolders As String = "CAD.FontsFolders"
        Public Const CAD_WorksheetName As String = "CAD.WorksheetName"
        Public Const CAD_SplitWorksheets As String = "CAD.SplitWorksheets"
        Public Const CAD_eDrawingsHelperPath As String = "CAD.eDrawingsHelperPath"
        Public Const CAD_DefaultLineWeight As String = "CAD.DefaultLineWeight"
        Public Const CAD_IVHelperPath As String = "CAD.IVHelperPath"
        Public Const CAD_SkipModelView As String = "CAD.SkipModelView"
        Public Const CAD_PageMargins As String = "CAD.PageMargins"
        Public Const CAD_DRHelperPath As String = "CAD.DRHelperPath"
        Public Const CAD_DisplayLineWeight As String = "CAD.DisplayLineWeight"
        Public Const CAD_FontsToBold As String = "CAD.FontsToBold"
        Public Const CAD_SkipLayersWithoutPlotEnabledFlag As String = "CAD.SkipLayersWithoutPlotEnabledFlag"
        Public Const XLS_WorksheetNames As String = "XLS.WorksheetNames"
        Public Const XLS_SplitWorksheets As String = "XLS.SplitWorksheets"
        Public Const XLS_HideMainWnd As String = "XLS.HideMainWnd"
        Public Const XLS_ExportScaleMode As String = "XLS.ExportScaleMode"
        Public Const XLS_ExportZoomPercent As String = "XLS.ExportZoomPercent"
        Public Const XLS_PrintHeadings As String = "XLS.PrintHeadings"
        Public Const XLS_PrintComments As String = "XLS.PrintComments"
        Public Const DOC_UpdateFields As String = "DOC.UpdateFields"
        Public Const DOC_MarkupMode As String = "DOC.MarkupMode"
        Public Const DOC_SkipComments As String = "DOC.SkipComments"
        Public Const DOC_HideRevisions As String = "DOC.HideRevisions"
        Public Const DOC_ExportCreateBookmarks As String = "DOC.ExportCreateBookmarks"
        Public Const DOC_EnableMacros As String = "DOC.EnableMacros"
        Public Const ZPL_dpmm As String = "ZPL.dpmm"
        Public Const ZPL_Width As String = "ZPL.Width"
        Public Const ZPL_Height As String = "ZPL.Height"
        Public Const ZPL_ProxyHost As String = "ZPL.ProxyHost"
        Public Const ZPL_ProxyPort As String = "ZPL.ProxyPort"
        Public Const ZPL_MaxLabelsPerRequest As String = "ZPL.MaxLabelsPerRequest"
        Public Const PCL_LinesPerPage As String = "PCL.LinesPerPage"
        Public Const PCL_GhostPCLPath As String = "PCL.GhostPCLPath"
        Public Const PCL_DetectPLTFileDimension As String = "PCL.DetectPLTFileDimension"
        Public Const TEXT_PaperSize As String = "TEXT.PaperSize"
        Public Const TEXT_PageMargins As String = "TEXT.PageMargins"
        Public Const TEXT_FontSize As String = "TEXT.FontSize"
        Public Const TEXT_LogFont As String = "TEXT.LogFont"
        Public Const TEXT_Color As String = "TEXT.Color"
        Public Const TEXT_CodePage As String = "TEXT.CodePage"
        Public Const TEXT_LineSpacing As String = "TEXT.LineSpacing"
        Public Const HTML_PageMargins As String = "HTML.PageMargins"
        Public Const HTML_ZoomLevel As String = "HTML.ZoomLevel"
        Public Const HTML_WBHelperPath As String = "HTML.WBHelperPath"
        Public Const HTML_AutoFitX As String = "HTML.AutoFitX"
        Public Const HTML_AutoFitY As String = "HTML.AutoFitY"
        Public Const HTML_CodePage As String = "HTML.CodePage"
        Public Const KOMPAS_ExecutablePath As String = "KOMPAS.ExecutablePath"
        Public Const MSG_DateCulture As String = "MSG.DateCulture"
        Public Const MSG_HeaderFontName As String = "MSG.HeaderFontName"
        Public Const MSG_PageBreakAfterMessageHeader As String = "MSG.PageBreakAfterMessageHeader"
        Public Const MsgExtractAttachmentsHelperId As String = "MsgExtractAttachmentsHelperId"
        Public Const FileList2IniHelperId As String = "FileList2IniHelperId"
        Public Const OcrHelperId As String = "OcrHelperId"
        Public Const RasterImageHelperId As String = "RasterImageHelperId"
        Public Const RebexMHT2PDFHelperId As String = "RebexMHT2PDFHelperId"
        Public Const SkipRepeatedPages As String = "SkipRepeatedPages"
        Public Const SharePointIDReaderHelper As String = "SharePointIDReaderHelper"

        Public Const PPT_PrintNotes As String = "PPT.PrintNotes"
        Public Const Aspose_RenderPageLayoutCallback As String = "Aspose.RenderPageLayoutCallback" 'switch On/Off call backw

        Public Const CSV_Separator As String = "CSV.Separator" 'column separtor

        Public Const SolidWorks_AppClose As String = "SolidWorks.AppClose" 'ask app close?

        Public Const AcrobatWord2PDFHelperId As String = "AcrobatWord2PDFHelperId"
        Public Const BarcoderPDF2BitmapResolution As String = "Barcoder.PDF2BitmapResolution"

        ''' <summary>
        ''' Field initializers run for every new instance, so each CLoadingSettings gets its own
        ''' dictionary, its own margin and page-size objects and new Guid-named PaperSize values.
        ''' Values are boxed with their literal types; TEXT_FontSize, TEXT_LineSpacing and
        ''' HTML_ZoomLevel are Doubles, while CAD_DefaultLineWeight and PDF_LoadImageAsJPEGQuality
        ''' are Integers. A reader must therefore convert to the stored type. Adding a duplicate key
        ''' to this list would throw at construction.
        ''' </summary>
        Public m_HelperSettingsDict As Dictionary(Of String, Object) = New Dictionary(Of String, Object) From {
             {PDF_DrawAnnotations, True},
             {PDF_ValidateSign, False},
             {PDF_FromHtmlPageSize, New CPageSize},
              {PDF_FromMailPageSize, New CPageSize},
             {PDF_PortfolioFilesSorting, Nothing},
             {PDF_LoadImageAsJPEG, False},
             {PDF_LoadImageAsJPEGQuality, 75},
             {CAD_PaperSizeLimit, New Drawing.Printing.PaperSize(System.Guid.NewGuid().ToString, Convert.ToInt32(CCommon.MM2Inch(297) * 100), Convert.ToInt32(CCommon.MM2Inch(420) * 100))},
             {CAD_FontsFolders, Nothing}, {CAD_WorksheetName, "*all*"},
             {CAD_SplitWorksheets, False},
             {CAD_eDrawingsHelperPath, Nothing},
             {CAD_DefaultLineWeight, -1},
             {CAD_IVHelperPath, Nothing},
             {CAD_SkipModelView, False},
             {CAD_PageMargins, New CPageMargins(0.0, 0.0, 0.0, 0.0)},
             {CAD_DisplayLineWeight, EDisplayLineWeight.AsInDocument},
             {CAD_FontsToBold, False},
             {CAD_SkipLayersWithoutPlotEnabledFlag, False},
             {XLS_WorksheetNames, New List(Of String) From {"*all*"}},
             {XLS_SplitWorksheets, False},
             {XLS_HideMainWnd, True},
             {XLS_ExportScaleMode, EScaleMode.AsIs},
             {XLS_ExportZoomPercent, 100},
             {XLS_PrintHeadings, False},
             {XLS_PrintComments, Constants.XlPrintLocation.xlAsInDocument},
             {DOC_UpdateFields, False},
             {DOC_MarkupMode, EDOCMarkupMode.AsIs},
             {DOC_SkipComments, False},
             {DOC_HideRevisions, False},
             {DOC_ExportCreateBookmarks, EDOCExportCreateBookmarks.wdExportCreateWordBookmarks},
             {DOC_EnableMacros, False},
             {ZPL_dpmm, 8},
             {ZPL_Width, CCommon.Inch2MM(4)},
             {ZPL_Height, CCommon.Inch2MM(6)},
             {ZPL_ProxyHost, Nothing},
             {ZPL_ProxyPort, 0},
             {ZPL_MaxLabelsPerRequest, 30},
             {PCL_LinesPerPage, -1},
             {PCL_GhostPCLPath, Nothing},
             {PCL_DetectPLTFileDimension, True},
             {TEXT_PaperSize, New Drawing.Printing.PaperSize(System.Guid.NewGuid().ToString, Convert.ToInt32(CCommon.MM2Inch(210) * 100), Convert.ToInt32(CCommon.MM2Inch(297) * 100))},
             {TEXT_PageMargins, New CPageMargins(CCommon.MM2Inch(25) * 100, CCommon.MM2Inch(20) * 100, CCommon.MM2Inch(25) * 100, CCommon.MM2Inch(20) * 100)},
             {TEXT_FontSize, 11.0},
             {TEXT_LogFont, New CLogFont With {.sFaceName = "Consolas"}},
             {TEXT_Color, Color.Black},
             {TEXT_CodePage, -1},
             {TEXT_LineSpacing, 0.15},
             {HTML_PageMargins, New CPageMargins(0.0, 0.0, 0.0, 0.0)},
             {HTML_ZoomLevel, 0.0},
             {HTML_AutoFitX, EHtmlToPdfAutoFitMode.ShrinkToFit},
             {HTML_AutoFitY, EHtmlToPdfAutoFitMode.None},
             {HTML_CodePage, -1},
             {KOMPAS_ExecutablePath, Nothing},
             {CAD_DRHelperPath, Nothing},
             {MSG_DateCulture, Nothing},
             {MSG_HeaderFontName, "Arial"},
             {MsgExtractAttachmentsHelperId, EHelperID.Rebex},
             {MSG_PageBreakAfterMessageHeader, False},
             {RasterImageHelperId, CType(-1, Utils.RasterImageHelperId)},
             {RebexMHT2PDFHelperId, EHelperID.AsposeWords},
             {SkipRepeatedPages, False},
             {SharePointIDReaderHelper, EHelperID.AsposeWords},
             {PPT_PrintNotes, EPPTNotesMode.AsIs},
             {Aspose_RenderPageLayoutCallback, True},
             {CSV_Separator, ";"},
             {SolidWorks_AppClose, False},
             {AcrobatWord2PDFHelperId, EHelperID.AsposeWords},
             {BarcoderPDF2BitmapResolution, 200}}

        ''' <summary>
        ''' The dictionary uses the default case-sensitive string comparison. A missing key or a
        ''' Nothing key throws inside the Try and ends up returning Nothing. A seeded key whose
        ''' value is Nothing, such as PDF_PortfolioFilesSorting, returns the same Nothing, so the
        ''' two cases cannot be told apart.
        ''' </summary>
        Public Function GetValue(key As String) As Object
            Try
                Return m_HelperSettingsDict(key)
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The indexer adds a missing key or replaces an existing value. Any exception, such as one
        ''' from a Nothing key, is swallowed, so the caller gets no sign that the store failed.
        ''' </summary>
        Public Sub SetValue(key As String, val As Object)
            Try
                m_HelperSettingsDict(key) = val
            Catch ex As Exception

            End Try
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Describes one produced or found file. Neither constructor clones the MacrosWrapper, so
    ''' copies share it with their source.
    ''' </summary>
    Class CFileData
        Public m_sFileName As String
        Public m_nFileSize As Int64
        Public m_nLastModifiedTime As Date
        Public m_MacrosWrapper As Utils.MacrosWrapper = Nothing
        Public m_nPortfolioIndex As Integer
        Public m_MessageDeliveryTime As Date 'use for the *.eml, *.mht, *.msg files
        ''' <summary>
        ''' MessageDeliveryTime left as Nothing becomes Date's default, Date.MinValue, and
        ''' nPortfolioIndex defaults to 0.
        ''' </summary>
        Sub New(sFile As String, nSize As Int64, nLastModifiedTime As Date, mw As Utils.MacrosWrapper, Optional nPortfolioIndex As Integer = 0, Optional MessageDeliveryTime As Date = Nothing)
            m_sFileName = sFile
            m_nFileSize = nSize
            m_nLastModifiedTime = nLastModifiedTime
            m_MacrosWrapper = mw
            m_nPortfolioIndex = nPortfolioIndex
            m_MessageDeliveryTime = MessageDeliveryTime
        End Sub
        ''' <summary>
        ''' Without an argument, the name is set to an empty string and the size, index and both
        ''' dates to their zero values. With an argument, every field is copied, the wrapper by
        ''' reference.
        ''' </summary>
        Sub New(Optional data As CFileData = Nothing)
            If IsNothing(data) Then
                m_sFileName = ""
                m_nFileSize = 0
                m_nLastModifiedTime = Nothing
                m_MacrosWrapper = Nothing
                m_nPortfolioIndex = 0
                m_MessageDeliveryTime = Nothing
            Else
                m_sFileName = data.m_sFileName
                m_nFileSize = data.m_nFileSize
                m_nLastModifiedTime = data.m_nLastModifiedTime
                m_MacrosWrapper = data.m_MacrosWrapper
                m_nPortfolioIndex = data.m_nPortfolioIndex
                m_MessageDeliveryTime = data.m_MessageDeliveryTime
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Has only the full constructor, so New CMessageFileData() with no arguments does not compile.
    ''' Copying one through CFileData's copy constructor drops m_sMessageUniqueID.
    ''' </summary>
    Class CMessageFileData
        Inherits CFileData

        Public m_sMessageUniqueID As String = Nothing

        Sub New(sFile As String, nSize As Int64, nLastModifiedTime As Date, mw As Utils.MacrosWrapper, Optional nPortfolioIndex As Integer = 0, Optional MessageDeliveryTime As Date = Nothing, Optional sMessageUniqueID As String = Nothing)
            MyBase.New(sFile, nSize, nLastModifiedTime, mw, nPortfolioIndex, MessageDeliveryTime)
            m_sMessageUniqueID = sMessageUniqueID
        End Sub
    End Class

    ''' <summary>
    ''' Every list starts as Nothing, procedureID starts at Undefined and checkInstalledApps at
    ''' True.
    ''' </summary>
    Class CHelperInfo
        Public procedureID As EProcID = EProcID.Undefined
        Public getInfoMode As List(Of EGetInfoMode) = Nothing
        Public externalAppsIDs As List(Of EAppID) = Nothing
        Public srcFilesList As List(Of EFileType) = Nothing
        Public dstFilesList As List(Of EFileType) = Nothing
        Public checkInstalledApps As Boolean = True
    End Class

#End Region

End Interface
