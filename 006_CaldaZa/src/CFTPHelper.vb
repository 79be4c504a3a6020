Imports Utils
Imports ITaskProc
Imports System.IO
Imports System.Net.Mime.MediaTypeNames
Imports Rebex.Net
Imports Rebex.Security

''' <summary>
''' Runs FTP listing, download and upload through a Rebex Ftp client. Progress is reported through
''' the inherited m_Callback and m_cbData. Each public operation resets m_cbData, connects with
''' Connect, works through its items and reports them as callback grains and pages. It then
''' disconnects. Download and upload also gather the transferred files through the progress event
''' handler. The conversion, printing and signing overrides are not used for FTP work.
''' </summary>
Friend Class CFTPHelper
    Inherits CHelperCallbackBase

    ''' <summary>
    ''' Log target for every CLogging call in this class; stays Nothing when no settings were given.
    ''' </summary>
    Private m_sLogFilePath As String

    ''' <summary>
    ''' A Nothing settings object leaves both the log path and the callback as Nothing rather than
    ''' throwing.
    ''' </summary>
    Public Sub New(gs As CGlobalSettings)
        m_sLogFilePath = If(gs IsNot Nothing, gs.m_sLogFilePath, Nothing)
        m_Callback = If(gs IsNot Nothing, gs.Callback, Nothing)
    End Sub

    Public Overrides Function CalculateTotalPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function CalculateColorPagesQuantity(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetEmbeddedFilesList(ByRef dataExchange As GetInfo_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function ExtractEmbeddedFiles(ByRef dataExchange As Extract_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function ConvertFile(ByRef dataExchange As Convert_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function PrintFile(ByRef dataExchange As Print_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function CombineFilesList(ByRef dataExchange As Combine_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    Public Overrides Function SignFile(ByRef dataExchange As PDFSign_DataExchange, ls As CLoadingSettings) As RC
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Per-instance flag, so the global Rebex license key is assigned at most once per helper
    ''' object, on its first Connect.
    ''' </summary>
    Dim m_bInitialized As Boolean = False

    ''' <summary>
    ''' Writes the shared license key into Rebex.Licensing before any client is created; the flag is
    ''' set after the check, so later calls skip the assignment.
    ''' </summary>
    Private Sub SetLicense()
        If (Not m_bInitialized) Then
            Rebex.Licensing.Key = CRebexHelper.m_sLicenseKey
        End If

        m_bInitialized = True
    End Sub

    Public Overrides Sub Dispose()
    End Sub
    ''' <summary>
    ''' Builds a fresh client into the ByRef argument, applies SSL and move settings, connects, logs
    ''' in, sets the transfer mode and attaches both event handlers. Any exception becomes
    ''' RC.FtpError, with the message stored in loginErrorDetails for the caller. The caller owns
    ''' the client and must disconnect and dispose it. After a failure the argument may still hold a
    ''' client that was created but never connected.
    ''' </summary>
    Public Function Connect(dataExchange As FTP_DataExchange, ByRef ftpClient As Rebex.Net.Ftp) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CFTPHelper.Connect() entry")

        SetLicense()

        Try
            ftpClient = New Rebex.Net.Ftp()

            ftpClient.Settings.SslAcceptAllCertificates = dataExchange.bSslAcceptAllCertificates
            ftpClient.Settings.MultiFileMoveMode = dataExchange.nMoveMode

            Dim nPort As Integer = dataExchange.nServerPort

            ' Only negative ports fall back to 21: -1 becomes 21, while 0 or 990 are passed
            ' through unchanged.
            If (nPort < 0) Then
                nPort = 21 'default port for FTP client
            End If

            ' The server reply strings are only logged; a failed connect or login surfaces as an
            ' exception caught below.
            Dim sRes As String = ftpClient.Connect(dataExchange.sHostName, nPort, dataExchange.ssl)
            CLogging.SpannedMsgToLog(m_sLogFilePath, "Connection attempt result: " + sRes)

            sRes = ftpClient.Login(dataExchange.sUserName, dataExchange.sPassword)
            CLogging.SpannedMsgToLog(m_sLogFilePath, "Login attempt result: " + sRes)

            ftpClient.TransferMode = dataExchange.nTransferMode

            ' These handlers write into m_saOutFilesList and m_cbData of this instance, so both
            ' must be set before a transfer starts, as the download and upload methods do before
            ' connecting.
            AddHandler ftpClient.TransferProgressChanged, AddressOf client_TransferProgressChanged
            AddHandler ftpClient.ProblemDetected, AddressOf client_ProblemDetected

        Catch ex As Exception
            dataExchange.loginErrorDetails = ex.Message
            CLogging.ErrorMsgToLog(m_sLogFilePath, String.Format("Unable to create FTP client: {0}", ex.Message))
            Return RC.FtpError
        End Try

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Only logs the problem; it does not change the outcome of the transfer.
    ''' </summary>
    Private Sub client_ProblemDetected(ByVal sender As Object, ByVal e As FtpProblemDetectedEventArgs)
        CLogging.ErrorMsgToLog(m_sLogFilePath, "Problem detected in process of transfering file: '" & e.RemotePath & "' -> '" & e.LocalPath & "'. Exceprion message: " & e.Exception.Message)
    End Sub

    ''' <summary>
    ''' Adds nothing to the helper info and always reports success.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo, dataExchange As ITaskProc.CHelperInfo, ls As CLoadingSettings) As RC
        Return RC.Ok
    End Function

    ''' <summary>
    ''' Walks one server directory and fills itemsList, recursing into subdirectories when asked. It
    ''' changes into sActualDir, lists it and reports each entry as a callback page. It then returns
    ''' to the directory that was current on entry. That return happens only when the whole loop
    ''' succeeds. A timeout or a failed subfolder returns early and leaves the server in the deeper
    ''' directory.
    ''' </summary>
    Private Function GetItems(client As Ftp, sActualDir As String, ByRef itemsList As List(Of CFTPItemData), bRecurseSubFolders As Boolean) As RC
        ' Store the directory to which we should return after downloading the files.
        Dim activeDirectory As String = client.GetCurrentDirectory()
        ' Change the active directory on the server.
        Try
            ' A directory that cannot be entered yields RC.FtpError without a log entry.
            client.ChangeDirectory(sActualDir)
        Catch ex As Exception
            Return RC.FtpError
        End Try
        ' Get a list of items in the current server directory.
        Dim items As FtpItemCollection = client.GetList()
        ' Each visited directory appends its own grain, so a recursive walk of a root with two
        ' subfolders adds three grains, each sized by its own item count.
        m_cbData.grains.Add(New CDataCallback.CGrain() With {.pid = EProcID.GetFilesList, .duration = 1})

        If (Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, items.Count)) Then
            Return RC.PluginTimeout
        End If

        For Each item As FtpItem In items
            ' A False result from the callback means the host gave up waiting, which is reported
            ' as RC.PluginTimeout.
            If (Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1)) Then
                Return RC.PluginTimeout
            End If

            ' The checks run in order and the last true one wins; an entry reporting both
            ' IsDirectory and IsLink ends up as isLink and is therefore not recursed into.
            Dim SingleFTPItem As EFTPItemType = EFTPItemType.Unknown
            If (item.IsDirectory) Then SingleFTPItem = EFTPItemType.isDirectory
            If (item.IsFile) Then SingleFTPItem = EFTPItemType.isFile
            If (item.IsLink) Then SingleFTPItem = EFTPItemType.isLink

            ' A missing modification time becomes the default DateTime before conversion to UTC,
            ' not an error.
            Dim FTPItemData As CFTPItemData = New CFTPItemData With {
                .sName = item.Name,
                .nLength = item.Length,
                .dt = item.LastWriteTime.GetValueOrDefault().ToUniversalTime(),
                .nType = SingleFTPItem
            }
            ' item.Name is relative to the directory just entered. The child call returns to this
            ' directory on success, so the remaining siblings are still listed from the right
            ' place.
            If (bRecurseSubFolders And SingleFTPItem = EFTPItemType.isDirectory) Then 'if subfolder is detected and recurse subfolders option is set
                FTPItemData.subitemsList = New List(Of CFTPItemData)
                Dim res = GetItems(client, item.Name, FTPItemData.subitemsList, bRecurseSubFolders)
                If (res <> RC.Ok) Then
                    Return res
                End If
            End If
            ' A directory entry is appended after its subtree is complete, so every parent in the
            ' list holds fully filled subitems.
            itemsList.Add(FTPItemData)
        Next
        client.ChangeDirectory(activeDirectory)

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Lists a server folder, recursively when bRecurseSubFolders is set, into
    ''' dataExchange.itemsList. Earlier contents are cleared first. The client is disconnected and
    ''' disposed only on the success path; early returns skip that.
    ''' </summary>
    Public Function GetFTPItemsList(ByRef dataExchange As FTP_ItemsList_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CFTPHelper.GetFTPItemsList() entry")
        dataExchange.itemsList.Clear()
        m_cbData = New CDataCallback()

        ' The Using block disposes the holder on every Return inside it, including the error
        ' paths.
        Using New CDocumentCallbackHolder(Me.m_Callback, m_cbData)
            Try
                Dim client As Rebex.Net.Ftp = Nothing
                Dim res = Connect(dataExchange, client)
                If (RC.Ok <> res) Then
                    Return res
                End If
                ' An empty folder means the login directory: for example "" is replaced by
                ' whatever GetCurrentDirectory returns, and that value is written back for the
                ' caller.
                If (String.IsNullOrEmpty(dataExchange.sActualDir)) Then
                    dataExchange.sActualDir = client.GetCurrentDirectory()
                End If
                res = GetItems(client, dataExchange.sActualDir, dataExchange.itemsList, dataExchange.bRecurseSubFolders)
                If (res <> RC.Ok) Then
                    Return res
                End If
                Dim sRes As String = client.Disconnect()
                CLogging.SpannedMsgToLog(m_sLogFilePath, "Disconnecting result: " + sRes)
                client.Dispose()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.FtpError
            End Try
        End Using

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Downloads each mask in itemsList into a local folder and returns the files actually
    ''' received. The output list is rebuilt from m_saOutFilesList, which the progress handler fills
    ''' during the transfers. One grain covers the whole job, with one page per item.
    ''' </summary>
    Public Function GetFTPItems(ByRef dataExchange As FTP_Items_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CFTPHelper.GetFTPItems() entry")
        If (Not FSExtensions.TryCreateDirectory(dataExchange.sOutFolder)) Then
            Return RC.CantCreateOutputFolder
        End If

        dataExchange.saOutFilesList.Clear()
        m_saOutFilesList = New List(Of CFileData)
        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})

        Using New CDocumentCallbackHolder(Me.m_Callback, m_cbData)

            If (Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, dataExchange.itemsList.Count)) Then
                Return RC.PluginTimeout
            End If

            Try
                Dim client As Rebex.Net.Ftp = Nothing
                Dim returnCode = Connect(dataExchange, client)
                If (RC.Ok <> returnCode) Then
                    Return returnCode
                End If

                For Each FTPItem As CFTPItem In dataExchange.itemsList
                    If (Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1)) Then
                        Return RC.PluginTimeout
                    End If

                    ' Rename is the default; only Overwrite and Skip change it, so any other
                    ' setting renames the incoming file.
                    Dim existType As Rebex.IO.ActionOnExistingFiles = Rebex.IO.ActionOnExistingFiles.Rename

                    Select Case (FTPItem.nOverwriteExistingFile)
                        Case ITaskProc.ExistingFileActions.Overwrite
                            existType = Rebex.IO.ActionOnExistingFiles.OverwriteAll
                        Case ITaskProc.ExistingFileActions.Skip
                            existType = Rebex.IO.ActionOnExistingFiles.Skip
                    End Select

                    ' An item-level folder overrides the shared one and must be creatable; Nothing
                    ' falls back to sOutFolder, which was already created at entry.
                    If (Not IsNothing(FTPItem.sOutFolder) AndAlso Not FSExtensions.TryCreateDirectory(FTPItem.sOutFolder)) Then
                        Return RC.CantCreateOutputFolder
                    End If

                    client.Download(FTPItem.sMaskToFindItems, If(IsNothing(FTPItem.sOutFolder), dataExchange.sOutFolder, FTPItem.sOutFolder), FTPItem.nTraversalMode, FTPItem.nTransferMethod, existType)
                Next
                Dim sRes As String = client.Disconnect()
                CLogging.SpannedMsgToLog(m_sLogFilePath, sRes)
                client.Dispose()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.FtpError
            End Try

        End Using

        ' Copies are returned, so the caller's list does not share CFileData objects with the
        ' collecting field that the next transfer resets.
        For Each f As CFileData In m_saOutFilesList
            dataExchange.saOutFilesList.Add(New CFileData(f))
        Next

        Return RC.Ok
    End Function

    ''' <summary>
    ''' Collects transferred files for the current download or upload; reset at the start of each.
    ''' </summary>
    Private m_saOutFilesList As List(Of CFileData) = Nothing

    ''' <summary>
    ''' Every progress event marks the job Alive and forwards it to the host callback. Only a
    ''' FileTransferred event adds an entry. For example, finishing a 2048-byte file records its
    ''' local or remote target path with length 2048.
    ''' </summary>
    Private Sub client_TransferProgressChanged(sender As Object, e As FtpTransferProgressChangedEventArgs)
        If (Rebex.IO.TransferProgressState.FileTransferred = e.TransferState) Then
            Dim sTransferedFileName As String = e.TargetPath
            m_saOutFilesList.Add(New CFileData(sTransferedFileName, e.CurrentFileBytesTransferred, Nothing, Nothing, Nothing, Nothing))
        End If

        m_cbData.ps = CDataCallback.EProcStage.Alive

        CHelperCallbackBase.CallbackHandler(m_Callback, m_cbData)
    End Sub

    ''' <summary>
    ''' Uploads each local mask into a server folder and returns the files sent, collected as for
    ''' downloads. The Finally clause disposes the client on every exit from the Try, including the
    ''' early Returns inside it.
    ''' </summary>
    Public Function UploadFTPItems(ByRef dataExchange As FTP_UploadItems_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CFTPHelper.UploadFTPItems() entry")

        dataExchange.saOutFilesList.Clear()
        m_saOutFilesList = New List(Of CFileData)
        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})

        Using New CDocumentCallbackHolder(Me.m_Callback, m_cbData)
            If (Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, dataExchange.itemsList.Count)) Then
                ' This return comes before any client exists, so there is nothing to dispose.
                Return RC.PluginTimeout
            End If
            Dim client As Rebex.Net.Ftp = Nothing
            Try
                Dim returnCode = Connect(dataExchange, client)
                If (RC.Ok <> returnCode) Then
                    Return returnCode
                End If
                For Each FTPItem As CFTPUploadItem In dataExchange.itemsList
                    If (Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1)) Then
                        Return RC.PluginTimeout
                    End If

                    Dim existType As Rebex.IO.ActionOnExistingFiles = Rebex.IO.ActionOnExistingFiles.Rename

                    Select Case (FTPItem.nOverwriteExistingFile)
                        Case ITaskProc.ExistingFileActions.Overwrite
                            existType = Rebex.IO.ActionOnExistingFiles.OverwriteAll
                        Case ITaskProc.ExistingFileActions.Skip
                            existType = Rebex.IO.ActionOnExistingFiles.Skip
                    End Select

                    ' An empty or Nothing folder means the server root, and "/" is written back
                    ' into the item itself.
                    If (Logging.StringExtensions.IsNullOrEmpty(FTPItem.sDirOnServer)) Then
                        FTPItem.sDirOnServer = "/"
                    End If

                    ' The root is never checked or created; any other folder is created only when
                    ' DirectoryExists reports it missing.
                    If (FTPItem.sDirOnServer <> "/" AndAlso Not client.DirectoryExists(FTPItem.sDirOnServer)) Then
                        client.CreateDirectory(FTPItem.sDirOnServer)
                    End If
                    client.Upload(FTPItem.sMaskToFindLocalItems, FTPItem.sDirOnServer, FTPItem.nTraversalMode, FTPItem.nTransferMethod, existType)

                Next
                Dim sRes As String = client.Disconnect()
                CLogging.SpannedMsgToLog(m_sLogFilePath, sRes)
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.FtpError
            Finally
                ' The null-conditional call covers the case where Connect threw before it could
                ' assign the client.
                client?.Dispose()
            End Try
        End Using

        ' As with downloads, copies of the collected entries are returned rather than the field's
        ' own objects.
        For Each f As CFileData In m_saOutFilesList
            dataExchange.saOutFilesList.Add(New CFileData(f))
        Next

        Return RC.Ok
    End Function

End Class
