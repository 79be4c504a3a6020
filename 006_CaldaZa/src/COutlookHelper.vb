''' <summary>
''' Opens mail files (MSG, EML, ICS) in Outlook through COM ("Outlook.Application"). A message is
''' saved as a Word document (olDOC, with Outlook's own header block) in the helper folder and
''' converted by the Word helper; its pages are counted, checked for colour and printed through a PDF
''' made that way and handed to the PDF helper. Attachments are listed and saved from the item.
''' </summary>
Friend Class COutlookHelper
    Implements IDisposable

    ''' <summary>
    ''' ProgID for CreateObject. The server is late-bound, so every call on m_COMSrv and on the
    ''' items it opens is resolved at run time, and a missing member only shows up as an exception.
    ''' </summary>
    Private Const m_sCOMServerID As String = "Outlook.Application"

    Private m_sHelperFolder As String = Nothing
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Outlook application object. ProcessFile creates it on first use and keeps it while Ping
    ''' succeeds, so consecutive files share one instance.
    ''' </summary>
    Private m_COMSrv As Object = Nothing
    Private m_PDFHelper As CHelperBase = Nothing
    Private m_cdiHelper As CDIHelper = Nothing
    ''' <summary>
    ''' Each public entry point stores its settings here just before ProcessFile runs. The internal
    ''' functions read this field when they pass work to the Word and PDF helpers, so the settings
    ''' from the latest call are the ones in effect.
    ''' </summary>
    Private m_LoadingSettings As ITaskProc.CLoadingSettings = Nothing

    ''' <summary>
    ''' Nothing is started here. Outlook is created lazily by ProcessFile, and the Word helper is
    ''' fetched from cdi only when a message is exported.
    ''' </summary>
    Public Sub New(ByVal sHelperFolder As String, ByVal pdfHelper As CHelperBase, ByVal sLogFilePath As String, ByVal cdi As CDIHelper)
        m_sHelperFolder = sHelperFolder
        m_PDFHelper = pdfHelper
        m_sLogFilePath = sLogFilePath
        m_cdiHelper = cdi
    End Sub

    ''' <summary>
    ''' Outlook runs once per user session, so it is not quit here: only the reference is released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CCOMHelper.ReleaseCOMServer(m_COMSrv)
    End Sub

    ''' <summary>
    ''' Reading Version is a cheap round trip. If the cached server has gone away, the property
    ''' access throws and the instance is treated as dead, which leads ProcessFile to create a new
    ''' one.
    ''' </summary>
    Private Function Ping(ByVal appServer As Object) As Boolean
        If IsNothing(appServer) Then
            Return False
        End If
        Try
            ' The value itself is unused; only whether the call throws matters.
            Dim sVersion As Object = appServer.Version
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' On failure appServer is left as Nothing. The next Ping therefore fails again, and creation
    ''' is retried on the next call instead of being remembered as failed.
    ''' </summary>
    Private Function CreateCOMServer(ByVal sCOMServerID As String, ByRef appServer As Object) As Utils.RC
        appServer = Nothing
        Try
            appServer = CreateObject(sCOMServerID)
        Catch ex As Exception
            Return Utils.RC.COMServerCreationFailed
        End Try
        Return Utils.RC.Ok
    End Function

    Private Function OpenFile(ByVal sFile As String, ByRef mailItem As Object) As Utils.RC
        mailItem = Nothing
        Try
            ' OpenSharedItem on the MAPI namespace opens the file from its disk path.
            mailItem = m_COMSrv.GetNamespace("MAPI").OpenSharedItem(sFile)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.OpenFile('" & sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.BadOpen
        End Try
        ' A call can return without throwing and still give an unusable object. That case is
        ' reported as BadOpen, the same as an exception.
        If Not CCOMHelper.ValidateObject(mailItem) Then
            Return Utils.RC.BadOpen
        End If
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Taken ByRef so the caller's variable is cleared once the item is released.
    ''' </summary>
    Private Sub CloseDoc(ByRef mailItem As Object)
        If Not CCOMHelper.ValidateObject(mailItem) Then
            Return
        End If
        Try
            ' The item is closed with the discard option.
            mailItem.Close(olDiscard)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
        ' This is a separate Try, so the COM reference is still released and cleared when Close
        ' has failed.
        Try
            CCOMHelper.ReleaseCOMServer(mailItem)
            mailItem = Nothing
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.CloseDoc() throws an exception: '" & ex.Message & "'")
        End Try
    End Sub

    ''' <summary>
    ''' Converts the message with the Word helper into the settings' format: the message is saved as
    ''' a Word document in the helper folder first. The outputs are added to dataExchange.
    ''' </summary>
    Private Function ExportMessage(ByVal mailItem As Object, ByVal dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        ' The null-conditional makes a missing CDIHelper act like a missing Word helper. Both
        ' return NotInitialized before any file is written.
        Dim wordHelper As Object = m_cdiHelper?.GetHelper(ITaskProc.EHelperID.Word)
        If IsNothing(wordHelper) Then
            Return Utils.RC.NotInitialized
        End If
        ' The intermediate document goes in the helper folder and is named from the source file
        ' name with ".doc" added. CreateUnicueFileName applies the maximum path length.
        Dim sDocFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(m_sHelperFolder, CFileTools.GetFileName(dataExchange.sFile) & ".doc"), False, CFileTools.m_nMaxPathLen)
        Try
            mailItem.SaveAs(sDocFile, olDOC)
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.ExportMessage('" & sDocFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.FileConvertingFailed
        End Try
        ' The copy keeps the caller's save settings and names; only the source is the saved document.
        Dim wordData As New ITaskProc.Convert_DataExchange(dataExchange) With {.sFile = sDocFile, .helperID = ITaskProc.EHelperID.Word}
        ' Late-bound call. The Word helper reports its outputs in wordData.saOutFilesList, which
        ' is read below.
        Dim rc As Utils.RC = wordHelper.ConvertFile(wordData, m_LoadingSettings)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If
        ' Outputs are merged back by file name, so a name already in dataExchange's list is not
        ' added a second time. Each added entry is a new CFileData built from the Word helper's
        ' entry.
        For Each fd As ITaskProc.CFileData In wordData.saOutFilesList
            If Not dataExchange.saOutFilesList.Any(Function(x) x.m_sFileName = fd.m_sFileName) Then
                dataExchange.saOutFilesList.Add(New ITaskProc.CFileData(fd))
            End If
        Next
        Return rc
    End Function

    ''' <summary>
    ''' A PDF of the message in the helper folder, for the PDF helper to count, check or print.
    ''' </summary>
    Private Function ExportToHelperFolder(ByVal mailItem As Object, ByVal dataExchange As ITaskProc.CDataExchange, ByRef sPdfFile As String) As Utils.RC
        sPdfFile = Nothing
        ' This is a fresh exchange, not a copy of the caller's. The caller's page range, output
        ' folder and overwrite choice therefore never shape the helper PDF, which always covers
        ' all pages, goes to the helper folder and uses CreateNewFile.
        Dim pdfData As New ITaskProc.Convert_DataExchange() With {
            .sFile = dataExchange.sFile,
            .mw = dataExchange.mw.Clone(),
            .SaveSettings = New ITaskProc.CPDFSaveSettings() With {
                .sPageRange = "all",
                .sOutFolder = m_sHelperFolder,
                .nOverwriteExistingFile = ITaskProc.ExistingFileActions.CreateNewFile}}
        pdfData.mw.srcFilepath = dataExchange.sFile
        pdfData.mw.outFileNameTemplate = "{srcfilename}.{dstfileext}"
        Dim rc As Utils.RC = ExportMessage(mailItem, pdfData)
        If rc = Utils.RC.Ok Then
            ' Only the first output is used. With an empty list sPdfFile becomes Nothing, and the
            ' existence check turns an Ok result into FileConvertingFailed.
            sPdfFile = pdfData.saOutFilesList.FirstOrDefault()?.m_sFileName
            If Not CFileTools.IsFileExists(sPdfFile) Then
                rc = Utils.RC.FileConvertingFailed
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Nothing is cached between calls. Counting pages and then printing the same message opens it
    ''' and exports a new PDF each time.
    ''' </summary>
    Private Function CalculateTotalPagesQuantity(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim sPdfFile As String = Nothing
        Dim rc As Utils.RC = ExportToHelperFolder(mailItem, dataExchange, sPdfFile)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If
        ' The copy keeps the caller's info settings and swaps only the source for the helper PDF.
        ' Counts are copied back only on Ok, so on failure the caller's values stay as they were.
        Dim pdfData As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = sPdfFile}
        rc = m_PDFHelper.CalculateTotalPagesQuantity(pdfData, m_LoadingSettings)
        If rc = Utils.RC.Ok Then
            dataExchange.nPages = pdfData.nPages
        End If
        Return rc
    End Function

    Private Function CalculateColorPagesQuantity(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        Dim sPdfFile As String = Nothing
        Dim rc As Utils.RC = ExportToHelperFolder(mailItem, dataExchange, sPdfFile)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If
        Dim pdfData As New ITaskProc.GetInfo_DataExchange(dataExchange) With {.sFile = sPdfFile}
        rc = m_PDFHelper.CalculateColorPagesQuantity(pdfData, m_LoadingSettings)
        If rc = Utils.RC.Ok Then
            ' Colour and gray counts are copied back together, and only on success.
            dataExchange.nColorPages = pdfData.nColorPages
            dataExchange.nGrayPages = pdfData.nGrayPages
        End If
        Return rc
    End Function

    Private Function ConvertFileInternal(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.Convert_DataExchange) As Utils.RC
        ' This guard rejects save settings that have no file extension before Outlook writes
        ' anything.
        If IsNothing(CCommon.GetFileExt(dataExchange.SaveSettings)) Then
            Return Utils.RC.InvalidConversion
        End If
        ' Select Case on a Type compares with equality. A subclass of one of these settings types
        ' therefore does not match and falls through to InvalidConversion.
        Select Case dataExchange.SaveSettings.GetType()
            Case GetType(ITaskProc.CPDFSaveSettings), GetType(ITaskProc.CXPSSaveSettings), GetType(ITaskProc.CDOCXSaveSettings)
                Return ExportMessage(mailItem, dataExchange)
        End Select
        Return Utils.RC.InvalidConversion
    End Function

    ''' <summary>
    ''' The PDF helper prints the message's PDF with the job's print settings.
    ''' </summary>
    Private Function PrintFileInternal(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.Print_DataExchange) As Utils.RC
        Dim sPdfFile As String = Nothing
        Dim rc As Utils.RC = ExportToHelperFolder(mailItem, dataExchange, sPdfFile)
        If rc <> Utils.RC.Ok Then
            Return rc
        End If
        ' Unlike the counting paths, this new exchange shares the caller's mw and PrintSettings
        ' objects instead of cloning them. helperID names the Pdfium-based helper as the one to
        ' print.
        Dim pdfData As New ITaskProc.Print_DataExchange() With {
            .sFile = sPdfFile,
            .mw = dataExchange.mw,
            .PrintSettings = dataExchange.PrintSettings,
            .helperID = ITaskProc.EHelperID.PatagamesPdfium,
            .bStartNewPrintSession = dataExchange.bStartNewPrintSession}
        rc = m_PDFHelper.PrintFile(pdfData, m_LoadingSettings)
        ' The printed page count is copied back whatever rc is.
        dataExchange.nPrintedPages = pdfData.nPrintedPages
        Return rc
    End Function

    Private Function GetEmbeddedFilesList(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.GetInfo_DataExchange) As Utils.RC
        ' The list is cleared first so a repeated call does not pile up entries from an earlier
        ' run.
        dataExchange.saEmbeddedFilesList.Clear()
        Try
            For Each att As Object In mailItem.Attachments
                Dim sFileName As String = att.FileName
                ' Attachments with an empty or missing FileName are left out of the list.
                If Not String.IsNullOrEmpty(sFileName) Then
                    ' Outlook's Size is converted with CLng. Each entry gets its own clone of mw.
                    dataExchange.saEmbeddedFilesList.Add(New ITaskProc.CFileData(sFileName, CLng(att.Size), Nothing, dataExchange.mw.Clone, 0, DateTime.MinValue))
                End If
            Next
        Catch ex As Exception
            ' A failure partway through the loop returns BadFileList, but entries added before the
            ' failure stay in the list.
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.GetEmbeddedFilesList('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.BadFileList
        End Try
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Saves the attachments whose names pass the include and exclude masks into the output folder,
    ''' named by mw and made unique there.
    ''' </summary>
    Private Function ExtractEmbeddedFilesInternal(ByRef mailItem As Object, ByRef dataExchange As ITaskProc.Extract_DataExchange) As Utils.RC
        Try
            For Each att As Object In mailItem.Attachments
                Dim sFileName As String = att.FileName
                ' The masks are tested against the attachment's own name, before it is cleaned and
                ' renamed.
                If String.IsNullOrEmpty(sFileName) OrElse
                   Not CCommon.CheckFileByMasks(sFileName, dataExchange.saAttachmentFilesIncludeMasks, dataExchange.saAttachmentFilesExcludeMasks) Then
                    Continue For
                End If
                ' The name is cleaned first, and then mw builds the output name from the source
                ' path and that cleaned name.
                sFileName = dataExchange.mw.GetExtractedFilename(dataExchange.sFile, CFileTools.ClearFileName(sFileName))
                Dim sOutFile As String = CFileTools.CreateUnicueFileName(CFileTools.CombinePath(dataExchange.sOutFolder, sFileName), False, CFileTools.m_nMaxPathLen)
                ' An exception here stops the loop and returns ExtractEmbeddedFileListError. Files
                ' already saved stay on disk and stay in saExtractedFilesList.
                att.SaveAsFile(sOutFile)
                dataExchange.saExtractedFilesList.Add(New ITaskProc.CFileData(sOutFile, CFileTools.GetFileLength(sOutFile), Nothing, dataExchange.mw.Clone, 0, DateTime.MinValue))
            Next
        Catch ex As Exception
            CLogging.ErrorMsgToLog(m_sLogFilePath, "COutlookHelper.ExtractEmbeddedFiles('" & dataExchange.sFile & "') throws an exception: '" & ex.Message & "'")
            Return Utils.RC.ExtractEmbeddedFileListError
        End Try
        Return Utils.RC.Ok
    End Function

    ''' <summary>
    ''' Reuses one Outlook instance; bCanTryAnotherHelper is set when Outlook can't start or the file
    ''' can't be opened. The item is closed (discarding changes) whatever fpf returns.
    ''' </summary>
    Private Function ProcessFile(ByRef dataExchange As ITaskProc.CDataExchange, ByVal fpf As CCOMHelper.FileProcessingFunc) As Utils.RC
        Dim rc As Utils.RC
        ' The server is created only when there is no cached instance or the cached one no longer
        ' answers.
        If Not Ping(m_COMSrv) Then
            rc = CreateCOMServer(m_sCOMServerID, m_COMSrv)
            If rc <> Utils.RC.Ok Then
                ' Only a failure to start Outlook or to open the file sets this flag. A failure
                ' inside fpf leaves it unchanged.
                dataExchange.bCanTryAnotherHelper = True
                Return rc
            End If
        End If
        Dim mailItem As Object = Nothing
        rc = OpenFile(dataExchange.sFile, mailItem)
        If rc <> Utils.RC.Ok Then
            dataExchange.bCanTryAnotherHelper = True
            Return rc
        End If
        ' With no Catch, an exception from fpf still reaches the caller, but Finally closes and
        ' releases the item first.
        Try
            rc = fpf(mailItem, dataExchange)
        Finally
            CloseDoc(mailItem)
        End Try
        Return rc
    End Function

    Public Function CalculateTotalPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        ' AddressOf resolves to the private overload that takes the mail item, which is the form
        ' ProcessFile calls fpf with.
        Return ProcessFile(dataExchange, AddressOf CalculateTotalPagesQuantity)
    End Function

    Public Function CalculateColorPagesQuantity(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf CalculateColorPagesQuantity)
    End Function

    Public Function ConvertFile(ByRef dataExchange As ITaskProc.Convert_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ConvertFileInternal)
    End Function

    Public Function PrintFile(ByRef dataExchange As ITaskProc.Print_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf PrintFileInternal)
    End Function

    Public Function GetEmbeddedFilesList(ByRef dataExchange As ITaskProc.GetInfo_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        ' GetEmbeddedFilesList is resolved to its private overload in the same way.
        Return ProcessFile(dataExchange, AddressOf GetEmbeddedFilesList)
    End Function

    Public Function ExtractEmbeddedFiles(ByRef dataExchange As ITaskProc.Extract_DataExchange, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        m_LoadingSettings = ls
        Return ProcessFile(dataExchange, AddressOf ExtractEmbeddedFilesInternal)
    End Function

    ''' <summary>
    ''' This only reports what the helper offers. It never starts Outlook or Word.
    ''' </summary>
    Public Function FillHelperInfo(ByVal appInfo As Utils.AppsInfo, ByVal dataExchange As ITaskProc.CHelperInfo, ByVal ls As ITaskProc.CLoadingSettings) As Utils.RC
        Select Case dataExchange.procedureID
            Case ITaskProc.EProcID.GetDocInfo, ITaskProc.EProcID.ConvertFile, ITaskProc.EProcID.Print, ITaskProc.EProcID.ExtractEmbeddedFiles
                ' The message goes through Word, so both programs are needed.
                dataExchange.externalAppsIDs = New List(Of ITaskProc.EAppID) From {ITaskProc.EAppID.Outlook, ITaskProc.EAppID.Word}
                ' The check runs only when the caller asks for it. If either Outlook or Word is
                ' missing or not in a usable state, the whole query fails.
                If dataExchange.checkInstalledApps Then
                    For Each id As Utils.AppId In {Utils.AppId.Outlook, Utils.AppId.Word}
                        Dim ai As Utils.AppsInfo.AppItemInfo = appInfo.GetAppInfo(id)
                        If IsNothing(ai) OrElse ai.status <> Utils.AppStatus.CanUsed Then
                            Return Utils.RC.ApplicationIsNotInstalled
                        End If
                    Next
                End If
                ' Every procedure accepted above takes the same source types.
                dataExchange.srcFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Msg, ITaskProc.EFileType.Eml, ITaskProc.EFileType.EmlX, ITaskProc.EFileType.Ics}
                ' For extraction, no output formats or info modes are set, so those lists keep
                ' whatever values they already had.
                If dataExchange.procedureID <> ITaskProc.EProcID.ExtractEmbeddedFiles Then
                    dataExchange.dstFilesList = New List(Of ITaskProc.EFileType) From {ITaskProc.EFileType.Pdf, ITaskProc.EFileType.Xps, ITaskProc.EFileType.DocX}
                    dataExchange.getInfoMode = New List(Of ITaskProc.EGetInfoMode) From {ITaskProc.EGetInfoMode.GetPages}
                End If
                Return Utils.RC.Ok
            ' Any other procedure is reported as unsupported, and dataExchange is left unchanged.
            Case Else
                Return Utils.RC.UnsupportedFeature
        End Select
    End Function

End Class
