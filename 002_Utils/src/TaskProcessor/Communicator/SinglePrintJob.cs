using System.Collections.Generic;
using System.IO;
using System.Text;
using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// One file of a printed list, as the engine reports it back (Result F_n).
	/// </summary>
	public class StatisticPrnItem
	{
		public string srcFilepath;
		public string filepath;
		public string pdfFilepath;
		public FileType srcf;
		public int printedPages;
		public RC rc;
		/// <summary>The index of the file's F_n entry in the list that was sent.</summary>
		public int srcListIdx;
	}

	/// <summary>
	/// Prints a file with its cover, end-cover and attachments pages as one print job: the pages
	/// made from the HTML templates are written to the printer's temporary folder, and the file
	/// list goes to the engine as a PrintFileList job.
	/// </summary>
	public class SinglePrintJob
	{
		readonly Printer printer;
		readonly IniFile flist = new IniFile();
		readonly List<string> tempFiles = new List<string>();
		int items;

		public SinglePrintJob(Printer printer) { this.printer = printer; }

		/// <summary>
		/// Adds the file and, where their templates are given and the printer prints them, its
		/// cover page before and its end-cover page after (and the attachments slip sheet).
		/// query holds Query entries for the job, macros the file's macro values (MacrosInfo).
		/// </summary>
		public RC AddFile(string filepath, string archive, string coverPageTemplate, string endCoverPageTemplate, string attachmentsPageTemplate, IniFile query, IniFile macros)
		{
			if (!FSExtensions.FileExists(filepath))
				return RC.FileNotFound;
			if (query != null)
				flist.MergeFrom(query);
			string name = LongPath.GetFileStem(filepath);
			if (printer.PrintCoverPage && !coverPageTemplate.IsNullOrEmpty())
				AddPage(name, CoverPageType.Cover, coverPageTemplate, filepath, macros);
			if (!attachmentsPageTemplate.IsNullOrEmpty() && FilesInfo.CanHasAttachments(filepath))
				AddPage(name, CoverPageType.AllAttachments, attachmentsPageTemplate, filepath, macros);
			string section = AddItem(filepath, filepath, macros);
			if (!archive.IsNullOrEmpty())
				flist.SetString(section, "Archive", archive);
			if (printer.PrintEndCoverPage && !endCoverPageTemplate.IsNullOrEmpty())
				AddPage(name, CoverPageType.EndCover, endCoverPageTemplate, filepath, macros);
			return RC.Ok;
		}

		void AddPage(string name, CoverPageType type, string template, string srcFilepath, IniFile macros)
		{
			string path = Path.Combine(printer.TempFolderPath ?? Path.GetTempPath(), Printer.MakeCoverFilename(name, type, "htm"));
			File.WriteAllText(path, template, Encoding.UTF8);
			tempFiles.Add(path);
			string section = AddItem(path, srcFilepath, macros);
			flist.SetBool(section, "ThisIsAdditionalPage", true);
			flist.SetInt(section, "CoverPageType", (int)type);
		}

		string AddItem(string path, string srcFilepath, IniFile macros)
		{
			string section = "F_" + items++;
			flist.SetString(section, "Path", path);
			flist.SetString(section, "SrcFilepath", srcFilepath);
			flist.SetString(section, "SrcFilename", LongPath.GetFileNameOnly(srcFilepath));
			flist.SetInt(section, "ListItemNo", 1);
			// The file's macro values go with every page of it, so the templates can use them.
			foreach (var key in macros?.GetKeyNames("MacrosInfo") ?? new List<string>())
				flist.CopyKeyToSection(macros, "MacrosInfo", section, key);
			return section;
		}

		/// <summary>
		/// Sends the list; allRequiredJobsWasBeCreated turns false when a page of it failed.
		/// </summary>
		public RC Print(List<StatisticPrnItem> printedFiles, List<StatisticPrnItem> failedFiles, ref bool allRequiredJobsWasBeCreated)
		{
			flist.SetInt("Query", "FileListItems", items);
			RC rc = printer.PrintFileList(flist, printedFiles, failedFiles);
			if (rc != RC.Ok || failedFiles.Count > 0)
				allRequiredJobsWasBeCreated = false;
			return rc;
		}

		/// <summary>Deletes the pages made from the templates.</summary>
		public void Cleanup()
		{
			foreach (var f in tempFiles)
				FSExtensions.TryDeleteFile(f);
			tempFiles.Clear();
		}
	}
}
