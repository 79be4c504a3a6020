' Lists, downloads and uploads files over SFTP with the Rebex library, reporting progress and
' allowing cancellation through the inherited callback mechanism. Each public operation resets the
' shared progress record m_cbData and opens a fresh client through Connect, which sets the
' license, chooses a login method and subscribes to transfer events. It then walks its items,
' making one page callback per item, and disposes the client in a Finally block. During downloads
' and uploads the transfer event appends each finished file to m_saOutFilesList, which is copied
' into the caller's result list only after the whole run returns normally.
Imports Rebex.Net
Imports Rebex.IO
Imports Utils
Imports ITaskProc

''' <summary>
''' Holds per-operation state in fields, so one instance serves one operation at a time.
''' </summary>
Friend Class CSFTPHelper
    Inherits CHelperCallbackBase

    ''' <summary>
    ''' Comes from the global settings and stays Nothing when the constructor receives no settings.
    ''' </summary>
    Private m_sLogFilePath As String = Nothing
    ''' <summary>
    ''' Set by SetLicense so that the license key is assigned only once per instance.
    ''' </summary>
    Private m_bInitialized As Boolean = False
    ''' <summary>
    ''' Replaced with an empty list at the start of each download or upload, then filled by
    ''' client_TransferProgressChanged.
    ''' </summary>
    Private m_saOutFilesList As List(Of CFileData) = Nothing

#Region "Base implementation"
    ''' <summary>
    ''' Has no helper information to add, so it reports success without touching its arguments.
    ''' </summary>
    Public Overrides Function FillHelperInfo(appInfo As Utils.AppsInfo,
                                             dataExchange As CHelperInfo,
                                             ls As CLoadingSettings) As RC
        Return RC.OK
    End Function
