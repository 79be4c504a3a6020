' Converts HTML and SVG to PDF and prints HTML, MHT, SVG and XML documents through the EO.Pdf and
' EO.WebBrowser libraries. ConvertFile reads the source with a detected or configured encoding,
' derives the page size and output area from the save and loading settings, and writes the PDF to
' a generated path. PrintFile loads the document into a WebView that is created once and then
' reused. It builds printer and page settings from the printer's abilities, starts printing, and
' polls a result field that the AfterPrint handler sets. Both entry points register the library
' licenses once per instance, and Dispose releases the view before its thread runner.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports FCUtils

Public Class CEOPdfHelper
	Implements IDisposable

#Region "Variables"

	''' <summary>
	''' SetLicense sets this flag, so the runtime setup runs only on the first ConvertFile or
	''' PrintFile call of this instance.
	''' </summary>
	Private m_bInitialized As Boolean = False
	Private m_nTimeoutInMilliseconds As Integer = 0
	Private m_sLogFilePath As String = Nothing
	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
	Private m_sHelperFolder As String = Nothing
	''' <summary>
	''' Supplies the paper size, printable area, duplex, tray, resolution and orientation values for
	''' the named printer during PrintFile.
	''' </summary>
	Private m_PrintersAbilities As CPrintersAbilities = Nothing

	''' <summary>
	''' Held as Object, so calls on it and on m_WebView are late-bound. Both objects stay alive
	''' between PrintFile calls until Dispose.
	''' </summary>
	Private m_ThreadRunner As Object = Nothing
	Private m_WebView As Object = Nothing
	''' <summary>
	''' WebView_AfterPrint writes this field and PrintFile polls it. Unknown means no result has
	''' arrived yet.
	''' </summary>
	Private m_PrintResult As EPrintResult = EPrintResult.Unknown

#End Region

#Region "Destructors"

	Public Sub Dispose() Implements IDisposable.Dispose
		' The view is disposed first because the thread runner released below created it.
		If Not IsNothing(m_WebView) Then
			m_WebView.Dispose()
			m_WebView = Nothing
		End If

		If Not IsNothing(m_ThreadRunner) Then
			m_ThreadRunner.Dispose()
			m_ThreadRunner = Nothing
		End If
	End Sub

#End Region

#Region "Constructors"

	Public Sub New(ByVal sHelperFolder As String, ByVal gs As ITaskProc.CGlobalSettings, ByVal pa As CPrintersAbilities)
		m_nTimeoutInMilliseconds = gs.nTimeoutInMilliseconds
		m_sLogFilePath = gs.m_sLogFilePath
		m_sHelperFolder = sHelperFolder
		m_PrintersAbilities = pa
	End Sub

#End Region

