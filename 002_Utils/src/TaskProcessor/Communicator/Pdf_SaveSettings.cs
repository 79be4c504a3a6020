/*
 * Holds the PDF output options and copies them between an IniFile section and this object. Get
 * first runs the base reader, then reads the PDF keys, the metadata pairs, the attachment policy
 * and the attached files, which live in subsections named "section.FFA_i". Set writes the same key
 * names in the same layout. Set_Format_PIL adds editor rows after the base rows, reading each
 * current value from the given IniFile with the same keys and defaults that Get uses.
 */
using System;
using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	public class Pdf_SaveSettings : FormatSaveSettings
	{
		/// <summary>
		/// Each member's number is the integer stored under PdfFileVersion, so v15 is written as
		/// 15.
		/// </summary>
		public enum FileVersion
		{
			v13 = 13,
			v14 = 14,
			v15 = 15,
			v16 = 16,
			v17 = 17
		}

		public FileVersion PdfFileVersion { get; set; } = FileVersion.v13;
		public bool PdfA { get; set; }
		public bool Text2Curves { get; set; }
		/// <summary>
		/// Width and height start at -1, the same fallback Get and the editor use when the key is
		/// absent.
		/// </summary>
		public decimal PageCreationWidth { get; set; } = -1;
		public decimal PageCreationHeight { get; set; } = -1;
		public bool KeepBookmarks { get; set; } = true;
		public string NewFileBookmarksTitleTemplate { get; set; }

		#region File attaching

		/// <summary>
		/// Stays null until Get finds at least one FFA subsection, and Set skips it while it is
		/// null or empty.
		/// </summary>
		public List<Tp_FileForAttachmentData> filesForAttaching;

		public readonly Tp_WhatToDoWithExistingAttachments whatToDoWithExistingAttachments = new Tp_WhatToDoWithExistingAttachments();

		#endregion

		#region Bookmarks By Split

		public List<string> BookmarkForSplit { get; set; }

		#endregion

		#region Metadata
		public List<Tuple<string, string>> Metadata { get; set; }
		#endregion

		public Pdf_SaveSettings()
		{
			// DefaultCombineFile and CombineFile both start as Combined.pdf.
			DefaultCombineFile = CombineFile = @"Combined.pdf";
		}

		public override FileType FileType { get; protected set; } = FileType.Pdf;

		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);

			// The stored int is cast straight to the enum with no range check, so 17 gives v17.
			PdfFileVersion = (FileVersion)ini.GetInt(section, nameof(PdfFileVersion), (int)FileVersion.v13);
			PdfA = ini.GetBool(section, nameof(PdfA), false);
			Text2Curves = ini.GetBool(section, nameof(Text2Curves), false);
			PageCreationWidth = ini.GetDecimal(section, nameof(PageCreationWidth), -1);
			PageCreationHeight = ini.GetDecimal(section, nameof(PageCreationHeight), -1);
			KeepBookmarks = ini.GetBool(section, nameof(KeepBookmarks), true);
			NewFileBookmarksTitleTemplate = ini.GetString(section, nameof(NewFileBookmarksTitleTemplate));

			BookmarkForSplit = ini.GetStringList(section, nameof(BookmarkForSplit));

			// metadata
			var metaCount = ini.GetInt(section, nameof(Metadata)+"Count", 0);
			// A missing or zero count leaves any existing Metadata untouched. Otherwise each pair
			// is read from key M_j, with the tag at index 0 and the value at index 1. Reading
			// stops at the first pair with an empty tag or value, so a count of 3 with an empty
			// M_1 yields one pair.
			if(metaCount > 0)
			{
				Metadata ??= new List<Tuple<string, string>>();
				Metadata.Clear();
				for(int j = 0; j < metaCount; j++)
				{
					var tag = ini.GetString(section, $"M_{j}");
					// Index 1 is the second string of the M_j entry, which matches the two-item
					// array written by Set.
					var val = ini.GetString(section, $"M_{j}", null, 1);
					if(tag.IsNullOrEmpty() || val.IsNullOrEmpty())
						break;
					Metadata.Add(new Tuple<string, string>(tag, val));
				}
			}

			// File attaching
			whatToDoWithExistingAttachments.Get(ini, section);

			// An existing list is cleared, not replaced. Subsections are probed as FFA_0, FFA_1
			// and so on, and the loop stops at the first one missing, so if only FFA_0 and FFA_2
			// exist, only FFA_0 is loaded.
			filesForAttaching?.Clear();
			for(int i = 0; ; i++)
			{
				string sectionEmbedded = $"{section}.FFA_{i}";
				if(!ini.HasSection(sectionEmbedded))
					break;
				Tp_FileForAttachmentData ffa = new Tp_FileForAttachmentData();
				ffa.Get(ini, sectionEmbedded);
				// The list is created only when the first subsection is found.
				filesForAttaching ??= new List<Tp_FileForAttachmentData>();
				filesForAttaching.Add(ffa);
			}
		}

		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);

			ini.SetInt(section, nameof(PdfFileVersion), (int)PdfFileVersion);
			ini.SetBool(section, nameof(PdfA), PdfA);
			ini.SetBool(section, nameof(Text2Curves), Text2Curves);
			ini.SetDecimal(section, nameof(PageCreationWidth), PageCreationWidth);
			ini.SetDecimal(section, nameof(PageCreationHeight), PageCreationHeight);
			ini.SetBool(section, nameof(KeepBookmarks), KeepBookmarks);
			ini.SetString(section, nameof(NewFileBookmarksTitleTemplate), NewFileBookmarksTitleTemplate);

			// Bookmarks
			ini.SetStringList(section, nameof(BookmarkForSplit), BookmarkForSplit);

			// metadata
			if(!Metadata.IsNullOrEmpty())
			{
				// The count and the pairs are written only when Metadata has entries; an empty or
				// null list writes no count key.
				ini.SetInt(section, nameof(Metadata)+"Count", Metadata.Count);
				for(int j = 0; j < Metadata.Count; j++)
				{
					// Each tag and value pair is stored as a two-string entry under M_j, and Get
					// reads those two strings back by index.
					ini.SetStrings(section, $"M_{j}", new[] { Metadata[j].Item1, Metadata[j].Item2 });
				}
			}

			// File attaching
			whatToDoWithExistingAttachments.Set(ini, section);

			// Files go to consecutive subsections starting at FFA_0, with no gaps, which is what
			// the stopping loop in Get needs.
			if(!filesForAttaching.IsNullOrEmpty())
			{
				int i = 0;
				foreach(var ffa in filesForAttaching)
				{
					ffa.Set(ini, $"{section}.FFA_{i++}");
				}
			}
		}

		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			base.Set_Format_PIL(lst, from, section);
			// Split step row: the default is 1, the range is 1 to Int32.MaxValue and the increment
			// is 1.
			lst.AddLongUpDown(null, section, nameof(SplitStep), T._("Split multipage PDF by"),
				from.GetInt(section, nameof(SplitStep), 1), 1, 1, Int32.MaxValue, 1, T._("{0} page(s) per file")).HelpTooltip =
				T._("Splitting can be done into single pages (by default) or a defined number of pages you need. For example: Split multipage PDF by: 5 pages per file");

			lst.AddEnum(null, section, nameof(PdfFileVersion), T._("File version"), (FileVersion)from.GetInt(section, nameof(PdfFileVersion), (int)FileVersion.v13), FileVersion.v13).HelpTooltip =
				 T._("Select the version of PDF format from a range of v13 - v17");
			lst.AddBool(null, section, nameof(PdfA), "PDF/A", from.GetBool(section, nameof(PdfA), false), false).HelpTooltip =
				T._("Switch to PDF/A instead of a regular PDF. Note: converting to PDF/A is possible from Microsoft Office documents only");
			lst.AddBool(null, section, nameof(Text2Curves), T._("Text to curves"), from.GetBool(section, nameof(Text2Curves), false), false).HelpTooltip =
				T._("Convert text to curves to prevent documents with sensitive data from editing (the output PDF will be non-searchable)");
			lst.AddFloat(null, section, nameof(PageCreationWidth), T._("Page creation width"), from.GetDecimal(section, nameof(PageCreationWidth), -1), -1);
			lst.AddFloat(null, section, nameof(PageCreationHeight), T._("Page creation height"), from.GetDecimal(section, nameof(PageCreationHeight), -1), -1);
			lst.AddBool(null, section, nameof(KeepBookmarks), T._("Keep source file's bookmarks"), from.GetBool(section, nameof(KeepBookmarks), true), true).HelpTooltip =
				T._("Keep bookmarks if they are present in the source files. If your Word files, for example, already have bookmarks, the program will keep them when converting to PDF");
			lst.AddMacrosPicker(null, section, nameof(NewFileBookmarksTitleTemplate), T._("New file bookmarks title template"), from.GetString(section, nameof(NewFileBookmarksTitleTemplate), ""),
				"", MacrosWrapper.Get_OutFilepathTemplate_MacroList(true)).HelpTooltip =
				T._("Use the filenames of source files as bookmarks");

			// The attachment policy is read from this section with an empty prefix and then added
			// to the list as editor rows.
			var defWTDWEA = Tp_WhatToDoWithExistingAttachments.FromIni(from, section, "");
			Tp_DataStructExtender.Set(defWTDWEA, lst, null, section, "");
		}
	}
}
