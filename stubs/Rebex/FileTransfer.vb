' Stand-in for Rebex.IO: the options of the multi-file Download/Upload that Rebex.Net.Ftp and
' Rebex.Net.Sftp offer (CFTPHelper, CSFTPHelper), and the transfer itself, written here once for both:
' a mask is resolved against a file system (this machine's, or the server's through FluentFTP or
' SSH.NET), each file is copied, existing targets are handled as asked, sources are removed for a
' move, and progress and problems are reported to the client's events.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Rebex.IO

    ''' <summary>What a transfer does with a target file that exists already.</summary>
    Public Enum ActionOnExistingFiles
        ThrowException = 0
        OverwriteAll = 1
        Skip = 2
        SkipAll = 3
        ''' <summary>Keeps the old file and writes the new one under a free name ("a (1).txt").
        ''' The engine asks for it for ExistingFileActions.CreateNewFile.</summary>
        Rename = 6
    End Enum

    Public Enum TransferProgressState
        FileStarted = 1
        DataBlockProcessed = 2
        FileTransferred = 3
    End Enum

    ''' <summary>Numbered as the engine's ETraversalMode.</summary>
    Public Enum TraversalMode
        ''' <summary>The items the mask names; a folder with everything below it.</summary>
        Recursive = 0
        ''' <summary>The items the mask names; a folder with only the files directly in it.</summary>
        NonRecursive = 1
        ''' <summary>The files that match the mask in its folder.</summary>
        MatchFilesShallow = 2
        ''' <summary>The files that match the mask in its folder and in every folder below it.</summary>
        MatchFilesDeep = 3
    End Enum

    ''' <summary>Numbered as the engine's ETransferMethod.</summary>
    Public Enum TransferMethod
        Copy = 0
        Move = 1
    End Enum

    ''' <summary>What a move removes at the source (numbered as the engine's EMoveMode).</summary>
    Public Enum MoveMode
        ''' <summary>The files and the folders they were moved out of.</summary>
        All = 0
        ''' <summary>The files only; the folders stay.</summary>
        FilesOnly = 1
    End Enum

    ''' <summary>A file or folder of a listing.</summary>
    Friend Class FileEntry
        Public Name As String
        Public Path As String
        Public IsDirectory As Boolean
        Public Length As Long
    End Class

    ''' <summary>One side of a transfer.</summary>
    Friend MustInherit Class FileSystemSide
        Public MustOverride ReadOnly Property CurrentDirectory As String
        Public MustOverride Function Combine(directory As String, name As String) As String
        Public MustOverride Function GetParent(path As String) As String
        Public MustOverride Function GetName(path As String) As String
        ''' <summary>The entries of a folder, without "." and "..".</summary>
        Public MustOverride Function List(directory As String) As List(Of FileEntry)
        ''' <summary>The entry at a path, or Nothing where there is none.</summary>
        Public MustOverride Function Stat(path As String) As FileEntry
        Public MustOverride Sub CreateDirectory(path As String)
        Public MustOverride Sub DeleteFile(path As String)
        Public MustOverride Sub DeleteDirectory(path As String)

        Public Function FullPath(path As String) As String
            If String.IsNullOrEmpty(path) Then Return CurrentDirectory
            Return Combine(CurrentDirectory, path)
        End Function
    End Class

    ''' <summary>The server's side: paths with "/", files copied to and from this machine.</summary>
    Friend MustInherit Class RemoteSide
        Inherits FileSystemSide

        Public MustOverride Sub Download(remotePath As String, localPath As String, progress As Action(Of Long))
        Public MustOverride Sub Upload(localPath As String, remotePath As String, progress As Action(Of Long))

        Public Overrides Function Combine(directory As String, name As String) As String
            If name.StartsWith("/") Then Return name
            If String.IsNullOrEmpty(directory) Then directory = "/"
            Return If(directory.EndsWith("/"), directory & name, directory & "/" & name)
        End Function

        Public Overrides Function GetParent(path As String) As String
            Dim trimmed As String = If(path.Length > 1, path.TrimEnd("/"c), path)
            Dim n As Integer = trimmed.LastIndexOf("/"c)
            If n < 0 Then Return CurrentDirectory
            Return If(n = 0, "/", trimmed.Substring(0, n))
        End Function

        Public Overrides Function GetName(path As String) As String
            Dim trimmed As String = If(path.Length > 1, path.TrimEnd("/"c), path)
            Return trimmed.Substring(trimmed.LastIndexOf("/"c) + 1)
        End Function
    End Class

    ''' <summary>This machine's side.</summary>
    Friend Class LocalSide
        Inherits FileSystemSide

        Public Overrides ReadOnly Property CurrentDirectory As String
            Get
                Return Directory.GetCurrentDirectory()
            End Get
        End Property

        Public Overrides Function Combine(dir As String, name As String) As String
            Return Path.Combine(dir, name)
        End Function

        Public Overrides Function GetParent(p As String) As String
            Return Path.GetDirectoryName(Path.GetFullPath(p).TrimEnd(Path.DirectorySeparatorChar))
        End Function

        Public Overrides Function GetName(p As String) As String
            Return Path.GetFileName(p.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        End Function

        Public Overrides Function List(dir As String) As List(Of FileEntry)
            Dim result As New List(Of FileEntry)
            For Each d As String In Directory.GetDirectories(dir)
                result.Add(New FileEntry With {.Name = Path.GetFileName(d), .Path = d, .IsDirectory = True})
            Next
            For Each f As String In Directory.GetFiles(dir)
                result.Add(New FileEntry With {.Name = Path.GetFileName(f), .Path = f, .Length = New FileInfo(f).Length})
            Next
            Return result
        End Function

        Public Overrides Function Stat(p As String) As FileEntry
            If Directory.Exists(p) Then Return New FileEntry With {.Name = GetName(p), .Path = p, .IsDirectory = True}
            If File.Exists(p) Then Return New FileEntry With {.Name = GetName(p), .Path = p, .Length = New FileInfo(p).Length}
            Return Nothing
        End Function

        Public Overrides Sub CreateDirectory(p As String)
            Directory.CreateDirectory(p)
        End Sub

        Public Overrides Sub DeleteFile(p As String)
            File.Delete(p)
        End Sub

        Public Overrides Sub DeleteDirectory(p As String)
            Directory.Delete(p)
        End Sub
    End Class

    ''' <summary>Download and Upload of Ftp and Sftp.</summary>
    Friend Class MultiFileTransfer

        ''' <summary>state, target path, bytes of the current file so far</summary>
        Public Delegate Sub ProgressHandler(state As TransferProgressState, targetPath As String, bytes As Long)
        ''' <summary>remote path, local path, what went wrong</summary>
        Public Delegate Sub ProblemHandler(remotePath As String, localPath As String, ex As Exception)

        Private ReadOnly m_remote As RemoteSide
        Private ReadOnly m_local As New LocalSide()
        Private ReadOnly m_moveMode As MoveMode
        Private ReadOnly m_progress As ProgressHandler
        Private ReadOnly m_problem As ProblemHandler

        Public Sub New(remote As RemoteSide, moveMode As MoveMode, progress As ProgressHandler, problem As ProblemHandler)
            m_remote = remote
            m_moveMode = moveMode
            m_progress = progress
            m_problem = problem
        End Sub

        Public Sub Download(remoteMask As String, localDirectory As String, traversal As TraversalMode, method As TransferMethod, action As ActionOnExistingFiles)
            Run(m_remote, remoteMask, m_local, Path.GetFullPath(localDirectory), traversal, method, action, True)
        End Sub

        Public Sub Upload(localMask As String, remoteDirectory As String, traversal As TraversalMode, method As TransferMethod, action As ActionOnExistingFiles)
            Run(m_local, Path.GetFullPath(localMask), m_remote, m_remote.FullPath(remoteDirectory), traversal, method, action, False)
        End Sub

        Private Class FileJob
            Public Source As FileEntry
            Public Target As String
        End Class

        Private Sub Run(source As FileSystemSide, mask As String, target As FileSystemSide, targetDir As String,
                        traversal As TraversalMode, method As TransferMethod, action As ActionOnExistingFiles, downloading As Boolean)
            Dim full As String = source.FullPath(mask)
            Dim baseDir As String = source.GetParent(full)
            Dim pattern As String = source.GetName(full)
            Dim files As New List(Of FileJob)
            Dim folders As New List(Of KeyValuePair(Of String, String)) ' source folder -> target folder
            Dim hasWildcards As Boolean = pattern.IndexOfAny({"*"c, "?"c}) >= 0
            If Not hasWildcards Then
                Dim entry As FileEntry = source.Stat(full)
                If entry Is Nothing Then Throw New FileNotFoundException("Path '" & full & "' was not found.", full)
                If Not entry.IsDirectory Then
                    files.Add(New FileJob With {.Source = entry, .Target = target.Combine(targetDir, entry.Name)})
                ElseIf traversal = TraversalMode.MatchFilesShallow OrElse traversal = TraversalMode.MatchFilesDeep Then
                    CollectMatching(source, entry.Path, "*", target, targetDir, traversal = TraversalMode.MatchFilesDeep, files, folders)
                Else
                    CollectFolder(source, entry.Path, target, target.Combine(targetDir, entry.Name), traversal = TraversalMode.Recursive, files, folders)
                End If
            ElseIf traversal = TraversalMode.MatchFilesShallow OrElse traversal = TraversalMode.MatchFilesDeep Then
                CollectMatching(source, baseDir, pattern, target, targetDir, traversal = TraversalMode.MatchFilesDeep, files, folders)
            Else
                For Each entry As FileEntry In source.List(baseDir)
                    If Not Matches(entry.Name, pattern) Then Continue For
                    If entry.IsDirectory Then
                        CollectFolder(source, entry.Path, target, target.Combine(targetDir, entry.Name), traversal = TraversalMode.Recursive, files, folders)
                    Else
                        files.Add(New FileJob With {.Source = entry, .Target = target.Combine(targetDir, entry.Name)})
                    End If
                Next
            End If

            If target.Stat(targetDir) Is Nothing Then target.CreateDirectory(targetDir)
            For Each folder As KeyValuePair(Of String, String) In folders
                If target.Stat(folder.Value) Is Nothing Then target.CreateDirectory(folder.Value)
            Next

            For Each job As FileJob In files
                Dim targetPath As String = job.Target
                Dim remotePath As String = If(downloading, job.Source.Path, targetPath)
                Dim localPath As String = If(downloading, targetPath, job.Source.Path)
                Try
                    If target.Stat(targetPath) IsNot Nothing Then
                        Select Case action
                            Case ActionOnExistingFiles.Skip, ActionOnExistingFiles.SkipAll
                                Continue For
                            Case ActionOnExistingFiles.OverwriteAll
                            Case ActionOnExistingFiles.Rename
                                targetPath = FreeName(target, targetPath)
                                If downloading Then localPath = targetPath Else remotePath = targetPath
                            Case Else
                                Throw New IOException("File '" & targetPath & "' already exists.")
                        End Select
                    End If
                    m_progress(TransferProgressState.FileStarted, targetPath, 0)
                    Dim target_ As String = targetPath
                    Dim report As Action(Of Long) = Sub(bytes As Long) m_progress(TransferProgressState.DataBlockProcessed, target_, bytes)
                    If downloading Then
                        m_remote.Download(remotePath, localPath, report)
                    Else
                        m_remote.Upload(localPath, remotePath, report)
                    End If
                    Dim written As FileEntry = target.Stat(targetPath)
                    m_progress(TransferProgressState.FileTransferred, targetPath, If(written Is Nothing, job.Source.Length, written.Length))
                    If method = TransferMethod.Move Then source.DeleteFile(job.Source.Path)
                Catch ex As Exception
                    m_problem(remotePath, localPath, ex)
                    Throw
                End Try
            Next

            If method = TransferMethod.Move AndAlso m_moveMode = MoveMode.All Then
                ' Deepest first; a folder that still holds something (a file left out) stays.
                For i As Integer = folders.Count - 1 To 0 Step -1
                    If source.List(folders(i).Key).Count = 0 Then source.DeleteDirectory(folders(i).Key)
                Next
            End If
        End Sub

        Private Shared Sub CollectFolder(source As FileSystemSide, dir As String, target As FileSystemSide, targetDir As String, recursive As Boolean,
                                         files As List(Of FileJob), folders As List(Of KeyValuePair(Of String, String)))
            folders.Add(New KeyValuePair(Of String, String)(dir, targetDir))
            For Each entry As FileEntry In source.List(dir)
                If Not entry.IsDirectory Then
                    files.Add(New FileJob With {.Source = entry, .Target = target.Combine(targetDir, entry.Name)})
                ElseIf recursive Then
                    CollectFolder(source, entry.Path, target, target.Combine(targetDir, entry.Name), True, files, folders)
                End If
            Next
        End Sub

        Private Shared Sub CollectMatching(source As FileSystemSide, dir As String, pattern As String, target As FileSystemSide, targetDir As String, deep As Boolean,
                                           files As List(Of FileJob), folders As List(Of KeyValuePair(Of String, String)))
            For Each entry As FileEntry In source.List(dir)
                If Not entry.IsDirectory Then
                    If Matches(entry.Name, pattern) Then files.Add(New FileJob With {.Source = entry, .Target = target.Combine(targetDir, entry.Name)})
                ElseIf deep Then
                    ' Only folders that end up holding a matching file are made at the target.
                    Dim index As Integer = folders.Count
                    Dim before As Integer = files.Count
                    Dim sub_ As String = target.Combine(targetDir, entry.Name)
                    folders.Add(New KeyValuePair(Of String, String)(entry.Path, sub_))
                    CollectMatching(source, entry.Path, pattern, target, sub_, True, files, folders)
                    If files.Count = before Then folders.RemoveAt(index)
                End If
            Next
        End Sub

        Private Shared Function Matches(name As String, pattern As String) As Boolean
            Dim rx As String = "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return Regex.IsMatch(name, rx, RegexOptions.IgnoreCase)
        End Function

        ''' <summary>"a.txt" -> "a (1).txt", "a (2).txt", ... the first that the side does not hold.</summary>
        Private Shared Function FreeName(side As FileSystemSide, p As String) As String
            Dim dir As String = side.GetParent(p)
            Dim name As String = side.GetName(p)
            Dim ext As String = Path.GetExtension(name)
            Dim stem As String = name.Substring(0, name.Length - ext.Length)
            For i As Integer = 1 To Integer.MaxValue
                Dim candidate As String = side.Combine(dir, stem & " (" & i & ")" & ext)
                If side.Stat(candidate) Is Nothing Then Return candidate
            Next
            Return p
        End Function

    End Class

End Namespace
