' Opens spreadsheet and CSV files with Aspose.Cells and then does one of four things with the
' selected worksheets: converts them to PDF, counts their pages, prints them, or turns their rows
' into a list written to an INI file. Each public entry point stores the caller's loading settings
' in a field and hands its worker to ProcessFile. ProcessFile applies the license once, opens the
' workbook, runs the worker and disposes the workbook. The workers read worksheet selection,
' splitting and page-range options only from those stored settings, so calls that overlap on one
' instance would share them. Page ranges become zero-based page index and count pairs for the
' renderer and the PDF saver, and separate sheet PDFs may be merged through the injected PDF
' helper.
Imports System.Runtime.InteropServices
Imports System.IO
Imports Aspose.Cells
Imports Aspose.Cells.Rendering
Imports System.Drawing.Printing
Imports GalleNor

Friend Class CAsposeCellsHelper
	Implements IDisposable

#Region "Helper Operation Mode"

#Region "CAsposeCellsHelper Initialization"

	''' <summary>
	''' Set by SetLicense after a first attempt that does not throw, so the DPI and license are
	''' applied only once per instance.
	''' </summary>
	Private m_bInitialized As Boolean = False

	''' <summary>
	''' SetLicense prefixes this with "CaldaZa." to form the embedded resource name it reads.
	''' </summary>
	Private m_sLicenseFileName As Object = "Aspose.Cells.NET.lic"
	''' <summary>
	''' Declared as Object, so the SetLicense call on it is bound at run time.
	''' </summary>
	Private m_AsposeCellsLicense As Object
	Private m_sLogFilePath As String = Nothing
	''' <summary>
	''' Looked up by printer name to resolve paper size IDs in ChangeWSPageSetup and source tray IDs
	''' in FillPrinterSettings.
	''' </summary>
	Private m_PrintersAbilities As CPrintersAbilities = Nothing
	''' <summary>
	''' Replaced by each public entry point before ProcessFile runs; every worker reads worksheet
	''' selection, CSV, page-range and page-setup options from it.
	''' </summary>
	Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
	''' <summary>
	''' Used only by DoExport, to merge per-sheet PDFs into one file when worksheets are not split.
	''' </summary>
	Private m_PDFHelper As CHelperBase = Nothing

#Region "IDisposable Support"

	' IDisposable
	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub
#End Region

	''' <summary>
	''' Only stores the dependencies; license and DPI setup wait until the first file is processed.
	''' </summary>
	Public Sub New(ByVal sLogFilePath As String, pdfHelper As CHelperBase, pa As CPrintersAbilities)
		m_sLogFilePath = sLogFilePath
		m_PDFHelper = pdfHelper
		m_PrintersAbilities = pa
	End Sub

	''' <summary>
	''' CellsHelper.DPI is global to Aspose.Cells and is set before the license, so later page
	''' counts and renders use 96 DPI. If SetLicense throws, the flag stays False and the next call
	''' tries again.
	''' </summary>
	Private Sub SetLicense()
		If (Not m_bInitialized) Then
			CellsHelper.DPI = 96
			m_AsposeCellsLicense = New License()
			m_AsposeCellsLicense.SetLicense(CCommon.ReadEmbeddedResource("CaldaZa." + m_sLicenseFileName))
		End If

		m_bInitialized = True
	End Sub
#End Region

#Region "File Load Implementation"

	''' <summary>
	''' A missing or empty password set opens the file directly. Otherwise each password is tried in
	''' the set's enumeration order and the first that opens the workbook wins; when none does, the
	''' last CellsException is rethrown for OpenFile to map to a return code.
	''' </summary>
	Private Function OpenEncriptedFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String)) As Workbook
		If (IsNothing(saPassword) OrElse (Not saPassword.Any)) Then
			Return New Workbook(sFile)
		End If

		Dim ce As CellsException = Nothing
		For Each sPassword As String In saPassword
			Try
				' LoadFormat.Auto lets the format be detected while the password is applied.
				Dim oLoadOptions As New LoadOptions(LoadFormat.Auto)
				oLoadOptions.Password = sPassword

				Return New Workbook(sFile, oLoadOptions)
			Catch ex As CellsException
				ce = ex

				If ce.Code = ExceptionType.IncorrectPassword Then
					Continue For
				End If
			End Try
		Next

		Throw ce
	End Function

	''' <summary>
	''' Returns BadFilename for a missing path, IncorrectPassword or ReadError for CellsException
	''' failures, and Ok only with excelDoc set. Exceptions of other types are not caught here and
	''' reach ProcessFile's caller.
	''' </summary>
	Private Function OpenFile(ByVal dataExchange As ITaskProc.CDataExchange, ByRef excelDoc As Workbook) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.OpenFile() entry")
		excelDoc = Nothing
		Dim sFile As String = If(dataExchange Is Nothing, Nothing, dataExchange.sFile)
		If (String.IsNullOrEmpty(sFile)) Then
			Return Utils.RC.BadFilename
		End If

		Dim sExt As String = CFileTools.GetFileExt(sFile)
		Try
			' The extension is compared in lower case, so ".CSV" also takes the text path.
			Select Case (sExt.ToLower)
				Case ".csv"
					Dim sCSVSeparator As String = CType(m_LoadingSettings.GetValue("CSV.Separator"), String)
					' CChar keeps only the first character of the configured separator, so a
					' separator setting of several characters acts as its first one.
					excelDoc = New Workbook(sFile, New TxtLoadOptions With {.Separator = CChar(sCSVSeparator), .LoadFilter = New LoadFilter(LoadDataFilterOptions.All)})
				Case Else
					Dim saPassword As HashSet(Of String) = If(dataExchange Is Nothing, Nothing, dataExchange.saPassword)
					' Every non-CSV extension goes through the password path; with no passwords
					' that is a plain open with format detection.
					excelDoc = OpenEncriptedFile(sFile, saPassword)
			End Select
		Catch ce As CellsException
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.OpenFile('" & sFile & "') throws an exception: '" & ce.Message & "'")

			Select Case (ce.Code)
				Case ExceptionType.IncorrectPassword
					Return Utils.RC.IncorrectPassword
				Case Else
					Return Utils.RC.ReadError
			End Select
		End Try

		If (IsNothing(excelDoc)) Then
			Return Utils.RC.ReadError
		End If

		Return Utils.RC.Ok
	End Function

#End Region

#Region "Convert File Implementation"

	''' <summary>
	''' Exports the whole workbook. The requested range is clipped against WorkbookRender's page
	''' count, and only its first adopted range becomes PageIndex and PageCount on the save options.
	''' </summary>
	Private Sub MyExportAsFixedFormat(ByVal wb As Workbook, ByVal sOutFile As String, ByVal so As PdfSaveOptions, ByVal sPageRange As String)
		If (IsNothing(wb) Or String.IsNullOrEmpty(sOutFile)) Then
			Return
		End If

		' These defaults cover every page, and a range of "all", compared case-insensitively,
		' keeps them.
		so.PageIndex = 0
		so.PageCount = Integer.MaxValue

		Dim nFirstPgNum As Integer = 0, nLastPgNum As Integer = -1
		If (String.Compare(sPageRange, "all", True) <> 0) Then
			' If rendering throws, the count stays at Integer.MaxValue and the range is adopted
			' against that bound instead.
			Dim nTotalPgCount As Integer = Integer.MaxValue
			Try
				Dim imageOptions As New Rendering.ImageOrPrintOptions
				imageOptions.PrintingPage = PrintingPageType.Default
				imageOptions.PrintWithStatusDialog = False
				Dim wbRender = New WorkbookRender(wb, imageOptions)
				nTotalPgCount = wbRender.PageCount
			Catch ex As Exception

			End Try
			' SkipRepeatedPages comes from the loading settings, so export and printing adopt
			' ranges by the same rule.
			Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(sPageRange, nTotalPgCount, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
			Dim ranges As CRangesCollection = New CRangesCollection
			ranges.Add(sAdoptedPageRange)
			' Later ranges after the first are not exported.
			If ranges.GetItemsQuantity() > 0 Then
				Dim oRange As CRange = ranges.GeItem(0)
				nFirstPgNum = oRange.m_nFirst
				nLastPgNum = oRange.m_nLast
			End If
			' Range pages are one-based while PageIndex is zero-based: first 3 and last 5 give
			' PageIndex 2 and PageCount 3.
			so.PageIndex = nFirstPgNum - 1
			so.PageCount = nLastPgNum - nFirstPgNum + 1
		End If
		wb.Save(sOutFile, so)
	End Sub

	''' <summary>
	''' Copies the sheet into the first worksheet of a new workbook and saves that workbook, so the
	''' output holds only this sheet and page indexes count from its first page.
	''' </summary>
	Private Sub MyExportAsFixedFormat(ByVal ws As Worksheet, ByVal sOutFile As String, ByVal so As SaveOptions)
		Using wb As New Workbook
			wb.Worksheets(0).Copy(ws)
			wb.Save(sOutFile, so)
		End Using
	End Sub

	''' <summary>
	''' Uses the same range handling as the workbook export but counts pages with SheetRender on the
	''' one sheet, which matches the one-sheet workbook that MyExportAsFixedFormat saves. Missing
	''' inputs give BadData and save failures give FileConvertingFailed.
	''' </summary>
	Private Function DoExportWorkSheet(ByVal excelDoc As Workbook, ByVal ws As Worksheet, ByVal sOutFile As String, ByVal so As PdfSaveOptions, ByVal sPageRange As String) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExportWorkSheet() entry")
		If (IsNothing(excelDoc) Or IsNothing(ws) Or String.IsNullOrEmpty(sOutFile)) Then
			Return Utils.RC.BadData
		End If

		so.PageIndex = 0
		so.PageCount = Integer.MaxValue

		Dim nFirstPgNum As Integer = 0, nLastPgNum As Integer = -1
		If (String.Compare(sPageRange, "all", True) <> 0) Then
			Dim nTotalPgCount As Integer = Integer.MaxValue
			Try
				Dim imageOptions As New Rendering.ImageOrPrintOptions
				imageOptions.PrintingPage = PrintingPageType.Default
				imageOptions.PrintWithStatusDialog = False
				Dim wsRender = New SheetRender(ws, imageOptions)
				nTotalPgCount = wsRender.PageCount
			Catch ex As Exception

			End Try
			Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(sPageRange, nTotalPgCount, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
			Dim ranges As CRangesCollection = New CRangesCollection()
			ranges.Add(sAdoptedPageRange)
			If ranges.GetItemsQuantity() > 0 Then
				Dim oRange As CRange = ranges.GeItem(0)
				nFirstPgNum = oRange.m_nFirst
				nLastPgNum = oRange.m_nLast
			End If
			so.PageIndex = nFirstPgNum - 1
			so.PageCount = nLastPgNum - nFirstPgNum + 1
		End If

		Try
			MyExportAsFixedFormat(ws, sOutFile, so)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExportWorkSheet() throws an exception: '" & ex.Message & "'")
			Return Utils.RC.FileConvertingFailed
		End Try

		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' Applies paper size, orientation, colour, heading and comment printing, and scaling to one
	''' sheet's PageSetup. An exception is logged and the steps already done stay applied; the
	''' result is True in every case.
	''' </summary>
	Private Function ChangeWSPageSetup(ByVal ws As Worksheet, ByVal sPrinterName As String, ByVal nPaperSizeID As Integer, ByVal nPageOrientation As ITaskProc.EPageOrientation, ByVal nScaleMode As ITaskProc.EScaleMode, ByVal nZoomPercent As Integer, ByVal nColorMode As ITaskProc.EPrinterColorMode) As Boolean
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ChangeWSPageSetup() entry")

		Try
			Dim ps As PageSetup = ws.PageSetup
			Select Case (nPaperSizeID)
				' A value of -1 or any non-negative ID is resolved through m_PrintersAbilities for
				' the named printer. Any other value, such as the -2 DoExport passes, leaves the
				' sheet's paper size unchanged, as does a lookup that returns Nothing.
				Case -1, Is >= 0
					Dim pageSize As System.Drawing.Printing.PaperSize = m_PrintersAbilities.GetPageSize(sPrinterName, nPaperSizeID)
					If (Not IsNothing(pageSize)) Then
						CLogging.SpannedMsgToLog(m_sLogFilePath, "New PageSize = " & pageSize.ToString)
						' The printer paper's raw kind number is assigned directly as the sheet's
						' paper size.
						ps.PaperSize = pageSize.RawKind
					End If
				Case Else
			End Select

			Select Case (nPageOrientation)
				Case ITaskProc.EPageOrientation.Landscape
					ps.Orientation = PageOrientationType.Landscape
				Case ITaskProc.EPageOrientation.Portrait
					ps.Orientation = PageOrientationType.Portrait
				Case ITaskProc.EPageOrientation.AsInDocument
					'Do nothing
			End Select

			Select Case (nColorMode)
				Case ITaskProc.EPrinterColorMode.Grayscale
					ps.BlackAndWhite = True
				Case ITaskProc.EPrinterColorMode.Color
					ps.BlackAndWhite = False
			End Select

			' These two options come from the loading settings rather than from parameters, so
			' every caller gets the same heading and comment behaviour.
			ps.PrintHeadings = CType(m_LoadingSettings.GetValue("XLS.PrintHeadings"), Boolean)
			' Comment locations not listed here keep the sheet's own setting.
			Select Case (CType(m_LoadingSettings.GetValue("XLS.PrintComments"), Constants.XlPrintLocation))
				Case Constants.XlPrintLocation.xlPrintNoComments
					ps.PrintComments = PrintCommentsType.PrintNoComments
				Case Constants.XlPrintLocation.xlPrintInPlace
					ps.PrintComments = PrintCommentsType.PrintInPlace
				Case Constants.XlPrintLocation.xlPrintSheetEnd
					ps.PrintComments = PrintCommentsType.PrintSheetEnd
			End Select

			' Shrink, Fit and Fill all fit the sheet onto one page. ZoomLevel clears fit-to-pages
			' so that nZoomPercent takes effect. Other modes leave the scaling untouched.
			Select Case (nScaleMode)
				Case ITaskProc.EScaleMode.Shrink,
					 ITaskProc.EScaleMode.Fit,
					 ITaskProc.EScaleMode.Fill

					ps.FitToPagesWide = 1
					ps.FitToPagesTall = 1

				Case ITaskProc.EScaleMode.ZoomLevel
					ps.FitToPagesWide = 0
					ps.FitToPagesTall = 0
					ps.Zoom = nZoomPercent
			End Select
			ps = Nothing
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ChangeWSPageSetup() throws an exception: '" & ex.Message & "'")
		End Try

		Return True
	End Function

	''' <summary>
	''' Only visible sheets are changed. Returns False only when enumerating the worksheets throws,
	''' since ChangeWSPageSetup logs its own failures.
	''' </summary>
	Private Function ChangeWBPageSetup(ByVal excelDoc As Workbook, ByVal sPrinterName As String, ByVal nPaperSizeID As Integer, ByVal nPageOrientation As ITaskProc.EPageOrientation, ByVal nScaleMode As ITaskProc.EScaleMode, ByVal nZoomPercent As Integer, ByVal nColorMode As ITaskProc.EPrinterColorMode) As Boolean
		Try
			For Each ws As Worksheet In excelDoc.Worksheets
				If ws.VisibilityType = VisibilityType.Visible Then
					ChangeWSPageSetup(ws, sPrinterName, nPaperSizeID, nPageOrientation, nScaleMode, nZoomPercent, nColorMode)
				End If
			Next
		Catch ex As Exception
			CLogging.WarningMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ChangeWBPageSetup() throws an exception: '" & ex.Message & "'")
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' An outFileType of 0 means PDF and is the only value handled. Sheets are chosen from
	''' XLS.WorksheetNames: "*default*" is tried first, then named sheets unless "*all*" is listed,
	''' then each visible sheet when splitting, and otherwise the whole workbook goes into one file.
	''' Each produced or reserved file is appended to dataExchange.saOutFilesList.
	''' </summary>
	Private Function DoExport(ByVal excelDoc As Workbook, ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal outFileType As Integer, ByVal sOutFileExt As String) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport() entry")

		Dim retVal As Utils.RC = Utils.RC.FileConvertingFailed
		Dim sOutFile As String = Nothing
		Dim lsExcelWS As List(Of String) = CType(m_LoadingSettings.GetValue("XLS.WorksheetNames"), List(Of String))
		Dim bWbSplitSheets As Boolean = CType(m_LoadingSettings.GetValue("XLS.SplitWorksheets"), Boolean)

		Dim sPrinterName As String = Nothing
		Dim nScaleMode As ITaskProc.EScaleMode = CType(m_LoadingSettings.GetValue("XLS.ExportScaleMode"), ITaskProc.EScaleMode)
		Dim nZoomPercent As Integer = CType(m_LoadingSettings.GetValue("XLS.ExportZoomPercent"), Integer)
		' -2 matches neither case in ChangeWSPageSetup's paper size switch, so exports keep each
		' sheet's own paper size and need no printer name.
		Dim nPaperSizeID As Integer = -2
		Dim nPageOrientation As ITaskProc.EPageOrientation = ITaskProc.EPageOrientation.AsInDocument
		Dim nColorMode As ITaskProc.EPrinterColorMode = ITaskProc.EPrinterColorMode.Color

		Dim sPDFSaveOptions As PdfSaveOptions = Nothing
		Select Case outFileType
			Case 0
				sPDFSaveOptions = New PdfSaveOptions
				sPDFSaveOptions.OptimizationType = PdfOptimizationType.Standard

				Dim PDFSaveSettings As ITaskProc.CPDFSaveSettings = CType(dataExchange.SaveSettings, ITaskProc.CPDFSaveSettings)
				Select Case (PDFSaveSettings.nPDFType)
					Case ITaskProc.PDFType.pdfa
						' The PDF/A type maps to PDF/A-1a compliance; every other type saves plain
						' PDF.
						sPDFSaveOptions.Compliance = PdfCompliance.PdfA1a
					Case Else
						sPDFSaveOptions.Compliance = PdfCompliance.None
				End Select
			Case Else
				'Other file formats are not currently supported
				Return Utils.RC.InvalidParameter
		End Select

		' Exports only the active sheet. If anything in this block throws, the error is logged and
		' control falls through to the branches below instead of returning.
		If (CExcelHelper.FindStringInList(lsExcelWS, "*default*", True)) Then
			Try
				Dim ws As Worksheet = excelDoc.Worksheets(excelDoc.Worksheets.ActiveSheetIndex)
				Dim sSheetName As String = ws.Name
				CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport() attempts to process worksheet '" & sSheetName & "'")
				' When GenerateFilePath returns False, nothing is exported: the path is recorded
				' with length 0 and the call reports Ok.
				If (Not CCommon.GenerateFilePath(New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, sSheetName), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
					dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
					Return Utils.RC.Ok
				End If

				ChangeWSPageSetup(ws, sPrinterName, nPaperSizeID, nPageOrientation, nScaleMode, nZoomPercent, nColorMode)

				retVal = DoExportWorkSheet(excelDoc, ws, sOutFile, sPDFSaveOptions, dataExchange.SaveSettings.sPageRange)
				If (retVal = Utils.RC.Ok) Then
					dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
				End If
				Return retVal
			Catch ex As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			End Try
		End If

		' In the named-sheet branch, sheets are matched by name, hidden ones included, and each
		' goes into its own file. retVal ends as the result of the last matched sheet, or
		' FileConvertingFailed when no sheet matched.
		If (Not CExcelHelper.FindStringInList(lsExcelWS, "*all*", True)) Then
			For Each ws As Worksheet In excelDoc.Worksheets
				If (CExcelHelper.FindStringInList(lsExcelWS, ws.Name, True)) Then
					CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport() attempts to process worksheet '" & ws.Name & "'")
					If (Not CCommon.GenerateFilePath(New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, ws.Name), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
						dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
						retVal = Utils.RC.Ok
						Continue For
					End If

					Try
						ChangeWSPageSetup(ws, sPrinterName, nPaperSizeID, nPageOrientation, nScaleMode, nZoomPercent, nColorMode)
						retVal = DoExportWorkSheet(excelDoc, ws, sOutFile, sPDFSaveOptions, dataExchange.SaveSettings.sPageRange)
						If (retVal = Utils.RC.Ok) Then
							dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
						End If
					Catch ex As Exception
						CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
					End Try
				End If
			Next

			' Without splitting, two or more outputs are merged by the PDF helper into one file
			' named after the source. On success the part files are deleted and the list is
			' swapped for the helper's outputs.
			If ((Not bWbSplitSheets) And (dataExchange.saOutFilesList.Count > 1)) Then
				'Need to create a new file 

				Dim datEx As New ITaskProc.Combine_DataExchange
				datEx.helperID = ITaskProc.EHelperID.PatagamesPdfium
				datEx.sFile = dataExchange.sFile
				datEx.mw = dataExchange.mw.Clone
				datEx.SaveSettings = New ITaskProc.CPDFSaveSettings
				datEx.SaveSettings.sPageRange = "all"
				datEx.SaveSettings.sOutFolder = CStr(dataExchange.SaveSettings.sOutFolder)
				datEx.SaveSettings.nOverwriteExistingFile = ITaskProc.ExistingFileActions.CreateNewFile
				datEx.mw.outFileNameTemplate = "{srcfilename}.{dstfileext}"

				Dim saFilesList As New List(Of String)
				For Each fileData As ITaskProc.CFileData In dataExchange.saOutFilesList
					saFilesList.Add(fileData.m_sFileName)
				Next
				datEx.saFilesList = saFilesList.ToArray

				retVal = m_PDFHelper.CombineFilesList(datEx, m_LoadingSettings)
				If (retVal = Utils.RC.Ok) Then
					'Remove split files
					For Each sFilePath As String In saFilesList
						CFileTools.RemoveFile(sFilePath)
					Next
					dataExchange.saOutFilesList.Clear()
					' The list object is replaced rather than refilled, so callers see only the
					' merged file's entries.
					dataExchange.saOutFilesList = datEx.saOutFilesList
				End If
			End If

			Return retVal
		ElseIf (bWbSplitSheets) Then
			' When "*all*" is combined with splitting, each visible sheet goes to its own file
			' named with the sheet name, and retVal reflects the last visible sheet processed.
			For Each ws As Worksheet In excelDoc.Worksheets
				If ws.VisibilityType = VisibilityType.Visible Then
					CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport() attempts to process worksheet '" & ws.Name & "'")
					If (Not CCommon.GenerateFilePath(New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, ws.Name), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
						dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
						retVal = Utils.RC.Ok
						Continue For
					End If

					Try
						ChangeWSPageSetup(ws, sPrinterName, nPaperSizeID, nPageOrientation, nScaleMode, nZoomPercent, nColorMode)
						retVal = DoExportWorkSheet(excelDoc, ws, sOutFile, sPDFSaveOptions, dataExchange.SaveSettings.sPageRange)
						If (retVal = Utils.RC.Ok) Then
							dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
						End If
					Catch ex As Exception
						CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
					End Try
				End If
			Next
			Return retVal
		Else
			' In the whole-workbook branch the sheet name is empty. Here the export runs only when
			' GenerateFilePath returns True; otherwise the path is recorded with length 0. Both
			' cases return Ok unless the export throws.
			If (CCommon.GenerateFilePath(New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, ""), m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen)) Then
				Try
					ChangeWBPageSetup(excelDoc, sPrinterName, nPaperSizeID, nPageOrientation, nScaleMode, nZoomPercent, nColorMode)
					' Page setup is changed on all visible sheets before rendering, so the page
					' count used to clip the range reflects the new setup.
					MyExportAsFixedFormat(excelDoc, sOutFile, sPDFSaveOptions, dataExchange.SaveSettings.sPageRange)
					dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
				Catch ex As Exception
					CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.DoExport('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
					Return Utils.RC.FileConvertingFailed
				End Try
			Else
				dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
			End If

			Return Utils.RC.Ok
		End If
	End Function

	''' <summary>
	''' Only a save settings object whose exact type is CPDFSaveSettings is exported. Any other
	''' type, or a missing output extension, gives InvalidParameter, and an exception from DoExport
	''' gives UndefinedError.
	''' </summary>
	Private Function ConvertFileInternal(ByRef excelDoc As Workbook, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ConvertFileInternal() entry")
		Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
		If (IsNothing(sOutFileExt)) Then
			Return Utils.RC.InvalidParameter
		End If

		Try
			Select Case (dataExchange.SaveSettings.GetType)
				Case GetType(ITaskProc.CPDFSaveSettings)
					Return DoExport(excelDoc, dataExchange, 0, sOutFileExt)
			End Select
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			Return Utils.RC.UndefinedError
		End Try
		Return Utils.RC.InvalidParameter
	End Function

	''' <summary>
	''' Every operation follows this sequence: license, open, run the worker, dispose. An open
	''' failure sets bCanTryAnotherHelper so the caller may retry with another helper, while the
	''' worker's own code is returned unchanged.
	''' </summary>
	Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.ProcessFile() entry")

		Dim excelDoc As Workbook = Nothing

		SetLicense()

		Dim rc As Utils.RC = OpenFile(dataExchange, excelDoc)
		If (rc <> Utils.RC.Ok) Then
			dataExchange.bCanTryAnotherHelper = True
			Return rc
		End If

		rc = fpf(excelDoc, dataExchange)
		' The workbook is disposed here after the worker returns, so workers must not keep a
		' reference to it.
		excelDoc.Dispose()

		Return rc
	End Function

#End Region

#Region "Calculate Total Pages Quantity Implementation"

	''' <summary>
	''' Counts pages per sheet with SheetRender after the page range is applied, with repeated-page
	''' skipping turned off. An exception gives FileConvertingFailed, even when some sheets were
	''' already counted.
	''' </summary>
	Private Function CalculateTotalPagesQuantityInternal(ByRef excelDoc As Workbook, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
		Try
			Dim imageOptions As New Rendering.ImageOrPrintOptions
			imageOptions.PrintingPage = PrintingPageType.Default

			Dim lsExcelWS As List(Of String) = CType(m_LoadingSettings.GetValue("XLS.WorksheetNames"), List(Of String))
			' Unlike DoExport, this tests "*all*" before "*default*", so a list with both
			' counts every sheet, hidden ones included. This branch and the named one add onto
			' nPages, while "*default*" assigns it.
			If (CExcelHelper.FindStringInList(lsExcelWS, "*all*", True)) Then
				For Each ws As Worksheet In excelDoc.Worksheets
					Dim wsRender = New SheetRender(ws, imageOptions)
					dataExchange.nPages += CCommon.CalculateTotalPagesQuantity(wsRender.PageCount, dataExchange.sPageRange, 1, False)
				Next
				Return Utils.RC.Ok
			ElseIf (CExcelHelper.FindStringInList(lsExcelWS, "*default*", True)) Then
				Dim ws As Worksheet = excelDoc.Worksheets(excelDoc.Worksheets.ActiveSheetIndex)
				Dim wsRender = New SheetRender(ws, imageOptions)
				dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(wsRender.PageCount, dataExchange.sPageRange, 1, False)
				Return Utils.RC.Ok
			Else
				For Each ws As Worksheet In excelDoc.Worksheets
					If (CExcelHelper.FindStringInList(lsExcelWS, ws.Name, True)) Then
						Dim wsRender = New SheetRender(ws, imageOptions)
						dataExchange.nPages += CCommon.CalculateTotalPagesQuantity(wsRender.PageCount, dataExchange.sPageRange, 1, False)
						' With no match, S_OK is returned and nPages is unchanged.
					End If
				Next
				Return Utils.RC.Ok
			End If
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
		End Try

		Return Utils.RC.FileConvertingFailed
	End Function

#End Region

#Region "Print File Implementation"

	''' <summary>
	''' Applies page setup to all visible sheets before rendering, so the page count reflects the
	''' requested paper, orientation and scaling. Failures log, set bCanTryAnotherHelper and return
	''' PrintError.
	''' </summary>
	Private Function PrintWorkBook(ByVal excelDoc As Workbook, ByVal dataExchange As ITaskProc.Print_DataExchange, ByVal ps As PrinterSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.PrintWorkBook() entry")

		Dim nTotalPages As Integer = 0

		ChangeWBPageSetup(excelDoc, dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nPaperSizeID, dataExchange.PrintSettings.nPageOrientation, dataExchange.PrintSettings.nScaleMode, dataExchange.PrintSettings.nZoomPercent, dataExchange.PrintSettings.nColorMode)
		Try
			Dim imageOptions As New Rendering.ImageOrPrintOptions
			imageOptions.PrintingPage = PrintingPageType.Default
			imageOptions.PrintWithStatusDialog = False

			Dim wbRender = New WorkbookRender(excelDoc, imageOptions)
			nTotalPages = wbRender.PageCount

			' "all" sends the whole workbook as one job and reports the total page count times the
			' number of copies.
			If (String.Compare(dataExchange.PrintSettings.sPageRange, "all", True) = 0) Then
				wbRender.ToPrinter(ps, CFileTools.GetFileNameExt(dataExchange.sFile))
				dataExchange.nPrintedPages = (nTotalPages * ps.Copies)

				Return Utils.RC.Ok
			Else
				Dim ranges As CRangesCollection = New CRangesCollection
				Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(dataExchange.PrintSettings.sPageRange, nTotalPages, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
				ranges.Add(sAdoptedPageRange)
				Dim nRangesQuantity As Integer = ranges.GetItemsQuantity()

				If (nRangesQuantity < 1) Then
					Return Utils.RC.InvalidParameter
				End If

				' Each adopted range is rendered and printed as its own job: first 2 and last 4
				' give PageIndex 1 and PageCount 3.
				For nIndex As Integer = 0 To nRangesQuantity - 1
					Dim cr As CRange = ranges.GeItem(nIndex)

					Dim imgOpt As New Rendering.ImageOrPrintOptions
					imgOpt.PrintingPage = PrintingPageType.Default
					imgOpt.PageIndex = cr.m_nFirst - 1
					imgOpt.PageCount = cr.m_nLast - cr.m_nFirst + 1
					imgOpt.PrintWithStatusDialog = False

					Dim wbR As New WorkbookRender(excelDoc, imgOpt)
					wbR.ToPrinter(ps, CFileTools.GetFileNameExt(dataExchange.sFile))

					' The selected page count times copies is assigned on every pass, and the
					' value is the same each time.
					Dim lsSelectedPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, sAdoptedPageRange, CBool(dataExchange.PrintSettings.nReverseOrder), dataExchange.PrintSettings.nPageRangeSelection, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
					dataExchange.nPrintedPages = (lsSelectedPages.Count * ps.Copies)
				Next
			End If
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.PrintWorkBook('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			dataExchange.bCanTryAnotherHelper = True
			Return Utils.RC.PrintError
		End Try

		Return Utils.RC.Ok
	End Function

	''' <summary>
	''' Follows the same flow as PrintWorkBook for one sheet, counting pages with SheetRender, with
	''' the same failure handling.
	''' </summary>
	Private Function PrintWorkSheet(ByVal ws As Worksheet, ByVal dataExchange As ITaskProc.Print_DataExchange, ByVal ps As PrinterSettings) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.PrintWorkSheet() entry")

		Dim wsPS As ITaskProc.CPrintSettings = dataExchange.PrintSettings
		ChangeWSPageSetup(ws, wsPS.sPrinterName, wsPS.nPaperSizeID, wsPS.nPageOrientation, wsPS.nScaleMode, wsPS.nZoomPercent, wsPS.nColorMode)
		Try
			Dim imageOptions As New Rendering.ImageOrPrintOptions
			imageOptions.PrintingPage = PrintingPageType.Default
			imageOptions.PrintWithStatusDialog = False
			Dim wsRender = New SheetRender(ws, imageOptions)
			Dim nTotalPages As Integer = wsRender.PageCount
			If (String.Compare(wsPS.sPageRange, "all", True) = 0) Then
				wsRender.ToPrinter(ps, CFileTools.GetFileNameExt(dataExchange.sFile))

				dataExchange.nPrintedPages = (nTotalPages * wsPS.nCopies)
				Return Utils.RC.Ok
			Else
				Dim ranges As CRangesCollection = New CRangesCollection
				Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(wsPS.sPageRange, nTotalPages, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
				ranges.Add(sAdoptedPageRange)
				Dim nRangesQuantity As Integer = ranges.GetItemsQuantity()

				If (nRangesQuantity < 1) Then
					Return Utils.RC.InvalidParameter
				End If

				For nIndex As Integer = 0 To nRangesQuantity - 1
					Dim cr As CRange = ranges.GeItem(nIndex)

					Dim imgOpt As New Rendering.ImageOrPrintOptions
					imgOpt.PrintingPage = PrintingPageType.Default
					imgOpt.PageIndex = cr.m_nFirst - 1
					imgOpt.PageCount = cr.m_nLast - cr.m_nFirst + 1
					imgOpt.PrintWithStatusDialog = False
					Dim _ws As New SheetRender(ws, imgOpt)

					_ws.ToPrinter(ps, CFileTools.GetFileNameExt(dataExchange.sFile))
				Next

				Dim lsSelectedPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nTotalPages, sAdoptedPageRange, CBool(wsPS.nReverseOrder), wsPS.nPageRangeSelection, 1, CType(m_LoadingSettings.GetValue("SkipRepeatedPages"), Boolean))
				' Three selected pages and two copies give 6 printed pages; a list of Nothing
				' counts as one page.
				dataExchange.nPrintedPages = ((If(IsNothing(lsSelectedPages), 1, lsSelectedPages.Count)) * wsPS.nCopies)
				Return Utils.RC.Ok
			End If
		Catch ex As Exception
			CLogging.ErrorMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.PrintWorksheet('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
			dataExchange.bCanTryAnotherHelper = True
			Return Utils.RC.PrintError
		End Try
	End Function

	''' <summary>
	''' Builds printer settings from the print request and returns Nothing when the request or its
	''' settings are missing. Options left at their as-in-printer values keep the printer's
	''' defaults.
	''' </summary>
	Private Function FillPrinterSettings(ByVal dataExchange As ITaskProc.Print_DataExchange) As PrinterSettings
		If (IsNothing(dataExchange) OrElse IsNothing(dataExchange.PrintSettings)) Then
			Return Nothing
		End If

		Dim ps As New PrinterSettings()
		ps.PrinterName = dataExchange.PrintSettings.sPrinterName
		' CShort throws OverflowException for copy counts above 32767.
		ps.Copies = CShort(dataExchange.PrintSettings.nCopies)

		If (dataExchange.PrintSettings.nCollate <> ITaskProc.ECollationMode.AsInPrinter) Then
			' CBool turns a zero enum value into no collation and any other value into collation.
			ps.Collate = CBool(dataExchange.PrintSettings.nCollate)
		End If

		Select Case (dataExchange.PrintSettings.nDuplexMode)
			Case ITaskProc.EDuplexMode.Simplex
				ps.Duplex = Duplex.Simplex
			Case ITaskProc.EDuplexMode.Horizontal
				ps.Duplex = Duplex.Horizontal
			Case ITaskProc.EDuplexMode.Vertical
				ps.Duplex = Duplex.Vertical
		End Select

		' The tray is resolved for this printer; when no tray is found, the printer's default
		' source stays.
		Dim psrc As PaperSource = m_PrintersAbilities.GetPaperSource(ps.PrinterName, dataExchange.PrintSettings.nSourceTrayID)
		If (Not IsNothing(psrc)) Then
			ps.DefaultPageSettings.PaperSource = psrc
		End If

		Return ps
	End Function

	''' <summary>
	''' Rejects a copy count below 1, an empty printer name and an empty page range with
	''' InvalidParameter before any sheet is touched. "*all*" prints the visible sheets separately
	''' or the whole workbook in one pass, depending on XLS.SplitWorksheets. "*default*" prints the
	''' active sheet, and otherwise the named sheets are printed. Loops stop at the first sheet that
	''' fails, and NoErr_NothingToDo is returned when no sheet was selected.
	''' </summary>
	Private Function PrintFileInternal(ByRef excelDoc As Workbook, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.PrintFileInternal() entry")

		If (dataExchange.PrintSettings.nCopies < 1) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return Utils.RC.InvalidParameter
		End If

		If (String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName)) Then
			CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: Invalid printer name")
			Return Utils.RC.InvalidParameter
		End If

		If (String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange)) Then
			Return Utils.RC.InvalidParameter
		End If

		Dim lsExcelWS As List(Of String) = CType(m_LoadingSettings.GetValue("XLS.WorksheetNames"), List(Of String))

		Dim retVal As Utils.RC = Utils.RC.NoErr_NothingToDo

		Dim ps As PrinterSettings = FillPrinterSettings(dataExchange)

		If (CExcelHelper.FindStringInList(lsExcelWS, "*all*", True)) Then
			If (CType(m_LoadingSettings.GetValue("XLS.SplitWorksheets"), Boolean)) Then
				For Each ws As Worksheet In excelDoc.Worksheets
					If ws.VisibilityType = VisibilityType.Visible Then
						retVal = PrintWorkSheet(ws, dataExchange, ps)
						If (retVal <> Utils.RC.Ok) Then
							Exit For
						End If
					End If
				Next
			Else
				retVal = PrintWorkBook(excelDoc, dataExchange, ps)
			End If

			Return retVal
		ElseIf (CExcelHelper.FindStringInList(lsExcelWS, "*default*", True)) Then
			Dim ws As Worksheet = excelDoc.Worksheets(excelDoc.Worksheets.ActiveSheetIndex)
			Return PrintWorkSheet(ws, dataExchange, ps)
		Else
			For Each ws As Worksheet In excelDoc.Worksheets
				If (CExcelHelper.FindStringInList(lsExcelWS, ws.Name, True)) Then
					retVal = PrintWorkSheet(ws, dataExchange, ps)
					If (retVal <> Utils.RC.Ok) Then
						Exit For
					End If
				End If
			Next

			Return retVal
		End If
	End Function

#End Region

#End Region

#Region "ITaskProcHelper Functionality"

	''' <summary>
	''' The settings are stored first because ProcessFile and the workers read them only from the
	''' field.
	''' </summary>
	Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
	End Function

	Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantityInternal)
	End Function

	Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
	End Function

	''' <summary>
	''' For the listed procedures, reports XLS, XLSX, ODS and CSV as sources, PDF as the only target
	''' and page counting as the info mode; every other procedure gives ExeLaunchError.
	''' </summary>
	Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		Select Case (dataExchange.procedureID)
			Case ITaskProc.EProcID.GetDocInfo _
				, ITaskProc.EProcID.ConvertFile _
				, ITaskProc.EProcID.Print _
				, ITaskProc.EProcID.PrintDuplex _
				, ITaskProc.EProcID.PrintSelectSrcTray _
				, ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize _
				, ITaskProc.EProcID.PrintInGrayscale _
				, ITaskProc.EProcID.PrintPaperSizeID _
				, ITaskProc.EProcID.PrintZoomLevel _
				, ITaskProc.EProcID.PrintInColor _
				, ITaskProc.EProcID.FilesList2INI

				dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {
						ITaskProc.EFileType.Xls,
						ITaskProc.EFileType.XlsX,
						ITaskProc.EFileType.Ods,
						ITaskProc.EFileType.Csv
						}
				dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {
						ITaskProc.EFileType.Pdf
						}
				dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {
						ITaskProc.EGetInfoMode.GetPages
						}
				Return Utils.RC.Ok
		End Select
		Return Utils.RC.ExeLaunchError
	End Function

#Region "GetFilesList Functionality Implementation"
	''' <summary>
	''' Reads row 0 as titles and every later row up to MaxDataRow as one dictionary mapping title
	''' to displayed text. ws is Object, so its members are bound at run time. Returns Ok once any
	''' row yields a value; no usable title, or no such row, gives FileFormatNotSupported.
	''' </summary>
	Private Function WorkSheet2TheList(ByVal ws As Object, ByVal dataExchange As ITaskProc.GetList_DataExchange, ByRef filesList As List(Of Dictionary(Of String, String))) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.WorkSheet2TheList() entry")

		If (IsNothing(ws) OrElse IsNothing(ws.Cells)) Then
			Return Utils.RC.FileFormatNotSupported
		End If

		Dim bCommit As Boolean = False
		Dim nMaxColumn As Object = ws.Cells.MaxDataColumn
		Dim nMaxRow As Object = ws.Cells.MaxDataRow
		Dim myTitlesList As New List(Of Tuple(Of String, Integer))

		Try
			For nCol As Object = 0 To nMaxColumn
				Dim cellTitle As Object = ws.Cells.GetCell(0, nCol)?.Value

				' A column is kept only when ValidateTitle, checking against dataExchange.headers,
				' returns a non-empty title, which is then paired with the column index.
				Dim sTitle As String = CExcelHelper.ValidateTitle(CStr(cellTitle), dataExchange.headers)
				If (Not String.IsNullOrEmpty(sTitle)) Then
					myTitlesList.Add(New Tuple(Of String, Integer)(sTitle, nCol))
				End If
			Next
		Catch ex As Exception
			Return Utils.RC.FileFormatNotSupported
		End Try
		If (Not myTitlesList.Any) Then
			Return Utils.RC.FileFormatNotSupported
		End If

		For nRow As Object = 1 To nMaxRow
			Dim entry As New Dictionary(Of String, String)
			For Each titleInfo As Tuple(Of String, Integer) In myTitlesList
				Dim sTitle As String = titleInfo.Item1
				Dim nCol As Integer = titleInfo.Item2
				If Not IsNothing(sTitle) Then
					Try
						' Display strings are used, so values appear as formatted in the sheet. If
						' two columns share a title, Dictionary.Add throws for the second one, the
						' empty Catch swallows it, and the leftmost value wins.
						Dim cellValue As String = ws.Cells.GetCell(nRow, nCol)?.DisplayStringValue?.ToString
						Dim sValue As String = cellValue
						If (Not String.IsNullOrEmpty(sValue)) Then
							entry.Add(sTitle, sValue)
						End If
					Catch ex As Exception

					End Try
				End If
			Next

			' For example, with titles in A1 and B1, a row with text only in column A gives an
			' entry with one key, while a fully empty row adds nothing.
			If entry.Any Then
				filesList.Add(entry)
				bCommit = True
			End If
		Next

		If bCommit Then
			Return Utils.RC.Ok
		End If

		Return Utils.RC.FileFormatNotSupported
	End Function

	''' <summary>
	''' "*all*" gathers rows from every sheet and succeeds when any were found. "*default*" uses the
	''' active sheet's result. Named sheets leave retVal as the last matched sheet's result, or
	''' NoErr_NothingToDo when none matched. Only Ok leads to writing the list to the INI file at
	''' sINIFilePath.
	''' </summary>
	Private Function GetFilesListInternal(ByRef excelDoc As Object, ByRef dataExchange As ITaskProc.GetList_DataExchange) As Utils.RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "CAsposeCellsHelper.GetFilesListInternal() entry")
		Dim filesList As New List(Of Dictionary(Of String, String))

		Dim lsExcelWS As List(Of String) = CType(m_LoadingSettings.GetValue("XLS.WorksheetNames"), List(Of String))
		Dim retVal As Utils.RC = Utils.RC.NoErr_NothingToDo

		If (CExcelHelper.FindStringInList(lsExcelWS, "*all*", True)) Then
			For Each ws In excelDoc.Worksheets
				WorkSheet2TheList(ws, dataExchange, filesList)
			Next
			retVal = If(filesList.Any, Utils.RC.Ok, Utils.RC.FileFormatNotSupported)
		ElseIf (CExcelHelper.FindStringInList(lsExcelWS, "*default*", True)) Then
			Dim ws As Object = excelDoc.Worksheets(excelDoc.Worksheets.ActiveSheetIndex)
			retVal = WorkSheet2TheList(ws, dataExchange, filesList)
		Else
			For Each ws In excelDoc.Worksheets
				If (CExcelHelper.FindStringInList(lsExcelWS, ws.Name, True)) Then
					retVal = WorkSheet2TheList(ws, dataExchange, filesList)
				End If
			Next
		End If

		If (retVal <> Utils.RC.Ok) Then
			Return retVal
		End If

		Return CExcelHelper.FilesList2INI(filesList, dataExchange.sINIFilePath)
	End Function

	Public Function GetFilesList(ByRef dataExchange As ITaskProc.GetList_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
		m_LoadingSettings = ls
		Return ProcessFile(dataExchange, AddressOf GetFilesListInternal)
	End Function

#End Region

#End Region
End Class
