using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Utils;
using WebSupergoo.ABCpdf10;

namespace TaskLauncher
{
	/// <summary>
	/// FCUtils' file types with what 007 asks of them beyond that: a lookup that takes a path or a
	/// bare extension, and the format groups the wrappers test.
	/// </summary>
	internal class FilesInfo : Utils.FilesInfo
	{
		/// <summary>The type by the extension of a path ("A.pdf") or by a bare extension ("pdf").</summary>
		public new RC GetFileType(string pathOrExt, out FileType result)
		{
			if (pathOrExt != null && pathOrExt.IndexOfAny(new[] { '.', '\\', '/' }) >= 0)
				return GetFileType(pathOrExt, out result, false);
			return base.GetFileType(pathOrExt?.ToLowerInvariant(), out result);
		}

		/// <summary>Formats that can hold more than one page: documents, and of the rasters TIFF, DCX and GIF.</summary>
		public static bool CanBeMultipage(FileType ft) => ft != FileType.Unknown && (!IsRaster(ft) || ft == FileType.Tiff || ft == FileType.Dcx || ft == FileType.Gif);

		/// <summary>Formats whose metadata the engine reads and writes (FileMetadataPdf, Exif, Iptc, Icc, Xmp, MSG, DocX).</summary>
		public static bool CanHasMetadata(FileType ft) => ft == FileType.Pdf || ft == FileType.Jpeg || ft == FileType.Tiff || ft == FileType.Png || ft == FileType.Msg || ft == FileType.DocX;

		/// <summary>Formats made of worksheets or layouts, named by the {WorksheetName} macro.</summary>
		public static bool CanHasWorksheets(FileType ft) => ft == FileType.Xls || ft == FileType.XlsX || ft == FileType.Ods || ft == FileType.Dwg || ft == FileType.Dxf;

		/// <summary>Mails: they hold attachments but, unlike a PDF, are no document of their own.</summary>
		public static bool ContainerButNotArchive(FileType ft) => ft == FileType.Msg || ft == FileType.Eml;
	}

	/// <summary>Page ranges in MS Word's syntax, pages counted within sections ("p2s1-p3s2").</summary>
	internal static class PageRangeWrapper
	{
		static readonly Regex wordRange = new Regex(@"^\s*p\d+(s\d+)?(\s*-\s*p\d+(s\d+)?)?\s*(,\s*p\d+(s\d+)?(\s*-\s*p\d+(s\d+)?)?\s*)*$|^\s*s\d+", RegexOptions.IgnoreCase);

		internal static bool IsWordStylePageRange(string range) => !range.IsNullOrEmpty() && wordRange.IsMatch(range);
	}

	/// <summary>Renders PDF pages through ABCpdf into one CMYK TIFF (the ConvertToCmyk verb).</summary>
	internal static class ABCCMYKHelper
	{
		internal static RC PDFToCMYK(string pdfFilepath, string dstFilepath, string pageRange, decimal resolution, bool saveAlpha,
			string externalIccProfile, TPLog log, string tempFolderPath)
		{
			if (!FSExtensions.FileExists(pdfFilepath))
				return RC.FileNotFound;
			if (dstFilepath.IsNullOrEmpty())
				return RC.BadFilename;
			if (!externalIccProfile.IsNullOrEmpty() && !FSExtensions.FileExists(externalIccProfile))
				return RC.FileNotFound;
			using (var doc = new Doc())
			{
				doc.Read(pdfFilepath, new XReadOptions());
				if (!Logging.RangeParser.TryParseRanges(pageRange, doc.PageCount, out var ranges))
					return RC.InvalidPageRange;
				var tmp = LongPath.CombineTwo(FSExtensions.GetUniqueFolderName(tempFolderPath, "cmyk", true), LongPath.GetFileNameOnly(dstFilepath));
				doc.Rendering.ColorSpace = XRendering.ColorSpaceType.Cmyk;
				doc.Rendering.DotsPerInch = (double)resolution;
				doc.Rendering.SaveAlpha = saveAlpha;
				doc.Rendering.SaveCompression = XRendering.Compression.Lzw;
				int pages = 0;
				for (int p = 1; p <= doc.PageCount; p++)
				{
					if (!Logging.RangeParser.ContainsPage(ranges, p))
						continue;
					doc.PageNumber = p;
					doc.Rendering.SaveAppend = pages++ > 0;
					doc.Rendering.Save(tmp);
				}
				if (pages == 0)
					return RC.NoPagesInRange;
				log?.Info($"CMYK: {pages} page(s) at {resolution} dpi\n");
				bool ok = FSExtensions.TryCopyFile(tmp, dstFilepath, FSExtensions.CopyCollisionMode.Overwrite);
				FSExtensions.TryDeleteDirectory(LongPath.GetParentDirectory(tmp));
				return ok ? RC.Ok : RC.CopyFileFailed;
			}
		}
	}

	/// <summary>Finds the Ghostscript console program: the installed application, else on the PATH.</summary>
	internal static class GhostScriptHelper
	{
		internal static string GetGhostScriptExePath()
		{
			var gs = TLCore.Instance.appInfo.GetAppInfo(AppId.GhostScript)?.exePath;
			if (!gs.IsNullOrEmpty() && FSExtensions.FileExists(gs))
				return gs;
			foreach (var dir in (Environment.GetEnvironmentVariable("PATH") ?? "").Split(Path.PathSeparator))
				foreach (var exe in new[] { "gswin64c.exe", "gswin32c.exe", "gs" })
					if (!dir.IsNullOrEmpty() && File.Exists(Path.Combine(dir, exe)))
						return Path.Combine(dir, exe);
			return null;
		}
	}

