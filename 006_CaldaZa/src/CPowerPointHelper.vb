' Drives PowerPoint through late-bound COM automation to count slides, convert presentations to
' PPTX, PDF or XPS, and print them. Each public entry point stores the loading settings and passes
' a per-operation callback to ProcessFile. ProcessFile reuses the application in m_COMSrv if it
' still answers; otherwise it starts and configures a new hidden one. It then opens the file
' without a window, runs the callback and closes the document. The application instance lives
' across calls until Dispose quits and releases it. Results come back as Utils.RC codes, and
' set-up or open failures set bCanTryAnotherHelper so the caller may fall back to another helper.
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading
Imports System.Reflection

Partial Friend Class CPowerPointHelper
    Implements IDisposable

    ''' <summary>
    ''' Quitting and releasing sit in separate Try blocks, so a server that has already died still
    ''' has its COM reference released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_COMSrv) Then
            Try
                m_COMSrv.Quit()
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub New(sLogFilePath As String, pa As CPrintersAbilities)
        m_sLogFilePath = sLogFilePath
        m_PrintersAbilities = pa
    End Sub

#Region "COM server processing"
    ''' <summary>
    ''' Gives the application a unique GUID caption so FindWindow can find that exact top-level
    ''' window by title, then hides it with SW_HIDE. Every error is swallowed, so a window that
    ''' cannot be found simply stays as it is.
    ''' </summary>
    Public Sub HideMainWindow(appServer As Object)
        Try
            appServer.Caption = System.Guid.NewGuid.ToString()
            ' The pause gives the new caption time to reach the window before the title search.
            Thread.Sleep(300)
            Dim hWnd As IntPtr =
                CWINAPI.FindWindow(Nothing, CType(
                    appServer.Caption, String))
            Try
                ' Setting Visible has its own Try so that a failure there does not skip the
                ' ShowWindow call below.
                appServer.Visible = True
            Catch ex As Exception
            End Try
            CWINAPI.ShowWindow(hWnd, 0) ' SW_HIDE
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns COMServerCreationFailed when CreateObject throws, and COMServerConfigurationFailed
    ''' when any setting below throws. In the second case appServer still holds the created
    ''' instance.
    ''' </summary>
    Private Function CreateCOMServer(sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing

        Try
            appServer = CreateObject(sCOMServerID)

        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try

        Try
            ' Alerts, on-demand feature installation and macros are all turned off, so no dialog
            ' stops the unattended automation.
            appServer.DisplayAlerts = ppAlertsNone
            appServer.FeatureInstall = msoFeatureInstallNone
            appServer.AutomationSecurity = msoAutomationSecurityForceDisable
            appServer.DisplayDocumentInformationPanel = False
            HideMainWindow(appServer)

        Catch ex As Exception
            Return Utils.RC.COMServerConfigurationFailed
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Any property read through a dead or disconnected server throws, so reading WindowState
    ''' serves as a liveness probe and the value itself is discarded.
    ''' </summary>
    Private Function Ping(appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        End If

        Try
            Dim nWindowState As Object = appServer.WindowState

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Const m_sCOMServerID As [String] = "PowerPoint.Application"
    ''' <summary>
    ''' The one application instance shared by every call: ProcessFile creates it lazily and Dispose
    ''' quits it.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
