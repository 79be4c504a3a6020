' Stand-in for Rebex.Net.Ftp and the types around it, with the members that CFTPHelper calls. The
' FTP/FTPS session is FluentFTP's FtpClient; multi-file Download/Upload is Rebex.IO.MultiFileTransfer.
Imports System.Collections.ObjectModel
Imports System.Net
Imports FluentFTP
Imports FluentFTP.Exceptions
Imports Rebex.IO

Namespace Rebex.Net

    ''' <summary>Numbered as the engine's EFtpTransferMode.</summary>
    Public Enum FtpTransferMode
        Stream = 1
        Zlib = 2
        Block = 3
    End Enum

    Public Class FtpSettings
        Public Property SslAcceptAllCertificates As Boolean
        Public Property MultiFileMoveMode As MoveMode = MoveMode.All
    End Class

    Public Class FtpItem
        Friend Sub New(item As FtpListItem)
            Name = item.Name
            Length = item.Size
            If item.Modified <> DateTime.MinValue Then LastWriteTime = item.Modified
            IsDirectory = item.Type = FtpObjectType.Directory
            IsFile = item.Type = FtpObjectType.File
            IsLink = item.Type = FtpObjectType.Link
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Length As Long
        Public ReadOnly Property LastWriteTime As DateTime?
        Public ReadOnly Property IsDirectory As Boolean
        Public ReadOnly Property IsFile As Boolean
        Public ReadOnly Property IsLink As Boolean
    End Class

    Public Class FtpItemCollection
        Inherits Collection(Of FtpItem)
    End Class

    Public Class FtpTransferProgressChangedEventArgs
        Inherits EventArgs

        Friend Sub New(state As TransferProgressState, targetPath As String, bytes As Long)
            TransferState = state
            Me.TargetPath = targetPath
            CurrentFileBytesTransferred = bytes
        End Sub

        Public ReadOnly Property TransferState As TransferProgressState
        Public ReadOnly Property TargetPath As String
        Public ReadOnly Property CurrentFileBytesTransferred As Long
    End Class

    Public Class FtpProblemDetectedEventArgs
        Inherits EventArgs

        Friend Sub New(remotePath As String, localPath As String, ex As Exception)
            Me.RemotePath = remotePath
            Me.LocalPath = localPath
            Exception = ex
        End Sub

        Public ReadOnly Property RemotePath As String
        Public ReadOnly Property LocalPath As String
        Public ReadOnly Property Exception As Exception
    End Class

    Public Class Ftp
        Implements IDisposable

        ''' <summary>FluentFTP's client, keeping the server's reply to the login.</summary>
        Private Class Connection
            Inherits FtpClient

            Public LoginReply As String

            Public Sub New(host As String, port As Integer, config As FtpConfig)
                MyBase.New(host, port, config, Nothing)
            End Sub

            Protected Overrides Sub Authenticate(userName As String, password As String, account As String)
                MyBase.Authenticate(userName, password, account)
                LoginReply = LastReply.Code & " " & LastReply.Message
            End Sub
        End Class

        Private Class Side
            Inherits RemoteSide

            Private ReadOnly m_client As FtpClient

            Public Sub New(client As FtpClient)
                m_client = client
            End Sub

            Public Overrides ReadOnly Property CurrentDirectory As String
                Get
                    Return m_client.GetWorkingDirectory()
                End Get
            End Property

            Public Overrides Function List(directory As String) As List(Of FileEntry)
                Dim result As New List(Of FileEntry)
                For Each item As FtpListItem In m_client.GetListing(directory)
                    If item.Name = "." OrElse item.Name = ".." Then Continue For
                    result.Add(New FileEntry With {.Name = item.Name, .Path = Combine(directory, item.Name),
                                                   .IsDirectory = item.Type = FtpObjectType.Directory, .Length = item.Size})
                Next
                Return result
            End Function

            Public Overrides Function Stat(path As String) As FileEntry
                If path = "/" OrElse m_client.DirectoryExists(path) Then
                    Return New FileEntry With {.Name = GetName(path), .Path = path, .IsDirectory = True}
                End If
                If m_client.FileExists(path) Then
                    Return New FileEntry With {.Name = GetName(path), .Path = path, .Length = m_client.GetFileSize(path)}
                End If
                Return Nothing
            End Function

            Public Overrides Sub CreateDirectory(path As String)
                m_client.CreateDirectory(path, True)
            End Sub

            Public Overrides Sub DeleteFile(path As String)
                m_client.DeleteFile(path)
            End Sub

            Public Overrides Sub DeleteDirectory(path As String)
                m_client.DeleteDirectory(path)
            End Sub

            Public Overrides Sub Download(remotePath As String, localPath As String, progress As Action(Of Long))
                Dim status As FtpStatus = m_client.DownloadFile(localPath, remotePath, FtpLocalExists.Overwrite, FtpVerify.None,
                                                                Sub(p As FtpProgress) progress(p.TransferredBytes))
                If status = FtpStatus.Failed Then Throw New FtpException("Download of '" & remotePath & "' failed.")
            End Sub

            Public Overrides Sub Upload(localPath As String, remotePath As String, progress As Action(Of Long))
                Dim status As FtpStatus = m_client.UploadFile(localPath, remotePath, FtpRemoteExists.Overwrite, True, FtpVerify.None,
                                                              Sub(p As FtpProgress) progress(p.TransferredBytes))
                If status = FtpStatus.Failed Then Throw New FtpException("Upload of '" & remotePath & "' failed.")
            End Sub
        End Class

        Private m_client As Connection
        Private m_transferMode As FtpTransferMode = FtpTransferMode.Stream

        Public ReadOnly Property Settings As New FtpSettings()

        Public Event TransferProgressChanged As EventHandler(Of FtpTransferProgressChangedEventArgs)
        Public Event ProblemDetected As EventHandler(Of FtpProblemDetectedEventArgs)

        ''' <summary>Only MODE S (stream) is spoken: the other modes are refused when set.</summary>
        Public Property TransferMode As FtpTransferMode
            Get
                Return m_transferMode
            End Get
            Set(value As FtpTransferMode)
                If value <> FtpTransferMode.Stream Then Throw New NotSupportedException("Transfer mode " & value.ToString() & " is not supported.")
                m_transferMode = value
            End Set
        End Property

        ''' <summary>Checks that an FTP server answers at the address and returns its greeting. The
        ''' session itself is opened by Login, as FluentFTP logs in while it connects.</summary>
        Public Function Connect(serverName As String, serverPort As Integer, security As SslMode) As String
            ' The greeting comes from a separate connection that is closed as soon as it has been
            ' read, so the server sees two connections for one session. In Rebex, Connect opens
            ' the control connection that Login and every later command keep using.
            Dim greeting As String = ServerGreeting.Read(serverName, serverPort, security = SslMode.Implicit, Settings.SslAcceptAllCertificates,
                                                         Function(line) line.Length >= 4 AndAlso Char.IsDigit(line(0)) AndAlso line(3) = " "c)
            If Not greeting.StartsWith("2") Then Throw New FtpException("The server refused the connection: " & greeting)
            Dim config As New FtpConfig()
            config.EncryptionMode = If(security = SslMode.Implicit, FtpEncryptionMode.Implicit,
                                    If(security = SslMode.Explicit, FtpEncryptionMode.Explicit, FtpEncryptionMode.None))
            config.ValidateAnyCertificate = Settings.SslAcceptAllCertificates
            m_client?.Dispose()
            ' This client stays unconnected until Login calls its Connect. Until then, each member
            ' that goes through Client throws "Not connected", and Disconnect returns an empty
            ' reply. A Rebex client is already connected at this point.
            m_client = New Connection(serverName, serverPort, config)
            Return greeting
        End Function

        ''' <summary>Logs in; a refused login throws FluentFTP's FtpAuthenticationException. Returns the
        ''' server's reply.</summary>
        Public Function Login(userName As String, password As String) As String
            If m_client Is Nothing Then Throw New InvalidOperationException("Not connected.")
            m_client.Credentials = New NetworkCredential(userName, password)
            m_client.Connect()
            Return m_client.LoginReply
        End Function

        Public Function GetCurrentDirectory() As String
            Return Client.GetWorkingDirectory()
        End Function

        Public Sub ChangeDirectory(path As String)
            Client.SetWorkingDirectory(path)
        End Sub

        ''' <summary>The items of the current directory.</summary>
        Public Function GetList() As FtpItemCollection
            Dim result As New FtpItemCollection()
            For Each item As FtpListItem In Client.GetListing()
                If item.Name = "." OrElse item.Name = ".." Then Continue For
                result.Add(New FtpItem(item))
            Next
            Return result
        End Function

        Public Function DirectoryExists(path As String) As Boolean
            Return Client.DirectoryExists(path)
        End Function

        ''' <summary>Makes the directory and any missing parents.</summary>
        Public Sub CreateDirectory(path As String)
            Client.CreateDirectory(path, True)
        End Sub

        Public Sub Download(remotePath As String, localDirectoryPath As String, traversalMode As TraversalMode,
                            transferMethod As TransferMethod, actionOnExistingFiles As ActionOnExistingFiles)
            Transfer().Download(remotePath, localDirectoryPath, traversalMode, transferMethod, actionOnExistingFiles)
        End Sub

        Public Sub Upload(localPath As String, remoteDirectoryPath As String, traversalMode As TraversalMode,
                          transferMethod As TransferMethod, actionOnExistingFiles As ActionOnExistingFiles)
            Transfer().Upload(localPath, remoteDirectoryPath, traversalMode, transferMethod, actionOnExistingFiles)
        End Sub

        ''' <summary>Sends QUIT and closes; returns the server's last reply.</summary>
        Public Function Disconnect() As String
            If m_client Is Nothing OrElse Not m_client.IsConnected Then Return ""
            m_client.Disconnect()
            Return m_client.LastReply.Code & " " & m_client.LastReply.Message
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_client?.Dispose()
            m_client = Nothing
        End Sub

        Private ReadOnly Property Client As FtpClient
            Get
                If m_client Is Nothing OrElse Not m_client.IsConnected Then Throw New InvalidOperationException("Not connected.")
                Return m_client
            End Get
        End Property

        Private Function Transfer() As MultiFileTransfer
            Return New MultiFileTransfer(New Side(Client), Settings.MultiFileMoveMode,
                Sub(state, target, bytes) RaiseEvent TransferProgressChanged(Me, New FtpTransferProgressChangedEventArgs(state, target, bytes)),
                Sub(remote, local, ex) RaiseEvent ProblemDetected(Me, New FtpProblemDetectedEventArgs(remote, local, ex)))
        End Function

    End Class

End Namespace
