using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace Utils
{
	/// <summary>
	/// Small helpers the library's classes and controls share: colours, byte arrays, sizes,
	/// visual-tree lookups, and the file types kept in a job INI.
	/// </summary>
	public static class Func
	{
		/// <summary>0xAARRGGBB to a colour.</summary>
		public static Color ToColor(this uint argb)
		{
			return Color.FromArgb((byte)(argb >> 24), (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb);
		}

		/// <summary>A colour to 0xAARRGGBB.</summary>
		public static uint ToUint(this Color c)
		{
			return (uint)c.A << 24 | (uint)c.R << 16 | (uint)c.G << 8 | c.B;
		}

		public static SolidColorBrush ToSolidColorBrush(this uint argb)
		{
			return new SolidColorBrush(argb.ToColor());
		}

		/// <summary>A byte count as "512 B", "1.5 KB", "12.3 MB", ...</summary>
		public static string ByteSize2ShortString(long size)
		{
			string[] units = { "B", "KB", "MB", "GB", "TB" };
			double v = size;
			int u = 0;
			while (Math.Abs(v) >= 1024 && u < units.Length - 1)
			{
				v /= 1024;
				u++;
			}
			return u == 0 ? $"{size} B" : v.ToString("0.#", CultureInfo.InvariantCulture) + " " + units[u];
		}

		/// <summary>Both null, or the same length and bytes.</summary>
		public static bool ByteArrayEquals(byte[] a, byte[] b)
		{
			if (a == null || b == null)
				return a == b;
			return a.Length == b.Length && ByteArrayCompare(a, 0, b, 0, a.Length);
		}

		/// <summary>True when len bytes of a from aOffset equal those of b from bOffset.</summary>
		public static bool ByteArrayCompare(byte[] a, int aOffset, byte[] b, int bOffset, int len)
		{
			if (aOffset + len > a.Length || bOffset + len > b.Length)
				return false;
			for (int i = 0; i < len; i++)
				if (a[aOffset + i] != b[bOffset + i])
					return false;
			return true;
		}

		public static void AddRange<TKey, TValue>(this Dictionary<TKey, TValue> to, IDictionary<TKey, TValue> from)
		{
			foreach (var kv in from)
				to[kv.Key] = kv.Value;
		}

		public static void Swap<T>(this IList<T> list, int i, int j)
		{
			T t = list[i];
			list[i] = list[j];
			list[j] = t;
		}

		/// <summary>
		/// Puts the user's date and time formats in place of the LocalDate/LocalTime placeholders
		/// of a date or time macro, e.g. "*Date*LocalDate*" becomes "*Date(dd.MM.yyyy)".
		/// </summary>
		public static string ReplaceToLocalPattern(this string macro)
		{
			var f = CultureInfo.CurrentCulture.DateTimeFormat;
			return macro.Replace(MacrosWrapper.LocalDateTimePlaceholder, "(" + f.ShortDatePattern + " " + f.LongTimePattern + ")")
				.Replace(MacrosWrapper.LocalDatePlaceholder, "(" + f.ShortDatePattern + ")")
				.Replace(MacrosWrapper.LocalTimePlaceholder, "(" + f.LongTimePattern + ")");
		}

		/// <summary>
		/// A number written in words ("twenty-one") for the page-number macros. Only English words
		/// are known, so every language gets them.
		/// </summary>
		public static string NumberToWords(this int n, string langId)
		{
			if (n == 0) return "zero";
			if (n < 0) return "minus " + NumberToWords(-n, langId);
			string[] ones = { "", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten", "eleven", "twelve",
				"thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen" };
			string[] tens = { "", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety" };
			var parts = new List<string>();
			foreach (var (value, name) in new[] { (1000000000, "billion"), (1000000, "million"), (1000, "thousand"), (100, "hundred") })
			{
				if (n >= value)
				{
					parts.Add(NumberToWords(n / value, langId) + " " + name);
					n %= value;
				}
			}
			if (n >= 20)
				parts.Add(tens[n / 10] + (n % 10 > 0 ? "-" + ones[n % 10] : ""));
			else if (n > 0)
				parts.Add(ones[n]);
			return string.Join(" ", parts);
		}

		/// <summary>The size a text takes in one line in the given font.</summary>
		public static Size GetTextSize(string text, FontFamily family, double fontSize, FontStyle style, FontWeight weight, FontStretch stretch)
		{
			var ft = new FormattedText(text ?? "", CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
				new Typeface(family, style, weight, stretch), fontSize, Brushes.Black, 1.0);
			return new Size(ft.WidthIncludingTrailingWhitespace, ft.Height);
		}

		/// <summary>The height of a laid-out document: from its start to the end of its content.</summary>
		public static double GetFlowDocumentHeight(FlowDocument document)
		{
			var start = document.ContentStart.GetCharacterRect(LogicalDirection.Forward);
			var end = document.ContentEnd.GetCharacterRect(LogicalDirection.Backward);
			return end.Bottom - start.Top;
		}

		/// <summary>The first descendant (depth first) that matches, or null.</summary>
		public static DependencyObject FindChild(DependencyObject parent, Func<DependencyObject, bool> match)
		{
			for (int i = 0; i < VisualTreeHelper.GetChildrenCount(parent); i++)
			{
				var child = VisualTreeHelper.GetChild(parent, i);
				if (match(child))
					return child;
				var found = FindChild(child, match);
				if (found != null)
					return found;
			}
			return null;
		}

		/// <summary>The nearest visual ancestor that matches, or null.</summary>
		public static DependencyObject FindVisualAncestor(this DependencyObject child, Func<DependencyObject, bool> match)
		{
			for (var p = VisualTreeHelper.GetParent(child); p != null; p = VisualTreeHelper.GetParent(p))
				if (match(p))
					return p;
			return null;
		}

		/// <summary>
		/// For a popup's PreviewKeyDown: true when the key is Enter, the key that accepts the pick
		/// and closes the popup.
		/// </summary>
		public static bool EnterKeyTest_WillPopupBeClosed(this object sender, KeyEventArgs e)
		{
			return e.Key == Key.Enter || e.Key == Key.Return;
		}

		/// <summary>The nearest element of type T: the element itself or one of its ancestors; null when none.</summary>
		public static T FindVisualAncestor<T>(this DependencyObject element) where T : DependencyObject
		{
			while (element != null && !(element is T))
				element = element is Visual || element is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetParent(element) : LogicalTreeHelper.GetParent(element);
			return element as T;
		}

		/// <summary>Lets the dispatcher run what is queued (layout, input, rendering) before the caller goes on.</summary>
		public static void DoEvents()
		{
			var frame = new DispatcherFrame();
			Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, new DispatcherOperationCallback(f => { ((DispatcherFrame)f).Continue = false; return null; }), frame);
			Dispatcher.PushFrame(frame);
		}

		/// <summary>The text of a return code, as its description says it.</summary>
		public static string GetErrorCodeString(ERetcode rc)
		{
			return ((RC)rc).GetDescription();
		}
		public static string GetErrorCodeString(RC rc)
		{
			return rc.GetDescription();
		}

		#region Files and folders (long paths through Logging); true on success

		public enum CopyFileMode { Overwrite, Rename }

		public static bool FileExists(string path) { return !path.IsNullOrEmpty() && Logging.FileHelpers.FileExists(path); }
		public static bool FolderExists(string path) { return !path.IsNullOrEmpty() && Logging.FileHelpers.DirectoryExists(path); }
		/// <summary>Creates the folder and its missing parents; true also when it is there already.</summary>
		public static bool CreateFolder(string path) { return !path.IsNullOrEmpty() && Logging.FileHelpers.TryCreateDirectory(path); }
		/// <summary>Deletes the folder with all it holds.</summary>
		public static bool DeleteFolder(string path) { return Logging.FileHelpers.TryDeleteDirectory(path); }
		/// <summary>Deletes the file, read-only too; true also when there was none.</summary>
		public static bool DeleteFile(string path) { return Logging.FileHelpers.TryDeleteFile(path); }
		public static bool IsFileLocked(string path, bool needWriteAccess) { return Logging.FileHelpers.IsFileLocked(path, needWriteAccess); }

		/// <summary>
		/// Copies src to dst. Where dst exists, Overwrite replaces it and Rename copies to a free
		/// name beside it ("a (1).pdf").
		/// </summary>
		public static bool CopyFile(string src, string dst, CopyFileMode mode)
		{
			try
			{
				if (mode == CopyFileMode.Rename)
					dst = MakeFilenameUnique(dst);
				Logging.FileHelper.CopyFileOverwrite(src, dst, mode == CopyFileMode.Overwrite);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>The path itself when no file has it, else the first free "name (n).ext".</summary>
		public static string MakeFilenameUnique(string path) { return Logging.FileHelpers.IncrementNameSuffix(path); }

		/// <summary>A new file name "prefix-XXXXXXXXXXXXXXXX.ext" in the folder that no file has yet.</summary>
		public static string GetUniqueFilepath(string folder, string prefix, string ext) { return Logging.FileHelpers.GetUniqueFileName(folder, prefix, ext); }

		public static string AppendTrailingSlash(string path) { return Logging.FileHelpers.AddTrailingSeparator(path); }
		public static string RemoveTrailingSlash(string path) { return Logging.FileHelpers.TrimTrailingSeparators(path); }

		/// <summary>A file name against a mask with * and ?; "*.*" also takes names without an extension.</summary>
		public static bool IsMatchFilenameWithWildCards(string fileName, string mask, bool caseSensitive)
		{
			return Logging.FileHelpers.IsExtensionWildcardMatch(fileName, mask, caseSensitive);
		}

		/// <summary>True when the text fits one of the masks.</summary>
		public static bool IsMatchTextWithWildCardsList(string text, List<string> masks, bool caseSensitive)
		{
			return masks != null && Logging.FileHelpers.IsAnyWildcardMatch(text, masks, caseSensitive);
		}

		/// <summary>The shell's icon for a file, or for its type where the file is not there; null when the shell gives none.</summary>
		public static ImageSource GetIcon(string path, bool small)
		{
			try
			{
				var info = new NativeMethods.SHFILEINFO();
				uint flags = NativeMethods.SHGFI_ICON | NativeMethods.SHGFI_USEFILEATTRIBUTES | (small ? NativeMethods.SHGFI_SMALLICON : NativeMethods.SHGFI_LARGEICON);
				if (NativeMethods.SHGetFileInfo(path, NativeMethods.FILE_ATTRIBUTE_NORMAL, ref info, (uint)System.Runtime.InteropServices.Marshal.SizeOf(info), flags) == IntPtr.Zero || info.hIcon == IntPtr.Zero)
					return null;
				try
				{
					var image = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(info.hIcon, Int32Rect.Empty, System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions());
					image.Freeze();
					return image;
				}
				finally
				{
					NativeMethods.DestroyIcon(info.hIcon);
				}
			}
			catch
			{
				return null;
			}
		}
		#endregion

		#region Build time of the program (the time its file was written)

		static DateTime BuildTime
		{
			get
			{
				var assembly = System.Reflection.Assembly.GetEntryAssembly() ?? typeof(Func).Assembly;
				return System.IO.File.GetLastWriteTime(assembly.Location);
			}
		}

		/// <summary>The build time in the given format, "yyyy-MM-dd HH:mm" without one.</summary>
		public static string GetBuildTimeAsString(string format = null)
		{
			return BuildTime.ToString(format ?? "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture);
		}

		/// <summary>The build date as a number yyMMdd, e.g. 250314.</summary>
		public static int GetBuildNumberAsShortTimestamp()
		{
			var t = BuildTime;
			return (t.Year % 100) * 10000 + t.Month * 100 + t.Day;
		}
		#endregion

		#region Bytes: CRC-32 and structs in their marshalled layout

		/// <summary>Continues the CRC-32 of earlier data (pass 0 to start).</summary>
		public static uint CRCUpdate(uint crc, byte[] data) { return Logging.ByteArrayHelper.Crc32(crc, data); }
		public static T BytesToStruct<T>(byte[] data) where T : struct { return Logging.ByteArrayHelper.P<T>(data); }
		public static byte[] StructToBytes<T>(T value) where T : struct { return Logging.ByteArrayHelper.m(value); }
		#endregion

		#region Output formats by the names the program shows ("PDF", "JPEG", ...)

		static readonly Dictionary<FileType, string> formatNames = new Dictionary<FileType, string>
		{
			{ FileType.DocX, "DOCX" }, { FileType.Gif, "GIF" }, { FileType.Jpeg, "JPEG" }, { FileType.Pdf, "PDF" },
			{ FileType.Png, "PNG" }, { FileType.Text, "TXT" }, { FileType.Tiff, "TIFF" }, { FileType.Xps, "XPS" },
		};

		public static string FileType2String(this FileType type)
		{
			return formatNames.TryGetValue(type, out string name) ? name : type.ToString().ToUpperInvariant();
		}

		/// <summary>The reverse of FileType2String; Unknown for a name it does not give.</summary>
		public static FileType String2DocumentType(this string name)
		{
			foreach (var kv in formatNames)
				if (string.Equals(kv.Value, name, StringComparison.OrdinalIgnoreCase))
					return kv.Key;
			return Enum.TryParse(name, true, out FileType type) ? type : FileType.Unknown;
		}
		#endregion

		#region File types in a job INI, kept as their extension ("pdf")

		public static void SetFileType(this IniFile ini, string section, string key, FilesInfo fi, FileType type, int index)
		{
			ini.SetString(section, key, fi.GetFileExtensionByType(type, type.ToString().ToLowerInvariant()), index);
		}

		public static FileType GetFileType(this IniFile ini, string section, string key, FilesInfo fi, int index, FileType defaultValue)
		{
			var ext = ini.GetString(section, key, null, index);
			return ext != null && fi.GetFileType(ext.ToLowerInvariant(), out FileType type) == RC.Ok ? type : defaultValue;
		}

		public static void SetFileTypesList(this IniFile ini, string section, string key, FilesInfo fi, List<FileType> types)
		{
			ini.RemoveKey(section, key);
			for (int i = 0; types != null && i < types.Count; i++)
				ini.SetFileType(section, key, fi, types[i], i);
		}

		/// <summary>Unknown extensions are left out; null when there are none.</summary>
		public static List<FileType> GetFileTypesList(this IniFile ini, string section, string key, FilesInfo fi)
		{
			var types = ini.GetStringList(section, key)?
				.Select(ext => fi.GetFileType(ext.ToLowerInvariant(), out FileType t) == RC.Ok ? t : FileType.Unknown)
				.Where(t => t != FileType.Unknown).ToList();
			return types.IsNullOrEmpty() ? null : types;
		}
		#endregion
	}
}