#End Region
    Private Function OpenFile(sFile As String, ByRef pptDoc As Object) As Utils.RC
        pptDoc = Nothing

        Try
            ' The last msoFalse (WithWindow) opens the file with no window.
            pptDoc = m_COMSrv.Presentations.Open(sFile, msoFalse, msoFalse, msoFalse)
            If Not CCOMHelper.ValidateObject(pptDoc) Then
                Return Utils.RC.FileLoadingFailed
            End If

            ' Val reads the leading number of the version string, so "14.0" gives 14 and the Final
            ' check runs only for version 12 and up. A presentation marked as final is switched
            ' back and the change is logged.
            If Val(m_COMSrv.Version) > 11 Then
                If CBool(pptDoc.Final) Then
                    pptDoc.Final = False
                    CLogging.SpannedMsgToLog(m_sLogFilePath, "CPowerPointHelper.OpenFile() -> 'Mark as final' feature is unchecked.")
                End If
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.FileLoadingFailed
        End Try

        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Setting Saved to True marks the presentation as unchanged, so Close discards edits made
    ''' during processing, such as a cleared Final flag or added print ranges. Release is attempted
    ''' even when Close throws, and the caller's ByRef variable is cleared afterwards.
    ''' </summary>
    Private Sub CloseDoc(ByRef pptDoc As Object)
        If CCOMHelper.ValidateObject(pptDoc) Then
            Try
                pptDoc.Saved = True
                pptDoc.Close()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(
                    m_sLogFilePath,
                    "CPowerPointHelper.CloseDoc() throws an exception: '" & _
                    ex.Message & "'")
            End Try
            Try
                FinalReleaseComObject(pptDoc)
                GC.Collect()
                GC.WaitForPendingFinalizers()
                pptDoc = Nothing
            Catch ex As Exception
                CLogging.ErrorMsgToLog(
                    m_sLogFilePath,
                    "CPowerPointHelper.CloseDoc() throws an exception: '" & _
                    ex.Message & "'")
            End Try
        End If
    End Sub

    Private m_sLogFilePath As String = Nothing

    ''' <summary>
    ''' Set by each public entry point before ProcessFile runs. PrintFileInternal reads
    ''' SkipRepeatedPages and PPT.PrintNotes from it, so it depends on PrintFile having set it.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    Public m_PrintersAbilities As CPrintersAbilities = Nothing

    ''' <summary>
    ''' The callback's result is passed through unchanged. bCanTryAnotherHelper is set here only
    ''' when the server cannot be created or the file cannot be opened.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim rc As Utils.RC = Utils.RC.UndefinedError
        ' Ping is False both before the first call and after the application stops responding, so
        ' a crashed PowerPoint gets a fresh instance on the next call.
        If Not Ping(m_COMSrv) Then 'COM server does not exists, so create a new one
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If Utils.RC.Ok <> rc Then
                dataExchange.bCanTryAnotherHelper = True
                Return rc
            End If
        End If

        Dim pptDoc As Object = Nothing
        rc = OpenFile(dataExchange.sFile, pptDoc)
        If Utils.RC.Ok <> rc Then
            dataExchange.bCanTryAnotherHelper = True
            Return rc
        End If

        ' The document is closed whatever the callback returns, and also when it throws.
        Try
            rc = fpf(pptDoc, dataExchange)
        Finally
            CloseDoc(pptDoc)
        End Try

        Return rc
    End Function

    ' Calc quantity of pages for single file
    Private Function CalculateTotalPagesQuantity(ByRef pptDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim rc As Utils.RC = Utils.RC.UndefinedError
        Try
            ' Any COM or range-calculation failure is logged and gives UndefinedError, and nPages
            ' keeps its previous value.
            dataExchange.nPages =
                CCommon.CalculateTotalPagesQuantity(
                    pptDoc.Slides.Count, dataExchange.sPageRange, 1, False)
            rc = Utils.RC.Ok
        Catch ex As Exception
            CLogging.ErrorMsgToLog(
                m_sLogFilePath,
                "CPowerPointHelper.CalculateTotalPagesQuantity('" & dataExchange.sFile & _
                "') throws an exception: '" & ex.Message & "'")
            rc = Utils.RC.UndefinedError
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Writes one output file whose format comes from the runtime type of SaveSettings, and records
    ''' it in saOutFilesList.
    ''' </summary>
    Private Function ConvertFileInternal(ByRef pptDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Dim rc As Utils.RC = Utils.RC.UndefinedError

        Dim sFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        ' Settings without a known extension are rejected before any path is generated.
        If IsNothing(sFileExt) Then
            Return Utils.RC.UnsupportedFileType
        End If
        Dim pgi As CPathGeneratorInfo =
            New CPathGeneratorInfo(
                CType(dataExchange.SaveSettings.nOverwriteExistingFile, ITaskProc.ExistingFileActions),
                dataExchange.sFile,
                sFileExt, 0,
                dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sDestinFile As String = Nothing
        ' When GenerateFilePath returns False, nothing is converted. An entry with length 0 is
        ' still recorded, and the call still returns Ok.
        If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sDestinFile, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sDestinFile, 0, Nothing, dataExchange.mw.Clone(), 0, Nothing))
            Return Utils.RC.Ok
        End If
        Try
            Dim nTo As Object = pptDoc.Slides.Count
            ' An empty presentation gives NoPagesInRange before any export starts.
            If 0 = nTo Then
                Return Utils.RC.NoPagesInRange
            End If

            ' Slide numbers start at the presentation's first-slide number, not necessarily 1. For
            ' example, first number 5 with 3 slides gives the range 5 to 7, which covers every
            ' slide for the PDF and XPS exports.
            Dim nFrom As Integer = pptDoc.Slides.Item(1).SlideNumber
            Dim nPrintToSlide As Integer = pptDoc.Slides.Item(nTo).SlideNumber
            Dim pageSlideRanges As Object = pptDoc.PrintOptions.Ranges.Add(nFrom, nPrintToSlide)

            ' GetType matches exact types only, so a class derived from one of these settings
            ' types falls to Case Else and gives UnsupportedFileType.
            Select Case dataExchange.SaveSettings.GetType()
                Case GetType(ITaskProc.CPPTXSaveSettings)
                    ' The file length is read back from disk after saving and stored in the output
                    ' entry.
                    pptDoc.SaveAs(sDestinFile)
                    dataExchange.saOutFilesList.Add(
                        New ITaskProc.CFileData(sDestinFile, CFileTools.GetFileLength(sDestinFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    rc = Utils.RC.Ok
                Case GetType(ITaskProc.CPDFSaveSettings)
                    Dim bUsePdfA As Object =
                              (ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType)
                    ' By position, the arguments keep slides unframed, output slides only, include
                    ' hidden slides (True), use the slide range built above, and set the ISO
                    ' 19005-1 (PDF/A) flag from bUsePdfA.
                    pptDoc.ExportAsFixedFormat(
                        sDestinFile, ppFixedFormatTypePDF, ppFixedFormatIntentPrint, msoFalse, Missing.Value, Constants.PpPrintOutputType.ppPrintOutputSlides, True,
                        pageSlideRanges, ppPrintSlideRange, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, bUsePdfA,
                        Missing.Value)

                    dataExchange.saOutFilesList.Add(
                        New ITaskProc.CFileData(sDestinFile, CFileTools.GetFileLength(sDestinFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    rc = Utils.RC.Ok
                Case GetType(ITaskProc.CXPSSaveSettings)
                    ' Same arguments as the PDF export, with the ISO 19005-1 flag fixed at False.
                    pptDoc.ExportAsFixedFormat(
                        sDestinFile, ppFixedFormatTypeXPS, ppFixedFormatIntentPrint, msoFalse, Missing.Value, Constants.PpPrintOutputType.ppPrintOutputSlides, True,
                        pageSlideRanges, ppPrintSlideRange, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, False,
                        Missing.Value)

                    dataExchange.saOutFilesList.Add(
                        New ITaskProc.CFileData(sDestinFile, CFileTools.GetFileLength(sDestinFile), Nothing, dataExchange.mw.Clone(), 0, Nothing))
                    rc = Utils.RC.Ok
                Case Else
                    rc = Utils.RC.UnsupportedFileType
            End Select
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper.ConvertFile('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            ' A conversion exception leaves bCanTryAnotherHelper untouched, unlike a printing
            ' exception.
            rc = Utils.RC.FileConvertingFailed
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Prints the slides of the print range (even/odd selection and order applied) through the
    ''' presentation's PrintOptions: the requested printer, copies, collation, colour, fit to page and,
    ''' by the PPT.PrintNotes setting, notes pages; the slides go in as slide-number ranges.
    ''' </summary>
    Private Function PrintFileInternal(ByRef pptDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CPowerPointHelper.PrintFileInternal() entry")
        dataExchange.nPrintedPages = 0
        Dim ps As ITaskProc.CPrintSettings = dataExchange.PrintSettings
        ' Both checks run before the document is touched, so zero copies or a missing printer name
        ' gives InvalidParameter without printing anything.
        If ps.nCopies < 1 OrElse String.IsNullOrEmpty(ps.sPrinterName) Then
            CLogging.ErrorMsgToLog(m_sLogFilePath, "PrintFileInternal() failed: copies = " & ps.nCopies & ", printer = '" & ps.sPrinterName & "'")
            Return Utils.RC.InvalidParameter
        End If
        If String.IsNullOrEmpty(ps.sPageRange) Then
            Return Utils.RC.EmptyRange
        End If
        Try
            Dim nSlides As Integer = pptDoc.Slides.Count
            ' The reverse flag is True for any order other than Direct. The even/odd selection and
            ' the SkipRepeatedPages setting are handed to the list builder.
            Dim lstPages As List(Of Integer) = CCommon.GetPagesListFromRanges(nSlides, ps.sPageRange, ps.nReverseOrder <> ITaskProc.EPrintOrder.Direct,
                                                                              ps.nPageRangeSelection, 1, CBool(m_LoadingSettings.GetValue("SkipRepeatedPages")))
            ' An empty presentation or an empty selection returns before any printer option is
            ' changed.
            If 0 = nSlides OrElse IsNothing(lstPages) OrElse Not lstPages.Any() Then
                Return Utils.RC.EmptyRange
            End If
            Dim po As Object = pptDoc.PrintOptions
            po.ActivePrinter = ps.sPrinterName
            ' With background printing off, PrintOut returns only after the job is spooled, so
            ' ProcessFile does not close the document mid-print.
            po.PrintInBackground = False
            po.NumberOfCopies = ps.nCopies
            ' AsInPrinter leaves Collate as the presentation has it. Any other mode sets Collate
            ' to True only for ByDocuments.
            If ps.nCollate <> ITaskProc.ECollationMode.AsInPrinter Then
                po.Collate = (ps.nCollate = ITaskProc.ECollationMode.ByDocuments)
            End If
            If ps.nColorMode <> ITaskProc.EPrinterColorMode.AsInPrinter Then
                po.PrintColorType = If(ps.nColorMode = ITaskProc.EPrinterColorMode.Grayscale, Constants.PpPrintColorType.ppPrintBlackAndWhite, Constants.PpPrintColorType.ppPrintColor)
            End If
            po.FitToPage = (ps.nScaleMode <> ITaskProc.EScaleMode.AsIs)
            ' A PPT.PrintNotes value other than these two leaves OutputType as stored in the
            ' presentation.
            Select Case CType(m_LoadingSettings.GetValue("PPT.PrintNotes"), ITaskProc.EPPTNotesMode)
                Case ITaskProc.EPPTNotesMode.pptPrintNotes
                    po.OutputType = Constants.PpPrintOutputType.ppPrintOutputNotesPages
                Case ITaskProc.EPPTNotesMode.pptSkipNotes
                    po.OutputType = Constants.PpPrintOutputType.ppPrintOutputSlides
            End Select
            po.RangeType = ppPrintSlideRange
            ' Clearing first removes ranges already stored in the presentation, so only the runs
            ' added below are printed.
            po.Ranges.ClearAll()
            ' The ranges take slide numbers, which start at the presentation's first slide number.
            For Each run As CRange In CCOMHelper.GetPageRuns(lstPages)
                ' Runs hold slide indexes, so the run 2 to 4 in a deck whose first slide number is
                ' 10 adds the range 11 to 13.
                po.Ranges.Add(pptDoc.Slides.Item(run.m_nFirst).SlideNumber, pptDoc.Slides.Item(run.m_nLast).SlideNumber)
            Next
            pptDoc.PrintOut()
            ' For example, 4 selected slides with 2 copies gives 8, whether slides or notes pages
            ' were printed. On failure the value stays 0.
            dataExchange.nPrintedPages = lstPages.Count * ps.nCopies
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CPowerPointHelper.PrintFileInternal('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            dataExchange.bCanTryAnotherHelper = True
            Return Utils.RC.PrintError
        End Try
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' AddressOf resolves to the private overload whose signature matches FileProcessingFunc, not
    ''' to this public method of the same name.
    ''' </summary>
    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    ''' <summary>
    ''' Fills the helper description only for document info, conversion and both print procedures.
    ''' Any other procedure gives UnsupportedFeature and leaves dataExchange unchanged.
    ''' </summary>
    Public Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.PrintInGrayscale
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.PowerPoint}
                If dataExchange.checkInstalledApps Then
                    Dim aii As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.PowerPoint)
                    If IsNothing(aii) OrElse aii.status <> Utils.AppStatus.CanUsed Then
                        Return Utils.RC.ApplicationIsNotInstalled
                    End If
                    dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Ppt}
                    ' AndAlso binds tighter than Or, so the test reads: version above 12.0, or
                    ' exactly 12.0 with service pack 2 or later. For example, 14.0 passes, 12.0
                    ' SP1 fails and 12.0 SP2 passes. A failing version leaves dstFilesList unset
                    ' and accepts only .ppt sources.
                    If New Version(12, 0) < aii.version _
                        Or New Version(12, 0) = aii.version _
                        AndAlso aii.servicePack >= 2 Then
                        dataExchange.srcFilesList.Add(ITaskProc.EFileType.PptX)
                        dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.PptX, ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}
                    End If
                Else
                    ' Without the installation check, both source formats and all three outputs
                    ' are reported.
                    dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.PptX, ITaskProc.EFileType.Ppt}
                    dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.PptX, ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}
                End If
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

End Class
