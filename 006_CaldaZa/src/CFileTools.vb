' Wraps file and folder work for preparing documents for processing, with extended-length Win32
' calls in LongFilePathIO and path helpers in CFileTools. The central path is
' GetProcessableDocumentFile: a file that opens with the requested access and fits within
' m_nMaxPathLen is used where it is. Otherwise CreateUnicueFileName reserves a free name in a
' helper folder, LongFilePathIO.CopyFile copies the file there, and the copy loses its Hidden and
' ReadOnly attributes. Copy failures throw an exception whose Data("rc") holds an RC code, and on
' sharing violations the message names the locking processes. Most other helpers report failure
' through return values rather than exceptions.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Linq
Imports System.Security.Permissions
Imports System.Security
Imports Utils

Class LongFilePathIO
    ''' <summary>
    ''' FindFirstFileW signals failure with INVALID_HANDLE_VALUE, which is -1, so any negative value
    ''' counts as invalid.
    ''' </summary>
    Public Shared Function IsValidHandle(ByRef h As IntPtr) As Boolean
        Return h.ToInt64() >= 0
    End Function

    Public Shared Function GetLongWin32Path(ByVal sPath As String) As String
        If (String.IsNullOrEmpty(sPath)) Then
            Return ("")
        End If

        ' Forward slashes are turned into backslashes first because the "\\?\" prefix turns off
        ' the API's own slash conversion. For example, "C:/a/b.txt" becomes "\\?\C:\a\b.txt", and
        ' "\\srv\share\x" becomes "\\?\UNC\srv\share\x".
        sPath = sPath.Replace("/", "\")
        If (sPath.StartsWith("\\?\")) Then
            Return (sPath)
        End If

        If (sPath.StartsWith("\\")) Then
            Return ("\\?\" & "UNC\" & sPath.Substring(2, sPath.Length - 2))
        End If

        Return ("\\?\" & sPath)
    End Function

    Public Shared Function PathExists(ByRef sPath As String) As Boolean
        Dim fd = New CWINAPI.WIN32_FIND_DATAW

        Dim h = CWINAPI.FindFirstFileW(GetLongWin32Path(sPath), fd)
        If (Not IsValidHandle(h)) Then
            Return (False)
        End If

        ' The find handle is only needed to prove the path exists, so it is closed straight away.
        CWINAPI.FindClose(h)

        Return (True)
    End Function

    Public Shared Sub CopyFile(ByRef src As String, ByRef dst As String)
        ' The third argument False lets CopyFileW overwrite an existing destination. One retry
        ' follows after 200 ms to ride out a short lock.
        Dim bRet = CWINAPI.CopyFileW(GetLongWin32Path(src), GetLongWin32Path(dst), False)
        If (Not bRet) Then
            Threading.Thread.Sleep(200)
            bRet = CWINAPI.CopyFileW(GetLongWin32Path(src), GetLongWin32Path(dst), False)
        End If
        If (Not bRet) Then
            Dim n = CWINAPI.GetLastError
            Dim sMsg = "CopyFile() is unable to copy file '" & src & "' to '" & dst & "'. GetLastError() = " & n.ToString & "."
            Dim eRC As RC = RC.CopyFileFailed
            ' Only a sharing violation triggers a lock lookup. The source is checked first, and
            ' the destination only if no locker of the source is found. When a locker is found,
            ' the code becomes FileIsLocked and its names are added to the message.
            If (CWINAPI.ERROR_SHARING_VIOLATION = n) Then
                Dim sWho = CFileTools.WhoIsLockingAsString(src)
                If Not (sWho.IsNullOrEmpty) Then
                    eRC = RC.FileIsLocked
                    sMsg &= vbLf & sWho
                Else
                    sWho = CFileTools.WhoIsLockingAsString(dst)
                    If Not (sWho.IsNullOrEmpty) Then
                        eRC = RC.FileIsLocked
                        sMsg &= vbLf & sWho
                    End If
                End If
            End If
            Dim ex As New Exception(sMsg)
            ' Callers can read the failure kind from Data("rc") without parsing the message.
            ex.Data("rc") = eRC
            Throw ex
        End If
    End Sub

    Public Shared Function Delete(ByRef sPath As String) As Boolean
        Return (CWINAPI.DeleteFileW(GetLongWin32Path(sPath)))
    End Function
End Class

Public Class CFileTools
    Public Const m_nMaxPathLen = 218

    ''' <summary>
    ''' Access asked of CanOpenFile; the values are those of FileAccess.
    ''' </summary>
    Public Enum eAccess
        eRead = FileAccess.Read
    End Enum

    Public Shared Function CombinePath(ByVal sPath1 As String, ByVal sPath2 As String) As String
        ' Either argument being Nothing yields Nothing. An empty first part is left as is, so the
        ' result is then just the second part.
        If IsNothing(sPath1) Or IsNothing(sPath2) Then
            Return (Nothing)
        End If

        If sPath1.Any Then
            sPath1 = Utils.Func.AppendTrailingSlash(sPath1)
        End If
        If sPath2.Any Then
            sPath2 = sPath2.TrimStart(New Char() {"\"c, "/"c}) '$ system.path.C.. returns filename if second path starts with "\" or "/" !!!
        End If
        Try
            ' If Path.Combine throws, for example on characters that are illegal in a path, the
            ' function returns Nothing instead of the exception.
            Return (Path.Combine(sPath1, sPath2))
        Catch ex As Exception
        End Try

        Return (Nothing)
    End Function


    Public Shared Function ClearFileName(ByVal sSrcPath As String) As String
        Dim sResult As String = ""
        For Each ch In sSrcPath
            ' Control characters and each listed separator or wildcard become a space, so
            ' "a:b?.txt" becomes "a b .txt" before the ends are trimmed.
            If (ch <= ChrW(31)) Then
                sResult &= " "
            Else
                Select Case ch
                    Case "\"c, "/"c, ":"c, "*"c, "?"c, ChrW(34), "<"c, ">"c, "|"c, "~"c, ","c, "!"c
                        sResult &= " "
                    Case Else
                        sResult &= ch
                End Select
            End If
        Next ch
        Return (sResult.TrimAffix(" ", True, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function GetProcessableFolder(ByVal sTmpDir As String, ByVal sHelperID As String) As String
        Dim sFolder As String = Nothing

        If IsNothing(sTmpDir) Then
            Return Nothing
        End If

        ' Random names are drawn until one does not exist yet. The folder is then created, and
        ' CreateFolder throws if that fails.
        Do
            sFolder = CombinePath(sTmpDir, sHelperID & "-" & System.IO.Path.GetRandomFileName())
        Loop While (Utils.Func.FolderExists(sFolder))

        CreateFolder(sFolder)

        Return sFolder
    End Function


    Public Shared Sub CreateFolder(ByVal sFolderPath As String)
        If Not (Utils.Func.CreateFolder(sFolderPath)) Then
            Throw New Exception("CreateFolder() is unable to create folder '" & sFolderPath & "'")
        End If
    End Sub


    Public Shared Sub RemoveFolder(ByRef sFolderPath As String)
        ' Recursive deletion errors are swallowed, so a locked entry can leave the folder partly
        ' removed without the caller knowing.
        If Directory.Exists(sFolderPath) Then
            Try
                Directory.Delete(sFolderPath, True)
            Catch ex As Exception
            End Try
        End If

        Directory.Exists(sFolderPath)
    End Sub

    ''' <summary>
    ''' Names the processes that hold the file open (through the Restart Manager), or "" when
    ''' none is found or the query fails.
    ''' </summary>
    Public Shared Function WhoIsLockingAsString(ByVal sFilePath As String) As String
        Dim lockers As List(Of Process) = Nothing
        Dim sError As String = Nothing
        If (Not Logging.WindowsHelper.FindFileLockers(sFilePath, lockers, sError)) OrElse (lockers.Count = 0) Then
            Return ""
        End If
        Dim names As New List(Of String)
        For Each p As Process In lockers
            Try
                ' ProcessName throws once the process has exited, so the entry falls back to the
                ' PID alone.
                names.Add(p.ProcessName & " (PID " & p.Id.ToString() & ")")
            Catch ex As Exception
                names.Add("PID " & p.Id.ToString())
            End Try
        Next
        Return "'" & sFilePath & "' is locked by: " & String.Join(", ", names)
    End Function

    Public Shared Function GetFileLength(ByVal sFilePath As String) As Long
        Return FSExtensions.GetFileSize(sFilePath)
    End Function

    Public Shared Function IsFileExists(ByVal sSrcPath As String) As Boolean
        Return Utils.Func.FileExists(sSrcPath)
    End Function

    Public Shared Function CanOpenFile(ByVal sSrcPath As String, ByVal nAccess As Integer) As Boolean
        If Not (IsFileExists(sSrcPath)) Then
            Return (False)
        End If

        Dim os As FileStream = Nothing
        Try
            ' Write and ReadWrite both go through OpenWrite. Any other value leaves os as Nothing,
            ' so Close throws and the result is False.
            Select Case nAccess
                Case FileAccess.Read
                    os = File.OpenRead(sSrcPath)
                Case FileAccess.Write, FileAccess.ReadWrite
                    os = File.OpenWrite(sSrcPath)
            End Select
            os.Close()
        Catch ex As Exception
            Return (False)
        End Try

        Return (True)
    End Function

    Public Shared Function ValidatePathLength(ByVal sFile As String) As Boolean
        Return (sFile.Length <= m_nMaxPathLen)
    End Function

    Public Shared Function GetFileNameExt(ByVal sSrcPath As String) As String
        If String.IsNullOrEmpty(sSrcPath) Then
            Return (Nothing)
        End If

        ' Backslash and slash both separate, as on Windows; with neither, LastIndexOfAny gives -1
        ' and the whole string is returned.
        Return sSrcPath.Substring(sSrcPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    Public Shared Function GetFileDirectory(ByVal sSrcPath As String) As String
        If String.IsNullOrEmpty(sSrcPath) Then
            Return ("")
        End If

        ' Everything before the last separator is returned, so "C:\a\b.txt" gives "C:\a", and
        ' "b.txt" gives "".
        Dim idx = sSrcPath.LastIndexOfAny({"\"c, "/"c})
        If (0 > idx) Then
            Return ("")
        End If

        Return sSrcPath.Substring(0, idx)
    End Function

    Public Shared Function GetFileExt(ByVal sSrcPath As String) As String
        If String.IsNullOrEmpty(sSrcPath) Then
            Return ("")
        End If

        ' The directory part is cut off first, so a dot in a folder name such as "C:\v1.2\readme"
        ' is not taken as an extension, giving "".
        Dim idx = sSrcPath.LastIndexOfAny({"\"c, "/"c})
        If (0 <= idx) Then
            sSrcPath = sSrcPath.Substring(idx + 1)
        End If

        idx = sSrcPath.LastIndexOf(".")
        If (0 > idx) Then
            Return ("")
        End If

        ' The extension keeps its dot, for example ".txt".
        Return sSrcPath.Substring(idx)
    End Function

    Public Shared Function GetFileName(ByVal sSrcPath As String) As String
        Dim sFileNameExt = GetFileNameExt(sSrcPath)
        If String.IsNullOrEmpty(sFileNameExt) Then
            Return ("")
        End If

        ' Only the last dot is removed, so "archive.tar.gz" gives "archive.tar".
        Dim idx = sFileNameExt.LastIndexOf(".")
        If (0 > idx) Then
            Return (sFileNameExt)
        End If

        Return sFileNameExt.Substring(0, idx)
    End Function

    Public Shared Function IsFileNameTooLong(ByVal sSrcPath As String) As Boolean
        If sSrcPath.Length > m_nMaxPathLen Then
            Return True                     ' File path too long
        End If

        Dim sDir = GetFileDirectory(sSrcPath)
        Dim sExt = GetFileExt(sSrcPath)
        Dim sName = GetFileName(sSrcPath)                      ' Name
        ' The budget is the limit minus the directory, its separator and the extension. With a
        ' 200-character directory and ".txt", n = 218 - 205 = 13, so a 14-character name is too
        ' long.
        Dim n = m_nMaxPathLen - (sDir.Length + 1 + sExt.Length)
        If (sName.Length > n) Then
            Return (True)                    ' File name too long
        End If

        Return (False)
    End Function
    '/ Checks specified file via several options and try to create "unicue" file named
    Public Shared Function CreateUnicueFileName(ByRef sSrcPath As String, Optional ByVal bCreateFile As Boolean = True, Optional ByVal nMaxPathLen As Integer = m_nMaxPathLen) As String
        ' sSrcPath is ByRef, so the caller's variable also gets backslashes.
        sSrcPath = sSrcPath.Replace("/", "\")

        Dim sDirectory = GetFileDirectory(sSrcPath)
        Dim sExt = GetFileExt(sSrcPath)
        Dim sName As String = GetFileName(sSrcPath)
        If String.IsNullOrEmpty(sName) Then
            sName = "noname"
        End If

        ' The target directory is created up front, and CreateFolder throws if it cannot be made.
        CreateFolder(sDirectory)

        ' Shorten file name if the path is too long
        Dim n = nMaxPathLen - (sDirectory.Length + 1 + sExt.Length)
        If (1 > n) Then
            Throw New Exception("CreateUnicueFileName() is unable to create file in folder '" & sDirectory & "'. Full path length is more than 259 characters!")
        End If
        ' The name is cut to the budget n. For example, with a 200-character directory and ".txt",
        ' n is 13, so "quarterly_report_final" becomes "quarterly_rep.txt".
        Dim sDst = CombinePath(sDirectory, sName.Substring(0, Math.Min(sName.Length, n)) & sExt)
        Dim nNoNameX = 1
        Do While (IsFileExists(sDst))
            ' Adding " (n)" to the file name - at least 5 chars
            Dim sAdd = " (" & nNoNameX & ")"
            ' The suffix grows the fixed part, so the name is cut again. In the example above, "
            ' (1)" takes 4 characters, n becomes 9, and the candidate is "quarterly (1).txt".
            ' Math.Max keeps Substring from getting a negative length.
            n = nMaxPathLen - (sDirectory.Length + 1 + sAdd.Length + sExt.Length)
            sDst = CombinePath(sDirectory, sName.Substring(0, Math.Min(sName.Length, Math.Max(0, n))) & sAdd & sExt)
            nNoNameX += 1
        Loop

        If bCreateFile Then
            ' Creating an empty file reserves the name, so a later call sees it as taken.
            File.Create(sDst).Close()
        End If

        Return (sDst)                           ' Valid new file name
    End Function

    Public Shared Function RemoveAttribute(ByVal attributes As FileAttributes, ByVal attributesToRemove As FileAttributes) As FileAttributes
        ' The bits of attributesToRemove are cleared and all others are kept, so Hidden Or
        ' ReadOnly minus Hidden leaves ReadOnly.
        Return (CType(CInt(attributes) And Not CInt(attributesToRemove), FileAttributes))
    End Function


    Public Shared Function GetProcessableDocumentFile(ByVal sFile As String, ByVal sHelperFolder As String, Optional ByVal nAccess As Integer = FileAccess.Read) As String
        Try
            If Not IsFileExists(sFile) Then
                Throw New Exception("'" & sFile & "' not found.")
            End If

            ' A file that is openable and short enough is returned unchanged, and no copy is made.
            If (CanOpenFile(sFile, nAccess) And ValidatePathLength(sFile)) Then
                Return (sFile)                          ' File valid
            End If
            If (IsNothing(sHelperFolder)) Then
                Throw New Exception("GetProcessableDocumentFile() failed: invalid helper folder path")
            End If


            ' Try to copy file to other folder

            Dim sFileNameExt As String = GetFileNameExt(sFile)
            Dim sNewFilePath As String = CFileTools.CombinePath(sHelperFolder, sFileNameExt)

            ' The unique name is created as an empty file, which CopyFile then overwrites.
            sNewFilePath = CreateUnicueFileName(sNewFilePath, True, m_nMaxPathLen)
            LongFilePathIO.CopyFile(sFile, sNewFilePath)

            ' Remove [System / Hidden] attributes from destination file
            Dim fa = File.GetAttributes(sNewFilePath)
            If ((fa And FileAttributes.Hidden) = FileAttributes.Hidden) Then
                ' fa is updated before the ReadOnly check, so the second SetAttributes call does
                ' not restore Hidden.
                fa = RemoveAttribute(fa, FileAttributes.Hidden)
                File.SetAttributes(sNewFilePath, fa)
            End If
            If ((fa And FileAttributes.ReadOnly) = FileAttributes.ReadOnly) Then
                fa = RemoveAttribute(fa, FileAttributes.ReadOnly)
                File.SetAttributes(sNewFilePath, fa)
            End If

            Dim fiop As New FileIOPermission(FileIOPermissionAccess.Read Or FileIOPermissionAccess.Write, sNewFilePath)
            ' A failed demand is swallowed, so the copy's path is returned either way.
            Try
                fiop.Demand()
            Catch ex As SecurityException
            End Try
            Return (sNewFilePath)               ' File copied
        Catch ex As Exception
        End Try

        ' Any exception in the steps above, including a missing source or a failed copy, ends here
        ' as Nothing.
        Return (Nothing)       ' Error: cannot give access
    End Function

    Public Shared Function IsFolderEmpty(ByVal sPath As String) As Boolean
        ' A missing folder makes the enumeration throw rather than return True.
        Return Not Directory.EnumerateFileSystemEntries(sPath).Any
    End Function


    Public Shared Sub ClearFolder(ByVal sPath As String)
        If Not (Utils.Func.FolderExists(sPath)) Then
            Exit Sub
        End If

        ' The entries are snapshotted with ToList so that deleting them does not disturb the
        ' enumeration. Failures to delete single entries are not reported.
        Dim fs = Directory.EnumerateFileSystemEntries(sPath).ToList()
        For Each fspe In fs
            If (Utils.Func.FolderExists(fspe)) Then
                RemoveFolder(fspe)
            Else
                RemoveFile(fspe)
            End If
        Next
    End Sub

    Public Shared Function RemoveFile(ByRef sFile As String) As Boolean
        ' A file that is already absent counts as removed, so the result is True. Otherwise the
        ' result is DeleteFileW's success flag.
        If (IsFileExists(sFile)) Then
            Return (LongFilePathIO.Delete(sFile))
        End If
        Return (True)
    End Function

    '/ CopyFile with Overwrite
    Public Shared Function CopyFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
        If Not IsFileExists(sSrc) Then
            Return False                            ' no source file - no copy
        End If

        ' The comparison is case-insensitive and textual, so the same path in different case
        ' counts as the same file, and True is returned without copying.
        If (0 = String.Compare(sSrc, sDst, True)) Then
            Return True                             ' Cannot overwrite files that are the same (!)
        End If

        ' Remove destination file
        If Not RemoveFile(sDst) Then
            Return False                            ' cannot remove destination file
        End If

        ' The copy throws on failure, so False comes only from the checks above.
        LongFilePathIO.CopyFile(sSrc, sDst)

        Return True                             ' File successfully copied
    End Function

    Public Shared Function MoveFile(ByRef sSrc As String, ByRef sDst As String) As Boolean
        If Not CopyFile(sSrc, sDst) Then
            Return False                    ' cannot create destination file
        End If
        ' If deleting the source fails, False is returned while the copy at sDst remains.
        Return RemoveFile(sSrc)    ' remove source file
    End Function

End Class