#Region "Tools"

	Private Sub SetLicense()
		' The flag is set after the block in either case, so the licenses are added at most once
		' per instance.
		If Not m_bInitialized Then
			EO.Base.Runtime.EnableEOWP = True

			EO.Pdf.Runtime.AddLicense("YOUR-EO-PDF-LICENSE-KEY")
			EO.WebBrowser.Runtime.AddLicense("YOUR-EO-WEBBROWSER-LICENSE-KEY")
		End If

		m_bInitialized = True
	End Sub

	Public Shared Function GetHTMLFileEncoding(ByVal sFile As String) As Encoding
		' URLs are not read from disk, and the system default encoding is returned for them.
		If CCommon.IsURL(sFile) Then
			Return Encoding.Default
		End If
		Dim sHTML As String = IO.File.ReadAllText(sFile)
		Dim cw() As Char = {""""c}
		Dim cd() As Char = {vbCr, ","c, ";"c, ">"c, ")"c, "?"c, "/"c, " "c}
		Const sCharset As String = "charset="
		' Finds the first "charset=" anywhere in the text, ignoring case. It takes what follows up
		' to the first delimiter in cd and strips quotes. For example, content="text/html;
		' charset=windows-1251"> yields windows-1251, and charset="utf-8"> yields utf-8.
		Dim nStartIndex As Integer = sHTML.IndexOf(sCharset, StringComparison.OrdinalIgnoreCase)
		' Nothing means no charset was found, so the caller falls back to its own setting.
		If nStartIndex < 0 Then
			Return Nothing
		End If
		sHTML = sHTML.Substring(nStartIndex + sCharset.Length)
		Dim sPage As String = sHTML.Substring(0, sHTML.IndexOfAny(cd))
		sPage = sPage.Trim(cw)
		If String.IsNullOrEmpty(sPage) Then
			Return Nothing
		End If
		' Do not trust "utf-16" because it can have different meaning for IE and EncodingObject.DisplayName
		' According to http://www.w3.org/TR/REC-html40/struct/char.html#h-5.2.2:
		' "utf-16" --> Unicode, UTF-16, 16 bits per character
		' In .NET, UTF-16 means "As UTF16 with UTF16BE byte order mark".
		' So, in .NET the encoding should be named "Unicode" (or "UTF-16BE").
		' But at the other hand, using Notepad you can create file in "UTF-16" which correspond to "Unicode" encoding on .NET.
		If String.Compare(sPage, "utf-16", True) = 0 Then
			' The default OS encoding should be Ok most of time.
			Return Nothing

		End If
		' An unknown charset name makes GetEncoding throw, which is swallowed so that Nothing is
		' returned.
		Try
			Return Encoding.GetEncoding(sPage)
		Catch
		End Try

		Return Nothing
	End Function

	Private Sub WebView_AfterPrint(ByVal sender As Object, ByVal e As EO.WebBrowser.AfterPrintEventArgs)
		' Runs when the view reports the print outcome. The assignment carries the event's result
		' into EPrintResult by numeric value.
		m_PrintResult = e.Result
	End Sub

#End Region

#Region "Public interface"

	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo,
							 ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		' Servers need at least version 6.2 and other systems at least 6.1. For example, a server
		' reporting 6.1 gets UnsupportedFeature before any list is filled.
		If OSVersionInfo.IsServer() Then
			If New Version(OSVersionInfo.MajorVersion, OSVersionInfo.MinorVersion) < New Version(6, 2) Then
				Return Utils.RC.UnsupportedFeature
			End If
		Else
			If New Version(OSVersionInfo.MajorVersion, OSVersionInfo.MinorVersion) < New Version(6, 1) Then
				Return Utils.RC.UnsupportedFeature
			End If
		End If

		Select Case dataExchange.procedureID
			' Conversion accepts HTML and SVG and produces only PDF.
			Case ITaskProc.EProcID.ConvertFile
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
					ITaskProc.EFileType.Html,
					ITaskProc.EFileType.Svg
				}
				dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {
					ITaskProc.EFileType.Pdf
				}

			' All print variants share one source list, and MHT and XML are offered for printing
			' but not for conversion.
			Case ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintDuplex, ITaskProc.EProcID.PrintSelectSrcTray, ITaskProc.EProcID.PrintInGrayscale, ITaskProc.EProcID.PrintPaperSizeID, ITaskProc.EProcID.PrintInColor
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
					ITaskProc.EFileType.Html,
					ITaskProc.EFileType.Mht,
					ITaskProc.EFileType.Svg,
					ITaskProc.EFileType.Xml
				}

			Case Else
				Return Utils.RC.UnsupportedFeature
		End Select

		Return Utils.RC.Ok
	End Function

	Private Sub SetCacheFolderPath(ByVal sPath As String)
	End Sub

	Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CEOPdfHelper.ConvertFile() entry")

		m_LoadingSettings = ls

		SetCacheFolderPath(m_sHelperFolder)
		SetLicense()

		Dim sOutExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		If IsNothing(sOutExt) Then
			Return Utils.RC.InvalidParameter
		End If

		' The settings type must be exactly CPDFSaveSettings, so a derived type is rejected too.
		If dataExchange.SaveSettings.GetType() IsNot GetType(ITaskProc.CPDFSaveSettings) Then
			Return Utils.RC.FileConvertingFailed
		End If

		' Width and height are resolved separately: a positive creation size from the save
		' settings wins, then a positive PDF.FromHtmlPageSize value, then A4.
		Dim dPageWidth = dataExchange.SaveSettings.pageCreationWidth
		Dim dPageHeight = dataExchange.SaveSettings.pageCreationHeight

		Dim pageSize As ITaskProc.CPageSize = ls.GetValue("PDF.FromHtmlPageSize")
		Dim pageMargins As ITaskProc.CPageMargins = ls.GetValue("HTML.PageMargins")
		If dPageWidth <= 0 Then
			dPageWidth = If(pageSize.width <= 0, Constants.a4PageSize.width, pageSize.width)
		End If
		If dPageHeight <= 0 Then
			dPageHeight = If(pageSize.height <= 0, Constants.a4PageSize.height, pageSize.height)
		End If
		' Margins are divided by 100 before use. With a width of 8.27 and left and right margins
		' of 50 each, the output area starts at 0.5 and is 7.27 wide. BaseUrl is the source's
		' folder, so relative links in the HTML resolve against it.
		Dim options As New EO.Pdf.HtmlToPdfOptions With {
			.PageSize = New SizeF((dPageWidth), dPageHeight),
			.MaxLoadWaitTime = m_nTimeoutInMilliseconds,
			.OutputArea = New RectangleF(Convert.ToDouble(pageMargins.left) / 100, Convert.ToDouble(pageMargins.top) / 100, dPageWidth - (Convert.ToDouble(pageMargins.left + pageMargins.right)) / 100, dPageHeight - (Convert.ToDouble(pageMargins.top + pageMargins.bottom)) / 100),
			.BaseUrl = CFileTools.GetFileDirectory(dataExchange.sFile),
			.ZoomLevel = ls.GetValue("HTML.ZoomLevel"),
			.AutoFitX = ls.GetValue("HTML.AutoFitX"),
			.AutoFitY = ls.GetValue("HTML.AutoFitY")
		}

		Try
			Dim sHTML As String = Nothing
			' For a URL, sHTML stays Nothing and ConvertUrl fetches the page itself.
			If Not CCommon.IsURL(dataExchange.sFile) Then
				Dim codepage As Encoding = GetHTMLFileEncoding(dataExchange.sFile)
				' Without a charset in the file, HTML.CodePage decides: -1 reads with the system
				' default encoding, and any other value is used as a code page number.
				If IsNothing(codepage) Then
					Dim nCodePage As Integer = ls.GetValue("HTML.CodePage")
					If -1 = nCodePage Then
						sHTML = IO.File.ReadAllText(dataExchange.sFile, Encoding.Default)
					Else
						codepage = Encoding.GetEncoding(nCodePage)
						sHTML = IO.File.ReadAllText(dataExchange.sFile, codepage)
					End If
				Else
					sHTML = IO.File.ReadAllText(dataExchange.sFile, codepage)
				End If
			End If

			Dim pathGeneratorInfo As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutExt, (0), dataExchange.SaveSettings.sOutFolder, 0, "")

			Dim sOutFile As String = Nothing
			' When no output path can be generated, no PDF is written, but an entry with length 0
			' is still added and Ok is returned.
			If CCommon.GenerateFilePath(pathGeneratorInfo, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
				CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutFile)

				If CCommon.IsURL(dataExchange.sFile) Then
					EO.Pdf.HtmlToPdf.ConvertUrl(dataExchange.sFile, sOutFile, options)
				Else
					EO.Pdf.HtmlToPdf.ConvertHtml(sHTML, sOutFile, options)
				End If
				' The length is read from disk after conversion, and mw is cloned so each output
				' entry holds its own copy.
				dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), New Date, dataExchange.mw.Clone(), 0, New Date))
			Else
				dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, New Date, dataExchange.mw.Clone(), 0, New Date))
			End If
			Return Utils.RC.Ok

		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CEOPdfHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			Return Utils.RC.FileConvertingFailed
		End Try
	End Function

	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange,
													ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CEOPdfHelper.PrintFile() entry")

		m_LoadingSettings = ls

		' The printer name is checked before licensing or view creation, so a request without one
		' does no library work.
		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			''' I didn't make eIncompletePrintInfo because now printerame is better default vaule for eIncompletePrintInfo.
			''' It shows that printername is incorrect. Since printername or pagesize can be incorrect. 
			''' And pagesize is requried vaule. It show that person who fill prinsettingsforperson doesn't know about printername
			Return Utils.RC.InvalidPrinterName
		End If

		SetCacheFolderPath(m_sHelperFolder)
		SetLicense()

		' The runner and view are created on the first print and reused by later calls on this
		' instance.
		If IsNothing(m_ThreadRunner) Then
			m_ThreadRunner = New EO.WebBrowser.ThreadRunner()
		End If
		If IsNothing(m_WebView) Then
			m_WebView = m_ThreadRunner.CreateWebView()
		End If

		' The call blocks until the document has loaded, so the DOM title change and printing
		' below work on the finished page.
		m_WebView.LoadUrlAndWait(dataExchange.sFile)

		Dim phtmlPageMargins = CType(m_LoadingSettings.GetValue("HTML.PageMargins"), ITaskProc.CPageMargins)
		' align
		Dim nPaperSizeID As Integer = dataExchange.PrintSettings.nPaperSizeID
		' A paper size ID of -2 is passed to GetPageSize as -1.
		If nPaperSizeID = -2 Then
			nPaperSizeID = -1
		End If
		Dim ps As System.Drawing.Printing.PaperSize =
			m_PrintersAbilities.GetPageSize(dataExchange.PrintSettings.sPrinterName, nPaperSizeID)
		Dim pss As CPageSettingsStorage = m_PrintersAbilities.GetPageSettingsStorage(dataExchange.PrintSettings.sPrinterName, ps)

		' Left and top add the printable-area offset, the HTML margin and the user offset. Right
		' and bottom are the unprintable strip on that side, plus 1, plus the HTML margin. For
		' example, a width of 827, printable left 12, printable width 803 and an HTML right margin
		' of 0 give a right margin of 13.
		Dim leftMargin As Single = (pss.PrintableArea.Left + phtmlPageMargins.left + dataExchange.PrintSettings.nHorOffset)
		Dim rightMargin As Single = (pss.PaperSize.Width - pss.PrintableArea.Left - pss.PrintableArea.Width + 1 + phtmlPageMargins.right)
		Dim topMargin As Single = (pss.PrintableArea.Top + phtmlPageMargins.top + dataExchange.PrintSettings.nVerOffset)
		Dim bottomMargin As Single = (pss.PaperSize.Height - pss.PrintableArea.Top - pss.PrintableArea.Height + 1 + phtmlPageMargins.bottom)

		'create printSettings
		Dim printerSettings As New System.Drawing.Printing.PrinterSettings With {
			.PrinterName = dataExchange.PrintSettings.sPrinterName,
			.Copies = dataExchange.PrintSettings.nCopies
		}
		Dim dmplex As System.Drawing.Printing.Duplex =
			m_PrintersAbilities.GetDuplex(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nDuplexMode)
		' Only the four known duplex values are copied, and any other value leaves the printer
		' settings' own default.
		Select Case dmplex
			Case System.Drawing.Printing.Duplex.Default
				printerSettings.Duplex = System.Drawing.Printing.Duplex.Default
			Case System.Drawing.Printing.Duplex.Simplex
				printerSettings.Duplex = System.Drawing.Printing.Duplex.Simplex
			Case System.Drawing.Printing.Duplex.Horizontal
				printerSettings.Duplex = System.Drawing.Printing.Duplex.Horizontal
			Case System.Drawing.Printing.Duplex.Vertical
				printerSettings.Duplex = System.Drawing.Printing.Duplex.Vertical
		End Select
		Select Case dataExchange.PrintSettings.nCollate
			' AsInPrinter leaves Collate unset, so the driver's setting applies.
			Case ITaskProc.ECollationMode.AsInPrinter

			Case ITaskProc.ECollationMode.ByPages
				printerSettings.Collate = False

			Case ITaskProc.ECollationMode.ByDocuments
				printerSettings.Collate = True
		End Select


		'create pageSettings
		Dim pageSettings As New System.Drawing.Printing.PageSettings With {
			.Color = Not (dataExchange.PrintSettings.nColorMode = ITaskProc.EPrinterColorMode.Grayscale),
			.Landscape = m_PrintersAbilities.GetLandscape(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nPageOrientation),
			.PaperSize = ps,
			.PaperSource = m_PrintersAbilities.GetPaperSource(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nSourceTrayID),
			.PrinterResolution = m_PrintersAbilities.GetResolution(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nResolutionID)
		}

		' The Single margins are converted to the whole numbers that Margins takes.
		pageSettings.Margins = New Drawing.Printing.Margins(leftMargin, rightMargin, topMargin, bottomMargin)
		' The page settings carry the same PrinterSettings object that is passed to Print, so
		' copies, duplex and collation agree.
		pageSettings.PrinterSettings = printerSettings

		' The result is reset so a value left by an earlier call is not read as this one's. The
		' handler is attached before Print so a quick result is not missed.
		m_PrintResult = EPrintResult.Unknown
		Dim browser As EO.WebBrowser.WebView = DirectCast(m_WebView, EO.WebBrowser.WebView)
		AddHandler browser.AfterPrint, AddressOf WebView_AfterPrint

		' MHT files keep their own title. For other types, the page title is replaced by the print
		' job name, and a missing window or document is skipped.
		Select Case IO.Path.GetExtension(dataExchange.sFile).TrimStart("."c).ToLowerInvariant()
			Case "mht", "mhtml"

			Case Else
				Dim doc As EO.WebBrowser.DOM.Document = browser.GetDOMWindow()?.document
				If Not IsNothing(doc) Then
					doc.title = CCommon.GetPrintJobName(dataExchange, Nothing, 0)
				End If
		End Select
		browser.Print(printerSettings, pageSettings)

		Dim nCurrentTime As Integer = 0
		' Polls every 500 ms while the counter is at most nCounts. A 30000 ms timeout gives
		' nCounts 60, so there are up to 61 sleeps, about 30.5 s, and the loop ends early once a
		' result arrives.
		Dim nCounts As Integer = m_nTimeoutInMilliseconds / 500
		While nCurrentTime <= nCounts
			System.Threading.Thread.Sleep(500)
			nCurrentTime += 1
			If EPrintResult.Unknown <> m_PrintResult Then
				Exit While
			End If
		End While

		' Detaching the handler keeps a later call on the same reused view from adding a second
		' one.
		RemoveHandler browser.AfterPrint, AddressOf WebView_AfterPrint

		' A result still Unknown after the wait falls through to PrintError, and Failed maps to
		' NoErr_NothingToDo.
		Select Case m_PrintResult
			Case EPrintResult.Canceled
				Return Utils.RC.Cancel

			Case EPrintResult.OK
				Return Utils.RC.Ok

			Case EPrintResult.Failed
				Return Utils.RC.NoErr_NothingToDo

			Case Else
				Return Utils.RC.PrintError
		End Select
	End Function

	''' <summary>
	''' Holds the print outcomes that AfterPrint reports, with Unknown as the marker for no result
	''' yet.
	''' </summary>
	Public Enum EPrintResult
		OK = 0
		Canceled = 1
		Failed = 2
		Unknown = -1
	End Enum

#End Region

End Class
