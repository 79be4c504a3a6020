''' <summary>
''' Holds shared values for the helper classes: a default A4 page size, a placeholder token,
''' page-selection words, the default timeout and a command-line separator. These are followed by
''' groups of numeric constants and enums mirroring the automation values of the applications named
''' in the region headings. The numbers are passed to those applications through COM calls, so each
''' must equal the value the receiving application defines. Renaming a member is harmless, but
''' renumbering one changes what the application is asked to do.
''' </summary>
Public Class Constants
	''' <summary>
	''' 8.27 by 11.69 is an A4 sheet measured in inches. Because this is a shared field rather than
	''' a constant, setting width or height changes it for every caller.
	''' </summary>
	Public Shared a4PageSize As New ITaskProc.CPageSize With {.width = CDec(8.27), .height = CDec(11.69)}

	''' <summary>
	''' A literal token, so any comparison or replacement must use the exact text, braces and
	''' asterisk included.
	''' </summary>
	Public Const sSrcPwdSign As String = "{*SrcPwd}"

	Public Const sAllPages As String = "all"

	Public Const sLatestPage As String = "last"

	''' <summary>
	''' 600000 milliseconds is 10 minutes.
	''' </summary>
	Public Const nTimeoutDefault As Integer = 600000 ' milliseconds

	''' <summary>
	''' Separates the arguments of a helper program's command line.
	''' </summary>
	Public Const COMMAND_LINE_SEPARATOR As String = " "

