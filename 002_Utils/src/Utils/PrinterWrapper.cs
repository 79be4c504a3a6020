using System;
using System.Drawing.Printing;
using System.Runtime.InteropServices;

namespace Utils
{
	/// <summary>
	/// What the print code needs to know about a printer by its name: where it is served from,
	/// and its driver settings (DEVMODE) as bytes to keep in a job; and a file sent to it as it is.
	/// </summary>
	public static class PrinterWrapper
	{
		public class PrinterInfo
		{
			/// <summary>"\\server" for a network printer, empty for a local one.</summary>
			public string serverName = "";
			/// <summary>The printer's name on its server.</summary>
			public string printerName = "";
			public bool IsLocal => serverName.IsNullOrEmpty();
		}

		/// <summary>
		/// Splits a name such as "\\srv\Laser" into its server and printer; a name without a
		/// server is a local printer. False with the reason for an empty or malformed name.
		/// </summary>
		public static bool TryGetPrinterInfo(string name, out PrinterInfo info, out string error)
		{
			info = null;
			error = null;
			if (string.IsNullOrWhiteSpace(name))
			{
				error = "No printer name";
				return false;
			}
			if (!name.StartsWith(@"\\"))
			{
				info = new PrinterInfo { printerName = name };
				return true;
			}
			int slash = name.IndexOf('\\', 2);
			if (slash < 3 || slash == name.Length - 1)
			{
				error = "Bad network printer name \"" + name + "\"";
				return false;
			}
			info = new PrinterInfo { serverName = name.Substring(0, slash), printerName = name.Substring(slash + 1) };
			return true;
		}

		/// <summary>The printer's current DEVMODE, or null when it cannot be read.</summary>
		public static byte[] GetDevmode(string printerName)
		{
			IntPtr hDevmode = IntPtr.Zero;
			try
			{
				var settings = new PrinterSettings { PrinterName = printerName };
				if (!settings.IsValid)
					return null;
				hDevmode = settings.GetHdevmode();
				IntPtr p = GlobalLock(hDevmode);
				try
				{
					var bytes = new byte[(int)GlobalSize(hDevmode)];
					Marshal.Copy(p, bytes, 0, bytes.Length);
					return bytes;
				}
				finally
				{
					GlobalUnlock(hDevmode);
				}
			}
			catch
			{
				return null;
			}
			finally
			{
				if (hDevmode != IntPtr.Zero)
					GlobalFree(hDevmode);
			}
		}

		/// <summary>
		/// Sends the file's bytes to the printer's spooler as a RAW job, once per copy. False with the
		/// reason in error when the printer can't be opened or the job can't be written.
		/// </summary>
		public static bool PrintRawData(string printerName, string file, int copies, out string error)
		{
			error = null;
			IntPtr hPrinter = IntPtr.Zero;
			try
			{
				byte[] data = System.IO.File.ReadAllBytes(file);
				if (!OpenPrinter(printerName, out hPrinter, IntPtr.Zero))
				{
					error = "OpenPrinter('" + printerName + "') failed, GetLastError() = " + Marshal.GetLastWin32Error();
					return false;
				}
				for (int copy = 1; copy <= copies; copy++)
				{
					var di = new DOC_INFO_1 { pDocName = System.IO.Path.GetFileName(file), pDatatype = "RAW" };
					if (StartDocPrinter(hPrinter, 1, di) == 0)
					{
						error = "StartDocPrinter() failed, GetLastError() = " + Marshal.GetLastWin32Error();
						return false;
					}
					int written = 0;
					bool ok = StartPagePrinter(hPrinter) && WritePrinter(hPrinter, data, data.Length, out written);
					EndPagePrinter(hPrinter);
					EndDocPrinter(hPrinter);
					if (!ok || written != data.Length)
					{
						error = "WritePrinter() wrote " + written + " of " + data.Length + " bytes, GetLastError() = " + Marshal.GetLastWin32Error();
						return false;
					}
				}
				return true;
			}
			catch (Exception ex)
			{
				error = ex.Message;
				return false;
			}
			finally
			{
				if (hPrinter != IntPtr.Zero)
					ClosePrinter(hPrinter);
			}
		}

		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		class DOC_INFO_1
		{
			public string pDocName;
			public string pOutputFile;
			public string pDatatype;
		}

		[DllImport("winspool.drv", EntryPoint = "OpenPrinterW", CharSet = CharSet.Unicode, SetLastError = true)]
		static extern bool OpenPrinter(string pPrinterName, out IntPtr phPrinter, IntPtr pDefault);
		[DllImport("winspool.drv", SetLastError = true)] static extern bool ClosePrinter(IntPtr hPrinter);
		[DllImport("winspool.drv", EntryPoint = "StartDocPrinterW", CharSet = CharSet.Unicode, SetLastError = true)]
		static extern int StartDocPrinter(IntPtr hPrinter, int level, [In] DOC_INFO_1 pDocInfo);
		[DllImport("winspool.drv", SetLastError = true)] static extern bool EndDocPrinter(IntPtr hPrinter);
		[DllImport("winspool.drv", SetLastError = true)] static extern bool StartPagePrinter(IntPtr hPrinter);
		[DllImport("winspool.drv", SetLastError = true)] static extern bool EndPagePrinter(IntPtr hPrinter);
		[DllImport("winspool.drv", SetLastError = true)] static extern bool WritePrinter(IntPtr hPrinter, byte[] pBytes, int dwCount, out int dwWritten);

		[DllImport("kernel32.dll")] static extern IntPtr GlobalLock(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern bool GlobalUnlock(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern UIntPtr GlobalSize(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern IntPtr GlobalFree(IntPtr hMem);
	}
}
