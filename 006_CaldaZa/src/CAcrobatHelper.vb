''' <summary>
''' Wraps a COM automation server, created from a fixed ProgID, to convert, OCR, print, count pages
''' of and extract attachments from documents for the task framework. Every public operation first
''' stores the loading settings, then hands a worker function to ProcessFile. ProcessFile makes sure
''' the shared server is alive, opens the file as a CAcrobatDocument, runs the worker and always
''' closes the document afterwards. Workers reach the document's JavaScript object through late
''' binding and report results in the DataExchange lists. The server object is kept between calls
''' and released only by Dispose.
''' </summary>
Friend Class CAcrobatHelper
    Inherits CPrintingBase
#Region "Class members"
    ''' <summary>
    ''' Replaced by every public entry point before ProcessFile runs. OpenFile,
    ''' OCRFileToPdfThroughWord and PrintFileInternal read it, so a worker always sees the settings
    ''' of the call that started it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing
    Private Const m_sCOMServerID As String = "AcroExch.App"
    Private m_sLogFilePath As String = Nothing
    Private m_sHelperFolder As String = Nothing
    ''' <summary>
    ''' Late-bound application object shared by all operations. ProcessFile creates it on first use
    ''' or after Ping finds it dead. Dispose releases it and resets it to Nothing, so the next
    ''' operation starts a fresh server.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    ''' <summary>
    ''' Source of the second-stage converter used by the OCR-to-PDF path. It may be Nothing; that
    ''' path then returns NotInitialized.
    ''' </summary>
    Private m_cdiHelper As CDIHelper = Nothing
#End Region

#Region "Virtual functions implementations"

    ''' <summary>
    ''' Color page counting, embedded-file listing, combining and signing are not offered here. Each
    ''' of these four overrides returns UnsupportedFeature at once, without touching the COM server
    ''' or the settings.
    ''' </summary>
    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As ITaskProc.Combine_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As ITaskProc.PDFSign_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Return Utils.RC.UnsupportedFeature
    End Function

    ''' <summary>
    ''' Same pattern as the other supported operations: store the settings first, because
    ''' ExtractEmbeddedFilesInternal runs later inside ProcessFile with the open document.
    ''' </summary>
    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf ExtractEmbeddedFilesInternal))
    End Function

    ''' <summary>
    ''' Asks the server to exit, then drops the COM reference. Each step ignores its own failure, so
    ''' a server that has already died still gets released and the field cleared.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.[Exit]()
            Catch
            End Try
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_COMSrv)
            Catch
            End Try
            m_COMSrv = Nothing
        End If
    End Sub
#End Region

#Region "Class constuctor"
    Public Sub New(sHelperFolder As String, sLogFilePath As String, cdi As CDIHelper)
        m_sLogFilePath = sLogFilePath
        m_sHelperFolder = sHelperFolder
        m_cdiHelper = cdi
    End Sub
#End Region

#Region "Internal functions implementation"
    ''' <summary>
    ''' Reads the Hide member through late binding as a liveness probe. A missing object, or any
    ''' exception such as a disconnected server, yields False, and ProcessFile then creates a new
    ''' server.
    ''' </summary>
    Private Function Ping(appServer As Object) As Boolean
        If IsNothing(appServer) Then Return False
        Try
            Dim bHide As Boolean = appServer.Hide
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The ByRef target is cleared first, so on creation failure the caller is left holding
    ''' Nothing. Creation failure and a failing Hide call return different codes. After a Hide
    ''' failure, appServer still holds the new object.
    ''' </summary>
    Private Function CreateCOMServer(sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try

        Try
            appServer.Hide()
        Catch ex As Exception
            Return Utils.RC.COMExcept
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Takes the document ByRef so the caller's variable is set to Nothing even when it was already
    ''' empty. OpenFile and ProcessFile both rely on this to avoid closing a document twice.
    ''' </summary>
    Public Sub CloseDoc(ByRef acroDoc As CAcrobatDocument)
        If Not IsNothing(acroDoc) Then
            acroDoc.CloseDoc()
        End If

        acroDoc = Nothing
    End Sub

    ''' <summary>
    ''' Closes whatever document the ByRef variable held before opening a new one. An exception from
    ''' the open is logged and becomes BadOpen, which ProcessFile treats as a reason to let another
    ''' helper try.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByRef acroDoc As CAcrobatDocument) As Utils.RC
        CloseDoc(acroDoc)

        acroDoc = New CAcrobatDocument(Me.m_LoadingSettings)
        Try
            Return acroDoc.OpenFile(sFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CAcrobatHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Return Utils.RC.BadOpen
    End Function

#End Region

#Region "Document processing functions"

    ''' <summary>
    ''' Gets the raw page count, then has CCommon.CalculateTotalPagesQuantity reduce it by the
    ''' requested page range. A page-count failure is returned unchanged and nPages is left
    ''' untouched.
    ''' </summary>
    Private Function CalculateTotalPagesQuantityInternal(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim iTotalPages As Integer = 0
        Dim eRetVal As Utils.RC = acroDoc.GetPagesQuantity(iTotalPages)
        If Utils.RC.Ok <> eRetVal Then Return eRetVal
        dataExchange.nPages = CCommon.CalculateTotalPagesQuantity(iTotalPages, dataExchange.sPageRange, 1, False)
        Return eRetVal
    End Function

    ''' <summary>
    ''' Enumerates the attachments of the JavaScript document object and saves each one that passes
    ''' the include and exclude masks into sOutFolder, recording each saved path and its size.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CAcrobatHelper.ExtractEmbeddedFilesInternal() entry")

        Dim pdDoc As Object = Nothing
        Dim attachmentsList As Object = Nothing
        Dim eRetVal As Utils.RC = acroDoc.GetJSObject(pdDoc)
        If Utils.RC.Ok <> eRetVal Then Return eRetVal

        ' A document without a dataobjects collection, or one whose access throws, counts as
        ' having no attachments. The method returns Ok with nothing extracted.
        Try
            attachmentsList = pdDoc.dataobjects
        Catch ex As Exception
            CLogging.SpannedMsgToLog(m_sLogFilePath, "No Attached files found")
            Return Utils.RC.Ok
        End Try

        Try
            For Each item In attachmentsList
                Dim sFileName As String = item.name
                If Not CCommon.CheckFileByMasks(sFileName, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then Continue For
                Dim attachment As Object = pdDoc.openDataObject(sFileName)
                ' Name and extension are split so that an attachment without an extension is saved
                ' as PDF. For example, "report" becomes "report.pdf", while "data.xlsx" keeps
                ' ".xlsx".
                Dim sAttachmentName As String = CFileTools.GetFileName(sFileName)
                Dim sAttachmentExt As String = CFileTools.GetFileExt(sFileName)
                If String.IsNullOrEmpty(sAttachmentExt) Then sAttachmentExt = ".pdf"

                ' The final name comes from the task's name generator and is then made unique in
                ' the output folder within the maximum path length. An existing file is never
                ' overwritten by an extraction.
                Dim sExtractedFileName As String = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, sAttachmentName & sAttachmentExt)
                Dim sExtractedFilePath As String = CFileTools.CombinePath(dataExchange.sOutFolder, sExtractedFileName)
                sExtractedFilePath = CFileTools.CreateUnicueFileName(sExtractedFilePath, False, CFileTools.m_nMaxPathLen)

                Try
                    attachment.saveAs(sExtractedFilePath, "", , True, False)
                Finally
                    ' Each attachment is closed after saving, also when saving throws. An exception aborts the
                    ' loop with ERR_CLR_COM_SPECIFIC. Files already added to saExtractedFilesList stay
                    ' there.
                    attachment.closeDoc(True)
                End Try

                dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sExtractedFilePath, CFileTools.GetFileLength(sExtractedFilePath), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "ExtractEmbeddedFilesInternal() failed. Exceprion message: " & ex.Message)
            Return Utils.RC.COMExcept
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Picks the target extension and output path from SaveSettings, maps the settings type to a
    ''' save format identifier, and saves through the JavaScript document. The output file counts
    ''' only if it exists on disk afterwards.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CAcrobatHelper.ConvertFileInternal() entry")

        Dim sFileExtension As String = CCommon.GetFileExt(dataExchange.SaveSettings)

        ' A save-settings object without a known extension cannot be converted, so nothing is
        ' opened or written.
        If IsNothing(sFileExtension) Then Return Utils.RC.InvalidConversion
        Dim PathGenInfo As New CPathGeneratorInfo(CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions), dataExchange.sFile, _
                                                  sFileExtension, 0, _
                                                  dataExchange.SaveSettings.sOutFolder, _
                                                  0, "")

        Dim sOutputFile As String = Nothing
        Dim bRes As Boolean = CCommon.GenerateFilePath(PathGenInfo, m_sLogFilePath, dataExchange.mw, sOutputFile, CFileTools.m_nMaxPathLen)

        ' When no path can be generated, a zero-length entry is still recorded and Ok returned, so
        ' the caller sees one result even though SaveAs is never called.
        If bRes = False Then
            'spoof output
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFile, 0L, Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
            Return Utils.RC.Ok
        End If
        CLogging.SpannedMsgToLog(m_sLogFilePath, "sOutFile = " & sOutputFile)

        Dim saveFormat As String = ""
        ' Compares the exact runtime type. A settings class derived from one of these four falls
        ' into Case Else and gets InvalidConversion.
        Select Case dataExchange.SaveSettings.GetType
            Case GetType(ITaskProc.CDOCXSaveSettings)
                saveFormat = "com.adobe.acrobat.docx"
            Case GetType(ITaskProc.CXLSXSaveSettings)
                saveFormat = "com.adobe.acrobat.xlsx"
            Case GetType(ITaskProc.CRTFSaveSettings)
                saveFormat = "com.adobe.acrobat.rtf"
            Case GetType(ITaskProc.CPDFSaveSettings)
                Dim nPDFType As Object = dataExchange.SaveSettings.nPDFType
                ' An nPDFType value that matches none of these cases leaves saveFormat empty, so
                ' the file is saved as a regular PDF.
                Select Case nPDFType
                    Case ITaskProc.PDFType.regular
                        saveFormat = ""
                    Case ITaskProc.PDFType.pdfa
                        saveFormat = "com.callas.preflight.pdfa"
                    Case ITaskProc.PDFType.pdfe
                        saveFormat = "com.callas.preflight.pdfe"
                    Case ITaskProc.PDFType.pdfx
                        saveFormat = "com.callas.preflight.pdfx"
                End Select
            Case Else
                Return Utils.RC.InvalidConversion
        End Select

        Dim pdDoc As Object = Nothing
        Dim eRetVal As Utils.RC = acroDoc.GetJSObject(pdDoc)
        If Utils.RC.Ok <> eRetVal Then Return eRetVal

        Try
            ' Per-page edit operations cannot be applied here. Any operation with a page range
            ' stops the conversion with UnsupportedFeature before saving. An exception while
            ' walking the list is only logged, and saving goes ahead.
            For Each editOper As ITaskProc.CPerPageAction In dataExchange.EditOperationsList
                If Not String.IsNullOrEmpty(editOper.sPageRange) Then
                    eRetVal = Utils.RC.UnsupportedFeature
                    If Utils.RC.Ok <> eRetVal Then Return eRetVal
                End If
            Next
        Catch ex As Exception
            CLogging.SpannedMsgToLog(m_sLogFilePath, "CAcrobatHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
        End Try

        Try
            ' An empty format uses the five-argument SaveAs, the same form used for attachments.
            ' Any other format passes only the path and the format identifier.
            If "" = saveFormat Then
                pdDoc.SaveAs(sOutputFile, "", , True, False)
            Else
                pdDoc.SaveAs(sOutputFile, saveFormat)
            End If
            ' SaveAs can return without writing a file, so existence is checked explicitly. A
            ' missing output is reported as BadOpen rather than Ok.
            If CFileTools.IsFileExists(sOutputFile) Then
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutputFile, CFileTools.GetFileLength(sOutputFile), Date.MinValue, dataExchange.mw.Clone(), 0, Date.MinValue))
                eRetVal = Utils.RC.Ok
            Else
                eRetVal = Utils.RC.BadOpen
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CAcrobatHelper.ConvertFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            eRetVal = Utils.RC.BadOpen
        End Try

        Return eRetVal
    End Function

    ''' <summary>
    ''' Output list is cleared first, so after a failure in either branch the caller sees no stale
    ''' files. Non-PDF targets are converted directly. PDF targets go through a DOCX intermediate.
    ''' </summary>
    Private Function OCRFile(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        dataExchange.saOutFilesList.Clear()
        If dataExchange.SaveSettings.GetType() <> GetType(ITaskProc.CPDFSaveSettings) Then
            Return OCRFileToOtherFormat(acroDoc, dataExchange)
        Else
            Return OCRFileToPdfThroughWord(acroDoc, dataExchange)
        End If
    End Function

    Private Function OCRFileToOtherFormat(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        ' The conversion runs on a copy of the OCR exchange, and its outputs are copied back only
        ' on success. A failed conversion leaves dataExchange.saOutFilesList empty.
        Dim newDX As New ITaskProc.Convert_DataExchange(dataExchange)
        Dim eRetVal As Utils.RC = Me.ConvertFileInternal(acroDoc, newDX)
        If Utils.RC.Ok <> eRetVal Then Return eRetVal
        For Each item In newDX.saOutFilesList
            dataExchange.saOutFilesList.Add(item)
        Next
        Return eRetVal
    End Function

    ''' <summary>
    ''' Two stages: this helper saves the document as DOCX into the helper folder, then the helper
    ''' named by the AcrobatWord2PDFHelperId setting converts each DOCX using the caller's original
    ''' save settings.
    ''' </summary>
    Private Function OCRFileToPdfThroughWord(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.OCR_DataExchange) As Utils.RC
        Dim eRetVal As Utils.RC = Utils.RC.Ok
        Dim awHelperID = m_LoadingSettings.GetValue("AcrobatWord2PDFHelperId")
        ' The null-conditional call makes a missing CDIHelper behave like an unknown helper ID.
        ' Both end in NotInitialized before any file is written.
        Dim awHelper As Object = m_cdiHelper?.GetHelper(CType(awHelperID, ITaskProc.EHelperID))
        If IsNothing(awHelper) Then Return Utils.RC.NotInitialized
        'do MS Word [to DOCX] conversion first, then do [DOCX to] PDF conversion
        Dim newDX As New ITaskProc.Convert_DataExchange(dataExchange) With {.SaveSettings = New ITaskProc.CDOCXSaveSettings() With {.sPageRange = "all", .nMultipageMode = ITaskProc.EMultipageMode.AsIs, .sOutFolder = Me.m_sHelperFolder, .nOverwriteExistingFile = ITaskProc.ExistingFileActions.CreateNewFile}}
        eRetVal = Me.ConvertFileInternal(acroDoc, newDX)

        If Utils.RC.Ok <> eRetVal Then Return eRetVal
        Dim outFiles As New List(Of ITaskProc.CFileData)
        For Each fd As ITaskProc.CFileData In newDX.saOutFilesList
            ' Each intermediate file gets its own exchange cloned from the original request, with
            ' only the source file and helper ID replaced. The PDF save settings and output folder
            ' of the request therefore apply to the second stage.
            Dim newAwDX As New ITaskProc.Convert_DataExchange(dataExchange) With {.sFile = fd.m_sFileName, .helperID = CType(awHelperID, ITaskProc.EHelperID)}
            eRetVal = awHelper.ConvertFile(newAwDX, m_LoadingSettings)
            If Utils.RC.Ok <> eRetVal Then Return eRetVal
            For Each item In newAwDX.saOutFilesList
                outFiles.Add(New ITaskProc.CFileData(item))
            Next
        Next
        ' Results are collected in outFiles and copied into the caller's list only after every
        ' intermediate file converted. A failure on any file returns early and leaves the caller's
        ' list empty.
        For Each fd As ITaskProc.CFileData In outFiles
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(fd))
        Next
        Return eRetVal
    End Function


    ''' <summary>
    ''' This file does not support tray selection now
    ''' </summary>
    Private Function PrintFileInternal(ByRef acroDoc As CAcrobatDocument, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CAcrobatHelper.PrintFileInternal() entry")

        ' Zero or negative copy counts are rejected before any COM work, and the value is logged.
        If dataExchange.PrintSettings.nCopies < 1 Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: m_nCopiesToPrint = " & dataExchange.PrintSettings.nCopies)
            Return Utils.RC.InternalError
        End If

        ' Shared counter that DoPrint increases. It is reset here so nPrintedPages reflects only
        ' this call.
        m_PRN_nProcessedPagesCounter = 0
        dataExchange.nPrintedPages = 0

        Dim iTotalPages As Integer = 0
        Dim jsPrintPlatformJavaScriptObject As Object = Nothing
        Dim pdDoc As Object = Nothing
        Dim eRetVal As Utils.RC = Utils.RC.Ok

        eRetVal = acroDoc.GetPagesQuantity(iTotalPages)

        If Utils.RC.Ok <> eRetVal Then
            Return eRetVal
        End If

        ' The requested range is normalized against the real page count, optionally dropping
        ' repeated pages. A range that yields no parts returns EmptyRange without printing.
        Dim sAdoptedPageRange As String = CCommon.GetAdoptedPageRange(dataExchange.PrintSettings.sPageRange, iTotalPages, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
        Dim sapAdoptedPageRanges As New CRangesCollection()
        sapAdoptedPageRanges.Add(sAdoptedPageRange)
        Dim iPagesPartsQty As Integer = sapAdoptedPageRanges.GetItemsQuantity()
        If iPagesPartsQty < 1 Then Return Utils.RC.EmptyRange
        Try
            acroDoc.GetJSObject(jsPrintPlatformJavaScriptObject)
            If Not IsNothing(dataExchange.PrintSettings.printInWatermarks) Then
                ' Only text watermarks are drawn, on the pages selected by the adopted range.
                ' Watermarks of any other type are skipped without notice.
                For Each watermark In dataExchange.PrintSettings.printInWatermarks
                    If watermark.GetType() = GetType(ITaskProc.CTextOnPageWatermark) Then
                        acroDoc.DrawTextWatermark(watermark, dataExchange.mw, dataExchange.PrintSettings.nPageRangeSelection,
                                                  sAdoptedPageRange)
                    End If
                Next
            End If
            pdDoc = jsPrintPlatformJavaScriptObject.getPrintParams
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): Attempt to get access to PrintParams object failed! Exception message: " & ex.Message)
            Return Utils.RC.PrintError
        End Try

        Try
            pdDoc.printerName = dataExchange.PrintSettings.sPrinterName
            pdDoc.interactive = pdDoc.constants.interactionLevel.silent

            ' Each supported scale mode maps to one pageHandling value of the print parameters. A
            ' mode not listed leaves the value getPrintParams returned.
            Select Case dataExchange.PrintSettings.nScaleMode  ' scaling
                Case ITaskProc.EScaleMode.AsIs
                    pdDoc.pageHandling = 1
                Case ITaskProc.EScaleMode.Shrink
                    pdDoc.pageHandling = 3
                Case ITaskProc.EScaleMode.Fit
                    pdDoc.pageHandling = 2
                Case ITaskProc.EScaleMode.Booklet
                    pdDoc.pageHandling = 7
            End Select

            If dataExchange.PrintSettings.bPrintAsImage Then
                pdDoc.printAsImage = True
                pdDoc.bitmapDPI = CPrintingBase.ResolutionID2DPI(dataExchange.PrintSettings.sPrinterName, dataExchange.PrintSettings.nResolutionID)
            Else
                pdDoc.printAsImage = False
            End If

            Dim nTmpPrintFlags As Object = pdDoc.constants.flagValues
            ' Centering is left on only when both horizontal and vertical alignment are Center.
            ' Any other combination sets suppressCenter, and the page goes to the default
            ' position.
            If dataExchange.PrintSettings.nHorAlign = ITaskProc.EHAlign.Center And dataExchange.PrintSettings.nVerAlign = ITaskProc.EVAlign.Center Then
                pdDoc.flags = pdDoc.flags And Not nTmpPrintFlags.suppressCenter
            Else
                pdDoc.flags = pdDoc.flags Or nTmpPrintFlags.suppressCenter
            End If

            If CType(dataExchange.PrintSettings.nAutoRotate, Boolean) Then
                pdDoc.flags = pdDoc.flags And Not nTmpPrintFlags.suppressRotate
                pdDoc.nUpAutoRotate = True
            Else
                pdDoc.flags = pdDoc.flags Or nTmpPrintFlags.suppressRotate
                pdDoc.nUpAutoRotate = False
            End If

            ' Page size is taken from the document only for tray ID -2. Every other tray ID clears
            ' setPageSize.
            If -2 = dataExchange.PrintSettings.nSourceTrayID Then
                pdDoc.flags = pdDoc.flags Or nTmpPrintFlags.setPageSize
            Else
                pdDoc.flags = pdDoc.flags And Not nTmpPrintFlags.setPageSize
            End If

            If dataExchange.PrintSettings.bOverprint Then
                pdDoc.flags = pdDoc.flags Or nTmpPrintFlags.applyOverPrint
            Else
                pdDoc.flags = pdDoc.flags And Not nTmpPrintFlags.applyOverPrint
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal(): Attempt to change PrintParams variables failed! Exception message: " & ex.Message)
            Return Utils.RC.PrintError
        End Try

        Dim nRangeCtr As Integer = 0
        ' Collated printing sends each range once with NumCopies equal to the requested copies, so
        ' the printer repeats whole ranges. For example, range 1-3 with 2 copies is one print
        ' call, and the counter adds 6.
        If CType(dataExchange.PrintSettings.nCollate, Boolean) Then ' collation
            pdDoc.NumCopies = dataExchange.PrintSettings.nCopies
            For nRangeCtr = 0 To iPagesPartsQty - 1
                eRetVal = DoPrint(pdDoc, jsPrintPlatformJavaScriptObject, sapAdoptedPageRanges.GeItem(nRangeCtr))
                If Utils.RC.Ok <> eRetVal Then Return eRetVal
            Next
            dataExchange.nPrintedPages = m_PRN_nProcessedPagesCounter
        Else
            ' Uncollated printing prints page by page, each page as many times as requested,
            ' clipped to 1..iTotalPages. NumCopies is 1, so range 2-3 with 3 copies makes six
            ' single-page print calls and counts 6 pages.
            pdDoc.NumCopies = 1
            Dim uCtr As Object
            For nRangeCtr = 0 To iPagesPartsQty - 1
                Dim crItem As CRange = sapAdoptedPageRanges.GeItem(nRangeCtr)

                For i As Integer = Math.Max(crItem.m_nFirst, 1) To Math.Min(crItem.m_nLast, iTotalPages)
                    For uCtr = 1 To dataExchange.PrintSettings.nCopies / pdDoc.NumCopies
                        eRetVal = DoPrint(pdDoc, jsPrintPlatformJavaScriptObject, New CRange(i, i))
                        If Utils.RC.Ok <> eRetVal Then Return eRetVal
                    Next
                Next
            Next
            dataExchange.nPrintedPages = m_PRN_nProcessedPagesCounter
        End If

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' The CRange is 1-based while the print parameters are 0-based, so range 2-5 becomes firstPage
    ''' 1 and lastPage 4. The counter grows by pages times NumCopies only after print returns
    ''' without throwing.
    ''' </summary>
    Private Function DoPrint(ByVal printParams As Object, ByVal jsObj As Object, ByVal range As CRange) As Utils.RC
        Try
            printParams.firstPage = range.m_nFirst - 1
            printParams.lastPage = range.m_nLast - 1
            jsObj.print(printParams)
            m_PRN_nProcessedPagesCounter += (range.m_nLast - range.m_nFirst + 1) * printParams.NumCopies
        Catch ex As Exception
            Return Utils.RC.PrintError
        End Try

        Return Utils.RC.Ok
    End Function

