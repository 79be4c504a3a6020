using System;
using System.Drawing.Printing;
using System.Runtime.InteropServices;

namespace Utils
{
	/// <summary>
	/// What the print code needs to know about a printer by its name: where it is served from,
	/// and its driver settings (DEVMODE) as bytes to keep in a job.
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

		[DllImport("kernel32.dll")] static extern IntPtr GlobalLock(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern bool GlobalUnlock(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern UIntPtr GlobalSize(IntPtr hMem);
		[DllImport("kernel32.dll")] static extern IntPtr GlobalFree(IntPtr hMem);
	}
}
