/*
 * Wraps Win32 and shell calls in static helpers for a desktop program. They cover token queries
 * for admin membership, elevation and integrity level; monitor DPI, the cursor, message boxes and
 * a message pump; the real OS version, locale, text measuring, uptime, registry reads and
 * installed .NET Framework versions; and starting, opening and ending processes. Many helpers
 * catch exceptions and return false, -1, zero or a caller-supplied default instead of throwing.
 * BrowseFolderDialog drives the shell folder picker through a callback that recovers the instance
 * from a pinned handle, and it can add a file-types box kept sized by a subclassed window
 * procedure. OLEAutomationHelper turns a ProgID into a server executable path through RegGetValue.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;
using System.Windows;
using Microsoft.Win32;

namespace Utils
{
	public static class Win32
	{
		/// <summary>
		/// MessageBox style bits for MsgBox's flags, combined with OR: the low values pick the
		/// buttons, 16 to 128 the icon, multiples of 256 the default button, and higher single bits
		/// the modality and placement; e.g. MB_YESNO | MB_ICONQUESTION | MB_DEFBUTTON2 = 4 + 32 +
		/// 256 = 292.
		/// </summary>
		public const uint MB_OK = 0;
		public const uint MB_OKCANCEL = 1;
		public const uint MB_ABORTRETRYIGNORE = 2;
		public const uint MB_YESNOCANCEL = 3;
		public const uint MB_YESNO = 4;
		public const uint MB_RETRYCANCEL = 5;
		public const uint MB_CANCELTRYCONTINUE = 6;
		public const uint MB_ICONERROR = 16;
		public const uint MB_ICONQUESTION = 32;
		public const uint MB_ICONWARNING = 48;
		public const uint MB_ICONINFORMATION = 64;
		public const uint MB_USERICON = 128;
		public const uint MB_DEFBUTTON1 = 0;
		public const uint MB_DEFBUTTON2 = 256;
		public const uint MB_DEFBUTTON3 = 512;
		public const uint MB_DEFBUTTON4 = 768;
		public const uint MB_APPLMODAL = 0;
		public const uint MB_SYSTEMMODAL = 4096;
		public const uint MB_TASKMODAL = 8192;
		public const uint MB_HELP = 16384;
		public const uint MB_NOFOCUS = 32768;
		public const uint MB_SETFOREGROUND = 65536;
		public const uint MB_DEFAULT_DESKTOP_ONLY = 131072;
		public const uint MB_TOPMOST = 262144;
		public const uint MB_RIGHT = 524288;
		public const uint MB_RTLREADING = 1048576;

		/// <summary>
		/// True only when the current identity is in the built-in Administrators role; any
		/// exception while querying yields false rather than propagating.
		/// </summary>
		public static bool IsRunAsAdmin()
		{
			try
			{
				return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
			}
			catch
			{
			}

			return false;
		}

		/// <summary>
		/// Tells whether the user belongs to Administrators even when the process runs with a
		/// filtered, non-elevated token, because for a limited elevation type it checks the linked
		/// full token instead of the process's own. Each failing native call raises Win32Exception
		/// with the last error, which the catch turns into false; the finally closes both token
		/// handles and frees both buffers on every path.
		/// </summary>
		public static bool IsUserInAdminGroup()
		{
			bool bResult = false;
			NativeMethods.SafeTokenHandle hToken = null;
			NativeMethods.SafeTokenHandle hTokenToCheck = null;
			IntPtr pElevationType = IntPtr.Zero;
			IntPtr pLinkedToken = IntPtr.Zero;
			int cbSize = 0;

			try
			{
				// TOKEN_DUPLICATE is needed for the DuplicateToken call below, TOKEN_QUERY for
				// GetTokenInformation.
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, (uint)(NativeMethods.DesiredAccesProcessToken.TOKEN_QUERY | NativeMethods.DesiredAccesProcessToken.TOKEN_DUPLICATE), out hToken))
					throw new Win32Exception();

				// Elevation types and linked tokens exist only from major version 6; below that
				// hTokenToCheck stays null, so the process token itself is duplicated and checked.
				if (Environment.OSVersion.Version.Major >= 6)
				{
					// Running Vista/7/8 OS
					// Retrieve TokenElevationType information
					cbSize = sizeof(int);
					pElevationType = Marshal.AllocHGlobal(cbSize);
					if (pElevationType == IntPtr.Zero)
						throw new Win32Exception();

					if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenElevationType, pElevationType, cbSize, out cbSize))
						throw new Win32Exception();

					// Limited means this token is the filtered half of a split admin token, whose
					// group list hides the admin SID; the linked token carries it.
					if(Marshal.ReadInt32(pElevationType) == (int)NativeMethods.TOKEN_ELEVATION_TYPE.TokenElevationTypeLimited)
					{
						// Get handle to linked token
						cbSize = IntPtr.Size;
						pLinkedToken = Marshal.AllocHGlobal(cbSize);
						if (pLinkedToken == IntPtr.Zero)
							throw new Win32Exception();

						if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenLinkedToken, pLinkedToken, cbSize, out cbSize))
							throw new Win32Exception();

						// The linked token handle becomes owned by the SafeTokenHandle and is
						// closed in the finally.
						hTokenToCheck = new NativeMethods.SafeTokenHandle(Marshal.ReadIntPtr(pLinkedToken));
					}
				}
	
				// CheckTokenMembership requires an impersonation token
				if(hTokenToCheck == null)
				{
					// Identification level is enough to query group membership without letting the
					// duplicate act as the user.
					if (!NativeMethods.DuplicateToken(hToken, NativeMethods.SECURITY_IMPERSONATION_LEVEL.SecurityIdentification, out hTokenToCheck))
						throw new Win32Exception();
				}

				// Check if the token to be checked contains admin SID
				WindowsIdentity identityToCheck = new WindowsIdentity(hTokenToCheck.DangerousGetHandle());
				WindowsPrincipal principal = new WindowsPrincipal(identityToCheck);
				// The admin check runs against whichever token was chosen above: the linked full
				// token, or a duplicate of the process token.
				bResult = principal.IsInRole(WindowsBuiltInRole.Administrator);
			}
			catch
			{
				return false;
			}
			finally
			{
				// Centralized cleanup for all allocated resources
				if (hToken != null)
				{
					hToken.Close();
					hToken = null;
				}
				if (hTokenToCheck != null)
				{
					hTokenToCheck.Close();
					hTokenToCheck = null;
				}
				if (pElevationType != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(pElevationType);
					pElevationType = IntPtr.Zero;
				}
				if (pLinkedToken != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(pLinkedToken);
					pLinkedToken = IntPtr.Zero;
				}
			}

			return bResult;
		}

		/// <summary>
		/// Reads TokenElevation from the process token, where a nonzero TokenIsElevated means the
		/// process runs elevated. Every failure also returns false, so false does not tell "not
		/// elevated" from "could not query".
		/// </summary>
		public static bool IsProcessElevated()
		{
			bool bIsElevated = false;
			NativeMethods.SafeTokenHandle hToken = null;
			int cbTokenElevation = 0;
			IntPtr pTokenElevation = IntPtr.Zero;

			try
			{
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, (uint)NativeMethods.DesiredAccesProcessToken.TOKEN_QUERY, out hToken))
					throw new Win32Exception();

				// The buffer is sized from the marshalled struct, so GetTokenInformation gets
				// exactly the length this information class needs.
				cbTokenElevation = Marshal.SizeOf(typeof(NativeMethods.TOKEN_ELEVATION));
				pTokenElevation = Marshal.AllocHGlobal(cbTokenElevation);
				if (pTokenElevation == IntPtr.Zero)
					throw new Win32Exception();

				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenElevation, pTokenElevation, cbTokenElevation, out cbTokenElevation))
					throw new Win32Exception();

				NativeMethods.TOKEN_ELEVATION tokenElevation = (NativeMethods.TOKEN_ELEVATION)Marshal.PtrToStructure(pTokenElevation, typeof(NativeMethods.TOKEN_ELEVATION));
				bIsElevated = ((int)tokenElevation.TokenIsElevated) != 0;
			}
			catch
			{
				return false;
			}
			finally
			{
				if (hToken != null)
				{
					hToken.Close();
					hToken = null;
				}
				if (pTokenElevation != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(pTokenElevation);
					pTokenElevation = IntPtr.Zero;
					cbTokenElevation = 0;
				}
			}

			return bIsElevated;
		}

		/// <summary>
		/// Returns the integrity level's RID. An integrity label SID has the form S-1-16-RID with a
		/// single subauthority, so index 0 holds the level. Any failure returns -1.
		/// </summary>
		public static int GetProcessIntegrityLevel()
		{
			int IL = -1;
			NativeMethods.SafeTokenHandle hToken = null;
			int cbTokenIL = 0;
			IntPtr pTokenIL = IntPtr.Zero;

			try
			{
				if (!NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, (uint)NativeMethods.DesiredAccesProcessToken.TOKEN_QUERY, out hToken))
					throw new Win32Exception();

				// Sizing call: with a null buffer and length 0 the call fails and puts the needed
				// size in cbTokenIL; ERROR_INSUFFICIENT_BUFFER is the expected failure, and any
				// other error aborts.
				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenIntegrityLevel, IntPtr.Zero, 0, out cbTokenIL))
				{
					int e = Marshal.GetLastWin32Error();
					if (e != NativeMethods.ERROR_INSUFFICIENT_BUFFER)
						throw new Win32Exception(e);
				}

				pTokenIL = Marshal.AllocHGlobal(cbTokenIL);
				if (pTokenIL == IntPtr.Zero)
					throw new Win32Exception();

				if (!NativeMethods.GetTokenInformation(hToken, NativeMethods.TOKEN_INFORMATION_CLASS.TokenIntegrityLevel, pTokenIL, cbTokenIL, out cbTokenIL))
					throw new Win32Exception();

				// The label's Sid points into pTokenIL, so it must be read before the finally
				// frees that buffer.
				NativeMethods.TOKEN_MANDATORY_LABEL tokenIL = (NativeMethods.TOKEN_MANDATORY_LABEL)Marshal.PtrToStructure(pTokenIL, typeof(NativeMethods.TOKEN_MANDATORY_LABEL));
				IntPtr pIL = NativeMethods.GetSidSubAuthority(tokenIL.Label.Sid, 0U);
				IL = Marshal.ReadInt32(pIL);
			}
			catch
			{
				return -1;
			}
			finally
			{
				if (hToken != null)
				{
					hToken.Close();
					hToken = null;
				}
				if (pTokenIL != IntPtr.Zero)
				{
					Marshal.FreeHGlobal(pTokenIL);
					pTokenIL = IntPtr.Zero;
					cbTokenIL = 0;
				}
			}

			return IL;
		}

		/// <summary>
		/// Picks the monitor nearest the window's top-left corner, so a window straddling two
		/// monitors is measured on the one holding that corner. Only the horizontal DPI is
		/// returned.
		/// </summary>
		public static uint GetMonitorDpiFromHWND(IntPtr hWnd, NativeMethods.MONITOR_DPI_TYPE dpiType)
		{
			// Get window coords
			NativeMethods.RECT rWindow;
			NativeMethods.GetWindowRect(hWnd, out rWindow);
			// Get monitor from point
			NativeMethods.POINT pMonitor = new NativeMethods.POINT(rWindow.left, rWindow.top);
			IntPtr hMonitor = NativeMethods.MonitorFromPoint(pMonitor, (uint)NativeMethods.MONITOR_DEFAULTTO.MONITOR_DEFAULTTONEAREST);

			// On Win8.1 or above get DPI using monitor
			try
			{
				uint dpiX = 0, dpiY = 0;
				// On systems without this export the call throws, and the catch lets the screen-DC
				// fallback run; the exception, not the return value, decides which path is taken.
				NativeMethods.GetDpiForMonitor(hMonitor, dpiType, out dpiX, out dpiY);
				return dpiX;
			}
			catch
			{
				// Ignore
			}

			// If we get here, we are using Win8 or below.
			// Either way, there is only one DPI

			// GetDpiForMonitor() is much easier to use, but that only works in Win8.1 or above.

			IntPtr dc = NativeMethods.GetDC(IntPtr.Zero);
			// A DC for the whole screen (null window) gives the system-wide DPI; LOGPIXELSX
			// matches returning dpiX above, and ReleaseDC pairs with GetDC.
			int dpi = NativeMethods.GetDeviceCaps(dc, NativeMethods.DeviceCaps.LOGPIXELSX);
			NativeMethods.ReleaseDC(IntPtr.Zero, dc);
			return (uint)dpi;
		}

		/// <summary>
		/// Screen coordinates in pixels, copied into a WPF Point without any DPI scaling.
		/// </summary>
		public static Point GetScreenCursorPosition()
		{
			NativeMethods.POINT pCursor;
			NativeMethods.GetCursorPos(out pCursor);
			return new Point(pCursor.X, pCursor.Y);
		}

		/// <summary>
		/// Owner 0 leaves the box ownerless; flags 0 is MB_OK with no icon, under the title
		/// "Debug".
		/// </summary>
		public static void MsgBox(string msg)
		{
			NativeMethods.MessageBoxW(0, msg, "Debug", 0);
		}

		public static void MsgBox(string msg, string title, uint flags)
		{
			NativeMethods.MessageBoxW(0, msg, title, flags);
		}

		/// <summary>
		/// Translates and dispatches every message already queued for this thread, then returns as
		/// soon as the queue is empty. PeekMessage never waits, so calling this inside a long loop
		/// keeps windows responsive.
		/// </summary>
		public static void AppProcessMessages()
		{
			NativeMethods.MSG msg = new NativeMethods.MSG();
			while (NativeMethods.PeekMessage(ref msg, IntPtr.Zero, 0, 0, NativeMethods.PM_REMOVE))
			{
				NativeMethods.TranslateMessage(ref msg);
				NativeMethods.DispatchMessage(ref msg);
			}
		}

		/// <summary>
		/// Checks that ntdll exports RtlGetVersion before calling it through the P/Invoke, so the
		/// call never runs where the export is missing. False means nothing was read and os is
		/// unchanged. FreeLibrary balances the LoadLibrary reference.
		/// </summary>
		private static bool NtRtlGetVersion(ref NativeMethods.OSVERSIONINFOEXW os)
		{
			IntPtr hModule = NativeMethods.LoadLibrary("ntdll.dll");
			if (hModule == IntPtr.Zero)
				return false;

			IntPtr iProc = NativeMethods.GetProcAddress(hModule, "RtlGetVersion");
			bool bResult = false;
			if (iProc != IntPtr.Zero)
			{
				NativeMethods.RtlGetVersion(ref os);
				bResult = true;
			}

			NativeMethods.FreeLibrary(hModule);
			return bResult;
		}

		/// <summary>
		/// Managed signature of a window procedure, used both to subclass a window and to call its
		/// previous procedure.
		/// </summary>
		private delegate IntPtr WndProcDelegate(IntPtr hWnd, int message, IntPtr wParam, IntPtr lParam);

		/// <summary>
		/// Installs newWndProc as hWnd's window procedure and returns the previous procedure
		/// wrapped as a delegate, so the new one can forward messages. The caller must keep
		/// newWndProc referenced for as long as the window may call it, since native code holds
		/// only a function pointer.
		/// </summary>
		private static WndProcDelegate SetWindowProc(IntPtr hWnd, WndProcDelegate newWndProc)
		{
			IntPtr pOldWndProc = Marshal.GetFunctionPointerForDelegate(newWndProc);
			IntPtr pOldWndProcResult;

			// IntPtr.Size picks the entry point matching the process bitness, where 4 means a
			// 32-bit process.
			if (IntPtr.Size == 4)
				pOldWndProcResult = NativeMethods.SetWindowLongPtr32(hWnd, (int)NativeMethods.WindowLongPtrNegativeIndex.GWLP_WNDPROC, pOldWndProc);
			else
				pOldWndProcResult = NativeMethods.SetWindowLongPtr64(hWnd, (int)NativeMethods.WindowLongPtrNegativeIndex.GWLP_WNDPROC, pOldWndProc);

			return (WndProcDelegate)Marshal.GetDelegateForFunctionPointer(pOldWndProcResult, typeof(WndProcDelegate));
		}

		/// <summary>
		/// True when the running OS is at least major.minor on the NT platform, as reported by
		/// VerifyVersionInfoW. It applies greater-or-equal conditions to both version parts and an
		/// equality condition to the platform id. GetRealOsVersion uses it to probe one candidate
		/// version at a time.
		/// </summary>
		private static bool VerifyOsVersion(int major, int minor)
		{
			NativeMethods.OSVERSIONINFOEXW osi = new NativeMethods.OSVERSIONINFOEXW();
			ulong dwlConditionMask = 0;

			osi.dwOSVersionInfoSize = Marshal.SizeOf(typeof(NativeMethods.OSVERSIONINFOEXW));
			osi.dwMajorVersion = major;
			osi.dwMinorVersion = minor;
			osi.dwPlatformId = (int)NativeMethods.VER_PLATFORM_WIN32_NT;
			dwlConditionMask = NativeMethods.VerSetConditionMask(dwlConditionMask, (uint)NativeMethods.VER_INFO.VER_MAJORVERSION, (int)NativeMethods.VER_COND.VER_GREATER_EQUAL);
			dwlConditionMask = NativeMethods.VerSetConditionMask(dwlConditionMask, (uint)NativeMethods.VER_INFO.VER_MINORVERSION, (int)NativeMethods.VER_COND.VER_GREATER_EQUAL);
			dwlConditionMask = NativeMethods.VerSetConditionMask(dwlConditionMask, (uint)NativeMethods.VER_INFO.VER_PLATFORMID, (int)NativeMethods.VER_COND.VER_EQUAL);
			bool ok = NativeMethods.VerifyVersionInfoW(ref osi, NativeMethods.VER_MAJORVERSION | NativeMethods.VER_MINORVERSION | NativeMethods.VER_PLATFORMID, dwlConditionMask);

			if (!ok)
				NativeMethods.GetLastError();

			return ok;
		}

		/// <summary>
		/// Starts from GetVersionExW's answer, raises it while VerifyOsVersion confirms a higher
		/// one, and turns to RtlGetVersion when the result stays at 6.2. Returns false only when no
		/// major version was found. productType comes from GetVersionExW alone and stays 0 if that
		/// call fails.
		/// </summary>
		public static bool GetRealOsVersion(out int major, out int minor, out int productType)
		{
			major = minor = productType = 0;

			// try via GetVersionExW
			NativeMethods.OSVERSIONINFOEXW os = new NativeMethods.OSVERSIONINFOEXW();
			os.dwOSVersionInfoSize = Marshal.SizeOf(typeof(NativeMethods.OSVERSIONINFOEXW));
			if (NativeMethods.GetVersionExW(ref os) && os.dwPlatformId == NativeMethods.VER_PLATFORM_WIN32_NT)
			{
				major = os.dwMajorVersion;
				minor = os.dwMinorVersion;
				productType = os.wProductType;   // VER_NT_WORKSTATION, VER_NT_DOMAIN_CONTROLLER, VER_NT_SERVER
			}

			// look for a highest version using documented APIs
			bool testOk;
			do
			{
				// Probes the next major with minor 0; e.g. starting from 6.1, a true for 7.0 sets
				// 7.0 and tries 8.0, and the first false ends the loop.
				int testMajor = major + 1;
				testOk = VerifyOsVersion(testMajor, 0);
				if (testOk)
				{
					major = testMajor;
					minor = 0;
				}
			} while (testOk);

			do
			{
				// Then probes minors of the final major; e.g. from 6.1, true for 6.2 and false for
				// 6.3 leaves 6.2.
				int testMinor = minor + 1;
				testOk = VerifyOsVersion(major, testMinor);
				if (testOk)
					minor = testMinor;
			} while (testOk);

			// VerifyVersionInfoW does not work on Win8.1 and may return 6.2 while actual version is higher
			if (major == 6 && minor == 2)
			{
				// switch to undocumented RtlGetVersion() which knows about higher version codes (but 10.0 is max for RtlGetVersion())
				if (NtRtlGetVersion(ref os) && (os.dwMajorVersion > 6 || (os.dwMajorVersion == 6 && os.dwMinorVersion > 2)))
				{
					// Taken only when higher than 6.2, so this step can raise the result but never
					// lower it.
					major = os.dwMajorVersion;
					minor = os.dwMinorVersion;
				}
			}

			return major > 0;
		}

		/// <summary>
		/// Builds a "language-country" tag from the user's default locale, e.g. "en" and "US" give
		/// "en-US". When only the language lookup succeeds the result ends with "-". When only the
		/// country succeeds it is the country alone, and when both fail it is "".
		/// </summary>
		public static string GetCurrentLangCountryPair()
		{
			string lang = "";
			StringBuilder sb = new StringBuilder(512);
			if (NativeMethods.GetLocaleInfo(NativeMethods.LOCALE_USER_DEFAULT, NativeMethods.LCTYPE.LOCALE_SISO639LANGNAME, sb, 512) > 0)
			{
				lang = sb.ToString();
				lang += "-";
			}
			// sb is reused; GetLocaleInfo writes from its start, so no language text is left in
			// the result.
			if (NativeMethods.GetLocaleInfo(NativeMethods.LOCALE_USER_DEFAULT, NativeMethods.LCTYPE.LOCALE_SISO3166CTRYNAME, sb, 512) > 0)
				lang += sb.ToString();

			return lang;
		}

		/// <summary>
		/// Compute the width and height of a string.
		/// </summary>
		public static Tuple<int, int> GetTextSize(string text, IntPtr hFont, uint flag = (uint)NativeMethods.DrawTextFlags.DT_NOCLIP | (uint)NativeMethods.DrawTextFlags.DT_SINGLELINE)
		{
			// A memory DC compatible with the screen; selecting hFont into it makes DrawTextW
			// measure in that font.
			IntPtr hDc = NativeMethods.CreateCompatibleDC(IntPtr.Zero);
			IntPtr hOldFont = NativeMethods.SelectObject(hDc, hFont);

			NativeMethods.RECT rText = new NativeMethods.RECT(0, 0, 0, 0);

			// DT_CALCRECT makes DrawTextW only grow the rectangle from 0,0 to the text's extent,
			// without drawing; a length of -1 means the string runs to its terminating null.
			NativeMethods.DrawTextW(hDc, text, -1, ref rText, flag | (uint)NativeMethods.DrawTextFlags.DT_CALCRECT);

			// The old font is put back before DeleteDC, so the caller's hFont is not left selected
			// in a DC being deleted; the font itself stays the caller's.
			NativeMethods.SelectObject(hDc, hOldFont);
			NativeMethods.DeleteDC(hDc);

			// Item1 is the width and Item2 the height, in that DC's pixels.
			return new Tuple<int, int>(rText.Width(), rText.Height());
		}

		/// <summary>
		/// Time since the system started. GetTickCount64 is tried first, and where it cannot be
		/// called the 32-bit GetTickCount is used, which wraps to zero after about 49.7 days. Any
		/// other failure yields TimeSpan.Zero.
		/// </summary>
		public static TimeSpan GetUpTime()
		{
			try
			{
				ulong ticks = 0;
				try
				{
					ticks = NativeMethods.GetTickCount64();
				}
				catch
				{
					ticks = NativeMethods.GetTickCount();
				}
				return TimeSpan.FromMilliseconds(ticks);
			}
			catch
			{
			}

			return TimeSpan.Zero;
		}

		/// <summary>
		/// Reads one value from hive\path in the given registry view. defaultValue comes back when
		/// the key is missing, when the value is missing (through GetValue's default) or when
		/// anything throws, so callers cannot tell these cases apart.
		/// </summary>
		public static object RegGetValue(Microsoft.Win32.RegistryHive hive, string path, string name, object defaultValue, Microsoft.Win32.RegistryView regView)
		{
			try
			{
				Microsoft.Win32.RegistryKey baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(hive, regView);
				baseKey = baseKey.OpenSubKey(path);
				if (baseKey != null)
				{
					return baseKey.GetValue(name, defaultValue);
				}
			}
			catch
			{
			}

			return defaultValue;
		}

		/// <summary>
		/// Collects .NET Framework versions from subkeys of path named "v" plus a digit, each
		/// packed as (major &lt;&lt; 16) | minor. E.g. "v4.0.30319" gives 4 and 0, so 0x40000 =
		/// 262144, and "v2.0.50727" gives 131072. A name whose parts don't parse as numbers is
		/// skipped by the inner catch.
		/// </summary>
		private static void _GetDotNetVersion(List<uint> dnver, string path)
		{
			try
			{
				Microsoft.Win32.RegistryKey baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Default);
				baseKey = baseKey.OpenSubKey(path);
				if (baseKey != null)
				{
					var subKeys = baseKey.GetSubKeyNames();
					foreach (var subKey in subKeys)
					{
						if (subKey.Length >= 2 && subKey[0] == 'v' && char.IsDigit(subKey[1]))
						{
							try
							{
								string[] parts = subKey.Substring(1).Split('.');
								if (parts.Length > 0)
								{
									uint major = Convert.ToUInt32((parts[0]));
									// A name without a dot, such as "v4", counts as minor 0 and
									// packs to the same value as "v4.0"; GetDotNetVersion removes
									// such duplicates.
									uint minor = parts.Length > 1 ? Convert.ToUInt32(parts[1]) : 0;
									uint version = (major << 16) | minor;
									dnver.Add(version);
								}
							}
							catch
							{
							}
						}
					}
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Fills dnver with the packed versions found under the NDP setup key and returns true when
		/// at least one was found. The list is sorted first, so the de-duplicated list keeps
		/// ascending order. Distinct builds a new list, so the ref argument ends up pointing to a
		/// different list than the one passed in.
		/// </summary>
		public static bool GetDotNetVersion(ref List<uint> dnver)
		{
			dnver.Clear();

			_GetDotNetVersion(dnver, @"SOFTWARE\Microsoft\NET Framework Setup\NDP\");

			dnver.Sort();
			dnver = dnver.Distinct().ToList();

			return dnver.Count > 0;
		}

		/// <summary>The system's text for a Win32 error code.</summary>
		public static string SysErrorMessage(int error)
		{
			// Win32Exception built from a code fills its Message from the system's message text
			// for that code.
			return new Win32Exception(error).Message;
		}

		/// <summary>Starts a program with no window.</summary>
		public static Process StartProcessSilent(string exeFile, string args)
		{
			// UseShellExecute must be false for CreateNoWindow to take effect; the returned
			// Process belongs to the caller.
			return Process.Start(new ProcessStartInfo(exeFile, args) { UseShellExecute = false, CreateNoWindow = true, WindowStyle = ProcessWindowStyle.Hidden });
		}

		/// <summary>Opens a document or link with the program the shell has for it.</summary>
		public static void ShellExecute(string fileOrUrl)
		{
			// UseShellExecute true lets the shell resolve the file's association or the URL's
			// handler.
			Process.Start(new ProcessStartInfo(fileOrUrl) { UseShellExecute = true });
		}

		/// <summary>Opens Explorer on the file's folder with the file selected.</summary>
		public static void ExploreFile(IntPtr owner, string filePath)
		{
			// The path is wrapped in quotes so spaces survive the argument split; a failed start
			// is ignored.
			try { Process.Start("explorer.exe", "/select,\"" + filePath + "\""); } catch { }
		}

		[DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		private static extern uint GetLongPathNameW(string shortPath, StringBuilder longPath, uint bufferSize);

		/// <summary>The path with its short (8.3) names made long; the path as given when that fails.</summary>
		public static string GetLongPathName(string path)
		{
			try
			{
				var buffer = new StringBuilder(32768);
				// The buffer holds 32768 characters, the longest extended-length path. A return at
				// or above capacity is the size needed rather than a length written, and 0 means
				// failure; both fall through to returning path unchanged.
				uint length = GetLongPathNameW(path, buffer, (uint)buffer.Capacity);
				if (length > 0 && length < buffer.Capacity)
					return buffer.ToString();
			}
			catch { }
			return path;
		}

		/// <summary>A registry value from the 64-bit view, else from the 32-bit one; defaultValue when neither holds it.</summary>
		public static object RegGetValue_32_64(RegistryHive hive, string path, string name, object defaultValue)
		{
			// The first read passes null as its default so the ?? can see a missing 64-bit value.
			// E.g. a value present only in the 32-bit view gives null there and is then read from
			// Registry32, and defaultValue applies only if that read also misses.
			return RegGetValue(hive, path, name, null, RegistryView.Registry64) ?? RegGetValue(hive, path, name, defaultValue, RegistryView.Registry32);
		}

		/// <summary>
		/// Picks a folder (BrowseFolderDialog) with a box for the file types to take from it
		/// (e.g. "*.doc; *.pdf"; empty means allFiles, "*.*"). False when cancelled.
		/// </summary>
		public static bool BrowseForFolderDialog(IntPtr owner, out string folder, string filter, ref string fileTypes, string fileTypesLabel, string initialFolder, string title, string allFiles)
		{
			// folder stays null when the dialog is cancelled or fails. fileTypesLabel is shown as
			// the dialog's description, and its text width also decides where the file-types box
			// starts.
			folder = null;
			var dlg = new BrowseFolderDialog { Parent = owner, DialogTitle = title, Description = fileTypesLabel, AddFileTypesControl = true,
											   FileTypes = string.IsNullOrEmpty(fileTypes) ? "*.*" : fileTypes };
			if (!string.IsNullOrEmpty(initialFolder))
				dlg.SelectedPath = initialFolder;
			if (!dlg.ShowDialog())
				return false;
			folder = dlg.SelectedPath;
			// The text the user left in the file-types box replaces fileTypes, and an emptied box
			// comes back as "*.*".
			fileTypes = string.IsNullOrEmpty(dlg.FileTypes) ? "*.*" : dlg.FileTypes;
			return true;
		}

		/// <summary>
		/// Ends a process. True when it had to be killed and ended; false with afterCloseMsg when it
		/// had already ended on its own (after a close request), false with errorDetails when it
		/// could not be ended.
		/// </summary>
		public static bool KillProcess(Process process, out string errorDetails, out bool afterCloseMsg, bool waitForExit)
		{
			// The outputs are set first, so every return leaves them defined.
			errorDetails = "";
			afterCloseMsg = false;
			if (process == null)
				return false;
			try
			{
				// A process that already exited needs no kill, and afterCloseMsg tells the caller
				// it ended on its own. If querying its state throws, the exception's message
				// becomes errorDetails.
				if (process.HasExited)
				{
					afterCloseMsg = true;
					return false;
				}
			}
			catch (Exception e)
			{
				errorDetails = e.Message;
				return false;
			}
			return Logging.WindowsHelper.TryKillProcess(process, out errorDetails, waitForExit);
		}

		/// <summary>
		/// Ends every process whose parent id is parentProcessId. While enumerating, it first
		/// descends into each child's own children through the recursive call, so deeper
		/// descendants are terminated before the direct children. The count covers only the direct
		/// children this call terminated; the recursive counts are not added.
		/// </summary>
		public static int KillAllSubprocessesByPid(uint parentProcessId)
		{
			IntPtr h = NativeMethods.CreateToolhelp32Snapshot(
				   (uint)NativeMethods.SnapshotFlags.Process, 0);
			// -1 is INVALID_HANDLE_VALUE, the failure result of CreateToolhelp32Snapshot.
			if (h == (IntPtr)(-1))
				return 0;

			int killed = 0;
			try
			{
				NativeMethods.PROCESSENTRY32 pe = new NativeMethods.PROCESSENTRY32();
				// dwSize must hold the structure's size before Process32First, or the enumeration
				// fails.
				pe.dwSize = ((uint)Marshal.SizeOf(typeof(NativeMethods.PROCESSENTRY32)));

				if (!NativeMethods.Process32First(h, ref pe))
					return 0;

				List<IntPtr> killList = new List<IntPtr>();

				do
				{
					// A process that cannot be opened with terminate and query rights is skipped,
					// and so are its descendants, since the recursion only starts from opened
					// children.
					IntPtr hp = NativeMethods.OpenProcess(NativeMethods.PROCESS_TERMINATE
						 | NativeMethods.PROCESS_QUERY_INFORMATION, false, pe.th32ProcessID);

					if (hp != IntPtr.Zero)
					{
						if (pe.th32ParentProcessID == parentProcessId)
						{
							// Children's handles stay open and are terminated only after the
							// snapshot walk ends; other handles are closed at once.
							killList.Add(hp);

							KillAllSubprocessesByPid(pe.th32ProcessID);
						}
						else
						{
							NativeMethods.CloseHandle(hp);
						}
					}

				} while (NativeMethods.Process32Next(h, ref pe));

				foreach (var hp in killList)
				{
					// Exit code 0xFFFFFFFF (-1 as a signed code) marks the forced end, and only
					// successful terminations are counted.
					if (NativeMethods.TerminateProcess(hp, 0xFFFFFFFF))
						killed++;
					NativeMethods.CloseHandle(hp);
				}

			}
			catch
			{

			}
			finally
			{
				if (h != (IntPtr)(-1))
					NativeMethods.CloseHandle(h);
			}

			return killed;
		}

		/// <summary>
		/// Terminates each running process whose executable file name equals one of names, ignoring
		/// case, e.g. "NOTEPAD.EXE" matches "notepad.exe". Each terminated process adds its name to
		/// killedNames, so two instances of one program add the name twice, and the return is that
		/// list's count. killedNames is cleared first, even when the snapshot fails.
		/// </summary>
		public static int KillProcessedByNames(List<string> names, List<string> killedNames)
		{
			killedNames.Clear();

			IntPtr h = NativeMethods.CreateToolhelp32Snapshot(
				   (uint)NativeMethods.SnapshotFlags.Process, 0);
			if (h == (IntPtr)(-1))
				return 0;

			try
			{
				NativeMethods.PROCESSENTRY32 pe = new NativeMethods.PROCESSENTRY32();
				pe.dwSize = ((uint)Marshal.SizeOf(typeof(NativeMethods.PROCESSENTRY32)));

				if (!NativeMethods.Process32First(h, ref pe))
					return 0;

				do
				{
					IntPtr hp = NativeMethods.OpenProcess(NativeMethods.PROCESS_TERMINATE
						 | NativeMethods.PROCESS_QUERY_INFORMATION, false, pe.th32ProcessID);

					if (hp != IntPtr.Zero)
					{
						foreach (var name in names)
						{
							// Only the first matching name is tried per process; the break leaves
							// the loop whether or not TerminateProcess succeeded.
							if (name.Equals(pe.szExeFile, StringComparison.InvariantCultureIgnoreCase))
							{
								if (NativeMethods.TerminateProcess(hp, 0xFFFFFFFF))
								{
									killedNames.Add(name);
									break;
								}
								else
								{
									break;
								}
							}
						}

						NativeMethods.CloseHandle(hp);
					}

				} while (NativeMethods.Process32Next(h, ref pe));
			}
			catch
			{

			}
			finally
			{
				if (h != (IntPtr)(-1))
					NativeMethods.CloseHandle(h);
			}

			return killedNames.Count;
		}

		/// <summary>
		/// Wraps SHBrowseForFolderW: set the properties, call ShowDialog, then read SelectedPath
		/// and, when AddFileTypesControl was set, FileTypes as the user left them. The native
		/// dialog reaches this instance through _BFCallback and, once the file-types box exists,
		/// through NewWndProc.
		/// </summary>
		public class BrowseFolderDialog
		{
			public delegate int BrowseCallbackProc(IntPtr hWnd, int uMsg, IntPtr lParam, IntPtr lpData);

			/// <summary>
			/// BFFM codes: the first two arrive in the callback, and the W ones are sent to the
			/// dialog as WM_USER (0x400) plus an offset.
			/// </summary>
			public const int BFFM_INITIALIZED = 1;
			public const int BFFM_SELCHANGED = 2;
			public const int BFFM_SETSELECTIONW = (0x400 + 103);
			public const int BFFM_SETSTATUSTEXTW = (0x400 + 104);

			/// <summary>
			/// GetWindow commands: GW_CHILD gets the first child and GW_HWNDNEXT the next sibling,
			/// used to walk the dialog's controls.
			/// </summary>
			public const int GW_HWNDNEXT = 2;
			public const int GW_CHILD = 5;

			/// <summary>
			/// Mirrors the native BROWSEINFOW layout field for field. The callback delegate is
			/// marshalled as a function pointer, and lParam comes back to the callback as lpData.
			/// </summary>
			[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
			private struct BROWSEINFO
			{
				public IntPtr hwndOwner;
				public IntPtr pidlRoot;
				public IntPtr pszDisplayName;
				[MarshalAs(UnmanagedType.LPTStr)]
				public string lpszTitle;
				public uint ulFlags;
				[MarshalAs(UnmanagedType.FunctionPtr)]
				public BrowseCallbackProc lpfn;
				public IntPtr lParam;
				public int iImage;
			}

			[DllImport("shell32.dll", EntryPoint = "SHBrowseForFolderW")]
			static extern IntPtr SHBrowseForFolderW(ref BROWSEINFO lpbi);

			[DllImport("shell32.dll", CharSet = CharSet.Auto)]
			public static extern bool SHGetPathFromIDListW(IntPtr pidl, IntPtr pszPath);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			public static extern bool SetWindowTextW(IntPtr hwnd, string lpString);

			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			public static extern int GetWindowTextW(IntPtr hWnd, StringBuilder lpWindowText, int nMaxCount);

			[DllImport("user32.dll", SetLastError = true)]
			static extern IntPtr SetFocus(IntPtr hWnd);

			[DllImport("user32.dll", SetLastError = true)]
			static extern IntPtr GetWindow(IntPtr hWnd, uint cmd);
			[DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
			static extern int GetClassName(IntPtr hWnd, StringBuilder lpClassName, int nMaxCount);

			/// <summary>
			/// The setter turns forward slashes into backslashes and needs a non-null value.
			/// </summary>
			public string SelectedPath
			{
				get { return _selectedPath; }
				set { _selectedPath = value.Replace("/", "\\"); }
			}
			private string _selectedPath;
			public string DialogTitle { get; set; }
			public string Description { get; set; }
			public IntPtr Parent { get; set; }

			[Flags]
			public enum BrowseInfoFlags : uint
			{
				BIF_RETURNONLYFSDIRS = 0x00000001,
				BIF_DONTGOBELOWDOMAIN = 0x00000002,
				BIF_STATUSTEXT = 0x00000004,
				BIF_RETURNFSANCESTORS = 0x00000008,
				BIF_EDITBOX = 0x00000010,
				BIF_VALIDATE = 0x00000020,
				BIF_NEWDIALOGSTYLE = 0x00000040,
				BIF_BROWSEINCLUDEURLS = 0x00000080,
				BIF_USENEWUI = 0x00000040 | 0x00000010,
				BIF_UAHINT = 0x00000100,
				BIF_NONEWFOLDERBUTTON = 0x00000200,
				BIF_NOTRANSLATETARGETS = 0x00000400,
				BIF_BROWSEFORCOMPUTER = 0x00001000,
				BIF_BROWSEFORPRINTER = 0x00002000,
				BIF_BROWSEINCLUDEFILES = 0x00004000,
				BIF_SHAREABLE = 0x00008000,
				BIF_BROWSEFILEJUNCTIONS = 0x00010000
			}
			/// <summary>
			/// Default flags: file-system folders only, an edit box for typing the path, the
			/// resizable new-style dialog, plus BIF_BROWSEFILEJUNCTIONS. The edit box is the
			/// control AddFileTypesCtrl copies its styles and height from.
			/// </summary>
			public BrowseInfoFlags Flags { get; set; } = BrowseInfoFlags.BIF_RETURNONLYFSDIRS | BrowseInfoFlags.BIF_EDITBOX | BrowseInfoFlags.BIF_NEWDIALOGSTYLE | BrowseInfoFlags.BIF_BROWSEFILEJUNCTIONS;
			public bool AddFileTypesControl { get; set; }
			public string FileTypes { get; set; }

			/// <summary>
			/// Handles found while the dialog is open: the dialog window, its tree, the path edit
			/// box, the description label and the added file-types box. They are meaningful only
			/// during ShowDialog.
			/// </summary>
			IntPtr canvasWnd = IntPtr.Zero;
			IntPtr treeCtrlWnd = IntPtr.Zero;
			IntPtr editCtrlWnd = IntPtr.Zero;
			IntPtr labelCtrlWnd = IntPtr.Zero;
			IntPtr fileTypesEditCtrlWnd = IntPtr.Zero;

			public bool ShowDialog()
			{
				bool result = false;
				IntPtr pathBuffer = IntPtr.Zero;
				IntPtr pidl = IntPtr.Zero;

				// Pins this instance so its handle can travel through native code as lParam; it is
				// freed in the finally once the modal call returns.
				var selfHandle = GCHandle.Alloc(this);
				var browseInfo = new BROWSEINFO();

				try
				{
					browseInfo.lpszTitle = this.Description;
					browseInfo.hwndOwner = this.Parent;
					browseInfo.ulFlags = (uint)this.Flags;
					// Space for 260 UTF-16 characters of display name, which the API requires even
					// though the full path is read separately.
					browseInfo.pszDisplayName = Marshal.AllocHGlobal(260 * 2);
					browseInfo.lpfn = _BFCallback;
					browseInfo.lParam = (IntPtr)selfHandle;

					// Modal: returns after the dialog closes, with a pidl for the chosen item or
					// zero on cancel.
					pidl = SHBrowseForFolderW(ref browseInfo);
					if (pidl != IntPtr.Zero)
					{
						// 4096 bytes, i.e. 2048 UTF-16 characters, for the path text.
						pathBuffer = Marshal.AllocHGlobal(4096);
						// Fails for items without a file-system path, which leaves result false.
						if (SHGetPathFromIDListW(pidl, pathBuffer))
						{
							// Result
							var p = Marshal.PtrToStringAuto(pathBuffer);
							SelectedPath = p;
							result = true;
						}
					}
				}
				catch
				{
				}
				finally
				{
					// The shell allocates the pidl with the COM task allocator, so FreeCoTaskMem
					// is the matching release.
					if (pidl != IntPtr.Zero)
						Marshal.FreeCoTaskMem(pidl);

					if (pathBuffer != IntPtr.Zero)
						Marshal.FreeHGlobal(pathBuffer);

					Marshal.FreeHGlobal(browseInfo.pszDisplayName);

					selfHandle.Free();

					// The subclass delegates are dropped only here, after the dialog window and
					// its procedure are gone.
					NewWndProc_Delegate = null;
					OldWndProc_Delegate = null;
				}

				return result;
			}

			/// <summary>
			/// Static entry point for the shell's callback. lpData is the pinned GCHandle from
			/// ShowDialog, turned back into the instance before the message is passed on. Returns 0
			/// for every message.
			/// </summary>
			private static int _BFCallback(IntPtr hWnd, int uMsg, IntPtr lParam, IntPtr lpData)
			{
				var browser = GCHandle.FromIntPtr(lpData).Target as BrowseFolderDialog;
				if (browser != null)
					browser.BFCallback(hWnd, uMsg, lParam);

				return 0;
			}

			private int BFCallback(IntPtr hWnd, int uMsg, IntPtr lParam)
			{
				// The first callback's window is the dialog itself; later callbacks keep that
				// handle.
				if(canvasWnd == IntPtr.Zero)
					canvasWnd = hWnd;

				switch (uMsg)
				{
					case BFFM_INITIALIZED:
						OnInitDialog();
						break;

					// The tree handle is cleared after the first selection change, so the scroll
					// and focus run once, right after the initial selection.
					case BFFM_SELCHANGED:
						if (treeCtrlWnd != IntPtr.Zero)
						{
							ScrollToInitialFolder();
							SetFocus(treeCtrlWnd);
							treeCtrlWnd = IntPtr.Zero;	// make sure it's called only once
						}
						break;
				}

				return 0;
			}

			/// <summary>
			/// Runs at BFFM_INITIALIZED. It walks the dialog's direct children to find the path
			/// edit box and the description label by class and control id, and the tree view inside
			/// the namespace control. It then adds the file-types box, sets the title and selects
			/// the initial folder.
			/// </summary>
			void OnInitDialog()
			{
				var hWndChild = GetWindow(canvasWnd, GW_CHILD);
				StringBuilder className = new StringBuilder(512);

				while (hWndChild != IntPtr.Zero)
				{
					GetClassName(hWndChild, className, 256);
					var cName = className.ToString();
					if (cName == "Edit")
					{
						var id = NativeMethods.GetDlgCtrlID(hWndChild);
						if (id == 0x3744)
							editCtrlWnd = hWndChild;
					}
					else if (cName == "Static")
					{
						var id = NativeMethods.GetDlgCtrlID(hWndChild);
						if (id == 0x3742)
							labelCtrlWnd = hWndChild;
					}
					else if (cName == "SHBrowseForFolder ShellNameSpace Control")
					{
						// The tree is a child of the namespace control, so that control's children
						// are walked separately until a SysTreeView32 appears.
						IntPtr hWndChild2 = GetWindow(hWndChild, GW_CHILD);
						do
						{
							GetClassName(hWndChild2, className, 256);
							cName = className.ToString();
							if (cName == "SysTreeView32")
							{
								// found it!
								treeCtrlWnd = hWndChild2;
								break;
							}
							hWndChild2 = GetWindow(hWndChild2, GW_HWNDNEXT);
						}
						while (hWndChild2 != IntPtr.Zero);
					}

					hWndChild = GetWindow(hWndChild, GW_HWNDNEXT);
				}

				// Relies on editCtrlWnd and labelCtrlWnd from the walk above for the box's styles
				// and placement.
				if (AddFileTypesControl)
				{
					AddFileTypesCtrl();
				}

				if (!StringExtensions.IsNullOrEmpty(DialogTitle))
                {
					SetWindowTextW(canvasWnd, this.DialogTitle);
                }

				if (!StringExtensions.IsNullOrEmpty(SelectedPath))
				{
					// The selection is set before ScrollToInitialFolder, so the tree's selected
					// item is the initial folder when it is scrolled into view.
					SetSelection(SelectedPath);
					SetStatusText(SelectedPath);
					ScrollToInitialFolder();
				}
			}

			/// <summary>
			/// Creates the file-types edit box as a child of the description label, copying the
			/// path box's styles and instance. It sits after the label's text: x is the text width
			/// plus 8 and y centres it, e.g. label height 20 and edit height 14 give y = 3. Its
			/// width starts at 32; subclassing the dialog and posting WM_SIZE lets NewWndProc
			/// stretch it to the label's right edge.
			/// </summary>
			void AddFileTypesCtrl()
			{
				var rTxtEdit = new NativeMethods.RECT();
				NativeMethods.GetWindowRect(editCtrlWnd, out rTxtEdit);
				var rLabel = new NativeMethods.RECT();
				NativeMethods.GetWindowRect(labelCtrlWnd, out rLabel);

				// The dialog's font both measures Description and is given to the new box, so the
				// measured width matches the label's text.
				var font = NativeMethods.SendMessage(this.canvasWnd, NativeMethods.WM_GETFONT, (IntPtr)0, (IntPtr)0);
				var txtSize = Win32.GetTextSize(this.Description, font);

				fileTypesEditCtrlWnd = NativeMethods.CreateWindowExW(
					(uint)NativeMethods.GetWindowLong(editCtrlWnd, (int)NativeMethods.WindowLongN.GWL_EXSTYLE),
					"Edit",
					this.FileTypes,
					(uint)NativeMethods.GetWindowLong(editCtrlWnd, (int)NativeMethods.WindowLongN.GWL_STYLE),
					txtSize.Item1 + 8,
					(rLabel.Height() - rTxtEdit.Height()) / 2,
					32,
					rTxtEdit.Height(),
					labelCtrlWnd,
					System.IntPtr.Zero,
					(IntPtr)NativeMethods.GetWindowLong(editCtrlWnd, (int)NativeMethods.WindowLongN.GWLP_HINSTANCE),
					System.IntPtr.Zero);

				NativeMethods.SendMessage(fileTypesEditCtrlWnd, NativeMethods.WM_SETFONT, font, System.IntPtr.Zero);

				NewWndProc_Delegate = new WndProcDelegate(NewWndProc);
				OldWndProc_Delegate = Win32.SetWindowProc(canvasWnd, NewWndProc_Delegate);

				// Posted rather than sent, so the resize runs from the message loop after
				// initialisation has returned.
				NativeMethods.PostMessage(canvasWnd, NativeMethods.WM_SIZE, 0, 0);
			}

			WndProcDelegate NewWndProc_Delegate;
			WndProcDelegate OldWndProc_Delegate;

			/// <summary>
			/// Subclass procedure for the dialog: it acts on two messages and forwards every
			/// message to the previous procedure, so the dialog keeps its own behaviour.
			/// </summary>
			IntPtr NewWndProc(IntPtr hWnd, int message, IntPtr wParam, IntPtr lParam)
			{
				switch (message)
				{
					// A parent gets WM_DESTROY before its children are destroyed, so the
					// file-types box still exists and up to 1024 characters of its text can be
					// copied into FileTypes.
					case NativeMethods.WM_DESTROY:
						{
							StringBuilder sb = new StringBuilder(1024);
							GetWindowTextW(fileTypesEditCtrlWnd, sb, sb.Capacity);
							FileTypes = sb.ToString();
						}
						break;
					// Keeps the box's left and top inside the label and stretches it to end one
					// pixel before the label's right edge. E.g. with the label at 10..310 in
					// dialog coordinates and the box at left 50 in label coordinates, the width is
					// 310 - (10 + 50 + 1) = 249.
					case NativeMethods.WM_SIZE:
						{
							NativeMethods.RECT rTxtEdit = new NativeMethods.RECT();
							NativeMethods.GetWindowRect(fileTypesEditCtrlWnd, out rTxtEdit);
							NativeMethods.ScreenToClient(labelCtrlWnd, ref rTxtEdit);
							NativeMethods.RECT rLabel = new NativeMethods.RECT();
							NativeMethods.GetWindowRect(labelCtrlWnd, out rLabel);
							NativeMethods.ScreenToClient(canvasWnd, ref rLabel);
							NativeMethods.MoveWindow(fileTypesEditCtrlWnd, rTxtEdit.left, rTxtEdit.top, rLabel.right - (rLabel.left + rTxtEdit.left + 1), rTxtEdit.Height(), true);
						}
						break;
				}

				return OldWndProc_Delegate(hWnd, message, wParam, lParam);
			}

			private void SetSelection(string selection)
			{
				// wParam 1 tells the dialog that lParam is a path string rather than a pidl.
				NativeMethods.SendMessage(canvasWnd, BFFM_SETSELECTIONW, (IntPtr)1, selection);
			}

			private void SetStatusText(string statusText)
			{
				// wParam is unused for this message; the text goes in lParam.
				NativeMethods.SendMessage(canvasWnd, BFFM_SETSTATUSTEXTW, (IntPtr)0, statusText);
			}

			// Common Control 6.0 constants used in the call to SendMessage(). 
			public const int TV_FIRST = 0x1100;

			/// <summary>
			/// Tree-view messages are TV_FIRST plus an offset.
			/// </summary>
			public const int TVM_EXPAND = (TV_FIRST + 2);
			public const int TVM_GETNEXTITEM = (TV_FIRST + 10);
			public const int TVM_SELECTITEM = (TV_FIRST + 11);

			public const int TVGN_CARET = 0x0009; // Retrieves the selected item. 
			public const int TVGN_FIRSTVISIBLE = 0x0005; // Retrieves the first visible item. 
			public const int TVE_EXPAND = 0x0002; // Expands the list. 

			/// <summary>
			/// Brings the selected folder into view and opens it: the caret item is fetched, made
			/// the first visible item, then expanded. Does nothing when the tree was not found or
			/// has no selection.
			/// </summary>
			private void ScrollToInitialFolder()
			{
				if (treeCtrlWnd != IntPtr.Zero)
				{
					IntPtr hti = IntPtr.Zero;
					hti = NativeMethods.SendMessage(treeCtrlWnd, TVM_GETNEXTITEM, ((IntPtr)TVGN_CARET), hti);
					if (hti != IntPtr.Zero)
					{
						NativeMethods.SendMessage(treeCtrlWnd, TVM_SELECTITEM, ((IntPtr)TVGN_FIRSTVISIBLE), hti);
						// TreeView_Expand(hwndTree, hti, TVE_EXPAND) ;
						NativeMethods.SendMessage(treeCtrlWnd, TVM_EXPAND, ((IntPtr)TVE_EXPAND), hti);
					}
				}
			}
		}

		/// <summary>
		/// Finds the executable that serves a COM ProgID: construct with progId, call
		/// GetApplicationPath, then read applicationPath. Failures are reported through the
		/// optional log.
		/// </summary>
		public class OLEAutomationHelper
		{
			public string applicationPath;
			public string progId;
			private Logger log;

			public OLEAutomationHelper(string progId, Logger log = null)
			{
				this.progId = progId;
				this.log = log;
			}

			/// <summary>
			/// sclsid receives the braced GUID text, which names the key under CLSID.
			/// </summary>
			private bool GetClsidAsString(ref string sclsid)
			{
				Guid clsid = new Guid();

				if (!GetClsid(ref clsid))
					return false;

				if (NativeMethods.FAILED(NativeMethods.StringFromCLSID(ref clsid, ref sclsid)))
				{
					log?.Error("StringFromCLSID() failed\n");
					return false;
				}

				return true;
			}

			/// <summary>
			/// Tries the server registrations in order LocalServer32, LocalServer, InprocServer32,
			/// each as the key's default value. The first non-empty value wins, and the last one is
			/// returned as read, possibly empty or null.
			/// </summary>
			private string GetStringValue(string strCLSID, Microsoft.Win32.RegistryView regView)
			{
				var path = @"\CLSID\" + strCLSID + @"\LocalServer32";
				var v = Win32.RegGetValue(Microsoft.Win32.RegistryHive.ClassesRoot, path, "", "", regView) as string;
				if (!string.IsNullOrEmpty(v))
					return v;

				path = @"\CLSID\" + strCLSID + @"\LocalServer";
				v = Win32.RegGetValue(Microsoft.Win32.RegistryHive.ClassesRoot, path, "", "", regView) as string;
				if (!string.IsNullOrEmpty(v))
					return v;

				path = @"\CLSID\" + strCLSID + @"\InprocServer32";
				v = Win32.RegGetValue(Microsoft.Win32.RegistryHive.ClassesRoot, path, "", "", regView) as string;
				return v;
			}

			/// <summary>
			/// Resolves the CLSID, looks its server up in the 64-bit view and then the 32-bit one,
			/// and trims the command line down to a bare path.
			/// </summary>
			public bool GetApplicationPath()
			{
				if (!IsValid())
				{
					log?.Error("!IsValid()\n");
					return false;
				}

				string sclsid = "";

				if (!GetClsidAsString(ref sclsid))
					return false;


				applicationPath = GetStringValue(sclsid, Microsoft.Win32.RegistryView.Registry64);

				if (string.IsNullOrEmpty(applicationPath))
				{
					applicationPath = GetStringValue(sclsid, Microsoft.Win32.RegistryView.Registry32);

					if (string.IsNullOrEmpty(applicationPath))
					{
						log?.Error("GetValue=" + sclsid + " failed\n");
						return false;
					}
				}

				// Cuts the command line at the first '/' to drop switches, then trims it; e.g.
				// "C:\App\app.exe" /automation becomes "C:\App\app.exe", and the quote stripping
				// below leaves C:\App\app.exe.
				int i = applicationPath.IndexOf('/');
				if (i != -1)
					applicationPath = applicationPath.Remove(i);
				applicationPath = applicationPath.Trim();
				if (string.IsNullOrEmpty(applicationPath))
					return false;

				// Removes one leading and one trailing quote when present.
				if (applicationPath[0] == '\"')
					applicationPath = applicationPath.Remove(0, 1);    // "
				if (applicationPath.EndsWith("\""))
					applicationPath = applicationPath.Remove(applicationPath.Length - 1, 1);    // "

				return true;
			}

			public bool GetClsid(ref Guid clsid)
			{
				if (!IsValid())
				{
					log?.Error("!IsValid()\n");
					return false;
				}

				if (!CLSIDFromProgID_Smart(progId, ref clsid, log))
				{
					log?.Error("CLSIDFromProgID_Smart() failed; \"" + progId + "\"\n");
					return false;
				}

				return true;
			}

			public bool IsValid()
			{
				return !string.IsNullOrEmpty(progId);
			}

			/// <summary>
			/// When CLSIDFromProgID fails, reads the default value of
			/// HKEY_CLASSES_ROOT\progId\CLSID and parses it with CLSIDFromString. True only when
			/// one of the two yields a CLSID.
			/// </summary>
			private static bool CLSIDFromProgID_Smart(string progId, ref Guid clsid, Logger log)
			{
				int hr = NativeMethods.CLSIDFromProgID(progId, out clsid);
				if (NativeMethods.SUCCEEDED(hr))
					return true;

				if (log != null)
					log.Error(string.Format("failed 1; \"{0}\", HRESULT={1:X}\n", progId, hr));

				// another way - as it seems XDCAM driver writes clsid as wrong string
				string sclsid = "";
				try
				{
					// Registry.GetValue returns null when the key does not exist, which the check
					// below treats like an empty value.
					sclsid = Microsoft.Win32.Registry.GetValue(Microsoft.Win32.Registry.ClassesRoot + @"\" + progId + @"\CLSID", "", "") as string;
				}
				catch
				{
				}

				if (string.IsNullOrEmpty(sclsid))
				{
					if (log != null)
						log.Error("failed 2\n");
					return false;
				}

				// 0 is S_OK, the only result counted as a parsed CLSID.
				return NativeMethods.CLSIDFromString(sclsid, out clsid) == 0;
			}
		}
	}
}
