' Stand-in for Rebex.Net.Sftp and the types around it, with the members that CSFTPHelper calls. The
' SSH session is SSH.NET's SftpClient; multi-file Download/Upload is Rebex.IO.MultiFileTransfer.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Rebex.IO
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Namespace Rebex.Net

    Public Class SftpSettings
        Public Property MultiFileMoveMode As MoveMode = MoveMode.All
    End Class

    ''' <summary>A private key file (OpenSSH, PuTTY or PKCS#8, as SSH.NET reads them) and its passphrase.</summary>
    Public Class SshPrivateKey

        Friend ReadOnly Key As PrivateKeyFile

        Public Sub New(path As String, password As String)
            Key = If(String.IsNullOrEmpty(password), New PrivateKeyFile(path), New PrivateKeyFile(path, password))
        End Sub

    End Class

    Public Class SftpItem
        Friend Sub New(file As ISftpFile)
            Name = file.Name
            Length = file.Length
            LastWriteTime = file.LastWriteTime
            IsDirectory = file.IsDirectory
            IsFile = file.IsRegularFile
            IsLink = file.IsSymbolicLink
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Length As Long
        Public ReadOnly Property LastWriteTime As DateTime?
        Public ReadOnly Property IsDirectory As Boolean
        Public ReadOnly Property IsFile As Boolean
        Public ReadOnly Property IsLink As Boolean
    End Class

    Public Class SftpItemCollection
        Inherits Collection(Of SftpItem)
    End Class

    Public Class SftpTransferProgressChangedEventArgs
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

    Public Class SftpProblemDetectedEventArgs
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

    Public Class Sftp
        Implements IDisposable

        Private Class Side
            Inherits RemoteSide

            Private ReadOnly m_client As SftpClient

            Public Sub New(client As SftpClient)
                m_client = client
            End Sub

            Public Overrides ReadOnly Property CurrentDirectory As String
                Get
                    Return m_client.WorkingDirectory
                End Get
            End Property

            Public Overrides Function List(directory As String) As List(Of FileEntry)
                Dim result As New List(Of FileEntry)
                For Each file As ISftpFile In m_client.ListDirectory(directory)
                    If file.Name = "." OrElse file.Name = ".." Then Continue For
                    result.Add(New FileEntry With {.Name = file.Name, .Path = Combine(directory, file.Name), .IsDirectory = file.IsDirectory, .Length = file.Length})
                Next
                Return result
            End Function

            Public Overrides Function Stat(path As String) As FileEntry
                If Not m_client.Exists(path) Then Return Nothing
                Dim file As ISftpFile = m_client.Get(path)
                Return New FileEntry With {.Name = GetName(path), .Path = path, .IsDirectory = file.IsDirectory, .Length = file.Length}
            End Function

            Public Overrides Sub CreateDirectory(path As String)
                Dim parent As String = GetParent(path)
                If parent <> path AndAlso Not m_client.Exists(parent) Then CreateDirectory(parent)
                m_client.CreateDirectory(path)
            End Sub

            Public Overrides Sub DeleteFile(path As String)
                m_client.DeleteFile(path)
            End Sub

            Public Overrides Sub DeleteDirectory(path As String)
                m_client.DeleteDirectory(path)
            End Sub

            Public Overrides Sub Download(remotePath As String, localPath As String, progress As Action(Of Long))
                Using output As FileStream = File.Create(localPath)
                    m_client.DownloadFile(remotePath, output, Sub(n As ULong) progress(CLng(n)))
                End Using
            End Sub

            Public Overrides Sub Upload(localPath As String, remotePath As String, progress As Action(Of Long))
                Using input As FileStream = File.OpenRead(localPath)
                    m_client.UploadFile(input, remotePath, True, Sub(n As ULong) progress(CLng(n)))
                End Using
            End Sub
        End Class

        Private m_host As String
        Private m_port As Integer
        Private m_client As SftpClient

        Public ReadOnly Property Settings As New SftpSettings()

        Public Event TransferProgressChanged As EventHandler(Of SftpTransferProgressChangedEventArgs)
        Public Event ProblemDetected As EventHandler(Of SftpProblemDetectedEventArgs)

        ''' <summary>Checks that an SSH server answers at the address (its identification line); the
        ''' session itself is opened by Login, as SSH.NET authenticates while it connects.</summary>
        Public Sub Connect(serverName As String, serverPort As Integer)
            ' RFC 4253 lets a server send other lines before its "SSH-" line.
            ServerGreeting.Read(serverName, serverPort, False, False, Function(line) line.StartsWith("SSH-"))
            ' Connect only checks the greeting and keeps the address, so no SSH session exists
            ' until a Login call. Host key, key exchange and protocol errors therefore surface
            ' from Login here. Rebex's Sftp.Connect already negotiates the SSH session, and the
            ' server fingerprint is known once it returns.
            m_host = serverName
            m_port = serverPort
        End Sub

        Public Sub Login(userName As String, password As String)
            Open(New ConnectionInfo(m_host, m_port, userName, New PasswordAuthenticationMethod(userName, password)))
        End Sub

        Public Sub Login(userName As String, password As String, privateKey As SshPrivateKey)
            Open(New ConnectionInfo(m_host, m_port, userName,
                                    New PrivateKeyAuthenticationMethod(userName, privateKey.Key),
                                    New PasswordAuthenticationMethod(userName, password)))
        End Sub

        Public Sub Login(userName As String, privateKey As SshPrivateKey)
            Open(New ConnectionInfo(m_host, m_port, userName, New PrivateKeyAuthenticationMethod(userName, privateKey.Key)))
        End Sub

        ''' <summary>A refused login throws SSH.NET's SshAuthenticationException.</summary>
        Private Sub Open(info As ConnectionInfo)
            If m_host Is Nothing Then Throw New InvalidOperationException("Not connected.")
            m_client?.Dispose()
            m_client = New SftpClient(info)
            m_client.Connect()
        End Sub

        Public Function GetCurrentDirectory() As String
            Return Client.WorkingDirectory
        End Function

        Public Sub ChangeDirectory(path As String)
            Client.ChangeDirectory(path)
        End Sub

        ''' <summary>The items of the current directory.</summary>
        Public Function GetList() As SftpItemCollection
            Dim result As New SftpItemCollection()
            For Each file As ISftpFile In Client.ListDirectory(Client.WorkingDirectory)
                If file.Name = "." OrElse file.Name = ".." Then Continue For
                result.Add(New SftpItem(file))
            Next
            Return result
        End Function

        Public Function DirectoryExists(path As String) As Boolean
            Return Client.Exists(path) AndAlso Client.Get(path).IsDirectory
        End Function

        ''' <summary>Makes the directory and any missing parents.</summary>
        Public Sub CreateDirectory(path As String)
            Dim side As New Side(Client)
            side.CreateDirectory(side.FullPath(path))
        End Sub

        Public Sub Download(remotePath As String, localDirectoryPath As String, traversalMode As TraversalMode,
                            transferMethod As TransferMethod, actionOnExistingFiles As ActionOnExistingFiles)
            Transfer().Download(remotePath, localDirectoryPath, traversalMode, transferMethod, actionOnExistingFiles)
        End Sub

        Public Sub Upload(localPath As String, remoteDirectoryPath As String, traversalMode As TraversalMode,
                          transferMethod As TransferMethod, actionOnExistingFiles As ActionOnExistingFiles)
            Transfer().Upload(localPath, remoteDirectoryPath, traversalMode, transferMethod, actionOnExistingFiles)
        End Sub

        Public Sub Disconnect()
            If m_client IsNot Nothing AndAlso m_client.IsConnected Then m_client.Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_client?.Dispose()
            m_client = Nothing
        End Sub

        Private ReadOnly Property Client As SftpClient
            Get
                If m_client Is Nothing OrElse Not m_client.IsConnected Then Throw New InvalidOperationException("Not connected.")
                Return m_client
            End Get
        End Property

        Private Function Transfer() As MultiFileTransfer
            Return New MultiFileTransfer(New Side(Client), Settings.MultiFileMoveMode,
                Sub(state, target, bytes) RaiseEvent TransferProgressChanged(Me, New SftpTransferProgressChangedEventArgs(state, target, bytes)),
                Sub(remote, local, ex) RaiseEvent ProblemDetected(Me, New SftpProblemDetectedEventArgs(remote, local, ex)))
        End Function

    End Class

End Namespace
