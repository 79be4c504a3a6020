''' <summary>
''' Drives Microsoft Project through COM ("MSProject.Application"). It opens project files read-only,
''' exports them to PDF or XPS, and counts and prints their pages through a PDF exported to the helper
''' folder and handed to the PDF helper.
''' </summary>
Friend Class CProjectHelper
    Implements IDisposable

    Private Const m_sCOMServerID As String = "MSProject.Application"

    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Holds the Project instance between calls. ProcessFile creates it on first use, and Dispose
    ''' quits and releases it.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_PDFHelper As CHelperBase = Nothing
    ''' <summary>
    ''' Set by each public entry point before ProcessFile runs. The internal callbacks read it
    ''' later, when they hand the exported PDF to the PDF helper.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal gs As ITaskProc.CGlobalSettings)
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        ' A Nothing gs is accepted and leaves the log path Nothing.
        m_sLogFilePath = gs?.m_sLogFilePath
    End Sub

    ''' <summary>
    ''' Quits without saving; failures are swallowed, so Dispose never throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(m_COMSrv) Then
            Try
                ' Quitting before the release stops Project from asking to save any project still
                ' open.
                m_COMSrv.Quit(projDoNotSave)
            Catch ex As Exception
            End Try
            Try
                CCOMHelper.ReleaseCOMServer(m_COMSrv)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads Version as a cheap liveness probe. If the instance has exited or been disconnected,
    ''' the property access throws and ProcessFile starts a new server.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        End If
        Try
            Dim sVersion As Object = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing
        Try
            ' The server is created late-bound, so every later member call on appServer and
            ' m_COMSrv is resolved only at run time.
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try
        ' Both settings share one Try, so if setting Visible throws then DisplayAlerts is never
        ' set, yet creation still counts as Ok.
        Try
            ' No window and no prompts: an unattended server must not wait on a dialog.
            appServer.Visible = False
            appServer.DisplayAlerts = False
        Catch ex As Exception
        End Try
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Opens the file read-only, without its auto macros and with the resource pool read-only;
    ''' the opened project becomes the active one, which the export works on.
    ''' </summary>
    Private Function OpenFile(ByVal sFile As String, ByVal saPassword As HashSet(Of String), ByRef projDoc As Object) As Utils.RC
        projDoc = Nothing
        Try
            Dim bOpened As Boolean
            ' Only one password from the set is passed to Project, and the remaining ones are not
            ' tried.
            If IsNothing(saPassword) OrElse Not saPassword.Any() Then
                bOpened = m_COMSrv.FileOpenEx(Name:=sFile, ReadOnly:=True, NoAuto:=True, OpenPool:=projPoolReadOnly)
            Else
                bOpened = m_COMSrv.FileOpenEx(Name:=sFile, ReadOnly:=True, NoAuto:=True, OpenPool:=projPoolReadOnly, Password:=saPassword.First())
            End If
            If bOpened Then
                ' FileOpenEx reports success as a Boolean rather than returning the project, so
                ' the document is taken from ActiveProject immediately after opening.
                projDoc = m_COMSrv.ActiveProject
            End If
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.BadOpen
        End Try
        ' This also catches a False from FileOpenEx, because projDoc then stays Nothing.
        If Not CCOMHelper.ValidateObject(projDoc) Then
            Return Utils.RC.BadOpen
        End If
        Return Utils.RC.Ok
    End Function

    Private Sub CloseDoc(ByRef projDoc As Object)
        If Not CCOMHelper.ValidateObject(projDoc) Then
            Return
        End If
        Try
            ' FileCloseEx closes the active project rather than projDoc itself, so this relies on
            ' the opened file still being the active one.
            m_COMSrv.FileCloseEx(projDoNotSave)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
        Try
            ' The document reference is released and cleared even when closing failed, and its
            ' failure is only logged.
            CCOMHelper.ReleaseCOMServer(projDoc)
            projDoc = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    ''' <summary>
    ''' Exports the active project (nFileType projPDF or projXPS; bArchive asks for PDF/A).
    ''' </summary>
    Private Function Export(ByVal sOutFile As String, ByVal nFileType As Integer, ByVal bArchive As Boolean) As Utils.RC
        Try
            ' FileName, FileType, IncludeDocumentProperties, IncludeDocumentMarkup, ArchiveFormat
            m_COMSrv.DocumentExport(sOutFile, nFileType, True, False, bArchive)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "CProjectHelper.Export('" & sOutFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.FileConvertingFailed
        End Try
        ' DocumentExport gives no result of its own, so the output file's existence is what
        ' decides success.
        Return If(CFileTools.IsFileExists(sOutFile), Utils.RC.Ok, Utils.RC.FileConvertingFailed)
    End Function

    ''' <summary>
    ''' A PDF of the project in the helper folder, for the PDF helper to count or print.
    ''' </summary>
    Private Function ExportToHelperFolder(ByVal sFile As String, ByRef sPdfFile As String) As Utils.RC
        ' A unique name in the helper folder keeps repeated exports of files with the same name
        ' from overwriting each other.
        sPdfFile = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(sFile) & ".pdf"), False, CFileTools.m_nMaxPathLen)
        Return Export(sPdfFile, projPDF, False)
    End Function

    Private Function CalculateTotalPagesQuantity(ByRef projDoc As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim sPdfFile As String = Nothing
        ' Page counts come from the PDF produced by Project, not from the project itself, so the
        ' count matches what an export would print.
        Dim nRC As Utils.RC = ExportToHelperFolder(dataExchange.sFile, sPdfFile)
        If nRC <> Utils.RC.Ok Then
            Return nRC
        End If
        ' The copy keeps the caller's other settings and only redirects sFile to the exported PDF.
        ' nPages is copied back only on Ok, so on failure the caller's value stays as it was.
        Dim pdfData As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = sPdfFile}
        nRC = m_PDFHelper.CalculateTotalPagesQuantity(pdfData, m_LoadingSettings)
        If nRC = Utils.RC.Ok Then
            dataExchange.nPages = pdfData.nPages
        End If
        Return nRC
    End Function

    Private Function ConvertFileInternal(ByRef projDoc As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        Dim sOutFileExt As String = CCommon.GetFileExt(dataExchange.SaveSettings)
        If IsNothing(sOutFileExt) Then
            Return Utils.RC.InvalidConversion
        End If
        Dim nFileType As Integer
        Dim bArchive As Boolean = False
        ' Matching on exact runtime types means a subclass of either settings type falls through
        ' to Case Else and returns InvalidConversion.
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings)
                nFileType = projPDF
                ' PDF/A archive format is requested only when the PDF type is pdfa, and XPS output
                ' never uses it.
                bArchive = (ITaskProc.PDFType.pdfa = dataExchange.SaveSettings.nPDFType)
            Case GetType(ITaskProc.CXPSSaveSettings)
                nFileType = projXPS
            Case Else
                Return Utils.RC.InvalidConversion
        End Select
        ' Only the overwrite mode, source file, extension and output folder here come from the
        ' job.
        Dim pgi As New CPathGeneratorInfo(dataExchange.SaveSettings.nOverwriteExistingFile, dataExchange.sFile, sOutFileExt, 0, dataExchange.SaveSettings.sOutFolder, 0, "")
        Dim sOutFile As String = Nothing
        ' When no path is generated, the file is listed with length 0 and nothing is exported.
        If Not CCommon.GenerateFilePath(pgi, m_sLogFilePath, dataExchange.mw, sOutFile, CFileTools.m_nMaxPathLen) Then
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, 0, Nothing, dataExchange.mw.Clone, 0, Nothing))
            ' This case still returns Ok, so the caller treats it as a successful conversion.
            Return Utils.RC.Ok
        End If
        Dim nRC As Utils.RC = Export(sOutFile, nFileType, bArchive)
        If nRC = Utils.RC.Ok Then
            ' The length recorded is the size of the file Project actually wrote.
            dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, Nothing))
        End If
        Return nRC
    End Function

    ''' <summary>
    ''' The PDF helper prints the exported PDF with the job's print settings (printer, range,
    ''' copies, trays, ...); its printed page count comes back.
    ''' </summary>
    Private Function PrintFileInternal(ByRef projDoc As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        Dim sPdfFile As String = Nothing
        Dim nRC As Utils.RC = ExportToHelperFolder(dataExchange.sFile, sPdfFile)
        If nRC <> Utils.RC.Ok Then
            Return nRC
        End If
        ' A new exchange object is built rather than copied, so only these five fields reach the
        ' PDF helper.
        Dim pdfData As New ITaskProc.Print_DataExchange() With {
            .sFile = sPdfFile,
            .mw = dataExchange.mw,
            .PrintSettings = dataExchange.PrintSettings,
            .helperID = ITaskProc.EHelperID.PatagamesPdfium,
            .bStartNewPrintSession = dataExchange.bStartNewPrintSession}
        nRC = m_PDFHelper.PrintFile(pdfData, m_LoadingSettings)
        ' The printed-page count is copied back whatever nRC is, unlike the page count in
        ' CalculateTotalPagesQuantity, which is copied only on Ok.
        dataExchange.nPrintedPages = pdfData.nPrintedPages
        Return nRC
    End Function

    ''' <summary>
    ''' Reuses one Project instance across files; bCanTryAnotherHelper is set when Project can't
    ''' start or the file can't be opened. The document is closed whatever fpf returns.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim nRC As Utils.RC
        ' An instance that still answers is reused, and a dead or never-created one is replaced
        ' before the file is opened.
        If Not Ping(m_COMSrv) Then
            nRC = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If nRC <> Utils.RC.Ok Then
                dataExchange.bCanTryAnotherHelper = True
                Return nRC
            End If
        End If
        Dim projDoc As Object = Nothing
        nRC = OpenFile(dataExchange.sFile, dataExchange.saPassword, projDoc)
        If nRC <> Utils.RC.Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Return nRC
        End If
        ' The Finally also closes the document when fpf throws, after which the exception still
        ' propagates to the caller.
        Try
            nRC = fpf(projDoc, dataExchange)
        Finally
            CloseDoc(projDoc)
        End Try
        Return nRC
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        ' AddressOf binds the private overload that takes the opened document, because that
        ' overload matches the delegate's shape. This public overload has a different parameter
        ' list.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print
                ' externalAppsIDs is filled before the installed check, so it is set even when the
                ' method returns ApplicationIsNotInstalled.
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.MsProject}
                If dataExchange.checkInstalledApps Then
                    Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(Utils.AppId.MsProject)
                    ' An app missing from appInfo is treated the same way as one whose status is
                    ' not CanUsed.
                    If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
                        Return Utils.RC.ApplicationIsNotInstalled
                    End If
                End If
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Mpp}
                dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps}
                dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                Return Utils.RC.Ok
            Case Else
                ' Any procedure other than the three listed here reports UnsupportedFeature.
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

End Class
