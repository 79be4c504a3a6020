' Drives an OpenOffice instance through its COM automation bridge to count pages, convert
' documents to PDF, text or RTF, and print them. Each public entry stores the loading settings and
' hands ProcessFile one of the private worker methods. ProcessFile creates the service manager and
' desktop on first use, loads the file hidden and read-only, runs the worker, and closes the
' document in a Finally block. The service manager and desktop persist across calls and are
' released only by Dispose. Option Strict Off is required because every COM member is reached
' late-bound through Object.
Option Strict Off
Imports System.IO
Imports Utils
Imports ITaskProc
Imports GalleNor


Friend Class COpenOfficeHelper
	Implements IDisposable
	''' <summary>
	''' Created by CreateCOMServer when ProcessFile finds it Nothing, so resetting it to Nothing
	''' forces a fresh server on the next call. MakePropertyValue uses it to build every argument
	''' struct.
	''' </summary>
	Private m_ServiceManager As Object = Nothing
	Private m_Desktop As Object = Nothing
	Private m_sHelperFolder As String = Nothing
	''' <summary>
	''' Used only by the GetPagesCount fallback, which counts pages of an exported PDF.
	''' </summary>
	Private m_PDFHelper As CHelperBase = Nothing
	''' <summary>
	''' Set by each public entry before ProcessFile runs. PrintFileInternal reads
	''' "SkipRepeatedPages" from it, so that path depends on this being assigned first.
	''' </summary>
	Private m_LoadingSettings As CLoadingSettings = Nothing
	Private m_sLogFilePath As String = Nothing
	Public m_PrintersAbilities As CPrintersAbilities = Nothing

	Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String, ByVal pa As CPrintersAbilities)
		Me.m_sLogFilePath = sLogFilePath
		Me.m_sHelperFolder = sHelperFolder
		Me.m_PDFHelper = pdfHelper
		Me.m_PrintersAbilities = pa
	End Sub

	''' <summary>
	''' Tears down the desktop before the service manager. Each stage swallows its own exceptions,
	''' so Dispose also works on the half-built state left when CreateCOMServer fails partway.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Try 
			If (Not IsNothing(m_Desktop) AndAlso System.Runtime.InteropServices.Marshal.IsComObject(m_Desktop)) Then 
				' Asks the office desktop to shut down before the .NET reference to it is dropped.
				m_Desktop.terminate()
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_Desktop)
				m_Desktop = Nothing
			End If 
		Catch exc As Exception
		End Try
		Try 
			If (Not IsNothing(m_ServiceManager) AndAlso System.Runtime.InteropServices.Marshal.IsComObject(m_ServiceManager)) Then System.Runtime.InteropServices.Marshal.FinalReleaseComObject(m_ServiceManager)
			' Forcing a collection and waiting for finalizers releases lingering runtime-callable
			' wrappers now rather than at some later GC.
			System.GC.Collect()
			System.GC.WaitForPendingFinalizers()
			m_ServiceManager = Nothing
		Catch exc As Exception
		End Try
	End Sub

	Private Function CreateCOMServer() As RC
		Try 
            ' CreateObject resolves the ProgID. If the office suite is not registered this throws,
            ' and Dispose clears whatever was created so that the next ProcessFile retries from
            ' scratch.
            m_ServiceManager = CreateObject("com.sun.star.ServiceManager")
            m_Desktop = m_ServiceManager.createInstance("com.sun.star.frame.Desktop")
			Return RC.Ok
		Catch ex As Exception
			Me.Dispose()
		End Try

		' ProcessFile turns this code into bCanTryAnotherHelper = True.
		Return RC.COMServerCreationFailed
	End Function

	''' <summary>
	''' Builds a UNO PropertyValue struct through the bridge. Every argument array passed to load,
	''' store, setPrinter and print is an array of these.
	''' </summary>
	Private Function MakePropertyValue(ByVal cName As Object, ByVal uValue As Object, ByRef serviceManager As Object) As Object
        Dim oPropertyValue As Object = serviceManager.Bridge_GetStruct("com.sun.star.beans.PropertyValue")
		oPropertyValue.Name = cName
		oPropertyValue.Value = uValue
		Return oPropertyValue
	End Function

	Private Function OpenFile(ByVal sFile As String, ByRef ooDoc As Object) As RC
		CLogging.SpannedMsgToLog(Me.m_sLogFilePath, "COpenOfficeHelper.OpenFile() entry")
		ooDoc = Nothing
		' VB bounds are inclusive, so this array holds two elements, 0 and 1.
		Dim aArgs(1) As Object
		Try 
			aArgs(0) = MakePropertyValue("ReadOnly", True, Me.m_ServiceManager)
			aArgs(1) = MakePropertyValue("Hidden", True, Me.m_ServiceManager)
			Dim PathFileUrl As New System.Uri(sFile)
			' "_blank" opens the document in a new frame. With Hidden set, no window appears.
			ooDoc = m_Desktop.loadComponentFromURL(PathFileUrl.AbsoluteUri, "_blank", 0, aArgs)
		Catch ex As Exception
			CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "OpenFile() failed! Exception message: " & ex.Message)
			Return RC.FileLoadingFailed
		End Try

        ' Loading can yield no usable object without throwing, so the result is validated
        ' separately from the Try.
        If CCOMHelper.ValidateObject(ooDoc) = False Then Return RC.FileLoadingFailed
		Return RC.Ok
	End Function

	''' <summary>
	''' Close and release run in separate Try blocks. A failed Close is logged, but the COM
	''' reference is still released and ooDoc is cleared through ByRef.
	''' </summary>
	Private Sub CloseDoc(ByRef ooDoc As Object)
        If CCOMHelper.ValidateObject(ooDoc) Then
			Try 
				ooDoc.Close(True)
			Catch ex As Exception
				CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
			End Try
			Try
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(ooDoc)
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
				ooDoc = Nothing
			Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
			End Try
		End If
	End Sub

	''' <summary>
	''' Chooses the PDF export filter from the source extension, which has to match the kind of
	''' component the file loads as. The lookup is case-insensitive: "Report.XLSX" becomes ".xlsx"
	''' and selects calc_pdf_Export. Any unlisted extension, such as ".docx" or ".txt", keeps
	''' writer_pdf_Export.
	''' </summary>
	Private Function GetPDFExporterName(ByVal sFile As String) As String
		Dim sPDFExporter As String = "writer_pdf_Export"
		Dim sExt As String = CFileTools.GetFileExt(sFile).ToLower()
		Select Case sExt
			Case ".ods", ".ots", ".xls", ".xlsx"
				sPDFExporter = "calc_pdf_Export"
			Case ".odg", ".png", ".tif", ".tiff", ".jpg", ".jpeg", ".wmf", ".emf", ".pcx", ".tga", ".bmp", ".gif", ".svg"
				sPDFExporter = "draw_pdf_Export"
			Case ".odp", ".ppt", ".pptx", ".pps"
				sPDFExporter = "impress_pdf_Export"
			Case ".odf"
				sPDFExporter = "math_pdf_Export"
		End Select

		Return sPDFExporter
	End Function

	Private Function ExportToRTF(ByVal ooDoc As Object, ByVal sOutFile As String) As RC
		' The Uri is built outside the Try, so an invalid path throws to the caller.
		' ConvertFileInternal catches that case.
		Dim ToFileURL As New System.Uri(sOutFile)
		Try 
            Dim aExportArgs(1) As Object
            aExportArgs(0) = MakePropertyValue("FilterName", "Rich Text Format", m_ServiceManager)
            aExportArgs(1) = MakePropertyValue("Overwrite", True, m_ServiceManager)
            ' storeToURL writes a copy with the named filter and leaves the loaded document
            ' untouched. Overwrite=True replaces any existing file.
            ooDoc.storeToURL(ToFileURL.AbsoluteUri, aExportArgs)
			Return RC.Ok
		Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper.ExportToDOCX() throws an exception: '" & ex.Message & "'")
		End Try
		Return RC.FileConvertingFailed
	End Function

	Private Function ExportToPDF(ByVal ooDoc As Object, ByVal sOutFile As String, ByVal sPDFExporter As String) As RC
        ' As in ExportToRTF, a bad path throws before the Try and is handled by the caller.
        Dim ToFileURL As System.Uri = New Uri(sOutFile)
        Try
            Dim aExportArgs(1) As Object
            aExportArgs(0) = MakePropertyValue("FilterName", sPDFExporter, m_ServiceManager)
            aExportArgs(1) = MakePropertyValue("Overwrite", True, m_ServiceManager)
            ooDoc.storeToURL(ToFileURL.AbsoluteUri, aExportArgs)
            Return RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper.ExportToPDF() throws an exception: '" & ex.Message & "'")
        End Try
        Return RC.FileConvertingFailed
    End Function

    ''' <summary>
    ''' Text export relies on a text view cursor, so documents without one throw. That exception and
    ''' any multipage mode other than Split or AsIs both end in FileConvertingFailed. This method
    ''' generates and lists its own output paths rather than using the one from ConvertFileInternal.
    ''' </summary>
    Private Function ExportToTXT(ByVal ooDoc As Object, ByVal dataExchange As Convert_DataExchange) As RC
        Try
            ' The page total comes from the page number of the last page. The cursor is then
            ' returned to the start, where both modes begin reading.
            Dim oViewCursor As Object = ooDoc.CurrentController.getViewCursor
            oViewCursor.jumpToLastPage
            Dim nPagesQuantity As Integer = oViewCursor.getPage
            oViewCursor.gotoStart(False)
            Dim nPagesWrote As Integer = 0
            Dim nMultipageMode As Object = dataExchange.SaveSettings.nMultipageMode
            If nMultipageMode = EMultipageMode.Split Then
                ' Per page: a text cursor is anchored at the view cursor, the view cursor jumps to
                ' the end of the page, and the text cursor is extended to it. A 3-page document
                ' yields files numbered 1, 2 and 3 of 3. The loop stops when jumpToNextPage
                ' returns False.
                Do
                    Dim oTextCursor As Object = ooDoc.Text.createTextCursorByRange(oViewCursor)
                    oViewCursor.jumpToEndOfPage
                    oTextCursor.gotoRange(oViewCursor, True)
                    nPagesWrote = nPagesWrote + 1
                    Dim pgInfo As CPathGeneratorInfo = New CPathGeneratorInfo(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), _
                      dataExchange.sFile, ".txt", nPagesWrote, dataExchange.SaveSettings.sOutFolder, nPagesQuantity, "")
                    Dim sDstFilePath As String = Nothing
                    If (CCommon.GenerateFilePath(pgInfo, m_sLogFilePath, dataExchange.mw, sDstFilePath, CFileTools.m_nMaxPathLen)) Then
                        Using writer As New StreamWriter(sDstFilePath, False, System.Text.Encoding.UTF8)
                            writer.Write(oTextCursor.String)
                        End Using
                        dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, CFileTools.GetFileLength(sDstFilePath), DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))
                    Else
                        ' When no path is generated, the page is still listed, but without a file
                        ' length.
                        dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, Nothing, DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))
                    End If
                Loop While oViewCursor.jumpToNextPage

                Return RC.Ok
            ElseIf nMultipageMode = EMultipageMode.AsIs Then
                Dim pgInfo As CPathGeneratorInfo = New CPathGeneratorInfo(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), _
                 dataExchange.sFile, ".txt", Nothing, dataExchange.SaveSettings.sOutFolder, nPagesQuantity, "")
                Dim sDstFilePath As String = Nothing
                ' A False result is reported as success with an unsized entry, the same handling
                ' ConvertFileInternal uses.
                If CCommon.GenerateFilePath(pgInfo, m_sLogFilePath, dataExchange.mw, sDstFilePath, CFileTools.m_nMaxPathLen) = False Then
                    dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, Nothing, DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))
                    Return RC.Ok
                End If
                ' AsIs mode selects from the start of the document to the end of its last page and
                ' writes the whole text to one UTF-8 file.
                Dim oTextCursor As Object = ooDoc.Text.createTextCursorByRange(oViewCursor)
                oViewCursor.jumpToLastPage
                oViewCursor.jumpToEndOfPage
                oTextCursor.gotoRange(oViewCursor, True)

                Using writer As New StreamWriter(sDstFilePath, False, System.Text.Encoding.UTF8)
                    writer.Write(oTextCursor.String)
                End Using
                dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, CFileTools.GetFileLength(sDstFilePath), DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))

                Return RC.Ok
            End If 
        Catch exc As Exception
        End Try

        Return RC.FileConvertingFailed
    End Function

	''' <summary>
	''' Returns 0 on any failure, which callers treat as an invalid page count. Extensions in the
	''' first list count as one page without asking the document. Others, including .gif, .tif and
	''' .svg, go through the cursor path.
	''' </summary>
	Private Function GetPagesCount(ByVal ooDoc As Object, ByVal sSrcFilePath As String) As Integer
		If IsNothing(ooDoc) Then Return 0
		Dim sExt As String = CFileTools.GetFileExt(sSrcFilePath).ToLower()
		Select Case sExt
			Case ".jpg", ".jpeg", ".png", ".bmp", ".wmf", ".emf", ".pcx", ".tga"
				Return 1
			Case Else
				Try 
                    Dim oViewCursor As Object = ooDoc.currentController.getViewCursor
                    oViewCursor.jumpToLastPage()
                    Return oViewCursor.getPage
                Catch e As Exception
                    Dim sSrcPDFFilePath As String = CFileTools.CombinePath(Me.m_sHelperFolder, CFileTools.GetFileName(sSrcFilePath) & ".pdf")
                    Dim pdfFile As String = CFileTools.CreateUnicueFileName(sSrcPDFFilePath, False, CFileTools.m_nMaxPathLen)
                    Dim retCode As RC = Me.ExportToPDF(ooDoc, pdfFile, Me.GetPDFExporterName(sSrcFilePath))
                    If retCode <> RC.Ok Then Return 0

                    Dim gi As New GetInfo_DataExchange(Nothing) With {.nMode = EGetInfoMode.GetPages, .sFile = pdfFile, .sPageRange = "all"}
                    retCode = Me.m_PDFHelper.CalculateTotalPagesQuantity(gi, Me.m_LoadingSettings)
                    If retCode <> RC.Ok Then Return 0

                    Return gi.nPages
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Applies the requested page range to the raw count. A failed count becomes 0 pages, yet the
    ''' method still returns RC.Ok.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef ooDoc As Object, ByRef dataExchange As GetInfo_DataExchange) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper.CalculateTotalPagesQuantity() entry")
        Dim nPagesQuantity As Integer = CCommon.CalculateTotalPagesQuantity(GetPagesCount(ooDoc, dataExchange.sFile), dataExchange.sPageRange, 1, False)
        dataExchange.nPages = nPagesQuantity
        Return RC.Ok
    End Function

    ''' <summary>
    ''' The destination extension comes from the save settings, and Nothing means the format is
    ''' unsupported. A settings type other than PDF, text or RTF leaves retCode at
    ''' FileConvertingFailed.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef ooDoc As Object, ByRef dataExchange As Convert_DataExchange) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper.ConvertFileInternal() entry")
        Dim retCode As RC = RC.FileConvertingFailed

        Dim sDstFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sDstFileExt) Then Return RC.UnsupportedFileType

        Dim pgInfo As CPathGeneratorInfo = _
            New CPathGeneratorInfo(CInt(dataExchange.SaveSettings.nOverwriteExistingFile), _
              dataExchange.sFile, sDstFileExt, Nothing, dataExchange.SaveSettings.sOutFolder, Nothing, "")
        Dim sDstFilePath As String = Nothing
        ' When no destination path is generated, the entry is listed unsized and counted as
        ' success, and nothing is exported.
        If CCommon.GenerateFilePath(pgInfo, m_sLogFilePath, dataExchange.mw, sDstFilePath, CFileTools.m_nMaxPathLen) = False Then
            dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, Nothing, DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))
            Return RC.Ok
        End If

        Try
            Dim saveSettType As Type = dataExchange.SaveSettings.GetType()
            If saveSettType Is GetType(CPDFSaveSettings) Then
                retCode = ExportToPDF(ooDoc, sDstFilePath, GetPDFExporterName(dataExchange.sFile))
            ElseIf saveSettType Is GetType(CTEXTSaveSettings) Then
                retCode = ExportToTXT(ooDoc, dataExchange)
            ElseIf saveSettType Is GetType(CRTFSaveSettings) Then
                retCode = ExportToRTF(ooDoc, sDstFilePath)
            End If
        Catch e As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COpenOfficeHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & e.Message & "'")
            Return RC.FileConvertingFailed
        End Try

        ' The text export has listed its own files already.
        If retCode = RC.Ok AndAlso dataExchange.SaveSettings.GetType() IsNot GetType(CTEXTSaveSettings) Then
            dataExchange.saOutFilesList.Add(New CFileData(sDstFilePath, CFileTools.GetFileLength(sDstFilePath), DateTime.MinValue, dataExchange.mw.Clone(), Nothing, DateTime.MinValue))
        End If

        Return retCode
    End Function

	''' <summary>
	''' Sets bCanTryAnotherHelper when the COM server cannot be created or the file cannot be
	''' loaded, so the caller can fall back to another helper. The Finally block closes the document
	''' even when the worker throws, and the exception still propagates.
	''' </summary>
	Private Function ProcessFile(ByRef dataExchange As CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper.ProcessFile() entry")

		Dim retCode As RC = RC.FileConvertingFailed

		If (IsNothing(Me.m_ServiceManager)) Then
			retCode = Me.CreateCOMServer()
			If retCode <> RC.Ok Then
				dataExchange.bCanTryAnotherHelper = True
				Return retCode
			End If
		End If

		Dim ooDoc As Object = Nothing
		retCode = Me.OpenFile(dataExchange.sFile, ooDoc)
		If retCode <> RC.Ok Then
			dataExchange.bCanTryAnotherHelper = True
			Return retCode
		End If

		Try
			retCode = fpf(ooDoc, dataExchange)
		Finally
			Me.CloseDoc(ooDoc)
		End Try
		Return retCode
	End Function

	Public Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ByVal ls As CLoadingSettings) As RC
		Me.m_LoadingSettings = ls
		' AddressOf binds to the private two-argument overload that matches FileProcessingFunc,
		' not to this public method.
		Return Me.ProcessFile(dataExchange, AddressOf Me.CalculateTotalPagesQuantity)
	End Function

	Public Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ByVal ls As CLoadingSettings) As RC
		Me.m_LoadingSettings = ls
		Return Me.ProcessFile(dataExchange, AddressOf Me.ConvertFileInternal)
	End Function

	Public Function PrintFile(ByRef dataExchange As Print_DataExchange, ByVal ls As CLoadingSettings) As RC
		Me.m_LoadingSettings = ls
		Return Me.ProcessFile(dataExchange, AddressOf Me.PrintFileInternal)
	End Function

	''' <summary>
	''' Checks are ordered from cheap to expensive. Copies and printer name are validated first,
	''' then the page range text, then the document's page count. Counting may export a temporary
	''' PDF.
	''' </summary>
	Private Function PrintFileInternal(ByRef ooDoc As Object, ByRef dataExchange As Print_DataExchange) As RC
		CLogging.SpannedMsgToLog(m_sLogFilePath, "COpenOfficeHelper.PrintFileInternal() entry")

		If dataExchange.PrintSettings.nCopies < 1 Then
			CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "PrintFileInternal() failed: " & "m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
			Return RC.PrintError
		End If
		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPrinterName) Then
			CLogging.ErrorMsgToLog(Me.m_sLogFilePath, "PrintFileInternal() failed: " & "Invalid printer name")
			Return RC.PrintError
		End If

		If String.IsNullOrEmpty(dataExchange.PrintSettings.sPageRange) Then Return RC.InvalidPageRange
        Dim ePagesQuantity As Integer = Me.GetPagesCount(ooDoc, dataExchange.sFile)
        ' This also catches the 0 that GetPagesCount returns on failure.
        If ePagesQuantity < 1 Then Return RC.InvalidPageRange

		Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(dataExchange.PrintSettings.sPageRange, ePagesQuantity, 1, CBool(Me.m_LoadingSettings.GetValue("SkipRepeatedPages")))
		' Any() over the string's characters fails only when the adopted range came back empty.
		If Not sAdoptedPageRange.Any() Then Return RC.InvalidPageRange

		Try
            ' Selecting the printer by name with setPrinter happens before printing, so the print
            ' call itself carries no printer argument.
            Dim NoWarningDialogArgs(1) As Object
            NoWarningDialogArgs(0) = MakePropertyValue("Name", dataExchange.PrintSettings.sPrinterName, Me.m_ServiceManager)
            ooDoc.setPrinter(NoWarningDialogArgs)

            ' Five slots are allocated, and any left as Nothing are simply unset. Wait=True makes
            ' Print block until the job is handed off, so the page count below reflects a finished
            ' call.
            Dim PrintArgs(4) As Object
            PrintArgs(0) = MakePropertyValue("Wait", True, Me.m_ServiceManager)
            PrintArgs(1) = MakePropertyValue("CopyCount", dataExchange.PrintSettings.nCopies, Me.m_ServiceManager)
            Select Case dataExchange.PrintSettings.nCollate
                ' AsInPrinter omits Collate and leaves the printer's default in effect. Other
                ' modes pass Collate as CBool(nCollate), so any nonzero value means True. Pages is
                ' sent only when the range is not "all", compared case-insensitively.
                Case ECollationMode.AsInPrinter
                    If String.Compare(dataExchange.PrintSettings.sPageRange, "all", True) <> 0 Then PrintArgs(2) = MakePropertyValue("Pages", sAdoptedPageRange, Me.m_ServiceManager)
                Case Else
                    PrintArgs(2) = MakePropertyValue("Collate", CBool(dataExchange.PrintSettings.nCollate), Me.m_ServiceManager)
                    If String.Compare(dataExchange.PrintSettings.sPageRange, "all", True) <> 0 Then PrintArgs(3) = MakePropertyValue("Pages", sAdoptedPageRange, Me.m_ServiceManager)
            End Select

            ooDoc.Print(PrintArgs)

            Dim pagesList As List(Of Integer) = CCommon.GetPagesListFromRanges(ePagesQuantity, _
              sAdoptedPageRange, CBool(dataExchange.PrintSettings.nReverseOrder), dataExchange.PrintSettings.nPageRangeSelection, 1, CBool(Me.m_LoadingSettings.GetValue("SkipRepeatedPages")))
            ' Printed pages are the selected page count times copies. For example, range "1-3"
            ' with 2 copies gives 6. A Nothing list counts as 1 page.
            dataExchange.nPrintedPages = If(IsNothing(pagesList), 1, pagesList.Count)
            dataExchange.nPrintedPages *= dataExchange.PrintSettings.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): Printing failed! Exception message: " & ex.Message)
            ' Any printing exception allows fallback to another helper and is reported as
            ' RC.OutOfMemory.
            dataExchange.bCanTryAnotherHelper = True
            Return RC.OutOfMemory
        End Try

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Only the GetDocInfo, ConvertFile and Print procedures are accepted; anything else returns
    ''' InternalError. When installed apps are checked, OpenOffice must be present with CanUsed
    ''' status. The supported source types, destination types and info modes are then filled in as
    ''' fresh lists.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As CHelperInfo, ByVal ls As CLoadingSettings) As RC
        Select Case dataExchange.procedureID
            Case EProcID.GetDocInfo, EProcID.ConvertFile, EProcID.Print
            Case Else
                Return RC.InternalError
        End Select
        dataExchange.externalAppsIDs = New List(Of EAppID)() From {EAppID.OpenOffice}

        If dataExchange.checkInstalledApps Then
            Dim appItemInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.OpenOffice)
            If IsNothing(appItemInfo) OrElse appItemInfo.status <> Utils.AppStatus.CanUsed Then
                Return RC.ApplicationIsNotInstalled
            End If
        End If

        dataExchange.srcFilesList = New List(Of EFileType)() From {EFileType.Doc, EFileType.DocX, EFileType.Rtf, _
            EFileType.Text, EFileType.Wpd, EFileType.Odf, EFileType.Odg, EFileType.Odp, EFileType.Ods, EFileType.Odt, _
            EFileType.Ppt, EFileType.PptX, EFileType.Xls, EFileType.XlsX, EFileType.Png, EFileType.Tiff, EFileType.Jpeg, _
            EFileType.Wmf, EFileType.Pcx, EFileType.Tga, EFileType.Bmp, EFileType.Gif, EFileType.Svg}
        dataExchange.dstFilesList = New List(Of EFileType)() From {EFileType.Pdf, EFileType.Text, EFileType.Rtf}
        dataExchange.getInfoMode = New List(Of EGetInfoMode)() From {EGetInfoMode.GetPages}

        Return RC.Ok
    End Function
End Class
