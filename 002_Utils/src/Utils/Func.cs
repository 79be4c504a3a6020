using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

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
