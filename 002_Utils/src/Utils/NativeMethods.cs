/*
 * Gives managed code direct access to Windows API calls together with the constants, enums and
 * sequential structs whose layouts must match the native ones field for field. Imports marked
 * SetLastError let a caller read the failure code with Marshal.GetLastWin32Error right after a
 * failed call. Several structs must have their size field set before the call that fills them.
 * SafeTokenHandle ties a token's lifetime to CloseHandle, and SUCCEEDED and FAILED test HRESULTs
 * by sign.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.Win32.SafeHandles;

namespace Utils
{
	/// <summary>
	/// The Windows API declarations that Win32, AppsInfo, HtmlLogger and DataTransfer call.
	/// </summary>
	public static class NativeMethods
	{
		/// <summary>
		/// GetTokenInformation fails with this code when the buffer is too small, so a caller can
		/// call once with length 0 to learn returnLength, allocate that much, then call again.
		/// </summary>
		public const int ERROR_INSUFFICIENT_BUFFER = 122;
		public const uint PROCESS_TERMINATE = 0x0001;
		public const uint PROCESS_QUERY_INFORMATION = 0x0400;
		public const uint PM_REMOVE = 0x0001;
		public const int WM_DESTROY = 0x0002;
		public const int WM_SIZE = 0x0005;
		public const int WM_SETFONT = 0x0030;
		public const int WM_GETFONT = 0x0031;
		public const uint LOCALE_USER_DEFAULT = 0x0400;
		public const int VER_PLATFORM_WIN32_NT = 2;
		/// <summary>
		/// These are the same bits as the VER_INFO members, typed uint for VerifyVersionInfoW's
		/// dwTypeMask, and are combined with |: VER_MAJORVERSION | VER_MINORVERSION gives 0x3.
		/// </summary>
		public const uint VER_MINORVERSION = 0x0000001;
		public const uint VER_MAJORVERSION = 0x0000002;
		public const uint VER_PLATFORMID = 0x0000008;

		public enum VER_INFO : uint { VER_MINORVERSION = 0x0000001, VER_MAJORVERSION = 0x0000002, VER_PLATFORMID = 0x0000008 }
		/// <summary>
		/// Passed to VerSetConditionMask once for each field that is compared.
		/// </summary>
		public enum VER_COND : int { VER_EQUAL = 1, VER_GREATER = 2, VER_GREATER_EQUAL = 3, VER_LESS = 4, VER_LESS_EQUAL = 5 }
		public enum LCTYPE : uint { LOCALE_SISO639LANGNAME = 0x0059, LOCALE_SISO3166CTRYNAME = 0x005A }
		public enum DeviceCaps : int { LOGPIXELSX = 88, LOGPIXELSY = 90 }
		public enum MONITOR_DPI_TYPE : int { MDT_EFFECTIVE_DPI = 0, MDT_ANGULAR_DPI = 1, MDT_RAW_DPI = 2, MDT_DEFAULT = MDT_EFFECTIVE_DPI }
		public enum MONITOR_DEFAULTTO : uint { MONITOR_DEFAULTTONULL = 0, MONITOR_DEFAULTTOPRIMARY = 1, MONITOR_DEFAULTTONEAREST = 2 }
		public enum WindowLongN : int { GWL_EXSTYLE = -20, GWLP_HINSTANCE = -6, GWL_STYLE = -16 }
		public enum WindowLongPtrNegativeIndex : int { GWLP_WNDPROC = -4, GWLP_HINSTANCE = -6, GWLP_USERDATA = -21 }
		[Flags] public enum DrawTextFlags : uint { DT_SINGLELINE = 0x00000020, DT_NOCLIP = 0x00000100, DT_CALCRECT = 0x00000400 }
		[Flags] public enum SnapshotFlags : uint { Process = 0x00000002 }
		[Flags] public enum DesiredAccesProcessToken : uint { TOKEN_DUPLICATE = 0x0002, TOKEN_QUERY = 0x0008 }
		public enum TOKEN_INFORMATION_CLASS { TokenElevationType = 18, TokenLinkedToken = 19, TokenElevation = 20, TokenIntegrityLevel = 25 }
		public enum TOKEN_ELEVATION_TYPE { TokenElevationTypeDefault = 1, TokenElevationTypeFull = 2, TokenElevationTypeLimited = 3 }
		public enum SECURITY_IMPERSONATION_LEVEL { SecurityAnonymous = 0, SecurityIdentification = 1, SecurityImpersonation = 2, SecurityDelegation = 3 }

		/// <summary>
		/// Width and Height subtract without checks, so (10, 20, 110, 70) gives 100 by 50 and a
		/// rectangle with right below left gives a negative width.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct RECT
		{
			public int left, top, right, bottom;
			public RECT(int left, int top, int right, int bottom) { this.left = left; this.top = top; this.right = right; this.bottom = bottom; }
			public int Width() { return right - left; }
			public int Height() { return bottom - top; }
		}

		[StructLayout(LayoutKind.Sequential)]
		public struct POINT
		{
			public int X, Y;
			public POINT(int x, int y) { X = x; Y = y; }
		}

		/// <summary>
		/// PeekMessage fills this struct, which then goes to TranslateMessage and DispatchMessage
		/// in that order.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct MSG
		{
			public IntPtr hwnd;
			public uint message;
			public IntPtr wParam;
			public IntPtr lParam;
			public uint time;
			public POINT pt;
		}

		/// <summary>
		/// cbData is the byte count at lpData, and that memory must stay valid until the ref
		/// overload of SendMessage returns.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct COPYDATASTRUCT
		{
			public IntPtr dwData;
			public int cbData;
			public IntPtr lpData;
		}

		/// <summary>
		/// dwOSVersionInfoSize must be set to Marshal.SizeOf of this struct before GetVersionExW or
		/// RtlGetVersion, which use it to tell which layout they are given.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct OSVERSIONINFOEXW
		{
			public int dwOSVersionInfoSize;
			public int dwMajorVersion;
			public int dwMinorVersion;
			public int dwBuildNumber;
			public int dwPlatformId;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)] public string szCSDVersion;
			public ushort wServicePackMajor;
			public ushort wServicePackMinor;
			public ushort wSuiteMask;
			public byte wProductType;
			public byte wReserved;
		}

		/// <summary>
		/// dwSize must be set to Marshal.SizeOf of this struct before Process32First. The IntPtr
		/// field makes that size differ between 32-bit and 64-bit processes, so it cannot be a
		/// constant.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct PROCESSENTRY32
		{
			public uint dwSize;
			public uint cntUsage;
			public uint th32ProcessID;
			public IntPtr th32DefaultHeapID;
			public uint th32ModuleID;
			public uint cntThreads;
			public uint th32ParentProcessID;
			public int pcPriClassBase;
			public uint dwFlags;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)] public string szExeFile;
		}

		/// <summary>
		/// TokenIsElevated is nonzero when the token is elevated.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct TOKEN_ELEVATION { public int TokenIsElevated; }

		[StructLayout(LayoutKind.Sequential)]
		public struct SID_AND_ATTRIBUTES { public IntPtr Sid; public uint Attributes; }

		/// <summary>
		/// Label.Sid points into the buffer that GetTokenInformation filled, so it must be read,
		/// through GetSidSubAuthority, before that buffer is freed.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public struct TOKEN_MANDATORY_LABEL { public SID_AND_ATTRIBUTES Label; }

		/// <summary>
		/// This is a class, so it is passed by reference, and its initializer fills in the dwLength
		/// that GlobalMemoryStatusEx requires.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
		public class MEMORYSTATUSEX
		{
			public uint dwLength = (uint)Marshal.SizeOf(typeof(MEMORYSTATUSEX));
			public uint dwMemoryLoad;
			public ulong ullTotalPhys;
			public ulong ullAvailPhys;
			public ulong ullTotalPageFile;
			public ulong ullAvailPageFile;
			public ulong ullTotalVirtual;
			public ulong ullAvailVirtual;
			public ulong ullAvailExtendedVirtual;
		}

		/// <summary>
		/// A process token handle, closed by CloseHandle.
		/// </summary>
		public class SafeTokenHandle : SafeHandleZeroOrMinusOneIsInvalid
		{
			/// <summary>
			/// The interop marshaller uses this parameterless constructor to create the handle
			/// returned through an out SafeTokenHandle parameter.
			/// </summary>
			private SafeTokenHandle() : base(true) { }
			public SafeTokenHandle(IntPtr handle) : base(true) { SetHandle(handle); }
			/// <summary>
			/// Runs once, when the handle is disposed or finalized; the base class skips it for 0
			/// and -1, which it treats as invalid.
			/// </summary>
			protected override bool ReleaseHandle() { return CloseHandle(handle); }
		}

		/// <summary>
		/// A negative HRESULT is a failure, so S_FALSE (1) counts as success here.
		/// </summary>
		public static bool SUCCEEDED(int hr) { return hr >= 0; }
		public static bool FAILED(int hr) { return hr < 0; }

		[DllImport("kernel32.dll", SetLastError = true)] public static extern bool CloseHandle(IntPtr handle);
		[DllImport("kernel32.dll")] public static extern void SetLastError(uint dwErrCode);
		[DllImport("kernel32.dll")] public static extern uint GetLastError();
		/// <summary>
		/// The result is the number of characters needed, including the terminator. When it exceeds
		/// nSize the buffer was too small and the call must be repeated with that size; 0 means
		/// failure.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)] public static extern uint ExpandEnvironmentStrings(string lpSrc, StringBuilder lpDst, int nSize);
		[DllImport("kernel32.dll", SetLastError = true)] public static extern bool GlobalMemoryStatusEx([In, Out] MEMORYSTATUSEX lpBuffer);
		[DllImport("kernel32.dll")] public static extern ulong GetTickCount64();
		/// <summary>
		/// The 32-bit count wraps after about 49.7 days, while GetTickCount64 does not.
		/// </summary>
		[DllImport("kernel32.dll")] public static extern uint GetTickCount();
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)] public static extern IntPtr LoadLibrary(string lpFileName);
		/// <summary>
		/// ANSI because exported function names are ANSI strings. FreeLibrary must wait until no
		/// function obtained this way is used any more.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Ansi, SetLastError = true)] public static extern IntPtr GetProcAddress(IntPtr hModule, string procName);
		[DllImport("kernel32.dll", SetLastError = true)] public static extern bool FreeLibrary(IntPtr hModule);
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool GetVersionExW(ref OSVERSIONINFOEXW osvi);
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)] public static extern bool VerifyVersionInfoW(ref OSVERSIONINFOEXW lpVersionInfo, uint dwTypeMask, ulong dwlConditionMask);
		/// <summary>
		/// Returns the new mask, so calls are chained, one per field and condition, and the final
		/// result goes to VerifyVersionInfoW.
		/// </summary>
		[DllImport("kernel32.dll")] public static extern ulong VerSetConditionMask(ulong dwlConditionMask, uint dwTypeBitMask, int dwConditionMask);
		/// <summary>
		/// Returns an NTSTATUS, with 0 meaning success. Unlike GetVersionExW, it reports the real
		/// version whatever the application manifest declares.
		/// </summary>
		[DllImport("ntdll.dll")] public static extern int RtlGetVersion(ref OSVERSIONINFOEXW versionInfo);
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode)] public static extern int GetLocaleInfo(uint Locale, LCTYPE LCType, StringBuilder lpLCData, int cchData);
		/// <summary>
		/// Fails with INVALID_HANDLE_VALUE (-1) rather than zero, and the snapshot must be closed
		/// with CloseHandle.
		/// </summary>
		[DllImport("kernel32.dll", SetLastError = true)] public static extern IntPtr CreateToolhelp32Snapshot(uint dwFlags, uint th32ProcessID);
		/// <summary>
		/// Process32First fills the first entry, and Process32Next is called on the same struct
		/// until it returns false.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, EntryPoint = "Process32FirstW")] public static extern bool Process32First(IntPtr hSnapshot, ref PROCESSENTRY32 lppe);
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, EntryPoint = "Process32NextW")] public static extern bool Process32Next(IntPtr hSnapshot, ref PROCESSENTRY32 lppe);
		[DllImport("kernel32.dll", SetLastError = true)] public static extern IntPtr OpenProcess(uint dwDesiredAccess, bool bInheritHandle, uint dwProcessId);
		[DllImport("kernel32.dll", SetLastError = true)] public static extern bool TerminateProcess(IntPtr hProcess, uint uExitCode);

		[DllImport("advapi32.dll", SetLastError = true)] public static extern bool OpenProcessToken(IntPtr hProcess, uint desiredAccess, out SafeTokenHandle hToken);
		[DllImport("advapi32.dll", SetLastError = true)] public static extern bool GetTokenInformation(SafeTokenHandle hToken, TOKEN_INFORMATION_CLASS tokenInfoClass, IntPtr pTokenInfo, int tokenInfoLength, out int returnLength);
		[DllImport("advapi32.dll", SetLastError = true)] public static extern bool DuplicateToken(SafeTokenHandle ExistingTokenHandle, SECURITY_IMPERSONATION_LEVEL ImpersonationLevel, out SafeTokenHandle DuplicateTokenHandle);
		/// <summary>
		/// Returns a pointer to a DWORD, read with Marshal.ReadInt32. The last sub-authority of the
		/// integrity label's SID gives the integrity level.
		/// </summary>
		[DllImport("advapi32.dll", SetLastError = true)] public static extern IntPtr GetSidSubAuthority(IntPtr pSid, uint nSubAuthority);

		/// <summary>
		/// hWnd 0 shows the box without an owner window.
		/// </summary>
		[DllImport("user32.dll", CharSet = CharSet.Unicode)] public static extern int MessageBoxW(int hWnd, string text, string caption, uint type);
		[DllImport("user32.dll")] public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		[DllImport("user32.dll", CharSet = CharSet.Unicode)] public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, string lParam);
		/// <summary>
		/// The overload used for WM_COPYDATA, which marshals the COPYDATASTRUCT by reference.
		/// </summary>
		[DllImport("user32.dll", SetLastError = true)] public static extern IntPtr SendMessage(IntPtr hWnd, int msg, IntPtr wParam, ref COPYDATASTRUCT lParam);
		[DllImport("user32.dll")] public static extern bool PostMessage(IntPtr hWnd, int msg, int wParam, int lParam);
		[DllImport("user32.dll")] public static extern bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam);
		/// <summary>
		/// With PM_REMOVE the message leaves the queue. A false result means the queue held nothing
		/// that matched.
		/// </summary>
		[DllImport("user32.dll")] public static extern bool PeekMessage(ref MSG lpMsg, IntPtr hWnd, uint wMsgFilterMin, uint wMsgFilterMax, uint wRemoveMsg);
		[DllImport("user32.dll")] public static extern bool TranslateMessage(ref MSG lpMsg);
		[DllImport("user32.dll")] public static extern IntPtr DispatchMessage(ref MSG lpMsg);
		[DllImport("user32.dll")] public static extern bool GetWindowRect(IntPtr hWnd, out RECT lpRect);
		[DllImport("user32.dll")] public static extern bool ScreenToClient(IntPtr hWnd, ref RECT lpRect);
		[DllImport("user32.dll")] public static extern bool MoveWindow(IntPtr hWnd, int X, int Y, int nWidth, int nHeight, bool bRepaint);
		[DllImport("user32.dll")] public static extern bool GetCursorPos(out POINT lpPoint);
		[DllImport("user32.dll")] public static extern IntPtr MonitorFromPoint(POINT pt, uint dwFlags);
		[DllImport("shcore.dll")] public static extern int GetDpiForMonitor(IntPtr hmonitor, MONITOR_DPI_TYPE dpiType, out uint dpiX, out uint dpiY);
		/// <summary>
		/// Each DC obtained here must be handed back with ReleaseDC using the same hWnd.
		/// </summary>
		[DllImport("user32.dll")] public static extern IntPtr GetDC(IntPtr hWnd);
		[DllImport("user32.dll")] public static extern int ReleaseDC(IntPtr hWnd, IntPtr hDC);
		[DllImport("user32.dll")] public static extern int GetDlgCtrlID(IntPtr hwndCtl);
		[DllImport("user32.dll", SetLastError = true)] public static extern int GetWindowLong(IntPtr hWnd, int nIndex);
		/// <summary>
		/// 32-bit user32 exports only SetWindowLong, so a caller chooses between this and
		/// SetWindowLongPtr64 by IntPtr.Size.
		/// </summary>
		[DllImport("user32.dll", EntryPoint = "SetWindowLong")] public static extern IntPtr SetWindowLongPtr32(IntPtr hWnd, int nIndex, IntPtr dwNewLong);
		[DllImport("user32.dll", EntryPoint = "SetWindowLongPtr")] public static extern IntPtr SetWindowLongPtr64(IntPtr hWnd, int nIndex, IntPtr dwNewLong);
		[DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern IntPtr CreateWindowExW(uint dwExStyle, string lpClassName, string lpWindowName, uint dwStyle, int x, int y, int nWidth, int nHeight, IntPtr hWndParent, IntPtr hMenu, IntPtr hInstance, IntPtr lpParam);
		/// <summary>
		/// With DT_CALCRECT nothing is drawn; the rectangle is grown to fit the text instead. A
		/// cchText of -1 takes a null-terminated string.
		/// </summary>
		[DllImport("user32.dll", CharSet = CharSet.Unicode)] public static extern int DrawTextW(IntPtr hdc, string lpchText, int cchText, ref RECT lprc, uint format);

		[DllImport("gdi32.dll")] public static extern int GetDeviceCaps(IntPtr hdc, DeviceCaps nIndex);
		[DllImport("gdi32.dll")] public static extern IntPtr CreateCompatibleDC(IntPtr hdc);
		/// <summary>
		/// Returns the previously selected object, which should be selected back before DeleteDC.
		/// </summary>
		[DllImport("gdi32.dll")] public static extern IntPtr SelectObject(IntPtr hdc, IntPtr h);
		[DllImport("gdi32.dll")] public static extern bool DeleteDC(IntPtr hdc);

		[DllImport("ole32.dll")] public static extern int StringFromCLSID([In] ref Guid rclsid, [MarshalAs(UnmanagedType.LPWStr)] ref string lplpsz);
		[DllImport("ole32.dll", CharSet = CharSet.Unicode)] public static extern int CLSIDFromProgID(string lpszProgID, out Guid pclsid);
		[DllImport("ole32.dll", CharSet = CharSet.Unicode)] public static extern int CLSIDFromString(string lpsz, out Guid pclsid);

		// The shell's file icons (Func.GetIcon).
		public const uint SHGFI_ICON = 0x100, SHGFI_LARGEICON = 0x0, SHGFI_SMALLICON = 0x1, SHGFI_USEFILEATTRIBUTES = 0x10;
		public const uint FILE_ATTRIBUTE_NORMAL = 0x80;
		/// <summary>
		/// When SHGFI_ICON is set, the hIcon returned belongs to the caller and must be freed with
		/// DestroyIcon.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		public struct SHFILEINFO
		{
			public IntPtr hIcon;
			public int iIcon;
			public uint dwAttributes;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)] public string szDisplayName;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)] public string szTypeName;
		}
		/// <summary>
		/// cbFileInfo is Marshal.SizeOf of SHFILEINFO. Combining SHGFI_USEFILEATTRIBUTES with
		/// FILE_ATTRIBUTE_NORMAL looks up the icon by the name's extension without touching the
		/// file.
		/// </summary>
		[DllImport("shell32.dll", CharSet = CharSet.Unicode)] public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, uint uFlags);
		[DllImport("user32.dll", SetLastError = true)] public static extern bool DestroyIcon(IntPtr hIcon);

		[Flags] public enum FileSystemFeature : uint { CaseSensitiveSearch = 1, CasePreservedNames = 2, UnicodeOnDisk = 4, PersistentACLS = 8 }
		/// <summary>
		/// rootPathName names a volume root with a trailing backslash, such as "C:\". The feature
		/// flags show, for example, whether names are case sensitive.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		public static extern bool GetVolumeInformation(string rootPathName, StringBuilder volumeNameBuffer, int volumeNameSize, out uint volumeSerialNumber, out uint maximumComponentLength, out FileSystemFeature fileSystemFlags, StringBuilder fileSystemNameBuffer, int nFileSystemNameSize);
	}
}