#End Region

    ''' <summary>
    ''' The flag is set after the check, so the key is assigned on the first call only and later
    ''' calls do nothing.
    ''' </summary>
    Private Sub SetLicense()
        If Not m_bInitialized Then
            Rebex.Licensing.Key = CRebexHelper.m_sLicenseKey
        End If
        m_bInitialized = True
    End Sub

    ''' <summary>
    ''' Each operation disposes its own client, so there is nothing to release here.
    ''' </summary>
    Public Overrides Sub Dispose()
        ' NOP
    End Sub

    ''' <summary>
    ''' A Nothing settings object leaves both the log path and the callback as Nothing.
    ''' </summary>
    Public Sub New(gs As CGlobalSettings)
        m_sLogFilePath = If(gs Is Nothing, Nothing, gs.m_sLogFilePath)
        m_Callback = If(gs Is Nothing, Nothing, gs.Callback)
    End Sub

    ''' <summary>
    ''' Handles every progress event. When a file finishes, it records that file's target path and
    ''' byte count, with Date.MinValue as the time. It then reports the Alive stage whatever the
    ''' state, so the caller sees activity during a long transfer.
    ''' </summary>
    Private Sub client_TransferProgressChanged(sender As Object, e As SftpTransferProgressChangedEventArgs)
        If (Rebex.IO.TransferProgressState.FileTransferred = e.TransferState) Then
            Dim sFilePath As String = e.TargetPath
            m_saOutFilesList.Add(New CFileData(sFilePath,
                                               e.CurrentFileBytesTransferred,
                                               Date.MinValue, Nothing))
        End If
        m_cbData.ps = CDataCallback.EProcStage.Alive
        CHelperCallbackBase.CallbackHandler(m_Callback, m_cbData)
    End Sub

    ''' <summary>
    ''' Problems are only logged, and the handler does not change the outcome of the transfer.
    ''' </summary>
    Private Sub client_ProblemDetected(sender As Object, e As SftpProblemDetectedEventArgs)
        CLogging.ErrorMsgToLog(m_sLogFilePath, "Problem detected in process of transfering file: '" & e.RemotePath & "' -> '" & e.LocalPath & "'. Exceprion message: " & e.Exception.Message)
    End Sub

    ''' <summary>
    ''' The client is returned ByRef as soon as it is created, so the caller can dispose it even
    ''' when connecting or logging in fails later. Any exception stores its message in
    ''' loginErrorDetails and returns ConnectFailed.
    ''' </summary>
    Public Function Connect(dataExchange As SFTP_DataExchange, ByRef sftpClient As Sftp) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSFTPHelper.Connect() entry")
        Call SetLicense()

        Try
            sftpClient = New Sftp()
            sftpClient.Settings.MultiFileMoveMode = dataExchange.nMoveMode
            Dim nServerPort As Integer = dataExchange.nServerPort
            ' Only negative ports mean the default. For example, -1 becomes 22, while 0 is passed
            ' through unchanged.
            If nServerPort < 0 Then nServerPort = 22
            sftpClient.Connect(dataExchange.sHostName, nServerPort)
            Dim sfpf As TaskProcessor.Communicator.Tp_FtpSettings = dataExchange.fts
            ' Without FTP settings, the login always uses user name and password.
            If Not IsNothing(sfpf) Then
                Select Case sfpf.authentication
                    Case TaskProcessor.Communicator.Tp_FtpSettings.SFtpAuthentication.PasswordOrKey
                        sftpClient.Login(dataExchange.sUserName, dataExchange.sPassword)
                    Case TaskProcessor.Communicator.Tp_FtpSettings.SFtpAuthentication.KeyAndPassword
                        Dim userKey As Rebex.Net.SshPrivateKey = New Rebex.Net.SshPrivateKey(sfpf.keyFile, sfpf.keyFilePassword)
                        sftpClient.Login(dataExchange.sUserName, dataExchange.sPassword, userKey)
                    Case TaskProcessor.Communicator.Tp_FtpSettings.SFtpAuthentication.KeyOnly
                        Dim userKey As Rebex.Net.SshPrivateKey = New Rebex.Net.SshPrivateKey(sfpf.keyFile, sfpf.keyFilePassword)
                        sftpClient.Login(dataExchange.sUserName, userKey)
                    ' An unknown authentication value returns ConnectFailed with no
                    ' loginErrorDetails, leaving an already connected client for the caller to
                    ' dispose.
                    Case Else
                        Return RC.ConnectFailed
                End Select
            Else
                sftpClient.Login(dataExchange.sUserName, dataExchange.sPassword)
            End If

            ' Subscribe to notifications
            AddHandler sftpClient.TransferProgressChanged, AddressOf client_TransferProgressChanged
            ' Handlers are attached only after a successful login, once for each new client.
            AddHandler sftpClient.ProblemDetected, AddressOf client_ProblemDetected
        Catch ex As Exception
            dataExchange.loginErrorDetails = ex.Message
            CLogging.ErrorMsgToLog(m_sLogFilePath, String.Format("Unable to create SFTP client: {0}", ex.Message))
            Return RC.ConnectFailed
        End Try
        Return RC.OK
    End Function

    ''' <summary>
    ''' Changes into sActualDir, lists it, and recurses into subdirectories by their bare names,
    ''' which resolve relative to the directory just entered. Each level adds a grain sized by its
    ''' entry count and makes one page callback per entry. Returns Cancel if the callback stops the
    ''' run, and FtpError if the directory cannot be entered.
    ''' </summary>
    Private Function GetItems(client As Sftp, sActualDir As String, ByRef itemsList As List(Of CFTPItemData), bRecurseSubFolders As Boolean) As RC
        Dim sCurrentDir As String = client.GetCurrentDirectory()
        Try
            client.ChangeDirectory(sActualDir)
        Catch ex As Exception
            Return RC.FtpError
        End Try
        Dim lst As SftpItemCollection = client.GetList()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetFilesList, .duration = 1})
        If Not StartGrainCallback(m_Callback, m_cbData, lst.Count) Then Return RC.Cancel
        For Each it As SftpItem In lst
            ' at each loop we process a single item, regardless item type
            If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1) Then Return RC.Cancel

            ' The later checks win. An entry reported as both a directory and a link ends up as
            ' isLink, so it is not recursed into.
            Dim itType As EFTPItemType = EFTPItemType.Unknown
            If it.IsDirectory Then itType = EFTPItemType.isDirectory
            If it.IsFile Then itType = EFTPItemType.isFile
            If it.IsLink Then itType = EFTPItemType.isLink
            ' A missing write time falls back to the default Date before the UTC conversion.
            Dim ftpItem As New CFTPItemData() With {.sName = it.Name, .nLength = it.Length, .dt = it.LastWriteTime.GetValueOrDefault().ToUniversalTime(), .nType = itType}
            If (bRecurseSubFolders And itType = EFTPItemType.isDirectory) Then
                ftpItem.subitemsList = New List(Of CFTPItemData)()
                Dim ec As RC = GetItems(client, it.Name, ftpItem.subitemsList, bRecurseSubFolders)
                If ec <> RC.OK Then
                    Return ec
                End If
            End If
            ' A directory is added only after its subitems were filled successfully. If its
            ' recursion fails, neither the directory nor the rest of the list is added.
            itemsList.Add(ftpItem)
        Next

        ' restore current directory
        client.ChangeDirectory(sCurrentDir)
        Return RC.OK
    End Function

    ''' <summary>
    ''' Clears the caller's list, connects, lists the requested directory (recursively if asked) and
    ''' disconnects. Every exception is reported as ConnectFailed.
    ''' </summary>
    Public Function GetFTPItemsList(ByRef dataExchange As SFTP_ItemsList_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSFTPHelper.GetFTPItemsList() entry")

        dataExchange.itemsList.Clear()

        m_cbData = New CDataCallback()
        Using callbackHolder As New CDocumentCallbackHolder(m_Callback, m_cbData)
            Dim client As Sftp = Nothing
            Try
                Dim ec As RC = Connect(dataExchange, client)
                If ec <> RC.OK Then
                    Return ec
                End If

                ' Login successfull, execute client commands
                If String.IsNullOrEmpty(dataExchange.sActualDir) Then dataExchange.sActualDir = client.GetCurrentDirectory()
                ' An empty sActualDir was replaced with the server's current directory and written
                ' back, so the caller can see which directory was listed.
                ec = GetItems(client, dataExchange.sActualDir, dataExchange.itemsList, dataExchange.bRecurseSubFolders)
                If ec <> RC.OK Then
                    Return ec
                End If
                ' close connection
                client.Disconnect()

            Catch ex As Exception
                ' Exceptions from the listing itself also end up here, so they too are reported as
                ' ConnectFailed.
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.ConnectFailed
            Finally
                ' Runs on every exit path, including a failed listing and a failed connect that
                ' still produced a client.
                If Not client Is Nothing Then
                    client.Dispose()
                End If
            End Try
        End Using
        Return RC.OK
    End Function

    ''' <summary>
    ''' Downloads each item's mask into its own output folder, or into the common sOutFolder when
    ''' the item has none. The common folder is created before connecting, and failing to create it
    ''' returns CantCreateFolder without any network activity.
    ''' </summary>
    Public Function GetFTPItems(ByRef dataExchange As SFTP_Items_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSFTPHelper.GetFTPItems() entry")

        If Not Utils.Func.CreateFolder(dataExchange.sOutFolder) Then
            Return RC.CantCreateFolder
        End If

        ' fill filesdata list
        dataExchange.saOutFilesList.Clear()
        ' Must be set before Connect, because the transfer handler appends to it.
        m_saOutFilesList = New List(Of CFileData)()

        m_cbData = New CDataCallback()
        ' prepare callback structure
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})

        Using callbackHolder As New CDocumentCallbackHolder(m_Callback, m_cbData)
            ' begin file processing
            If Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, dataExchange.itemsList.Count) Then Return RC.Cancel

            Dim client As Sftp = Nothing
            Try
                Dim ec As RC = Connect(dataExchange, client)
                If ec <> RC.OK Then
                    Return ec
                End If

                ' Login successfull, execute client commands
                For Each ftpitem As CFTPItem In dataExchange.itemsList
                    If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1) Then Return RC.Cancel
                    ' Any value other than Overwrite or Skip keeps ThrowException, so an existing
                    ' local file raises an exception that the Catch turns into ConnectFailed.
                    Dim eoe As Rebex.IO.ActionOnExistingFiles = Rebex.IO.ActionOnExistingFiles.ThrowException
                    Select Case ftpitem.nOverwriteExistingFile
                        Case ExistingFileActions.Overwrite
                            eoe = Rebex.IO.ActionOnExistingFiles.OverwriteAll
                        Case ExistingFileActions.Skip
                            eoe = Rebex.IO.ActionOnExistingFiles.SkipAll
                    End Select

                    ' A per-item folder that cannot be created stops the whole run. Files already
                    ' downloaded by earlier items are then not reported.
                    If Not IsNothing(ftpitem.sOutFolder) Then If Not Utils.Func.CreateFolder(ftpitem.sOutFolder) Then Return RC.CantCreateFolder

                    ' Each file that finishes here passes through client_TransferProgressChanged,
                    ' which records its local target path.
                    client.Download(ftpitem.sMaskToFindItems,
                                           If(IsNothing(ftpitem.sOutFolder), dataExchange.sOutFolder, ftpitem.sOutFolder),
                                           ftpitem.nTraversalMode,
                                           ftpitem.nTransferMethod,
                                           eoe)
                Next

                ' close connection
                client.Disconnect()
            Catch ex As Exception
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.ConnectFailed
            Finally
                ' Runs on every exit path, including a stopped task pool, a failed download and a
                ' failed connect that still produced a client.
                If Not client Is Nothing Then
                    client.Dispose()
                End If
            End Try
        End Using
        ' Reached only when no Return fired inside the Using block. A new CFileData is built from
        ' each recorded entry.
        For Each fd As CFileData In m_saOutFilesList
            dataExchange.saOutFilesList.Add(New CFileData(fd))
        Next

        Return RC.OK
    End Function

    ''' <summary>
    ''' Works like GetFTPItems in the upload direction. Each item names a local mask and a server
    ''' directory, which is created on demand.
    ''' </summary>
    Public Function UploadSFTPItems(ByRef dataExchange As SFTP_UploadItems_DataExchange, ls As CLoadingSettings) As RC
        CLogging.SpannedMsgToLog(m_sLogFilePath, "CSFTPHelper.UploadSFTPItems() entry")
        dataExchange.saOutFilesList.Clear()
        m_saOutFilesList = New List(Of CFileData)()
        m_cbData = New CDataCallback()
        m_cbData.grains.Add(New CDataCallback.CGrain With {.pid = EProcID.GetDocInfo, .duration = 1})
        Using callbackHolder As New CDocumentCallbackHolder(m_Callback, m_cbData)
            If Not CHelperCallbackBase.StartGrainCallback(m_Callback, m_cbData, dataExchange.itemsList.Count) Then Return RC.Cancel
            Dim client As Sftp = Nothing
            Try
                Dim ec As RC = Connect(dataExchange, client)
                If ec <> RC.OK Then
                    Return ec
                End If
                For Each itData As CFTPUploadItem In dataExchange.itemsList
                    If Not CHelperCallbackBase.StartPageCallback(m_Callback, m_cbData, 1) Then Return RC.Cancel
                    Dim eoe As Rebex.IO.ActionOnExistingFiles = Rebex.IO.ActionOnExistingFiles.ThrowException
                    Select Case itData.nOverwriteExistingFile
                        Case ExistingFileActions.Overwrite
                            eoe = Rebex.IO.ActionOnExistingFiles.OverwriteAll
                        Case ExistingFileActions.Skip
                            eoe = Rebex.IO.ActionOnExistingFiles.SkipAll
                    End Select
                    ' A Nothing or empty server directory becomes the root, and this value is
                    ' written back into the item.
                    If (itData.sDirOnServer.IsNullOrEmpty()) Then itData.sDirOnServer = "/"
                    ' The root is never checked or created. Any other directory is created only
                    ' when DirectoryExists reports it missing.
                    If Not itData.sDirOnServer = "/" AndAlso Not client.DirectoryExists(itData.sDirOnServer) Then
                        client.CreateDirectory(itData.sDirOnServer)
                    End If
                    ' Each uploaded file reaches the transfer handler, which records its remote
                    ' target path.
                    client.Upload(itData.sMaskToFindLocalItems,
                                  itData.sDirOnServer,
                                  itData.nTraversalMode,
                                  itData.nTransferMethod,
                                  eoe)
                Next

                ' Disconnects only on the success path. Cancelled and failed runs rely on the
                ' Dispose in the Finally block.
                client.Disconnect()
            Catch ex As Exception
                ' Upload and directory-creation failures are also reported as ConnectFailed.
                CLogging.ErrorMsgToLog(m_sLogFilePath, ex.Message)
                Return RC.ConnectFailed
            Finally
                If Not client Is Nothing Then
                    client.Dispose()
                End If
            End Try
        End Using
        ' As in the download, the uploaded files are handed on only once every item succeeded.
        For Each fd As CFileData In m_saOutFilesList
            dataExchange.saOutFilesList.Add(New CFileData(fd))
        Next

        Return RC.OK
    End Function

End Class
