/*
 * Expands macros in naming templates into values taken from the current source file, its page
 * counters, print numbering, message fields and the environment, and builds the menu trees of
 * macros offered for output-path and print-job-name templates. A caller first fills the public
 * fields, either directly or through FillMacrosFromDict, FillEMailMacrosFromDict and
 * CustomTextsFromIni. It then calls Expand. Expand gives MacrosExpander a callback that receives
 * each macro name with its parameters. The callback lowercases the name and tries
 * OnCustomProcessMacro first, then the built-in macros, then AdditionalMacroshandler.
 * GetExtractedFilename changes srcFilepath, dstFileExt and the container fields before it expands
 * outFileNameTemplate, so repeated calls build on earlier state. Clone yields a separate instance
 * that a caller can adjust for each item.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Interop;
using Utils.Localization;
using TaskProcessor.Communicator;

namespace Utils
{
	/// <summary>
	/// One instance holds the values for one naming job; Expand reads the instance fields when the
	/// template is expanded, not when they are assigned.
	/// </summary>
	public class MacrosWrapper
	{
		#region Constants

		public const string LocalDatePlaceholder     = "*LocalDate*";
		public const string LocalTimePlaceholder     = "*LocalTime*";
		public const string LocalDateTimePlaceholder = "*LocalDateTime*";
		/// <summary>
		/// Macro names as they appear in templates after the leading '*'. Several of them are also
		/// the exact, case-sensitive keys that FillMacrosFromDict recognises.
		/// </summary>
		public const string Macro_SFFullPath         = "SrcFileFullpath";
		public const string Macro_SFFolder           = "SrcFileFolder";
		public const string Macro_SFFolderName       = "SrcFileFolderName";
		public const string Macro_SFName             = "SrcFileName";
		public const string Macro_SFExt              = "SrcFileExt";
		public const string Macro_SFType             = "SrcFileType";
		public const string Macro_SFDate             = "SrcFileDate";
		public const string Macro_SFTime             = "SrcFileTime";
		public const string Macro_SFCreationDate     = "SrcFileCreationDate";
		public const string Macro_SFCreationTime     = "SrcFileCreationTime";
		public const string Macro_SFPages            = "SrcFilePages";
		public const string Macro_SFPageNo           = "SrcFilePageNo";
		public const string Macro_SFMPageNo          = "SrcFileMPageNo";
		public const string Macro_DFName             = "DstFilename";
		public const string Macro_DFExt              = "DstFileExt";
		public const string Macro_WSName             = "WorksheetName";
		public const string Macro_BMName             = "BookmarkName";
		public const string Macro_ContainerName      = "ContainerName";
		public const string Macro_Time               = "Time";
		public const string Macro_Date               = "Date";
		public const string Macro_Author             = "Author";
		public const string Macro_Creator            = "Creator";
		public const string Macro_CustomText         = "CustomText";
		public const string Macro_Copies             = "Copies";
		public const string Macro_Copy               = "Copy";
		public const string Macro_ListItemNo         = "ListItemNo";
		public const string Macro_AttNo              = "AttNo";
		public const string Macro_SetNo              = "SetNo";
		public const string Macro_SetNumber          = "SetNumber";
		public const string Macro_CommonDocuments    = "PubDocs";
		public const string Macro_MyDocuments        = "MyDocs";
		public const string Macro_MsgDeliveryTime    = "MsgDeliveryTime"; // binary value (DateTime.ToBinary())
		public const string Macro_MsgFromAddress     = "MsgFromAddress";
		public const string Macro_MsgFromName        = "MsgFromName";
		public const string Macro_MsgToAddress       = "MsgToAddress";
		public const string Macro_MsgToName          = "MsgToName";
		public const string Macro_MsgSubject         = "MsgSubject";
		public const string Macro_UserName           = "User";
		public const string Macro_ComputerName       = "Computer";
		public const string Macro_TotalPages         = "TotalPages";
		public const string Macro_ConsecutivePageNo  = "ConsecutivePageNo";

		/// <summary>
		/// Lowercased copies of the names, because Expand lowercases each incoming macro before
		/// comparing. As a result "*SRCFILENAME" and "*SrcFileName" both match.
		/// </summary>
		static readonly string lw_Macro_SFFullPath        = Macro_SFFullPath       .ToLowerInvariant();
		static readonly string lw_Macro_SFFolder          = Macro_SFFolder         .ToLowerInvariant();
		static readonly string lw_Macro_SFFolderName      = Macro_SFFolderName     .ToLowerInvariant();
		static readonly string lw_Macro_SFName            = Macro_SFName           .ToLowerInvariant(); 
		static readonly string lw_Macro_SFExt             = Macro_SFExt            .ToLowerInvariant(); 
		static readonly string lw_Macro_SFType            = Macro_SFType           .ToLowerInvariant(); 
		static readonly string lw_Macro_SFDate            = Macro_SFDate           .ToLowerInvariant(); 
		static readonly string lw_Macro_SFTime            = Macro_SFTime           .ToLowerInvariant(); 
		static readonly string lw_Macro_SFCreationDate    = Macro_SFCreationDate   .ToLowerInvariant(); 
		static readonly string lw_Macro_SFCreationTime    = Macro_SFCreationTime   .ToLowerInvariant(); 
		static readonly string lw_Macro_SFPages           = Macro_SFPages          .ToLowerInvariant(); 
		static readonly string lw_Macro_SFPageNo          = Macro_SFPageNo         .ToLowerInvariant(); 
		static readonly string lw_Macro_SFMPageNo         = Macro_SFMPageNo        .ToLowerInvariant(); 
		static readonly string lw_Macro_DFName            = Macro_DFName           .ToLowerInvariant(); 
		static readonly string lw_Macro_DFExt             = Macro_DFExt            .ToLowerInvariant(); 
		static readonly string lw_Macro_WSName            = Macro_WSName           .ToLowerInvariant(); 
		static readonly string lw_Macro_BMName            = Macro_BMName           .ToLowerInvariant(); 
		static readonly string lw_Macro_ContainerName     = Macro_ContainerName    .ToLowerInvariant(); 
		static readonly string lw_Macro_Time              = Macro_Time             .ToLowerInvariant(); 
		static readonly string lw_Macro_Date              = Macro_Date             .ToLowerInvariant();
		static readonly string lw_Macro_Author            = Macro_Author           .ToLowerInvariant(); 
		static readonly string lw_Macro_Creator           = Macro_Creator          .ToLowerInvariant(); 
		static readonly string lw_Macro_CustomText        = Macro_CustomText       .ToLowerInvariant(); 
		static readonly string lw_Macro_Copies            = Macro_Copies           .ToLowerInvariant(); 
		static readonly string lw_Macro_Copy              = Macro_Copy             .ToLowerInvariant(); 
		static readonly string lw_Macro_ListItemNo        = Macro_ListItemNo       .ToLowerInvariant(); 
		static readonly string lw_Macro_AttNo             = Macro_AttNo            .ToLowerInvariant(); 
		static readonly string lw_Macro_SetNo             = Macro_SetNo            .ToLowerInvariant(); 
		static readonly string lw_Macro_SetNumber         = Macro_SetNumber        .ToLowerInvariant(); 
		static readonly string lw_Macro_CommonDocuments   = Macro_CommonDocuments  .ToLowerInvariant(); 
		static readonly string lw_Macro_MyDocuments       = Macro_MyDocuments      .ToLowerInvariant(); 
		static readonly string lw_Macro_MsgDeliveryTime   = Macro_MsgDeliveryTime  .ToLowerInvariant();
		static readonly string lw_Macro_MsgFromAddress    = Macro_MsgFromAddress   .ToLowerInvariant();
		static readonly string lw_Macro_MsgFromName       = Macro_MsgFromName      .ToLowerInvariant();
		static readonly string lw_Macro_MsgToAddress      = Macro_MsgToAddress     .ToLowerInvariant();
		static readonly string lw_Macro_MsgToName         = Macro_MsgToName        .ToLowerInvariant();
		static readonly string lw_Macro_MsgSubject        = Macro_MsgSubject       .ToLowerInvariant();
		static readonly string lw_Macro_UserName          = Macro_UserName         .ToLowerInvariant();
		static readonly string lw_Macro_ComputerName      = Macro_ComputerName     .ToLowerInvariant();
		static readonly string lw_Macro_TotalPages        = Macro_TotalPages       .ToLowerInvariant();
		static readonly string lw_Macro_ConsecutivePageNo = Macro_ConsecutivePageNo.ToLowerInvariant();

		/// <summary>
		/// Defaults to a single page. SrcFileMPageNo returns "" while this is 1 or less, and
		/// GetPagesFormatter derives the zero-padding width from it.
		/// </summary>
		public int srcFilePages = 1;

		/// <summary>
		/// -1 marks "not set". Copies returns null when copies is 0 or less, and Copy returns "?"
		/// while copy is still -1 and copies is positive.
		/// </summary>
		public int copies  = -1;
		public int copy    = -1;

		/// <summary>
		/// Passed to NumberToWords when a page-number macro's parameter contains "Words".
		/// </summary>
		public string langId = "en";

		/// <summary>
		/// A negative value marks "not set". ListItemNo, SetNo and SetNumber then expand to null,
		/// while AttNo expands to "".
		/// </summary>
		public int    listItemNo = -1;
		public int       attNo = -1;
		public int        setNo = -1;
		public int     setNumber = -1;

		#endregion  Constants

		#region Variables

		/// <summary>
		/// A value of 0 is treated as page 1 by SrcFilePageNo and ConsecutivePageNo, but
		/// SrcFileMPageNo prints it as is.
		/// </summary>
		public int     srcFilePage;

		#endregion  Variables

		#region get_OutFilepathTemplate_MacroList()

		/// <summary>
		/// Builds a two-level menu. Each top item pairs a translated title with an array of (title,
		/// template text) entries, and null entries sit between groups. Passing ext adds a fifth
		/// "Pages" group.
		/// </summary>
		public static Tuple<string, object>[] Get_OutFilepathTemplate_MacroList(bool ext)
		{
			// Capacity 4 covers the fixed groups; the optional Pages group makes five.
			var list = new List<Tuple<string, object>>(4)
			{
				new Tuple<string, object>(T._("Regular expression of original file name"),  new Tuple<string, object>[]
				{
					new Tuple<string, object>(T._("Take digits from the beginning"),         "*SrcFileName(\"^(\\d+)\")"),
					new Tuple<string, object>(T._("Take digits from the end"),               "*SrcFileName(\"(\\d+)$\")"),
					new Tuple<string, object>(T._("Take any first 10 symbols", "Context: Any first 10 symbols"), "*SrcFileName(\"^(.{1,10})\")"),
					new Tuple<string, object>(T._("Take any symbols after dash", "Context: Any symbols after dash"), "*SrcFileName(\"-(.*)\")"),
					new Tuple<string, object>(T._("Cut \"quick brown fox\" from filename", "Context: Cut substring \"[custom text]\" https://en.wikipedia.org/wiki/The_quick_brown_fox_jumps_over_the_lazy_dog"), "*SrcFileName(\"(.*)quick brown fox(.*)\")"),
					new Tuple<string, object>(T._("Cut one character"),                     "*SrcFileName(\"^.{1}(.*?)$\")"),
				}),
				new Tuple<string, object>(T._("Filename"),  new Tuple<string, object>[]
				{
					new Tuple<string, object>(T._("Source file name")     , "*SrcFileName"),
					new Tuple<string, object>(T._("Source file extension"), "*SrcFileExt"),
					new Tuple<string, object>(T._("Source file type")     , "*SrcFileType"),
					null,
					new Tuple<string, object>(T._("Source file path, 1-st part"), "*SrcFileFullpath(1)"),
					new Tuple<string, object>(T._("Source file path, 2-nd part"), "*SrcFileFullpath(2)"),
					new Tuple<string, object>(T._("Source file path, 3-rd part"), "*SrcFileFullpath(3)"),
					null,
					new Tuple<string, object>(T._("Destination file extension"), "*DstFileExt"),
					new Tuple<string, object>(T._("Worksheet name")            , "*WorksheetName"),
					new Tuple<string, object>(T._("Container name")            , "*ContainerName"),
				}),
				new Tuple<string, object>(T._("Date/Time"),  new Tuple<string, object>[]
				{
					new Tuple<string, object>(T._("Full date")                       , "*Date*LocalDate*"),
					new Tuple<string, object>(T._("Year")                            , "*Date(yyyy)"),
					new Tuple<string, object>(T._("Month")                           , "*Date(MM)"),
					new Tuple<string, object>(T._("Day")                             , "*Date(dd)"),
					null,
					new Tuple<string, object>(T._("Full time")                       , "*Time*LocalTime*"),
					new Tuple<string, object>(T._("Hour")                            , "*Time(HH)"),
					new Tuple<string, object>(T._("Minute")                          , "*Time(mm)"),
					new Tuple<string, object>(T._("Second")                          , "*Time(ss)"),
					new Tuple<string, object>(T._("Millisecond")                     , "*Time(ms)"),
					null,
					new Tuple<string, object>(T._("Source file last write date")     , "*SrcFileDate"),
					new Tuple<string, object>(T._("Source file last write time")     , "*SrcFileTime"),
					new Tuple<string, object>(T._("Source file creation date")       , "*SrcFileCreationDate"),
					new Tuple<string, object>(T._("Source file creation time")       , "*SrcFileCreationTime"),
				}),
				new Tuple<string, object>(T._("Miscellaneous"),  new Tuple<string, object>[]
				{
					new Tuple<string, object>(T._("Common Documents")                , "*PubDocs"),
					new Tuple<string, object>(T._("My Documents")                    , "*MyDocs"),
					null,
					new Tuple<string, object>(T._("User name")                       , "*User"),
					new Tuple<string, object>(T._("Computer name")                   , "*Computer"),
				}),
			};

			// Each padded page-number entry passes a format such as "_{0:D3}", which
			// SrcFileMPageNo hands to string.Format; page 7 then gives "_007". The last entry's
			// value has no leading '*', so that entry alone does not switch Expand into file-path
			// mode.
			if (ext)
				list.Add(new Tuple<string, object>(T._("Pages"),  new Tuple<string, object>[]
				{
					new Tuple<string, object>(T._("Source file pages")               , "*SrcFilePages"),
					new Tuple<string, object>(T._("Source file page number")          , "*SrcFileMPageNo"),
					new Tuple<string, object>(T._("Source file page number, 2 digit number / 01")       , "*SrcFileMPageNo(_{0:D2})"),
					new Tuple<string, object>(T._("Source file page number, 3 digit number / 001")      , "*SrcFileMPageNo(_{0:D3})"),
					new Tuple<string, object>(T._("Source file page number, 4 digit number / 0001")     , "*SrcFileMPageNo(_{0:D4})"),
					new Tuple<string, object>(T._("Source file page number, 5 digit number / 00001")    , "*SrcFileMPageNo(_{0:D5})"),
					new Tuple<string, object>(T._("Source file page number, 6 digit number / 000001")   , "*SrcFileMPageNo(_{0:D6})"),
					null,
					new Tuple<string, object>(T._("Item # in list")                  , Macro_ListItemNo),
				}));

			return list.ToArray();
		}

		#endregion  get_OutFilepathTemplate_MacroList()

		#region get_SinglePrintJobNameTemplate_MacroList()

		/// <summary>
		/// Smaller menu for print job names. Its first item maps a title straight to a template
		/// string instead of to a sub-array, so consumers must handle both value kinds in the
		/// object slot.
		/// </summary>
		public static Tuple<string, object>[] Get_SinglePrintJobNameTemplate_MacroList()
		{
			var list = new List<Tuple<string, object>>(3)
			{
				new Tuple<string, object>(T._("Last loaded file-list file name"), "*FileListFileName"),
				
				new Tuple<string, object>(T._("Date/Time"),  new[]
				{
					new Tuple<string, object>(T._(Macro_Date), "*Date"),
					new Tuple<string, object>(T._(Macro_Time), "*Time"),
				}),

				new Tuple<string, object>(T._("Miscellaneous"), new[]
				{
					new Tuple<string, object>(T._("User name")    , "*User"),
					new Tuple<string, object>(T._("Computer name"), "*Computer"),
				}),
			};

			return list.ToArray();
		}

		#endregion  get_SinglePrintJobNameTemplate_MacroList()

		#region Expand()

		/// <summary>
		/// Copies every data field one by one. The customTexts dictionary is the only one rebuilt
		/// as a new instance, so edits to one object's dictionary do not reach the other.
		/// rexpDelimiterString and both handler delegates are not assigned, so the clone starts
		/// with their defaults.
		/// </summary>
		public MacrosWrapper Clone()
		{
			return new MacrosWrapper() 
			{
				outFileNameTemplate = outFileNameTemplate,
				srcFilepath         = srcFilepath,
				dstFilename         = dstFilename,
				dstFileExt          = dstFileExt,
				worksheetName       = worksheetName,
				bookmarkName        = bookmarkName,
				srcFilePages        = srcFilePages,
				srcFilePage         = srcFilePage,
				containerName       = containerName,
				containerPath       = containerPath,
				author              = author,
				creator             = creator,
				customText          = customText,
				customTexts         = customTexts.IsNullOrEmpty() ? null : new Dictionary<int, string>(customTexts),// dictionary - value type
				langId              = langId,
				copies              = copies,
				copy                = copy,
				listItemNo          = listItemNo,
				attNo               = attNo,
				setNo               = setNo,
				setNumber           = setNumber,
				msgDeliveryTime     = msgDeliveryTime,
				msgFromAddress      = msgFromAddress,
				msgFromName         = msgFromName,
				msgToAddress        = msgToAddress,
				msgToName           = msgToName,
				msgSubject          = msgSubject,
				printPageNumbering  = printPageNumbering,
			};
		}

		/// <summary>
		/// Expands template through MacrosExpander, passing defValue along unchanged. _forFilePath
		/// starts file-path mode, which picks separator-free date and time formats and replaces
		/// characters that are invalid in file names.
		/// </summary>
		public string Expand(string template, string defValue = null, bool? _forFilePath = null)
		{
			// Captures the instance so the lambda can reach the two handler delegates.
			var these = this;
			// Local to this call and captured by the lambda, so it lives only for the duration of
			// one Expand.
			bool forFilePath = _forFilePath ?? false;

			var exp = new MacrosExpander()
			{
				OnMacro = (macro, parameters) =>
				{
					try
					{
						// Once any macro written with a leading '*' is seen, file-path mode stays
						// on for every later macro in the same expansion.
						forFilePath = forFilePath || macro.StartsWith("*");
						// After this step, names compare against the lw_ fields whatever case or
						// prefix the template used.
						macro       = macro.TrimStart('*')
						                   .ToLowerInvariant();
						
						// The custom hook runs before any built-in macro, so a non-null result
						// overrides even the built-in names.
						string res = these.OnCustomProcessMacro?.Invoke(macro, parameters);
						if (res != null) return res;
							
						// Filename, pathname
						if (macro == lw_Macro_SFFullPath)       // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// A numeric parameter selects a 1-based path part. For example, "2"
							// becomes index 1, the second element of SplitPathParts. A non-number
							// or an out-of-range index yields "" rather than the full path.
							if (Is_Expr(parameters))
							{
								if (int.TryParse(parameters[0], out int ind) &&
								    LongPath.SplitPathParts(srcFilepath) is string[] split &&
								    --ind >= 0 && ind < split.Length)
									return split[ind];
								return "";
							}
							return srcFilepath;
						}

						if (macro == lw_Macro_SFFolder)         // MacrosWrapper.srcFilepath GetDirectoryName()
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// Returns the directory that contains the source file;
							// SrcFileFolderName below takes only the last name of that directory.
							return LongPath.GetParentDirectory(srcFilepath);
						}

						if (macro == lw_Macro_SFFolderName)     // MacrosWrapper.srcFilepath GetFileName(GetDirectoryName())
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							return LongPath.GetFileNameOnly(LongPath.GetParentDirectory(srcFilepath));
						}

						if (macro == lw_Macro_SFName)           // MacrosWrapper.srcFilepath GetFileNameWithoutExtension()
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// The stem then passes through ApplyModifications, so
							// SrcFileName(upper) or SrcFileName("^(\d+)") transform it.
							return ApplyModifications(LongPath.GetFileStem(srcFilepath), parameters);
						}

						if (macro == lw_Macro_SFExt)            // MacrosWrapper.srcFilepath GetExtension()
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// The dot is stripped, so "report.pdf" gives "pdf".
							return LongPath.GetFileExtension(srcFilepath).TrimStart('.');
						}

						if (macro == lw_Macro_SFType)           // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							var ff = new FilesInfo();
							// A lookup that does not return RC.Ok, or a type without a description
							// entry, yields null.
							if (ff.GetFileType(srcFilepath, out var srcFt, false) == RC.Ok)
								return ff.GetFileDescrByType(srcFt)?.name;
							return null;
						}

						// File dates 

						if (macro == lw_Macro_SFDate)           // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// Without a format, file-path mode uses dashes because '/' cannot
							// appear in a file name; for example, 03-15-2024 replaces 03/15/2024.
							if (!Is_Expr(parameters)) parameters[0] = forFilePath? "MM-dd-yyyy" : "MM/dd/yyyy";
							// The success flag is not checked, so the date formatted is whatever
							// value the call leaves in dt.
							LongFile.TryGetLastWriteTime(srcFilepath, out var dt);
							return dt.ToString(parameters[0]);
						}

						if (macro == lw_Macro_SFTime)           // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							// The colons are escaped so ToString treats them as literal characters
							// rather than as the culture's time separator.
							if (!Is_Expr(parameters)) parameters[0] = forFilePath? "HH.mm.ss" : "HH\\:mm\\:ss";
							LongFile.TryGetLastWriteTime(srcFilepath, out var dt);
							return dt.ToString(parameters[0]);
						}

						if (macro == lw_Macro_SFCreationDate)   // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							if (!Is_Expr(parameters)) parameters[0] = forFilePath ? "MM-dd-yyyy" : "MM/dd/yyyy";
							LongFile.TryGetCreationTime(srcFilepath, out var dt);
							return dt.ToString(parameters[0]);
						}

						if (macro == lw_Macro_SFCreationTime)   // MacrosWrapper.srcFilepath
						{
							if (srcFilepath.IsNullOrEmpty()) return null;
							if (!Is_Expr(parameters)) parameters[0] = forFilePath ? "HH.mm.ss" : "HH\\:mm\\:ss";
							LongFile.TryGetCreationTime(srcFilepath, out var dt);
							return dt.ToString(parameters[0]);
						}

						// Page number of source file, consecutive page numbers

						if (macro == lw_Macro_SFPages)          // MacrosWrapper.srcFilePages
						{
							// Always returns a value, even with the default of 1, unlike
							// SrcFileMPageNo.
							return srcFilePages.ToString();
						}

						if (macro == lw_Macro_SFPageNo)         // MacrosWrapper.srcFilePage
						{
							// Without a parameter, the page is zero-padded to the digit count of
							// srcFilePages. For example, 120 pages gives "D3", so page 7 becomes
							// "007".
							int pageNo = (srcFilePage == 0)? 1 : srcFilePage;
							if (!Is_Expr(parameters))
								return pageNo.ToString(GetPagesFormatter());
							// Any parameter containing "Words", in any case, spells the number in
							// langId instead of formatting it.
							if (parameters[0].ContainsText("Words", StringComparison.InvariantCultureIgnoreCase))
								return pageNo.NumberToWords(langId);
							// "D*" is a width wildcard. With 120 pages, "_{0:D*}" becomes
							// "_{0:D3}" before formatting.
							if (parameters[0].Contains("D*"))
								parameters[0] = parameters[0].Replace("D*", GetPagesFormatter());
							// Text containing "{0" is a composite format; anything else is treated
							// as a numeric format string for int.ToString.
							return parameters[0].Contains("{0")
							     ? string.Format(parameters[0], pageNo)
							     : pageNo.ToString(parameters[0]);
						}

						if (macro == lw_Macro_SFMPageNo)        // MacrosWrapper.srcFilePage
						{
							// Multi-page numbering is suppressed for single-page sources, so names
							// gain no suffix unless there are at least two pages.
							if (srcFilePages <= 1) return "";
							if (!Is_Expr(parameters))
								return $"-{srcFilePage.ToString(GetPagesFormatter())}";
							if (parameters[0].ContainsText("Words", StringComparison.InvariantCultureIgnoreCase))
								return srcFilePage.NumberToWords(langId);
							if (parameters[0].Contains("D*"))
								parameters[0] = parameters[0].Replace("D*", GetPagesFormatter());
							return parameters[0].Contains("{0")
							     ? string.Format(parameters[0], srcFilePage)
							     : srcFilePage.ToString(parameters[0]);
						}

						if (macro == lw_Macro_TotalPages)       // MacrosWrapper.printPageNumbering.totalPages
						{
							// Without print numbering data, this expands to "" rather than null.
							if (printPageNumbering != null) return printPageNumbering.totalPages.ToString();
							return "";
						}

						if (macro == lw_Macro_ConsecutivePageNo) // MacrosWrapper.printPageNumbering.startNumber
						{
							if (printPageNumbering != null)
							{
								int consecutivePageNo = (srcFilePage == 0)? 1 : srcFilePage;
								// Shifts the 1-based page by the starting number. For example,
								// page 3 with startNumber 10 gives 12; with totalPages 150 the
								// default format pads it to "012".
								consecutivePageNo += (printPageNumbering.startNumber - 1);
								if (!Is_Expr(parameters))
									return consecutivePageNo.ToString(GetPaperCopiesFormatter());
								if (parameters[0].Contains("D*"))
									parameters[0] = parameters[0].Replace("D*", GetPaperCopiesFormatter());
								return parameters[0].Contains("{0")
								     ? string.Format(parameters[0], consecutivePageNo)
								     : consecutivePageNo.ToString(parameters[0]);
							}
							return "";
						}

						// output naming

						if (macro == lw_Macro_DFName)           // MacrosWrapper.dstFilename
						{
							return dstFilename;
						}

						if (macro == lw_Macro_DFExt)            // MacrosWrapper.dstFileExt
						{
							return dstFileExt;
						}
						
						if (macro == lw_Macro_WSName)           // MacrosWrapper.worksheetName
						{
							// A non-empty name gains a leading dash ("Sheet1" becomes "-Sheet1"),
							// so it can be appended straight after a file stem.
							var str = worksheetName.IsNullOrEmpty()? "" : $"-{worksheetName}";
							return forFilePath ? str.ReplaceInvalidFileNameChars('_') : str;
						}

						if (macro == lw_Macro_BMName)           // MacrosWrapper.bookmarkName
						{
							var str = bookmarkName.IsNullOrEmpty()? "" : $"-{bookmarkName}";
							return forFilePath ? str.ReplaceInvalidFileNameChars('_') : str;
						}

						if (macro == lw_Macro_ContainerName)    // MacrosWrapper.containerName
						{
							// Returns "" rather than null when no container is set.
							return containerName.IsNullOrEmpty()? "" : containerName;
						}

						// common

						if (macro == lw_Macro_Time)             // Current time
						{
							// "t" is the culture's short-time pattern. In file-path mode,
							// characters the helper treats as invalid are replaced with '.'.
							if (!Is_Expr(parameters)) parameters[0] = "t"; // HH:mm or HH.mm - see culture information
							var str = DateTime.Now.ToString(parameters[0]);
							return forFilePath ? str.ReplaceInvalidFileNameChars('.') : str;
						}

						if (macro == lw_Macro_Date)             // Current date
						{
							// "d" is the culture's short-date pattern, which can contain '/'. That
							// is why file-path mode sanitises the result.
							if (!Is_Expr(parameters)) parameters[0] = "d"; // dd/mm/yy - see culture information
							var str = DateTime.Now.ToString(parameters[0]);
							return forFilePath ? str.ReplaceInvalidFileNameChars('.') : str;
						}

						if (macro == lw_Macro_Author)           // Document author
						{
							return author;
						}

						if (macro == lw_Macro_Creator)          // Document creator
						{
							return creator;
						}

						if (macro == lw_Macro_CustomText)       // Custom text
						{
							// CustomText(n) looks up entry n in customTexts. A non-numeric n, a
							// missing dictionary or a missing key all fall back to the single
							// customText value.
							if (Is_Expr(parameters) && int.TryParse(parameters[0], out int n) && 
							    !customTexts.IsNullOrEmpty() && customTexts.TryGetValue(n, out var ct))
								return ct;
							return customText;
						}

						if (macro == lw_Macro_Copies)           // Paper copies
						{
							// Null rather than "0" when no copy count is known.
							return copies <= 0? null : copies.ToString();
						}

						if (macro == lw_Macro_Copy)             // Paper copy #
						{
							// The copy number is shown only when a total is known, and "?" stands
							// in while copy is still unset.
							return copies <= 0? null : copy == -1? "?" : copy.ToString();
						}

						if (macro == lw_Macro_ListItemNo)       // MacrosWrapper.listItemNo
						{
							// A parameter is passed to int.ToString as a numeric format, so "D3"
							// turns 5 into "005".
							if (listItemNo < 0) return null;
							if (Is_Expr(parameters))
								return listItemNo.ToString(parameters[0]);
							return listItemNo.ToString();
						}

						if (macro == lw_Macro_AttNo)
						{
							// Unlike the neighbouring counters, AttNo returns "" when unset, and
							// it also accepts a composite format such as "att{0}".
							if (attNo < 0) return "";
							if (Is_Expr(parameters))
								return parameters[0].Contains("{0")
								     ? string.Format(parameters[0], attNo)
								     : attNo.ToString(parameters[0]);
							return attNo.ToString();
						}

						if (macro == lw_Macro_SetNo)            // MacrosWrapper.setNo
						{
							if (setNo < 0) return null;
							if (Is_Expr(parameters))
								return setNo.ToString(parameters[0]);
							return setNo.ToString();
						}

						if (macro == lw_Macro_SetNumber)        // MacrosWrapper.setNumber
						{
							if (setNumber < 0) return null;
							if (Is_Expr(parameters))
								return setNumber.ToString(parameters[0]);
							return setNumber.ToString();
						}

						if (macro == lw_Macro_CommonDocuments)  // Common documents
						{
							return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
						}

						if (macro == lw_Macro_MyDocuments )     // My documents
						{
							return Environment.GetFolderPath(Environment.SpecialFolder.Personal);
						}

						// E-Mail

						if (macro == lw_Macro_MsgDeliveryTime)  // MacrosWrapper.msgDeliveryTime
						{
							// msgDeliveryTime holds the text form of a DateTime.ToBinary value.
							// The default format avoids colons in file-path mode.
							if (!Is_Expr(parameters)) parameters[0] = forFilePath? "dd.MM.yyyy HH.mm.ss" : "dd.MM.yyyy HH:mm:ss";
							var str = msgDeliveryTime ?? "";
							try
							{
								// A null or non-numeric value makes long.Parse throw, and the
								// catch turns that into an empty string.
								str = DateTime.FromBinary(long.Parse(str)).ToString(parameters[0]);
							}
							catch
							{
								str = "";
							}
							return forFilePath ? str.ReplaceInvalidFileNameChars('_') : str;
						}

						if (macro == lw_Macro_MsgFromAddress)   // MacrosWrapper.msgFromAddress
						{
							// In file-path mode, invalid characters in the address become '_';
							// outside it, the raw value is returned, with null becoming "".
							if (msgFromAddress != null & forFilePath) return msgFromAddress.ReplaceInvalidFileNameChars('_');
							return  msgFromAddress ?? "";
						}

						if (macro == lw_Macro_MsgFromName)      // MacrosWrapper.msgFromName
						{
							if (msgFromName != null & forFilePath) return msgFromName.ReplaceInvalidFileNameChars('_');
							return  msgFromName ?? "";
						}

						if (macro == lw_Macro_MsgToAddress)     // MacrosWrapper.msgToAddress
						{
							if (msgToAddress != null & forFilePath) return msgToAddress.ReplaceInvalidFileNameChars('_');
							return  msgToAddress ?? "";
						}

						if (macro == lw_Macro_MsgToName)        // MacrosWrapper.msgToName
						{
							if (msgToName != null & forFilePath) return msgToName.ReplaceInvalidFileNameChars('_');
							return  msgToName ?? "";
						}

						if (macro == lw_Macro_MsgSubject)       // MacrosWrapper.msgSubject
						{
							// The sanitising and the regex work on a copy, so every expansion
							// starts from the stored subject.
							var subject = msgSubject;
							if (subject != null & forFilePath)
								subject = subject.ReplaceInvalidFileNameChars('_');
							// A regex parameter is applied after sanitising, so the pattern sees
							// the '_' replacements.
							if (Is_Expr(parameters))
								RegexpWrapper.TryApplyRegexp_FlagG(ref subject, parameters[0], rexpDelimiterString);
							return subject ?? "";
						}

						// Environment

						if (macro == lw_Macro_UserName)
						{
							return Environment.UserName;
						}

						if (macro == lw_Macro_ComputerName)
						{
							return Environment.MachineName;
						}

						// Last resort after every built-in name. A non-null answer is sanitised
						// with '_' in file-path mode, while OnCustomProcessMacro results are
						// returned as given.
						if ((res = these.AdditionalMacroshandler?.Invoke(macro, parameters)) != null)
						{
							return forFilePath ? res.ReplaceInvalidFileNameChars('_') : res;
						}
					}
					catch
					{
					}
					// This point is reached when nothing matched, or when a branch threw, for
					// example on a format string that ToString rejects. The empty catch turns both
					// cases into a null result.
					return null;
				},
			};

			// The callback above returns a value or null for each macro; how null and defValue are
			// used inside the template is decided by MacrosExpander.
			return exp.Expand(template, defValue);
		}

		/// <summary>
		/// True only when at least one parameter exists and the first one is not empty.
		/// </summary>
		static bool Is_Expr(string[] parameters) => parameters.Length > 0 && !parameters[0].IsEmpty();

		/// <summary>
		/// Runs only when the first parameter is non-empty, then applies every parameter in order.
		/// "upper" and "lower" (in any case) change case, and any other non-empty value is applied
		/// as a regex using rexpDelimiterString.
		/// </summary>
		string ApplyModifications(string str, string[] parameters)
		{
			if (!Is_Expr(parameters)) return str;
			// Order matters. For example, (upper, "^(\d+)") uppercases first and then applies the
			// pattern to the uppercased text.
			foreach (var val in parameters)
				switch (val.ToLowerInvariant())
				{
					case "upper": str = str.ToUpperInvariant(); break;
					case "lower": str = str.ToLowerInvariant(); break;
					default: if (!val.IsNullOrEmpty()) RegexpWrapper.TryApplyRegexp_FlagG(ref str, val, rexpDelimiterString); break;
				}
			return str;
		}

		/// <summary>
		/// Counts the decimal digits of srcFilePages to build a zero-padding format. For example, 9
		/// gives "D1", 10 gives "D2", and 1000 gives "D4".
		/// </summary>
		string GetPagesFormatter()
		{
			int len = 0;
			for (int n = srcFilePages; n > 0; n = n/10) // 10 - # system
				len++;
			// A page count of 0 or less leaves len at 0, and "D" alone applies no padding.
			return (len == 0) ? "D" : $"D{len}";       // e.g. "D6"
		}

		/// <summary>
		/// The same digit count as GetPagesFormatter, but taken from printPageNumbering.totalPages;
		/// without numbering data it returns plain "D".
		/// </summary>
		string GetPaperCopiesFormatter()
		{
			if (printPageNumbering != null)
			{
				int len = 0;
				for (int n = printPageNumbering.totalPages; n > 0; n = n / 10) // 10 - # system
					len++;
				return (len == 0) ? "D" : $"D{len}";                           // e.g. "D6"
			}
			return "D";
		}

		/// <summary>
		/// Names one file taken out of a container and returns the expanded outFileNameTemplate. It
		/// mutates the instance, so each call builds on the values left by earlier calls.
		/// </summary>
		public string GetExtractedFilename(string container, string extractedFilename)
		{
			// A container name is added only when the container changes, so several files from the
			// same container do not repeat it.
			if (containerPath != container)
			{
				containerPath = container;
				// The container path is reduced to its stem before being added to the dot-joined
				// chain. For example, "arch.zip" followed by "inner.zip" gives "arch.inner.".
				container     = Path.GetFileNameWithoutExtension(container);
				if (containerName == null)
					containerName = container + ".";
				else
					containerName = containerName + "." + container + ".";
			}
			// The entry name is appended to the current srcFilepath, so the source-file macros
			// then describe the path inside the container.
			srcFilepath = Path.Combine(srcFilepath, extractedFilename);
			dstFileExt  = Path.GetExtension(extractedFilename).TrimStart('.');
			// The destination extension has just been set from the extracted file, so *DstFileExt
			// reflects that entry.
			return Expand(outFileNameTemplate);
		}

		#endregion  Expand()

		#region + Variables

		/// <summary>
		/// The template that GetExtractedFilename expands; Expand itself takes its template as an
		/// argument.
		/// </summary>
		public string outFileNameTemplate;

		public string srcFilepath;
		public string dstFilename;
		public string dstFileExt;

		public string worksheetName;
		public string bookmarkName;
		public string author;
		public string creator;
		public string customText;
		public string containerName;
		public /*not static, 'cause chould have different content on different cultures*/ Dictionary<int, string> customTexts;
		/// <summary>
		/// The last container path seen by GetExtractedFilename, used to detect a change of
		/// container.
		/// </summary>
		string       containerPath;

		public Tp_PrintPageNumbering printPageNumbering;

		/// <summary>
		/// Passed to every regex application in ApplyModifications and MsgSubject.
		/// </summary>
		public string rexpDelimiterString = "";

		/// <summary>
		/// Text form of a long produced by DateTime.ToBinary; MsgDeliveryTime parses it back when
		/// expanding.
		/// </summary>
		public string msgDeliveryTime;
		public string msgFromAddress;
		public string msgFromName;
		public string msgToAddress;
		public string msgToName;
		public string msgSubject;

		#endregion  + Variables

		#region FillFrom(Ini), FillEMailFrom(Ini)

		/// <summary>
		/// Copies values whose keys exactly match the macro constants. The match is case-sensitive,
		/// and unknown keys are ignored.
		/// </summary>
		public void FillMacrosFromDict(Dictionary<string, string> from)
		{
			if (from.IsNullOrEmpty()) return;
			foreach (var kvp in from)
				switch (kvp.Key)
				{
					case Macro_DFName:          dstFilename           = from[kvp.Key]; break;
					case Macro_DFExt:           dstFileExt            = from[kvp.Key]; break;
					case Macro_WSName:          worksheetName         = from[kvp.Key]; break;
					case Macro_BMName:          bookmarkName          = from[kvp.Key]; break;
					case Macro_ContainerName:   containerName         = from[kvp.Key]; break;
					case Macro_Author:          author                = from[kvp.Key]; break;
					case Macro_Creator:         creator               = from[kvp.Key]; break;
					case Macro_CustomText:      customText            = from[kvp.Key]; break;
					// int.TryParse sets the field to 0 when parsing fails, so "abc" leaves copies
					// at 0 and the Copies macro then expands to null.
					case Macro_Copies :         int.TryParse(from[kvp.Key], out copies); break;
					case Macro_Copy :           int.TryParse(from[kvp.Key], out copy); break;
					case Macro_ListItemNo:      int.TryParse(from[kvp.Key], out listItemNo); break;
					case Macro_AttNo:           int.TryParse(from[kvp.Key], out attNo); break;
					case Macro_SetNo:           int.TryParse(from[kvp.Key], out setNo); break;
					case Macro_SetNumber:       int.TryParse(from[kvp.Key], out setNumber); break;
					// printPageNumbering is created on first need, so either the start number or
					// the total can arrive alone.
					case Macro_ConsecutivePageNo:  if (int.TryParse(from[kvp.Key], out int consecutivePageNo))
					{
						if (printPageNumbering == null) printPageNumbering = new Tp_PrintPageNumbering();
						printPageNumbering.startNumber = consecutivePageNo;
					}
					break;
					case Macro_TotalPages      :   if (int.TryParse(from[kvp.Key], out int total             ))
					{
						if (printPageNumbering == null) printPageNumbering = new Tp_PrintPageNumbering();
						printPageNumbering.totalPages  = total;
					}
					break;
				}
		}

		/// <summary>
		/// Reads the six message properties under their fixed "MSG." keys and stores them raw;
		/// sanitising happens later during expansion.
		/// </summary>
		public void FillEMailMacrosFromDict(Dictionary<string, string> from)
		{
			if (from.IsNullOrEmpty()) return;
			foreach (var kvp in from)
				switch (kvp.Key)
				{
					case "MSG.MessageDeliveryTime": msgDeliveryTime  = kvp.Value; break; // Long value (prop "MSG.MessageDeliveryTime")
					case "MSG.FromAddress"        : msgFromAddress   = kvp.Value; break;
					case "MSG.FromName"           : msgFromName      = kvp.Value; break;
					case "MSG.ToAddress"          : msgToAddress     = kvp.Value; break;
					case "MSG.ToName"             : msgToName        = kvp.Value; break;
					case "MSG.Subject"            : msgSubject       = kvp.Value; break;
				}
		}

		/// <summary>
		/// Collects keys named "CustomText_&lt;n&gt;" into a dictionary keyed by n; for example,
		/// "CustomText_3" is stored under 3. It returns null when no numbered key is found.
		/// </summary>
		public static Dictionary<int, string> CustomTextsFromIni(IniFile ini, string section)
		{
			Dictionary<int, string> dict = null;
			// Requests only the key names that begin with the "CustomText_" prefix.
			var list = ini.GetKeyNames(section, "CustomText_");
			if (!list.IsNullOrEmpty())
			{
				// Drops a plain "CustomText" key, if the list contains one, so only numbered keys
				// remain.
				list.Remove(Macro_CustomText);
				foreach (var nm in list)
					if (int.TryParse(nm.TrimPrefix("CustomText_", false), out int n))
					{
						if (dict == null) dict = new Dictionary<int, string>();
						dict[n] = ini.GetString(section, nm);
					}
			}
			return dict;
		}
		#endregion  FillFrom(Ini), FillEMailFrom(Ini)

		#region Events: CustomMacros
		/// <summary>
		/// Fallback hook consulted only after all built-in macros fail to match. It receives the
		/// lowercased name without the '*', plus the raw parameters.
		/// </summary>
		public Func<string, string[], string> AdditionalMacroshandler;
		/// <summary>
		/// First hook consulted for every macro, with the same lowercased name and parameters. A
		/// non-null return replaces even a built-in expansion.
		/// </summary>
		public Func<string, string[], string> OnCustomProcessMacro;
		#endregion Events: CustomMacros
	}
}