#End Region
    ''' <summary>
    ''' Shared path for every document operation: make sure the server is alive, open the file, run
    ''' the worker, then close the document even if the worker throws. A close error is swallowed so
    ''' the worker's result is kept.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim eRetVal As Utils.RC = Utils.RC.COMExcept
        If Not Ping(m_COMSrv) Then
            eRetVal = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If Utils.RC.Ok <> eRetVal Then
                ' Without a server no file can be processed by this helper, so the caller may fall
                ' back to another helper.
                dataExchange.bCanTryAnotherHelper = True
                Return eRetVal
            End If
        End If

        Dim acroDoc As CAcrobatDocument = Nothing
        eRetVal = OpenFile(dataExchange.sFile, acroDoc)
        If Utils.RC.Ok <> eRetVal Then
            ' Only BadOpen allows a fallback. Other open failures are returned with
            ' bCanTryAnotherHelper left as it was.
            dataExchange.bCanTryAnotherHelper = (Utils.RC.BadOpen = eRetVal)
            Return eRetVal
        End If

        Try
            eRetVal = fpf(acroDoc, dataExchange)
        Finally
            Try
                CloseDoc(acroDoc)
            Catch : End Try
        End Try

        Return eRetVal
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf ConvertFileInternal))
    End Function

    ''' <summary>
    ''' AddressOf binds the private OCRFile overload that takes the open document, not this public
    ''' entry point.
    ''' </summary>
    Public Function OCRFile(ByRef dataExchange As ITaskProc.OCR_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf OCRFile))
    End Function


    Public Overrides Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf PrintFileInternal))
    End Function

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, New CCOMHelper.FileProcessingFunc(AddressOf CalculateTotalPagesQuantityInternal))
    End Function

    ''' <summary>
    ''' Reports, per procedure, which external application is needed and which source and target
    ''' file types are handled. Any procedure not listed returns UnsupportedFeature.
    ''' </summary>
    Public Overrides Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, _
                 ITaskProc.EProcID.GetDocInfo, _
                 ITaskProc.EProcID.ConvertFile, _
                 ITaskProc.EProcID.Print, _
                 ITaskProc.EProcID.PrintAsImage
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Acrobat}
                ' When installation checks are requested, a missing or unusable application stops
                ' the report with ApplicationIsNotInstalled. The file-type lists are then not
                ' filled.
                If dataExchange.checkInstalledApps Then
                    Dim acrobatInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Acrobat)
                    If IsNothing(acrobatInfo) OrElse acrobatInfo.status <> Utils.AppStatus.CanUsed Then Return Utils.RC.ApplicationIsNotInstalled
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif, ITaskProc.EFileType.Rtf, ITaskProc.EFileType.Text}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.DocX, ITaskProc.EFileType.XlsX, ITaskProc.EFileType.Rtf}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            ' OCR accepts only PDF and image sources and offers no PDF target in its list, unlike
            ' conversion. It reports no getInfoMode.
            Case ITaskProc.EProcID.OCR
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Acrobat}
                If dataExchange.checkInstalledApps Then
                    Dim acrobatInfo As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.Acrobat)
                    If IsNothing(acrobatInfo) OrElse acrobatInfo.status <> Utils.AppStatus.CanUsed Then Return Utils.RC.ApplicationIsNotInstalled
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Tiff, ITaskProc.EFileType.Bmp, ITaskProc.EFileType.Jpeg, ITaskProc.EFileType.Png, ITaskProc.EFileType.Gif}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.DocX, ITaskProc.EFileType.XlsX, ITaskProc.EFileType.Rtf}
                Return Utils.RC.Ok

        End Select
        Return Utils.RC.UnsupportedFeature
    End Function

End Class
