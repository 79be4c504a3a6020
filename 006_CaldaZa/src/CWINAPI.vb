Imports System.Runtime.InteropServices

''' <summary>
''' The Windows API calls the engine makes: windows of the host programs (find, show, message) and
''' long-path file calls of LongFilePathIO.
''' </summary>
Friend Class CWINAPI

    ''' <summary>
    ''' WM_CLOSE is the message that asks a window to close when sent through SendMessage,
    ''' SW_MINIMIZE is the ShowWindow command that minimizes a window, and 32 is the Win32 error
    ''' code that GetLastError gives for a file held open by another process.
    ''' </summary>
    Public Const WM_CLOSE As Integer = &H10
    Public Const SW_MINIMIZE As Integer = 6
    Public Const ERROR_SHARING_VIOLATION As Integer = 32

    ''' <summary>
    ''' The layout must match the native record field for field: sequential order, Unicode strings
    ''' and buffers of exactly 260 and 14 characters, because FindFirstFileW writes each field at a
    ''' fixed offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure WIN32_FIND_DATAW
        Public dwFileAttributes As UInteger
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        ''' <summary>
        ''' The file size comes in two 32-bit halves, size = nFileSizeHigh × 4294967296 +
        ''' nFileSizeLow, so High 1 and Low 5 mean 4294967301 bytes.
        ''' </summary>
        Public nFileSizeHigh As UInteger
        Public nFileSizeLow As UInteger
        Public dwReserved0 As UInteger
        Public dwReserved1 As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)>
        Public cAlternateFileName As String
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindWindowEx(ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr,
                                        ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    End Function

    ''' <summary>
    ''' ShowWindow and SendMessage are declared without SetLastError, so GetLastError below says
    ''' nothing about them.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function CopyFileW(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Boolean) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function DeleteFileW(ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' On failure this returns INVALID_HANDLE_VALUE (-1), not zero, and any other handle it returns
    ''' must be released with FindClose.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function FindFirstFileW(ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATAW) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function FindClose(ByVal hFindFile As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The error code the last of the calls above set (they are declared SetLastError).
    ''' </summary>
    Public Shared Function GetLastError() As Integer
        Return Marshal.GetLastWin32Error()
    End Function

End Class