#Region "MS Office Constants"

	''' <summary>
	''' True is -1, the all-bits-set value Visual Basic uses for True, not 1.
	''' </summary>
	Public Const msoFalse As Integer = 0
	Public Const msoTrue As Integer = -1

	Public Const msoFeatureInstallNone As Integer = 0

	Public Const msoAutomationSecurityLow As Integer = 1
	Public Const msoAutomationSecurityByUI As Integer = 2
	Public Const msoAutomationSecurityForceDisable As Integer = 3

	Public Const msoFileValidationSkip As Integer = 1

	''' <summary>
	''' CMHTHelper.EncodingName2ID returns exactly these five values for the charset names it
	''' recognises, so supporting another charset there also needs a constant here.
	''' </summary>
	Public Const msoEncodingUTF8 As Integer = &HFDE9
	Public Const msoEncodingKOI8R As Integer = &H5182
	Public Const msoEncodingUSASCII As Integer = 20127
	Public Const msoEncodingCyrillic As Integer = 1251
	Public Const msoEncodingWestern As Integer = 1252

#End Region

#Region "MS Word constants"

	''' <summary>
	''' Several names in different groups share the value 0. Each is meaningful only to the call it
	''' belongs to, so equal numbers are not interchangeable across groups.
	''' </summary>
	Public Const wdAlertsNone As Integer = 0
	Public Const wdDoNotSaveChanges As Integer = 0

	Public Const wdStatisticPages As Integer = 2

	Public Const wdPrintRangeOfPages As Integer = 4
	Public Const wdPrintWholeDocument As Integer = 0

	'Orientation constant, see below details
	'https://msdn.microsoft.com/en-us/library/office/ff862267.aspx
	Public Const wdOrientLandscape As Integer = 1
	Public Const wdOrientPortrait As Integer = 0

	Public Const wdExportFormatPDF As Integer = 17
	Public Const wdExportFormatXPS As Integer = 18
	Public Const wdExportOptimizeForPrint As Integer = 0
	Public Const wdExportAllDocument As Integer = 0
	Public Const wdExportFromTo As Integer = 3
	Public Const wdExportDocumentContent As Integer = 0
	Public Const wdExportDocumentWithMarkup As Integer = 7
	Public Const wdExportOptimizeForOnScreen As Integer = 1

	Public Const wdFormatDocumentDefault As Integer = 16

	Public Const wdPrintAllPages As Integer = 0
	Public Const wdPrintEvenPagesOnly As Integer = 2
	Public Const wdPrintOddPagesOnly As Integer = 1

	Public Const wdGoToPage As Integer = 1
	Public Const wdGoToAbsolute As Integer = 1

	Public Const wdColorWhite As Integer = &HFFFFFF
	Public Const wdColorBlack As Integer = &H0
	Public Const wdNoHighlight As Integer = &H0
	Public Const wdLineSpaceSingle As Integer = 0

	Public Const wdAlignParagraphLeft As Integer = 0

	Public Const wdPageBreak As Integer = 7

#End Region

#Region "MS Power Point"

	Public Const ppAlertsNone As Integer = 1

	Public Const ppWindowNormal As Integer = 1
	Public Const ppWindowMinimized As Integer = 2
	Public Const ppWindowMaximized As Integer = 3

	''' <summary>
	''' Only the first member is numbered, so ppPrintBlackAndWhite and ppPrintPureBlackAndWhite take
	''' 2 and 3.
	''' </summary>
	Public Enum PpPrintColorType
		ppPrintColor = 1
		ppPrintBlackAndWhite
		ppPrintPureBlackAndWhite
	End Enum

	''' <summary>
	''' Members are listed by name, not by value. The values cover 1 to 10 with none repeated and 7
	''' unused.
	''' </summary>
	Public Enum PpPrintOutputType
		ppPrintOutputFourSlideHandouts = 8
		ppPrintOutputNineSlideHandouts = 9
		ppPrintOutputNotesPages = 5
		ppPrintOutputOneSlideHandouts = 10
		ppPrintOutputOutline = 6
		ppPrintOutputSixSlideHandouts = 4
		ppPrintOutputSlides = 1
		ppPrintOutputThreeSlideHandouts = 3
		ppPrintOutputTwoSlideHandouts = 2
	End Enum

	''' <summary>
	''' XPS and PDF are numbered differently in each group: 1 and 2 here, 18 and 17 for Word, 1 and
	''' 0 for Excel, 2 and 1 for Visio. Each helper must therefore take the pair from its own group.
	''' </summary>
	Public Const ppFixedFormatTypeXPS As Integer = 1
	Public Const ppFixedFormatTypePDF As Integer = 2
	Public Const ppFixedFormatIntentPrint As Integer = 2

	Public Const ppPrintSlideRange As Integer = 4

#End Region

#Region "Solid Edge"

	Public Const seApplicationGlobalDraftSaveAsPDFSheetOptions As Integer = 172

	Public Enum SEDraftSaveAsPDFSheetOptionsConstants
		seDraftSaveAsPDFSheetOptionsConstantsActiveSheet = 0
		seDraftSaveAsPDFSheetOptionsConstantsAllSheets = 1
		seDraftSaveAsPDFSheetOptionsConstantsSelectedSheets = 2
	End Enum

#End Region

#Region "MS Publisher"

	Public Const pbDoNotSaveChanges As Integer = 3
	Public Const pbFixedFormatTypeXPS As Integer = 1
	Public Const pbFixedFormatTypePDF As Integer = 2
	Public Const pbFileRTF As Integer = 6
	Public Const pbFileUnicodeText As Integer = 9
	Public Const pbIntentPrinting As Integer = 3
	Public Const pbPrintStyleDefault As Integer = 0

#End Region

#Region "MS Visio"

	Public Const visOpenRO As Integer = 2
	Public Const visOpenDontList As Integer = 8

	''' <summary>
	''' The open flags 2, 8, 64 and 128 are distinct bits, so they can be combined by Or; read-only
	''' plus hidden gives 66.
	''' </summary>
	Public Const visOpenMacrosDisabled As Integer = 128
	Public Const visOpenHidden As Integer = 64

	Public Const visFixedFormatPDF As Integer = 1
	Public Const visFixedFormatXPS As Integer = 2
	Public Const visPrintAll As Integer = 0
	Public Const visPrintFromTo As Integer = 1
	Public Const visDocExIntentPrint As Integer = 1

#End Region

#Region "MS Project"

	Public Const projDoNotSave As Integer = 0
	Public Const projPoolReadOnly As Integer = 1
	Public Const projPDF As Integer = 0
	Public Const projXPS As Integer = 1
	Public Const projPaperDefault As Integer = 0

#End Region

#Region "Outlook"

	Public Const olDOC As Integer = 4
	Public Const olDiscard As Integer = 1

#End Region

#Region "SolidWorks Constants"

	Public Const swDocDRAWING As Integer = 3
	Public Const swDocPART As Integer = 1
	Public Const swDocASSEMBLY As Integer = 2

	Public Const swOpenDocOptions_Silent As Integer = 1

	Public Const swExportPdfData As Integer = 1
	Public Const swSaveAsCurrentVersion As Integer = 0
	Public Const swSaveAsOptions_Silent As Integer = 1

	Public Const swExportData_ExportAllSheets As Integer = 1
	Public Const swExportData_ExportCurrentSheet As Integer = 2
	Public Const swExportData_ExportSpecifiedSheets As Integer = 3

	Public Const swPDFExportInColor As Integer = 323
	Public Const swPDFExportEmbedFonts As Integer = 324
	Public Const swPDFExportHighQuality As Integer = 325

	Public Const swPageSetup_BlackAndWhite As Integer = 3
	Public Const swPageSetup_ColorGrey As Integer = 2
	Public Const swPageSetup_AutomaticDrawingColor As Integer = 1
	Public Const swPageSetupHighQuality As Integer = 345
	Public Const swPageSetupPrinterDrawingColor As Integer = 139

#End Region

#Region "MS Excel"

	Public Const xlTypePDF As Integer = 0
	Public Const xlTypeXPS As Integer = 1
	Public Const xlTypeXLS As Integer = 56
	Public Const xlTypeXLSX As Integer = 51

	Public Const xlUnicodeText As Integer = 42

	''' <summary>
	''' The standard sizes run without gaps from 1 to 41, while xlPaperUser is 256 and xlError is
	''' -1, outside that range.
	''' </summary>
	Enum XlPaperSize
		xlPaperLetter = 1
		xlPaperLetterSmall = 2
		xlPaperTabloid = 3
		xlPaperLedger = 4
		xlPaperLegal = 5
		xlPaperStatement = 6
		xlPaperExecutive = 7
		xlPaperA3 = 8
		xlPaperA4 = 9
		xlPaperA4Small = 10
		xlPaperA5 = 11
		xlPaperB4 = 12
		xlPaperB5 = 13
		xlPaperFolio = 14
		xlPaperQuarto = 15
		xlPaper10x14 = 16
		xlPaper11x17 = 17
		xlPaperNote = 18
		xlPaperEnvelope9 = 19
		xlPaperEnvelope10 = 20
		xlPaperEnvelope11 = 21
		xlPaperEnvelope12 = 22
		xlPaperEnvelope14 = 23
		xlPaperCsheet = 24
		xlPaperDsheet = 25
		xlPaperEsheet = 26
		xlPaperEnvelopeDL = 27
		xlPaperEnvelopeC5 = 28
		xlPaperEnvelopeC3 = 29
		xlPaperEnvelopeC4 = 30
		xlPaperEnvelopeC6 = 31
		xlPaperEnvelopeC65 = 32
		xlPaperEnvelopeB4 = 33
		xlPaperEnvelopeB5 = 34
		xlPaperEnvelopeB6 = 35
		xlPaperEnvelopeItaly = 36
		xlPaperEnvelopeMonarch = 37
		xlPaperEnvelopePersonal = 38
		xlPaperFanfoldUS = 39
		xlPaperFanfoldStdGerman = 40
		xlPaperFanfoldLegalGerman = 41
		xlPaperUser = 256
		xlError = -1
	End Enum

	Public Const xlQualityStandard As Integer = 0
	Public Const xlSheetVisible As Integer = -1
	Public Const xlLandscape As Integer = 2
	Public Const xlPortrait As Integer = 1

#End Region

	Public Enum XlPrintLocation
		xlPrintNoComments = -4142
		xlPrintSheetEnd = 1
		xlPrintInPlace = 16
		xlAsInDocument = -1
	End Enum

	Public Const exDefaultWorksheet As String = "*default*"
	Public Const exAllWorksheets As String = "*all*"

#Region "Corel Draw Constants"

	Public Const corelStartupDoNothing As Integer = 6
	Public Const spDiscardChanges As Integer = 2

#End Region

#Region "ReflexionPDF constants"

	''' <summary>
	''' These enums hold four-character codes, as the trailing comments show, so a new member needs
	''' its code packed the same way rather than the next integer.
	''' </summary>
	Public Enum idOpenOptions
		idDefault = &H44666C74  ' 'Dflt'
		idOpenCopy = &H4F704370 ' 'OpCp'
		idOpenOriginal = &H4F704F72 ' 'OpOr'
	End Enum

	Public Enum idSaveOptions
		idAsk = &H61736B20 ' 'ask '
		idNo = &H6E6F2020 ' 'no  '
		idYes = &H79657320 ' 'yes '
	End Enum

	Public Enum idExportFormat
		idHTML = &H48544D4C ' HTML
		idHTMLFXL = &H48546678 ' HTfx
		idJPG = &H4A504720 ' JPG
		idRTF = &H52544620 ' RTF
		idTaggedText = &H54677478 ' Tgtx
		idXML = &H584D4C20 ' XML
		idPNGFormat = &H65504E47 ' ePNG
		idFixedLayoutEPUB = &H65706678 ' epfx
		idEPUB = &H65707562 ' epub
		idInCopyMarkup = &H69636D6C ' icml
		idInDesignMarkup = &H69646D6C ' idml
		idInDesignSnippet = &H736E7074 ' snpt
		idEPSType = &H745F4550 ' t_EP
		idPDFType = &H745F5044 ' t_PD
		idInteractivePDF = &H745F6950 ' t_iP
		idTextType = &H745F7465 ' t_te
	End Enum

#End Region

End Class
