/*
 * Expands templates in which names sit between LeftBracket and RightBracket: ExpandMacros finds
 * each bracketed name in turn, asks the subclass's OnInsertMacro for its text and joins the
 * pieces. TextWatermarkMacrosResolver supplies file names, page numbers, author fields and the
 * current date and time. A null answer leaves the name in place with the default one-character
 * brackets, while an empty string erases it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Utils
{
	public abstract class MacrosResolver
	{
		public string LeftBracket { get; set; } = "{";
		public string RightBracket { get; set; } = "}";

		/// <summary>
		/// With SrcFilePage 2 and SrcFilePages 5, "Page {sfpage} of {sfpages}" first appends "Page
		/// " and "2" and cuts the template to " of {sfpages}". It then appends " of " and "5", and
		/// the last pass finds no pair, giving "Page 2 of 5". The code takes pos.Item1 as the index
		/// just past LeftBracket and pos.Item2 as the name's length.
		/// </summary>
		public string ExpandMacros(string template)
		{
			var sb = new StringBuilder();
			// If any step throws, the method returns the current template, which after earlier
			// expansions is only the unexpanded remainder; the text gathered in sb is dropped.
			try
			{
				while (true)
				{
					var pos = template.GetBetweenIndices(LeftBracket, RightBracket, StringComparison.InvariantCulture);
					if (pos == null)
					{
						sb.Append(template);
						break;
					}
					var left = template.Substring(pos.Item1, pos.Item2);
					left = OnInsertMacro(left);
					if (left == null)
					{
						// An unknown name is copied through its closing bracket and scanning
						// resumes after it, so the same pair is never found again and the loop
						// ends.
						sb.Append(template.Substring(0, pos.Item1 + pos.Item2 + 1));
						template = template.Substring(pos.Item1 + pos.Item2 + 1);
					}
					else
					{
						if (pos.Item1 > 0)
							sb.Append(template.Substring(0, pos.Item1 - LeftBracket.Length));
						sb.Append(left);
						template = template.Remove(0, pos.Item1 + pos.Item2 + RightBracket.Length);
					}
				}
			}
			catch { return template; }
			return sb.ToString();
		}

		protected abstract string OnInsertMacro(string macro);
	}

	public class TextWatermarkMacrosResolver : MacrosResolver
	{
		public string SrcFilepath { get; set; } = "";
		public string DstFilename { get; set; } = "";
		public string WorksheetName { get; set; } = "";
		public string Author { get; set; } = "";
		public string Creator { get; set; } = "";
		public int SrcFilePages { get; set; } = 1;
		public int SrcFilePage { get; set; } = 1;

		/// <summary>
		/// Names match case-insensitively since only the lowered copy is switched on. Each date or
		/// time case reads DateTime.Now on its own. monthname follows the current culture, and
		/// month and day are not zero-padded.
		/// </summary>
		protected override string OnInsertMacro(string macro)
		{
			var s = macro.ToLowerInvariant();
			switch (s)
			{
				case "sfname":
					return Path.GetFileNameWithoutExtension(SrcFilepath);
				case "sfext":
					var ext = Path.GetExtension(SrcFilepath);
					if (!StringExtensions.IsNullOrEmpty(ext)) ext = ext.Remove(0, 1);
					return ext;
				case "sfpath":
					return SrcFilepath;
				case "wsname":
					return WorksheetName;
				case "sfpages":
					return SrcFilePages.ToString();
				case "sfpage":
					return SrcFilePage.ToString();
				case "dfname":
					return Path.GetFileNameWithoutExtension(DstFilename);
				case "dfext":
					var ext2 = Path.GetExtension(DstFilename);
					if (!StringExtensions.IsNullOrEmpty(ext2)) ext2 = ext2.Remove(0, 1);
					return ext2;
				case "author":
					return Author;
				case "creator":
					return Creator;
				case "date":
					return DateTime.Now.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
				case "dateus":
					return DateTime.Now.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture);
				case "datedash":
					return DateTime.Now.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture);
				case "year":
					return DateTime.Now.Year.ToString();
				case "monthname":
					return DateTime.Now.ToString("MMMM");
				case "month":
					return DateTime.Now.Month.ToString();
				case "day":
					return DateTime.Now.Day.ToString();
				case "time":
					return DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
				case "hour12":
					return DateTime.Now.ToString("hh", CultureInfo.InvariantCulture);
				case "hour":
					return DateTime.Now.ToString("HH", CultureInfo.InvariantCulture);
				case "minute":
					return DateTime.Now.ToString("mm", CultureInfo.InvariantCulture);
				case "second":
					return DateTime.Now.ToString("ss", CultureInfo.InvariantCulture);
				case "ampm":
					// The first letter as written decides case: "AMPM" gives "AM" or "PM", while
					// "ampm" gives "am" or "pm".
					return macro[0] == 'A'
						? DateTime.Now.ToString("tt", CultureInfo.InvariantCulture)
						: DateTime.Now.ToString("tt", CultureInfo.InvariantCulture).ToLowerInvariant();
				default:
					return null;
			}
		}
	}
}
