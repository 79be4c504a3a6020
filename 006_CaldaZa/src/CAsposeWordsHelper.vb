' Opens word-processing documents through Aspose.Words, then prints them, saves them in another
' format, counts the pages in a range, or reads a SharePoint ID from their custom XML parts. Each
' public entry point stores the loading settings in m_LoadingSettings and passes a worker function
' to ProcessFile. ProcessFile applies the license, opens the file while trying each supplied
' password, builds a one-grain progress record, starts it through the callback and only then runs
' the worker. The loading settings are read by key while the file is opened and inside the
' workers, so they must be set before ProcessFile runs. A nested layout callback sends keep-alive
' progress calls while Aspose lays out pages.
Imports FCUtils
Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class CAsposeWordsHelper
	Inherits CHelperCallbackBase

	''' <summary>
	''' Turns Aspose page-layout notifications into throttled "Alive" progress calls, so a long
	''' layout still reports activity. Both public fields must be set before layout starts;
	''' ProcessFile fills them from the helper's callback and its progress record.
	''' </summary>
	Private Class RenderPageLayoutCallback
		Implements Aspose.Words.Layout.IPageLayoutCallback
		Public m_Callback As ITaskProc.TPCallback = Nothing
		Public m_cbData As ITaskProc.CDataCallback = Nothing
		''' <summary>
		''' Time of the last keep-alive call. The constructor sets it to the current time, so the
		''' first call can go out only after ten seconds of layout.
		''' </summary>
		Private m_LastCBCallDateTime As Date = Date.MinValue

		Sub New()
			MyBase.New()
			m_LastCBCallDateTime = Date.Now
		End Sub

		''' <summary>
		''' The event arguments are ignored and only elapsed time matters. For example, events at 3
		''' s, 11 s and 15 s after construction give one call at 11 s, and the next call can come
		''' only after 21 s. The shared progress record has its stage overwritten with Alive before
		''' it is passed on.
		''' </summary>
		Private Sub Notify(ByVal args As Aspose.Words.Layout.PageLayoutCallbackArgs) Implements Aspose.Words.Layout.IPageLayoutCallback.Notify
			If (Date.Now - m_LastCBCallDateTime).TotalSeconds > 10.0 Then
				m_cbData.ps = ITaskProc.CDataCallback.EProcStage.Alive
				m_Callback(m_cbData)
				m_LastCBCallDateTime = Date.Now
			End If
		End Sub
	End Class


	''' <summary>
	''' Combined with the "CaldaZa." prefix to form the embedded resource name that the
	''' license is read from.
	''' </summary>
	Public Shared m_sLicenseFileName As String = "Aspose.Words.NET.lic"

	''' <summary>
	''' Makes SetLicense load the license only once per instance.
	''' </summary>
	Private m_bInitialized As Boolean = False

	''' <summary>
	''' Typed as Object, so calls made on it are late-bound.
	''' </summary>
	Private m_AsposeWordsLicense As Object

	Private m_sLogFilePath As String = Nothing
	Private m_PrintersAbilities As CPrintersAbilities = Nothing

	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

	''' <summary>
	''' The global settings may be Nothing. In that case the null-conditional reads leave both the
	''' log path and the callback as Nothing.
	''' </summary>
	Public Sub New(ByVal gs As ITaskProc.CGlobalSettings, pa As CPrintersAbilities)
		MyBase.New()
		m_sLogFilePath = gs?.m_sLogFilePath
		m_Callback = gs?.Callback
		m_PrintersAbilities = pa
	End Sub

	Public Overrides Sub Dispose()

	End Sub

	''' <summary>
	''' The license is read from the embedded resource "CaldaZa." &amp; m_sLicenseFileName. If
	''' reading or applying it throws, the exception leaves ProcessFile before the flag is set, so
	''' the next call tries again.
	''' </summary>
	Private Sub SetLicense()
		If Not m_bInitialized Then
			m_AsposeWordsLicense = New Aspose.Words.License()
			m_AsposeWordsLicense.SetLicense(CCommon.ReadEmbeddedResource("CaldaZa." & m_sLicenseFileName))
		End If
		m_bInitialized = True
	End Sub

	''' <summary>
	''' Loads one file with one password, where Nothing means no password. Each known Aspose
	''' exception type maps to its own return code, and any other exception gives FileLoadingFailed;
	''' the message is logged in every case. Errors in the post-load steps are only logged and the
	''' method still returns Ok. For example, if UpdateFields throws, the revision handling is
	''' skipped but the document is kept.
	''' </summary>
	Private Function OpenEncriptedFileHelper(ByVal sFile As String, ByVal sPassword As String, ByRef myDoc As Object) As Utils.RC
		Dim sFileExt As String = CFileTools.GetFileExt(sFile)?.ToLower()
		If sFileExt = ".mht" OrElse sFileExt = ".mhtml" OrElse sFileExt = ".htm" OrElse sFileExt = ".html" Then
			' ServicePointManager.SecurityProtocol is process-wide, so this choice also applies to
			' every later HTTPS connection in the process, not only this load.
			System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
		End If
		Dim loadOptions As Aspose.Words.Loading.LoadOptions = New Aspose.Words.Loading.LoadOptions()
		loadOptions.Password = sPassword
		Try
			myDoc = New Aspose.Words.Document(sFile, loadOptions)
		Catch objException As Aspose.Words.IncorrectPasswordException
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.IncorrectPassword
		Catch objException As Aspose.Words.FileCorruptedException
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.BadDocumentFile
		Catch objException As Aspose.Words.UnsupportedFileFormatException
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.UnsupportedFileType
		Catch objException As Aspose.Words.DocumentReaderPluginLoadException
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.UnsupportedFeature
		Catch objException As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.FileLoadingFailed
		End Try
		Try
			myDoc.ShowGrammaticalErrors = False
			myDoc.ShowSpellingErrors = False
			' Both options are read through CType from the loading settings. A missing or
			' unconvertible value raises an exception, which the surrounding Try catches and logs.
			If CType(m_LoadingSettings.GetValue("DOC.UpdateFields"), Boolean) Then
				myDoc.UpdateFields()
			End If
			If CType(m_LoadingSettings.GetValue("DOC.HideRevisions"), Boolean) Then
				' The view is set to the original, and then all tracked changes are accepted into
				' the text.
				myDoc.RevisionsView = Aspose.Words.RevisionsView.Original
				myDoc.AcceptAllRevisions()
			End If
		Catch objException As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.OpenEncriptedFileHelper('" & sFile & "') throws an exception: '" & objException.Message & "'")
		End Try
		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' A null or empty set gives a single attempt with no password. Otherwise passwords are tried
	''' in the set's enumeration order, which a HashSet does not define. The loop stops at the first
	''' result that is not IncorrectPassword. For example, with {"a","b"} where only "b" is right,
	''' "a" returns IncorrectPassword and "b" returns Ok. If every password is wrong, the result is
	''' IncorrectPassword.
	''' </summary>
	Private Function OpenEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef myDoc As Object) As Utils.RC
		If IsNothing(saPassword) OrElse Not saPassword.Any() Then
			Return OpenEncriptedFileHelper(sFile, Nothing, myDoc)
		End If
		Dim rcRes As Utils.RC = Utils.RC.UndefinedError
		For Each sPassword As String In saPassword
			' Empty entries are turned into Nothing, so they are tried as "no password".
			sPassword = If(String.IsNullOrEmpty(sPassword), Nothing, sPassword)
			rcRes = OpenEncriptedFileHelper(sFile, sPassword, myDoc)
			If Utils.RC.IncorrectPassword <> rcRes Then
				Return rcRes
			End If
		Next
		Return rcRes
	End Function

	''' <summary>
	''' myDoc is cleared first. A failed load never assigns it, so on any error the caller gets
	''' Nothing.
	''' </summary>
	Private Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef myDoc As Object) As Utils.RC
		myDoc = Nothing
		Return OpenEncriptedFile(sFile, saPassword, myDoc)
	End Function

	''' <summary>
	''' Builds a new document that holds the header text in 10-point black on white, using the
	''' MSG.HeaderFontName font or the builder's default font. A line follows that spans the text
	''' width; for example, 612 pt page width minus two 72 pt margins gives 468 pt. The original
	''' document is then appended, and the ByRef reference is replaced by the combined document.
	''' Nothing happens when the header is empty or the document is Nothing.
	''' </summary>
	Private Sub AddMessageHeader(ByRef myDoc As Aspose.Words.Document, ByVal sMessageHeader As String)
		If String.IsNullOrEmpty(sMessageHeader) OrElse IsNothing(myDoc) Then
			Return
		End If
		Dim sMessageHeaderFontName As String = CType(m_LoadingSettings.GetValue("MSG.HeaderFontName"), String)
		myDoc.UpdatePageLayout()
		Dim appendedDoc As New Aspose.Words.Document
		Dim appendedBuilder As New Aspose.Words.DocumentBuilder(appendedDoc)
		appendedBuilder.ParagraphFormat.Alignment = Aspose.Words.ParagraphAlignment.Left
		appendedBuilder.Font.Color = System.Drawing.Color.Black
		appendedBuilder.Font.Bold = False
		appendedBuilder.Font.Size = 10
		appendedBuilder.Font.Name = If(String.IsNullOrEmpty(sMessageHeaderFontName), appendedBuilder.Font.Name, sMessageHeaderFontName)
		appendedBuilder.Font.Shading.BackgroundPatternColor = System.Drawing.Color.White
		appendedBuilder.Write(sMessageHeader)
		Dim horizontalLine As New Aspose.Words.Drawing.Shape(appendedDoc.Document, Aspose.Words.Drawing.ShapeType.Line) With {
			.Width = appendedBuilder.PageSetup.PageWidth - appendedBuilder.PageSetup.LeftMargin - appendedBuilder.PageSetup.RightMargin,
			.FillColor = System.Drawing.Color.Black,
			.Filled = True,
			.Height = 1.5
		}
		appendedBuilder.InsertNode(horizontalLine)
		appendedBuilder.Writeln()
		' The SectionStart of the original's first section decides whether its content begins on a
		' new page after the header or continues on the same page.
		If CType(m_LoadingSettings.GetValue("MSG.PageBreakAfterMessageHeader"), Boolean) Then
			myDoc.FirstSection.PageSetup.SectionStart = Aspose.Words.SectionStart.NewPage
		Else
			myDoc.FirstSection.PageSetup.SectionStart = Aspose.Words.SectionStart.Continuous
		End If
		appendedDoc.AppendDocument(myDoc, Aspose.Words.ImportFormatMode.KeepSourceFormatting)
		myDoc = appendedDoc
	End Sub

	''' <summary>
	''' If opening fails, its code is returned before the progress record is replaced. The grain is
	''' chosen by exact runtime type: only Print_DataExchange itself gets a Print grain, and every
	''' other exchange, including the info requests, gets ConvertFile. The layout callback is
	''' installed only when "Aspose.RenderPageLayoutCallback" is true and a callback exists. If
	''' StartGrainCallback returns False, the worker is skipped and the result is UserAbort. The
	''' callback holder is disposed after the worker returns.
	''' </summary>
	Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.ProcessFile() entry")
		Dim myDoc As Object = Nothing
		SetLicense()
		Dim rc As Utils.RC = OpenFile(dataExchange.sFile, dataExchange.saPassword, myDoc)
		If Utils.RC.Ok <> rc Then
			Return rc
		End If
		m_cbData = New ITaskProc.CDataCallback()
		If dataExchange.GetType() Is GetType(ITaskProc.Print_DataExchange) Then
			m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {
				.pid = ITaskProc.EProcID.Print,
				.duration = 1
			})
		Else
			m_cbData.grains.Add(New ITaskProc.CDataCallback.CGrain() With {
				.pid = ITaskProc.EProcID.ConvertFile,
				.duration = 1
			})
		End If
		Using cdh As CDocumentCallbackHolder = New CDocumentCallbackHolder(m_Callback, m_cbData)
			If CType(m_LoadingSettings.GetValue("Aspose.RenderPageLayoutCallback"), Boolean) Then
				myDoc.LayoutOptions.Callback = If(IsNothing(m_Callback), Nothing, New RenderPageLayoutCallback() With {
					.m_Callback = m_Callback,
					.m_cbData = m_cbData
				})
			Else
				myDoc.LayoutOptions.Callback = Nothing
			End If
			If Not StartGrainCallback(m_Callback, m_cbData, 0) Then
				Return Utils.RC.UserAbort
			End If
			rc = fpf(myDoc, dataExchange)
		End Using
		Return rc
	End Function

	''' <summary>
	''' Maps the sixteen listed paper kinds to their Aspose equivalents. A Nothing size or any other
	''' kind gives Custom, which PrintFileInternal treats as "keep the section's paper size". For
	''' example, PaperKind.A4 gives PaperSize.A4.
	''' </summary>
	Private Function MS2Aspose(ByVal ps As System.Drawing.Printing.PaperSize) As Aspose.Words.PaperSize
		If IsNothing(ps) Then
			Return Aspose.Words.PaperSize.Custom
		End If
		Select Case ps.Kind
			Case System.Drawing.Printing.PaperKind.A5
				Return Aspose.Words.PaperSize.A5
			Case System.Drawing.Printing.PaperKind.A4
				Return Aspose.Words.PaperSize.A4
			Case System.Drawing.Printing.PaperKind.A3
				Return Aspose.Words.PaperSize.A3
			Case System.Drawing.Printing.PaperKind.B5
				Return Aspose.Words.PaperSize.B5
			Case System.Drawing.Printing.PaperKind.B4
				Return Aspose.Words.PaperSize.B4
			Case System.Drawing.Printing.PaperKind.Executive
				Return Aspose.Words.PaperSize.Executive
			Case System.Drawing.Printing.PaperKind.Folio
				Return Aspose.Words.PaperSize.Folio
			Case System.Drawing.Printing.PaperKind.Ledger
				Return Aspose.Words.PaperSize.Ledger
			Case System.Drawing.Printing.PaperKind.Legal
				Return Aspose.Words.PaperSize.Legal
			Case System.Drawing.Printing.PaperKind.Letter
				Return Aspose.Words.PaperSize.Letter
			Case System.Drawing.Printing.PaperKind.DLEnvelope
				Return Aspose.Words.PaperSize.EnvelopeDL
			Case System.Drawing.Printing.PaperKind.Quarto
				Return Aspose.Words.PaperSize.Quarto
			Case System.Drawing.Printing.PaperKind.Statement
				Return Aspose.Words.PaperSize.Statement
			Case System.Drawing.Printing.PaperKind.Tabloid
				Return Aspose.Words.PaperSize.Tabloid
			Case System.Drawing.Printing.PaperKind.Standard10x14
				Return Aspose.Words.PaperSize.Paper10x14
			Case System.Drawing.Printing.PaperKind.Standard11x17
				Return Aspose.Words.PaperSize.Paper11x17
		End Select
		Return Aspose.Words.PaperSize.Custom
	End Function

	''' <summary>
	''' The page counter is reset first, so a validation failure reports zero pages printed. A copy
	''' count below 1 or an empty printer name gives InvalidParameter, and an empty range gives
	''' EmptyRange. Every section gets the chosen paper size, orientation and tray before the layout
	''' is rebuilt and the pages are counted. A copy count above Short.MaxValue makes the conversion
	''' throw, and the Catch turns that into PrintError. If an exception occurs after some ranges
	''' were printed, the pages counted so far remain in nPrintedPages.
	''' </summary>
	Private Function PrintFileInternal(ByRef myDoc As Aspose.Words.Document, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
		dataExchange.nPrintedPages = 0
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.PrintFileInternal() entry")
		Dim rcRes As Utils.RC = Utils.RC.PrintError
		If dataExchange.PrintSettings.nCopies < 1 Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return Utils.RC.InvalidParameter
		End If
		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: Invalid printer name")
			Return Utils.RC.InvalidParameter
		End If
		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then
			Return Utils.RC.EmptyRange
		End If
		Try
			Dim printerSettings = New Printing.PrinterSettings() With
			{
				.PrinterName = dataExchange.PrintSettings.sPrinterName,
				.Copies = CType(dataExchange.PrintSettings.nCopies, Short)
			}
			Select Case dataExchange.PrintSettings.nCollate
				Case ITaskProc.ECollationMode.AsInPrinter
					' nothing to do
				Case ITaskProc.ECollationMode.ByDocuments, ITaskProc.ECollationMode.ByPages
					' With ByDocuments, Collate is True; with ByPages, it is False. AsInPrinter
					' leaves the printer's default unchanged.
					printerSettings.Collate = ITaskProc.ECollationMode.ByDocuments = dataExchange.PrintSettings.nCollate
			End Select
			printerSettings.Duplex = m_PrintersAbilities.GetDuplex(printerSettings.PrinterName, dataExchange.PrintSettings.nDuplexMode)
			For Each _section As Aspose.Words.Section In myDoc.Sections
				Select Case dataExchange.PrintSettings.nPaperSizeID
					' A paper size is applied only for -1 or non-negative IDs, and other negative
					' IDs leave the sections as they are. A Custom mapping also leaves the section
					' unchanged.
					Case -1, Is >= 0
						Dim ps As System.Drawing.Printing.PaperSize = m_PrintersAbilities.GetPageSize(dataExchange.PrintSettings.sPrinterName, CType(dataExchange.PrintSettings.nPaperSizeID, ITaskProc.EPaperSizeId))
						Dim nPaperSize As Aspose.Words.PaperSize = MS2Aspose(ps)
						If Aspose.Words.PaperSize.Custom <> nPaperSize Then
							_section.PageSetup.PaperSize = nPaperSize
						End If
				End Select
				Select Case dataExchange.PrintSettings.nPageOrientation
					Case ITaskProc.EPageOrientation.AsInDocument
						' Nothing to do
					Case Else
						_section.PageSetup.Orientation = If(m_PrintersAbilities.GetLandscape(printerSettings.PrinterName, dataExchange.PrintSettings.nPageOrientation), Aspose.Words.Orientation.Landscape, Aspose.Words.Orientation.Portrait)
				End Select
				Select Case dataExchange.PrintSettings.nSourceTrayID
					' -2 keeps the document's trays. Any other ID sets both the first-page tray
					' and the other-pages tray to the raw kind of the printer source.
					Case -2
						' nothing to do
					Case Else
						Dim ps As Printing.PaperSource = m_PrintersAbilities.GetPaperSource(printerSettings.PrinterName, CType(dataExchange.PrintSettings.nSourceTrayID, ITaskProc.ESourceTrayId))
						_section.PageSetup.FirstPageTray = ps.RawKind
						_section.PageSetup.OtherPagesTray = ps.RawKind
				End Select
			Next
			myDoc.UpdatePageLayout()
			Dim nTotalPages As Integer = myDoc.PageCount
			Dim sFileNameExt As String = CFileTools.GetFileNameExt(myDoc.OriginalFileName)
			' "all" is matched without regard to case and prints the whole document as one job.
			' The count is total pages times copies; for example, 12 pages and 2 copies give 24.
			If 0 = String.Compare("all", dataExchange.PrintSettings.sPageRange, True) Then
				printerSettings.PrintRange = Printing.PrintRange.AllPages
				myDoc.Print(printerSettings, sFileNameExt)
				dataExchange.nPrintedPages = nTotalPages * printerSettings.Copies
			Else
				Dim rc As New CRangesCollection()
				' The range string and the page count are passed to GetAdoptedPageRange together
				' with the SkipRepeatedPages setting, and its result fills the collection.
				rc.Add(CCommon.GetAdoptedPageRange(dataExchange.PrintSettings.sPageRange, nTotalPages, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean)))
				Dim nItemsQty As Integer = rc.GetItemsQuantity()
				printerSettings.PrintRange = Printing.PrintRange.SomePages
				' Each range is sent as a separate print job. For example, a range of 3–5 with 2
				' copies adds (5 − 3 + 1) × 2 = 6 to the count.
				For i As Integer = 0 To nItemsQty - 1 Step +1
					Dim r As CRange = rc.GeItem(i)
					printerSettings.FromPage = r.m_nFirst
					printerSettings.ToPage = r.m_nLast
					myDoc.Print(printerSettings, sFileNameExt)
					dataExchange.nPrintedPages += (printerSettings.ToPage - printerSettings.FromPage + 1) * printerSettings.Copies
				Next
			End If
			rcRes = Utils.RC.Ok
		Catch objException As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.PrintFileInternal('" + dataExchange.sFile + "') throws an exception: '" + objException.Message + "'")
			rcRes = Utils.RC.PrintError
		End Try
		Return rcRes
	End Function

	''' <summary>
	''' Passes the document's page count, the requested range, 1 and False to
	''' CCommon.CalculateTotalPagesQuantity, and stores the result in nPages. Any exception is
	''' logged and the method returns Error.
	''' </summary>
	Private Function CalculateTotalPagesQuantityInternal(ByRef myDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.CalculateTotalPagesQuantity() entry")
		Dim rcRes As Utils.RC = Utils.RC.Error
		Try
			dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(CType(myDoc.PageCount, Integer), dataExchange.sPageRange, 1, False)
			rcRes = Utils.RC.Ok
		Catch objException As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.CalculateTotalPagesQuantity('" + dataExchange.sFile + "') throws an exception: '" + objException.Message + "'")
		End Try
		Return rcRes
	End Function

	''' <summary>
	''' Decodes each custom XML part as UTF-8 and stops at the first part that yields a non-empty
	''' SharePoint ID. An exception gives SomeActionsFailed, and no ID gives ItemNotFound. On
	''' success, metadataList is replaced by one DOCX metadata entry whose "SharePointID" key holds
	''' the ID.
	''' </summary>
	Private Function GetDocumentIdMetadataInternal(ByRef myDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.GetDocumentIdMetadataInternal() entry")
		Dim sSharePointRecId As String = Nothing
		Try
			For Each itm As Object In myDoc.CustomXmlParts
				sSharePointRecId = CWordHelper.GetSharePointID(System.Text.Encoding.UTF8.GetString(CType(itm.Data, Byte())))
				If Not String.IsNullOrEmpty(sSharePointRecId) Then
					Exit For
				End If
			Next
		Catch e As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "GetDocumentIdMetadata(): failed! Exception message: " & e.Message)
			Return Utils.RC.SomeActionsFailed
		End Try
		If String.IsNullOrEmpty(sSharePointRecId) Then
			Return Utils.RC.ItemNotFound
		End If
		dataExchange.metadataList = New List(Of ITaskProc.FileMetadataBase)() From
		{
			New ITaskProc.FileMetadataDocX() With
			{
				.info = New Dictionary(Of String, String)() From
				{
					{
						"SharePointID",
						sSharePointRecId
					}
				}
			}
		}
		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' Saves the document as the save settings ask: PDF (PDF/A-1a on request, with the user
	''' password when one is given), DOCX, TIFF or plain text.
	''' </summary>
	Private Function ConvertFileInternal(ByRef myDoc As Aspose.Words.Document, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.ConvertFileInternal() entry")
		Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		' An output extension of Nothing from the save settings is rejected before any save
		' options are built.
		If IsNothing(sOutFileExt) Then
			Return Utils.RC.InvalidParameter
		End If
		Dim so As Aspose.Words.Saving.SaveOptions
		' The match is on the exact runtime type, so a type derived from one of these settings
		' classes falls to Case Else and gives InvalidParameter.
		Select Case dataExchange.SaveSettings.GetType()
			Case GetType(ITaskProc.CPDFSaveSettings)
				Dim pdfSettings As ITaskProc.CPDFSaveSettings = DirectCast(dataExchange.SaveSettings, ITaskProc.CPDFSaveSettings)
				Dim pdfOptions As Aspose.Words.Saving.PdfSaveOptions = DirectCast(Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Pdf), Aspose.Words.Saving.PdfSaveOptions)
				pdfOptions.Compliance = If(ITaskProc.PDFType.pdfa = pdfSettings.nPDFType, Aspose.Words.Saving.PdfCompliance.PdfA1a, Aspose.Words.Saving.PdfCompliance.Pdf17)
				If Not String.IsNullOrEmpty(pdfSettings.sDstPassword) Then
					' Only the user password is set; the owner password is passed as Nothing.
					pdfOptions.EncryptionDetails = New Aspose.Words.Saving.PdfEncryptionDetails(pdfSettings.sDstPassword, Nothing)
				End If
				so = pdfOptions
			Case GetType(ITaskProc.CDOCXSaveSettings)
				so = Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Docx)
			Case GetType(ITaskProc.CTIFFSaveSettings)
				so = Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Tiff)
			Case GetType(ITaskProc.CTEXTSaveSettings)
				so = Aspose.Words.Saving.SaveOptions.CreateSaveOptions(Aspose.Words.SaveFormat.Text)
			Case Else
				Return Utils.RC.InvalidParameter
		End Select
		Dim sOutFile As String = Nothing
		' When no new path is generated, the target is listed with size 0 and nothing is written.
		If Not CCommon.GenerateFilePath(New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, ""), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
			dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
			Return Utils.RC.Ok
		End If
		Try
			' If saving fails, the error is logged and nothing is added to the output list.
			myDoc.Save(sOutFile, so)
		Catch objException As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeWordsHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & objException.Message & "'")
			Return Utils.RC.FileSavingFailed
		End Try
		' The recorded size is read from the file on disk after the save.
		dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' The settings are stored in a field, where the open step and the worker read them during
	''' ProcessFile. They stay there after the call returns.
	''' </summary>
	Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
	End Function

	Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
	End Function

	Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
	End Function

	Public Function GetDocumentIdMetadata(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf GetDocumentIdMetadataInternal)
	End Function

	''' <summary>
	''' For the seven listed procedure IDs, reports nine source file types, four destination types
	''' and page counting as the only info mode. Any other procedure ID gives UnsupportedFeature and
	''' leaves the lists untouched.
	''' </summary>
	Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case dataExchange.procedureID
			Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintDuplex, ITaskProc.EProcID.PrintSelectSrcTray, ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, ITaskProc.EProcID.PrintPaperSizeID
				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType)() From
				{
					ITaskProc.EFileType.Doc,
					ITaskProc.EFileType.DocX,
					ITaskProc.EFileType.Rtf,
					ITaskProc.EFileType.Odt,
					ITaskProc.EFileType.Text,
					ITaskProc.EFileType.Html,
					ITaskProc.EFileType.Mht,
					ITaskProc.EFileType.Epub,
					ITaskProc.EFileType.Xml
				}
				dataExchange.dstFilesList = New List(Of ITaskProc.EFileType)() From
				{
					ITaskProc.EFileType.Pdf,
					ITaskProc.EFileType.DocX,
					ITaskProc.EFileType.Tiff,
					ITaskProc.EFileType.Text
				}
				dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode)() From
				{
					ITaskProc.EGetInfoMode.GetPages
				}
				Return Utils.RC.Ok
		End Select
		Return Utils.RC.UnsupportedFeature
	End Function
End Class