	/// <summary>
	/// The EXIF macros of file-name templates: {*Exif.Tag(imagePath)}, e.g. Exif.DateTimeOriginal
	/// or Exif.Model, read from the image's EXIF block (the tags are read once per image).
	/// </summary>
	internal static class Exif
	{
		static readonly Dictionary<int, string> tagNames = new Dictionary<int, string>
		{
			[0x010F] = "Make", [0x0110] = "Model", [0x0131] = "Software", [0x0132] = "DateTime", [0x013B] = "Artist",
			[0x8298] = "Copyright", [0x9003] = "DateTimeOriginal", [0x9004] = "DateTimeDigitized", [0x010E] = "ImageDescription",
		};

		internal static string Expand(string macro, string[] parameters, ref Dictionary<string, string> exif)
		{
			if (macro == null || !macro.StartsWith("Exif.", StringComparison.OrdinalIgnoreCase) || parameters.Length == 0 || parameters[0].IsNullOrEmpty())
				return null;
			var path = parameters[0];
			if (exif == null || !exif.TryGetValue("", out var read) || read != path)
			{
				exif = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { [""] = path };
				using (var img = Image.FromFile(path))
					foreach (var p in img.PropertyItems)
						if (tagNames.TryGetValue(p.Id, out var name) && p.Type == 2 && p.Value != null)
							exif[name] = Encoding.ASCII.GetString(p.Value).TrimEnd('\0');
			}
			return exif.TryGetValue(macro.Substring(5), out var value) ? value : "";
		}
	}

	internal static class TLExtensions
	{
		/// <summary>The extension without its dot, in lower case ("pdf"); "" for none, null for no path.</summary>
		internal static string GetExtLower(this string path) => path == null ? null : Path.GetExtension(path).TrimStart('.').ToLowerInvariant();

		// The file helpers as 007 calls them, on the path: Logging.FileHelpers does the work.
		internal static bool FileExists(this string path) => FSExtensions.FileExists(path);
		internal static bool CreateFolder(this string path) => FSExtensions.TryCreateDirectory(path);
		internal static bool DeleteFolder(this string path) => path.IsNullOrEmpty() || FSExtensions.TryDeleteDirectory(path);
		internal static bool DeleteFile(this string path) => path.IsNullOrEmpty() || FSExtensions.TryDeleteFile(path);
		internal static bool CopyFile(this string path, string destination, FSExtensions.CopyCollisionMode mode) => FSExtensions.TryCopyFile(path, destination, mode);
		/// <summary>A new, empty folder under this one, named by the prefix and a number.</summary>
		internal static string GetUniqueFolder(this string folder, string prefix) => FSExtensions.GetUniqueFolderName(folder, prefix, true);
		internal static bool IsRaster(this FileType ft) => Utils.FilesInfo.IsRaster(ft);
		internal static bool CanHasAttachments(this FileType ft) => Utils.FilesInfo.CanHasAttachments(ft);
		/// <summary>The path with one trailing separator.</summary>
		internal static string NormEndSlash(this string path) => FSExtensions.AddTrailingSeparator(path);

		/// <summary>Prints on the given background colour.</summary>
		internal static void Print(this ConsoleBase con, string text, Color back) => con.Print(text, (uint)back.ToArgb());

		/// <summary>0xAARRGGBB to a System.Drawing colour.</summary>
		internal static Color ToSystemDrawingColor(this uint argb) => Color.FromArgb((int)argb);

		/// <summary>Downloads url into folder under the server's file name, or the URL's; fileName is the path written.</summary>
		internal static bool SaveFileToFolder(this WebClientEx wc, string folder, string url, string userAgent, out string fileName)
		{
			fileName = null;
			wc.errorMsg = null;
			try
			{
				if (!userAgent.IsNullOrEmpty())
					wc.Headers[HttpRequestHeader.UserAgent] = userAgent;
				var data = wc.DownloadData(url);
				var name = wc.ResponseHeaders?["Content-Disposition"]?.Split(';').Select(x => x.Trim())
					.FirstOrDefault(x => x.StartsWith("filename=", StringComparison.OrdinalIgnoreCase))?.Substring(9).Trim('"');
				if (name.IsNullOrEmpty())
					name = Path.GetFileName(new Uri(url).LocalPath);
				if (name.IsNullOrEmpty())
					name = "download";
				FSExtensions.TryCreateDirectory(folder);
				fileName = LongPath.CombineTwo(folder, name.ReplaceInvalidFileNameChars('_'));
				File.WriteAllBytes(fileName, data);
				return true;
			}
			catch (Exception e)
			{
				wc.errorMsg = e.Message;
				return false;
			}
		}
	}
}

namespace TaskLauncher
{
	/// <summary>TLCore.Dispatch.cs hands IniFile its value indexes as uint; IniFile counts them as int.</summary>
	internal static class IniFileUIntIndex
	{
		internal static string GetString(this IniFile ini, string section, string key, string defaultValue, uint index) => ini.GetString(section, key, defaultValue, (int)index);
		internal static void SetString(this IniFile ini, string section, string key, string value, uint index) => ini.SetString(section, key, value, (int)index);
		internal static int GetInt(this IniFile ini, string section, string key, int defaultValue, uint index) => ini.GetInt(section, key, defaultValue, (int)index);
		internal static void SetInt(this IniFile ini, string section, string key, int value, uint index, string format = null) => ini.SetInt(section, key, value, (int)index, format);
		internal static bool GetBool(this IniFile ini, string section, string key, bool defaultValue, uint index) => ini.GetBool(section, key, defaultValue, (int)index);
		internal static bool? GetBool(this IniFile ini, string section, string key, bool? defaultValue, uint index) => ini.GetNullableBool(section, key, defaultValue, (int)index);
		internal static void SetBool(this IniFile ini, string section, string key, bool value, uint index) => ini.SetBool(section, key, value, (int)index);
	}
}
