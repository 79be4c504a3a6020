/*
 * Holds the settings for converting and loading documents, turns them into property-editor items
 * and ini sections, and packs them into query ini files that are passed to SendCommand. Three
 * load/save pairs move the fields to and from ini sections:
 * LoadCommunicatorSetting/SaveCommunicatorSetting, LoadConvertSetting/SaveConvertSetting and
 * LoadAdditionalSettings/SaveAdditionalSettings. The Set_*_PIL methods build their editor items
 * straight from the ini they are given, not from the fields. ConvertFile and GetDocumentPreview
 * build a fresh "Query" section from the current field values, so settings should be loaded before
 * a conversion; otherwise the field initialisers are sent. The ofms dictionary is shared by the
 * output-format UI, the S_ accessors and ConvertFile, and userPreferences is shared by
 * LoadConvertSetting, SaveConvertSetting and OnFillConvertSettings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Utils;
using Utils.Controls;
using Utils.Gfx;
using Unit = Logging.UnitConverter.LengthUnit;
using Utils.Paper;
using TaskProcessor.Communicator;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Field initialisers act as the defaults until one of the Load methods runs. The Load methods
	/// use the same literal defaults when a key is absent (for example 300 for
	/// RasterizationResolution, "all" for PageRange), so a value changed in one place has to be
	/// changed in the other as well.
	/// </summary>
	public class TaskInvoker: Communicator
	{
// General
		public string DemoVersionText { get; set; }
		/// <summary>
		/// Used by CreateDemoVersionTextWatermark as the watermark url; a null link becomes an
		/// empty string there. ConvertFile only adds that watermark when DemoVersionText is
		/// non-empty.
		/// </summary>
		public string DemoVersionLink { get; set; }
		/// <summary>
		/// ConvertFile copies only the sections of this ini whose names start with "EditOper_" into
		/// each query. If it is null, or has no such section, nothing is merged.
		/// </summary>
		public IniFile EditOperSettings { get; set; }

		/// <summary>
		/// fileInfo resolves file types for the OutFormats lists, for the OutFormat value in
		/// ConvertFile and for the SetHelper_ keys parsed in LoadConvertSetting. It must stay
		/// non-null for all of these calls.
		/// </summary>
		public AppsInfo appInfo = new AppsInfo();
		public FilesInfo fileInfo = new FilesInfo();

		/// <summary>
		/// Set by LoadCommunicatorSetting, which falls back to the same 300 when the key is absent.
		/// ConvertFile sends it as Query/RasterizationResolution.
		/// </summary>
		public int rasterizationResolution = 300;
		public bool useAntialiasing = true;

		/// <summary>
		/// ConvertFile and SaveCommunicatorSetting both turn a null, empty or whitespace range into
		/// "all", so a blank value here never reaches the query or the saved ini.
		/// </summary>
		public string pageRange = "all";
		/// <summary>
		/// Becomes the pageRange of the demo watermark built by CreateDemoVersionTextWatermark, so
		/// the demo label covers only these pages and not pageRange.
		/// </summary>
		public string DemoVersionText_DefPageRange = "1,last";
		public bool skipRepeatedPages;
		public bool removeBlankPages;
		/// <summary>
		/// Loaded as a raw int cast by LoadCommunicatorSetting and written as an int by
		/// OnFillLoadingSettings. Any stored integer is accepted without a range check.
		/// </summary>
		public CorruptFileAction corruptFileAction = CorruptFileAction.TryToProcess;

		/// <summary>
		/// Read with GetPackedStringList and saved with SetEncodedStringList, so the stored form is
		/// encoded. ConvertFile passes the list to the query as it is held here; it may be null
		/// when the key is absent.
		/// </summary>
		public List<string> srcPwd;

		/// <summary>
		/// Defaults to one "*.*" entry. LoadCommunicatorSetting uses the same list when the key is
		/// missing, while the exclude mask stays null in that case.
		/// </summary>
		internal List<string> extractIncludeMask = new List<string>(1) { "*.*" };
		internal List<string> extractExcludeMask;
		public SortAttachments sortAttachments = SortAttachments.Name;
		public UnknownAttachmentAction unknownAttachmentAction;
		/// <summary>
		/// Sent unchanged as Query/PlaceholderPath. LoadCommunicatorSetting restores "Filename"
		/// when the key is absent.
		/// </summary>
		public string placeholderPath = "Filename";

		/// <summary>
		/// Returns the stems of the *.placeholder files in an "AttachmentPlaceholders" folder
		/// beside the executing assembly, top level only. For example
		/// "...\AttachmentPlaceholders\icon.placeholder" gives "Icon". Any exception, such as a
		/// missing folder, is swallowed and null is returned. Callers therefore have to tell null
		/// (lookup failed) apart from an empty array (folder with no matches).
		/// </summary>
		public string[] EnumPlaceholderFiles()
		{
			try
			{
				string[] lst = LongDirectory.ListFiles(LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + "\\AttachmentPlaceholders", "*.placeholder", SearchOption.TopDirectoryOnly);
				// Rewrites the array in place, so the full paths returned by ListFiles are
				// replaced by display names and no second array is allocated.
				for (int i = 0; i < lst.Length; i++)
					lst[i] = LongPath.GetFileStem(lst[i]).CapitalizeFirst();
				return lst;
			}
			catch
			{
			}
			return null;
		}

		/// <summary>
		/// Checked by OnExecutorUnexpectedEnd; when true, known application processes are killed
		/// after the executor ends unexpectedly.
		/// </summary>
		public bool killHangingProcesses = true;
		public bool useInternalEnginesWheneverPossible;

		/// <summary>
		/// LoadConvertSetting falls back to ExistingFileMode.CreateNewFile. ConvertFile sends the
		/// value as an int.
		/// </summary>
		public ExistingFileMode existingFileActions;
		public bool grayscale;
		public bool keepOriginalDateTime;
		public List<MetadataType> saveMetadata;
		public bool saveIccProfile;

		/// <summary>
		/// Def_RecurseSubfolders is only a fallback: LoadConvertSetting and the RecurseSubfolders
		/// picker use it when the ini has no RecurseSubfolders key. recurseSubfolders holds the
		/// value actually loaded.
		/// </summary>
		public bool Def_RecurseSubfolders;
		public bool recurseSubfolders;
		public List<string> subfolderExcludeMasks;
		public bool restoreSubfolders = true;

// Loading settings
		public string cad_worksheetName = "*all*";
		public bool cad_splitWorksheets;
		public CadPrintModelView cad_printModelView = CadPrintModelView.Print;
		public bool cad_skipLayersWithoutPlotEnabledFlag;
		public bool cad_fontsToBold;
		public bool cad_tryUseSHXFonts = true;
		/// <summary>
		/// May be null after loading. SaveAdditionalSettings then writes a list with one empty
		/// string, matching the default the SHX folder picker shows.
		/// </summary>
		public List<string> cad_SHXFontFolders;
		/// <summary>
		/// Initialised with the same value the paper-size picker offers as its default, and
		/// LoadAdditionalSettings falls back to "A3" when the key is absent.
		/// </summary>
		public PageSize cad_paperSizeLimit = new PageSize(Format.A3, -1M, -1M);
		public int cad_defaultLineWeight = -1;
		public CadDisplayLineWeight cad_displayLineWeight = CadDisplayLineWeight.AsInDocument;
		/// <summary>
		/// LoadAdditionalSettings fills these margins with zero defaults through the "Page" key of
		/// "CADLib". OnFillLoadingSettings writes them under the "CAD.Page" key.
		/// </summary>
		public Tp_Margins cad_PageMargins = new Tp_Margins();

		/// <summary>
		/// The doc_ fields are internal. They come from the "WORD" section and are sent as
		/// "DOC."-prefixed keys in LoadingSettings.
		/// </summary>
		internal bool doc_updateFields;
		internal DOCMarkupMode doc_markupMode = DOCMarkupMode.AsIs;
		internal DOCExportCreateBookmarks doc_exportCreateBookmarks = DOCExportCreateBookmarks.ExportCreateWordBookmarks;
		internal bool doc_hideRevisions;
		internal bool doc_skipComments;
		internal bool doc_enableMacros;
		internal bool doc_DownscaleShapesToPageSize;
		internal bool doc_MailMerge;
		internal string doc_MailMergeDataSource;

		/// <summary>
		/// Defaults to a single "*all*" entry. LoadAdditionalSettings uses the same list when
		/// WorksheetNames is absent.
		/// </summary>
		public List<string> excel_worksheetNames = new List<string>(1) { "*all*" };
		public bool excel_splitWorksheets;
		public bool excel_hideMainWnd = true;
		/// <summary>
		/// Loaded from the stored int by a cast. The export scale picker stores literal numbers
		/// rather than enum casts, so both must agree on the mapping.
		/// </summary>
		public ScaleMode excel_exportScaleMode = ScaleMode.AsIs;
		/// <summary>
		/// Loaded and saved under EXCEL/ExportZoomPercent with 100 as the default, and sent as
		/// XLS.ExportZoomPercent.
		/// </summary>
		public int excel_exportZoomPercent = 100;
		public bool excel_PrintHeadings;
		public XlsPrintCommentsLocation excel_PrintComments = XlsPrintCommentsLocation.PrintSheetEnd;
		public PageOrientation excel_ExportPageOrientation = PageOrientation.AsInDocument;
		public bool excel_GridLines;

		/// <summary>
		/// Sent as CSV.Separator; ";" is the default in the field, in the loader and in the picker.
		/// </summary>
		public string csv_Separator = ";";
		public bool csv_AutoFitColumns = true;

		public PptPrintOutputType ppt_PrintOutputType = PptPrintOutputType.ppPrintOutputSlides;

		/// <summary>
		/// The 20-unit defaults match those given to msg_PageMargins.Get in LoadAdditionalSettings
		/// and to the "MSG" margins picker.
		/// </summary>
		public Tp_Margins msg_PageMargins = new Tp_Margins { left = 20M, top = 20M, right = 20M, bottom = 20M };
		public bool msg_keepHeader = true;

		/// <summary>
		/// Read from "Visio"/"PauseAfterLoadingFile" with 3 as the fallback, and forwarded as
		/// Visio.PauseAfterLoadingFile.
		/// </summary>
		public int visio_PauseAfterLoadingFile = 3;

		/// <summary>
		/// In the "PCL" section the key names themselves carry the "PCL." prefix
		/// ("PCL.LinesPerPage"). Load, save and the picker all use that full name.
		/// </summary>
		internal int pcl_LinesPerPage = -1;
		internal bool pcl_DetectPLTFileDimension = true;

		/// <summary>
		/// The loader falls back to 8 dpmm, 4 and 6 inches and 30 labels per request. The UI clamps
		/// width and height into 0.001..15 inches, but values loaded from an ini are not clamped.
		/// </summary>
		public int zpl_dpmm = 8;
		public decimal zpl_Width = 4M;
		public decimal zpl_Height = 6M;
		public string zpl_ProxyHost = "";
		public int zpl_ProxyPort;
		public int zpl_MaxLabelsPerRequest = 30;

		/// <summary>
		/// Read and written with an empty key prefix in "TextRender", and with the "TEXT." prefix
		/// in LoadingSettings.
		/// </summary>
		public Tp_Font txt_Font = new Tp_Font();
		public int txt_CodePage = -1;
		public decimal txt_LineSpacing = 0.15M;
		public PageSize txt_PaperSize = new PageSize(Format.A4, -1M, -1M);
		public Tp_Margins txt_PageMargins = new Tp_Margins { left = 20M, top = 20M, right = 20M, bottom = 20M };

		/// <summary>
		/// The pdf_ fields live in the "Format.PDF" section. The HTML and mail page sizes are
		/// stored there too, although their pickers appear under the HTML and Email message
		/// subgroups.
		/// </summary>
		public bool pdf_DrawAnnotations = true;
		public string pdf_PortfolioFilesSorting;
		public PageSize pdf_FromHtmlPageSize = new PageSize();
		public PageSize pdf_FromMailPageSize = new PageSize();
		public bool pdf_UpdateCertificateIcon;
		public bool pdf_LoadImageAsJPEG;
		public int pdf_LoadImageAsJPEGQuality = 75;

		/// <summary>
		/// -1 is both the field default and the loader fallback for CodePage; the picker offers the
		/// list from GetCodepagesList.
		/// </summary>
		public int html_CodePage = -1;
		public Tp_Margins html_PageMargins = new Tp_Margins();
		public decimal html_ZoomLevel;
		public HtmlToPdfAutoFitMode html_AutoFitX = HtmlToPdfAutoFitMode.ShrinkToFit;
		/// <summary>
		/// Left at the enum's zero value here, while LoadAdditionalSettings falls back to
		/// HtmlToPdfAutoFitMode.None and the picker defaults to 0.
		/// </summary>
		public HtmlToPdfAutoFitMode html_AutoFitY;
		public bool html_AllowProprietaryMediaFormats = true;

		/// <summary>
		/// An empty IccProfilePath is the loader default. The path is forwarded as
		/// ImageRaster.IccProfilePath.
		/// </summary>
		public ColorProfileAction imageRaster_colorProfileAction = ColorProfileAction.ApplyEmbeddedProfile;
		public string imageRaster_IccProfilePath;

		/// <summary>
		/// Stored as an int. AsInDocument (-1) is the default in the field, in the loader and in
		/// the picker, so the ini value -1 selects it.
		/// </summary>
		public enum CadDisplayLineWeight
		{
			Yes = 0,
			No = 1,
			AsInDocument = -1,
		}

		/// <summary>
		/// Stored as an int; Print (1) is the default in the loader and in the picker.
		/// </summary>
		public enum CadPrintModelView
		{
			Skip = 0,
			Print = 1,
			PrintOnlyModelView = 2,
		}

// Settings UI

		/// <summary>What happens to a source file after processing; the numbers of Tp_PostProcessFilesAction.Action.</summary>
		public enum PostProcessFilesAction { LeaveInPlace = 0, Delete = 1, Move = 2, Copy = 3 }
        /// <summary>
        /// Filled from the "PassedFilesAction" and "FailedFilesAction" sections by
        /// LoadAdditionalSettings and written back by SaveAdditionalSettings.
        /// </summary>
        public Tp_PostProcessFilesAction passedFilesAction = new Tp_PostProcessFilesAction();
        public Tp_PostProcessFilesAction failedFilesAction = new Tp_PostProcessFilesAction();

		/// <summary>
		/// Adds one editor item for each recognised name in entries. Names other than
		/// "RecurseSubfolders" and "Internal_Cnv_Eng" are ignored, and a repeated name adds its
		/// item again. Values are read from the "Convert" section of from.
		/// </summary>
		public void Set_ConvertSection_PIL(PropertyItemList lst, in IniFile from, string group, params string[] entries)
		{
			foreach (var s in entries)
			{
				switch (s)
				{
				case "RecurseSubfolders":
				{
					// The checkbox and its exclude masks come from two separate keys, and the
					// picker saves both under the key names passed here.
					var a = from.GetBool("Convert", "RecurseSubfolders", Def_RecurseSubfolders);
					var b = from.GetStringList("Convert", "SubfolderExcludeMasks");
					var ee = lst.AddRecurseSubfoldersPicker(group, "Convert", "RecurseSubfolders", T._("Recurse subfolders", ""), a, "SubfolderExcludeMasks", b, new Tp_RecurseSubfolders { recurseSubfolders = Def_RecurseSubfolders });
					ee.HelpTooltip = T._("Enable or disable subfolder recursion. When enabled, the program will process files from subdirectories too. To exclude certain subdirectories, optionally enter their paths in the Exclude certain subfolders field", "");
					break;
				}

				case "Internal_Cnv_Eng":
				{
					// Rebuilds an editable text from every "SetHelper_" key, one line per key. For
					// example, a key SetHelper_Pdf_Png holding the values X and Y becomes the line
					// SetHelper_Pdf_Png="X","Y".
					var sh = new List<string>();
					var ln = from.GetKeyNames("Convert", "SetHelper_");
					if (ln != null)
					{
						foreach (var a in ln)
						{
							var names = from.GetStringList("Convert", a);
							var sa = a + "=";
							foreach (var b in names)
							{
								sa += "\"" + b + "\"";
								if (b != names.Last())
									sa += ",";
							}
							sh.Add(sa);
						}
					}
					// The resulting lines are saved under Internal_Cnv_Eng. LoadConvertSetting
					// later parses the lines that start with "SetHelper_" back into real keys.
					var ee = lst.AddTextEditorPicker(group, "Convert", "Internal_Cnv_Eng", T._("Convert engine(s)", ""), sh, "", true);
					// Removes every existing SetHelper_ key before the editor saves. This makes
					// the edited Internal_Cnv_Eng text the only source. A helper line deleted by
					// the user therefore does not survive as an old key after LoadConvertSetting
					// rebuilds the keys.
					ee.BeforeSave = (ini) =>
						{
							var ln2 = ini.GetKeyNames("Convert", "SetHelper_");
							if (ln2 != null)
								ini.RemoveKeys("Convert", ln2.ToArray());
						};
					ee.HelpTooltip = T._("Enter name(s) of specific converting engines to change the priority of file conversion engines. Don't change this setting unless it was advised by our customer service", "");
					break;
				}
				}
			}
			return;
		}

		/// <summary>
		/// Groups page range, repeated-page skipping, metadata, ICC and grayscale options, and the
		/// converter-engine text under one heading.
		/// </summary>
		public void Set_DocumentConvertingSettings_PIL(PropertyItemList lst, in IniFile from)
		{
			var group = T._("Document converting settings", "");
			Set_GeneralSection_PIL(lst, in from, group, new[] { "PageRange", "SkipRepeatedPages" });

			var initSaveMetadata = from.GetIntList("Convert", "SaveMetadata") ?? new List<int>();
			// The numbers are the values stored in SaveMetadata. LoadConvertSetting casts them
			// straight to MetadataType, so they must stay aligned with that enum.
			var itemsSaveMetadata = new List<Tuple<int, string>> { new Tuple<int, string>(0, "EXIF"), new Tuple<int, string>(1, "IPTC"), new Tuple<int, string>(3, "XMP") };
			var excludedSaveMetadata = new List<int>();
			// An absent SaveMetadata key gives an empty initial selection through the ?? above,
			// and no value is marked excluded here.
			lst.AddListBoxMultiSelect(group, "Convert", "SaveMetadata", T._("Save metadata", ""), initSaveMetadata, excludedSaveMetadata, itemsSaveMetadata, false).HelpTooltip = T._("Save metadata from the source files such as EXIF, IPTC, XMP and keep it in the output files", "");

			lst.AddBool(group, "Convert", "SaveIccProfile", T._("Save ICC profile", ""), from.GetBool("Convert", "SaveIccProfile"), false);
			lst.AddBool(group, "Convert", "Grayscale", T._("Grayscale", ""), from.GetBool("Convert", "Grayscale"), false);
			Set_ConvertSection_PIL(lst, in from, group, new[] { "Internal_Cnv_Eng" });
		}

		/// <summary>
		/// Builds the conversion settings editor. The calls follow the order of the groups: task
		/// processor, page layout, attachments, document converting, then files and folders. The
		/// group variable is reassigned between sections, and the nested document-converting call
		/// sets its own group.
		/// </summary>
		public void Set_Convert_PIL(PropertyItemList lst, in IniFile from)
		{
			var group = T._("Task processor", "");

			Set_GeneralSection_PIL(lst, in from, group, new[] { "DisabledHelpers", "KillHangingProcesses", "UseInternalEnginesWheneverPossible" });

			group = T._("Page layout", "");
			Set_GeneralSection_PIL(lst, in from, group, new[] { "RasterizationResolution", "UseAntialiasing" });

			group = T._("Attachments", "");
			// ConvertAttachments defaults to 1 in both the initial value and the reset default.
			// The stored number is the int value of TreatAttachments that LoadConvertSetting casts
			// back.
			lst.AddListBox(group, "Convert", "ConvertAttachments", T._("Convert attachments", ""), from.GetInt("Convert", "ConvertAttachments", 1),
				1, LocalizedEnums.NamesOf<TreatAttachments>(LocalizedEnums.GetNameOf_TreatAttachments)).HelpTooltip = T._("Set how the progrem must handles file with attachments, such as PDF Portfolio or Outlook Email message files", "");
			Set_GeneralSection_PIL(lst, in from, group, new[] { "SortAttachments", "UnknownAttachmentAction", "PlaceholderPath", "ExtractIncludeMask", "ExtractExcludeMask" });

			Set_DocumentConvertingSettings_PIL(lst, in from);

			group = T._("Files and folders", "");
			Set_GeneralSection_PIL(lst, in from, group, new[] { "SrcPwd" });

			// RestoreSubfolders defaults to true here and in LoadConvertSetting.
			lst.AddBool(group, "Convert", "RestoreSubfolders", T._("Restore subfolders", ""), from.GetBool("Convert", "RestoreSubfolders", true), true).
				HelpTooltip = T._("Keep the same subfolder structure as in the input folder (if a folder is set as a source). This setting works only if you use the Add folder button to add files", "");
			// The single string binds to the params array, so only the subfolder recursion picker
			// is added.
			Set_ConvertSection_PIL(lst, in from, group, "RecurseSubfolders");
			lst.AddListBox(group, "Convert", "ExistingFileActions", T._("Existing file action", ""), from.GetInt("Convert", "ExistingFileActions", 0), 0, LocalizedEnums.NamesOf<ExistingFileMode>(LocalizedEnums.GetNameOf_ExistingFileMode)).
				HelpTooltip = T._("Define what the program should do if the output folder already has a file with the same filename: Create new file, Overwrite, Skip", "");

			// Reads the packed form with GetPackedString, the same reader LoadConvertSetting uses
			// for the value written by SetEncodedString.
			var ee = lst.AddPasswordEdit(group, "Convert", "DstPwd", T._("Destination file password", ""), from.GetPackedString("Convert", "DstPwd"), "");
			ee.HelpTooltip = T._("Enter a password to password-protect converted files. Password protection will apply to all successfully processed files from the current List of Files", "");

			lst.AddBool(group, "Convert", "KeepOutputFilesOnAnyError", T._("Keep output files on any error", ""), from.GetBool("Convert", "KeepOutputFilesOnAnyError", true), true).
				HelpTooltip = T._("Define what the program should do if it encounters an error (for example, if a watermark file is missing). If changed to No, the program will not save files in the output folder in case of an error", "");

			// The fallback template is the same string as the outFileNameTemplate initialiser and
			// the LoadConvertSetting default; changing one means changing all three.
			lst.AddMacrosPicker(group, "Convert", "OutFileNameTemplate", T._("Output filename template", ""), from.GetString("Convert", "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}"),
				"{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}", MacrosWrapper.Get_OutFilepathTemplate_MacroList(true)).
				HelpTooltip = T._("Modify the output file name template using macros and/or arbitrary text. The default output name is: {*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}\n" +
					"{*SrcFilename} – source file name;\n" +
					"{*WorksheetName} – worksheet file name (for Excel or CAD files);\n" +
					"{*SrcFileMPageNo} – source file page number (\"M\" stands for multiple pages, this macro does not add page number \"1\" to single-page files);\n" +
					"{*DstFileExt} – destination file extension.\n" +
					"Click the {=} icon to add other built-in macros, such as date/time, source file's page number, and more", "");

			// KeepOriginalDateTime is read with false as the default. ConvertFile only sends it
			// when the source file's last write time can be read.
			lst.AddBool(group, "Convert", "KeepOriginalDateTime", T._("Keep source files' original date/time", ""), from.GetBool("Convert", "KeepOriginalDateTime", false), false).
				HelpTooltip = T._("With this option enabled, you can save the source files' properties and keep them in the converted files' properties: last write (last modified) time and date", "");
		}

		/// <summary>
		/// Adds two custom dialogs with an empty key. Each SrcFilesPostProcessAction built from the
		/// ini reads and saves its own values; the true/false argument selects the successful or
		/// the failed files.
		/// </summary>
		public void Set_ConvertPostProcessing_PIL(PropertyItemList lst, in IniFile from)
		{
			string group = T._("Post processing", "");
			lst.AddCustomDialogPicker(group, "PostProcessing", "", T._("Successfully processed files", ""), new SrcFilesPostProcessAction(true, in from)).
				HelpTooltip = T._("Choose an action to perform on the successfully converted files", "");

			lst.AddCustomDialogPicker(group, "PostProcessing", "", T._("Files that failed to process", ""), new SrcFilesPostProcessAction(false, in from)).
				HelpTooltip = T._("Select an action to be performed with files that failed to convert for some reason", "");
		}

		public void Set_ConvertOCR_PIL(PropertyItemList lst, in IniFile from)
		{
			var group = T._("OCR", "");
			// An absent OcrLanguages key gives an empty selection rather than null.
			var initOCR = from.GetIntList("Convert", "OcrLanguages") ?? new List<int>();
			var excludedOCR = new List<int>() { 24 };
			var itemsOCR = new List<Tuple<int, string>>();
			// The list items come from supportedLangs, and each value is the enum's int.
			// LoadConvertSetting casts the stored ints back to OCRLanguage, so adding a language
			// needs only the array entry.
			foreach (var _ in supportedLangs)
				itemsOCR.Add(new Tuple<int, string>((int)_, _.ToString()));
			lst.AddListBoxMultiSelect(group, "Convert", "OcrLanguages", T._("OCR languages", ""), initOCR, excludedOCR, itemsOCR, false).HelpTooltip = T._("Select the language that is contained in your source file(s). For better results, only select the languages that are present in your source files", "");
			lst.AddPageRangePicker(group, "Convert", "OcrPageRange", T._("OCR page range", ""), from.GetString("Convert", "OcrPageRange", "all"), "all").HelpTooltip = T._("Specify a page, specific pages, or a range of pages to be OCR processed", "");

			// OCRRasterizationResolution defaults to 200 here, in the field and in
			// LoadConvertSetting; the numbers after it set the bounds and step of the up-down
			// control.
			lst.AddLongUpDown(group, "Convert", "OCRRasterizationResolution", T._("OCR rasterization resolution", ""), from.GetInt("Convert", "OCRRasterizationResolution", 200), 200, 54, 16384, 150, "{0} dpi").HelpTooltip = T._("OCR rasterization resolution value (DPI, Dots Per Inch) affects the quality of files when they are OCRed. Default value: 200 DPI", "");

			// OCRTaskNumberLimit defaults to 10 in all three places as well.
			lst.AddLongUpDown(group, "Convert", "OCRTaskNumberLimit", T._("OCR task number limit", ""), from.GetInt("Convert", "OCRTaskNumberLimit", 10), 10, 2, int.MaxValue, 1).HelpTooltip = T._("OCR task number limit. Default value: 10", "");

			lst.AddBool(group, "Convert", "OCRRemoveNoise", T._("OCR remove noise", ""), from.GetBool("Convert", "OCRRemoveNoise", false), false).HelpTooltip = T._("OCR remove noise", "");

			lst.AddBool(group, "Convert", "OCRSimdEnabled", T._("OCR SIMD enabled", ""), from.GetBool("Convert", "OCRSimdEnabled", true), true).HelpTooltip = T._("OCR SIMD enabled", "");
		}

		/// <summary>
		/// Lists every output type that has save settings in ofms, sorted case-insensitively by
		/// enum name and shown in upper case. For the current keys the order is BMP, CSV, DOCX,
		/// DXF, GIF, JPEG, ODS, PDF, PNG, TEXT, TIFF, XLSX, XPS. Then one subgroup is added for
		/// each format's own settings.
		/// </summary>
		public void Set_OutFormats_PIL(PropertyItemList lst, in IniFile from)
		{
			var group = T._("Output formats", "");

			var c = new List<FileType>();
			foreach (var _ in ofms.Keys)
				c.Add(_);
			// The invariant culture keeps the order the same in every UI language; only the enum
			// name is compared, not the displayed label.
			c.Sort((a, b) => string.Compare(a.ToString(), b.ToString(), true, System.Globalization.CultureInfo.InvariantCulture));

			var ofl = new List<Tuple<int, string>>();
			foreach (var _ in c)
				ofl.Add(new Tuple<int, string>((int)_, _.ToString().ToUpperInvariant()));

			// When OutFormats is absent, z refers to the same list as c, so every supported type
			// starts selected; sorting it again does not change it.
			var z = from.GetFileTypesList("Convert", "OutFormats", fileInfo) ?? c;
			z.Sort((a, b) => string.Compare(a.ToString(), b.ToString(), true, System.Globalization.CultureInfo.InvariantCulture));

			var outFormatsInit = new List<int>();
			foreach (var _ in z)
				outFormatsInit.Add((int)_);

			// The fixed numbers are passed straight through as the multi-select's fourth argument,
			// which receives the excluded list in the other multi-select calls.
			var defaultOutFormats = new List<int>(6) { 401, 407, 900, 902, 901, 904 };
			lst.AddListBoxMultiSelect(group, "Convert", "OutFormats", T._("Available output formats", ""), outFormatsInit, defaultOutFormats, ofl, false).HelpTooltip = T._("Configure the list of all available output file formats. Please note that file conversion to formats that are not set as default (XPS, DOCX, GIF) may have limited functionality", "");

			// Subgroups follow the dictionary's enumeration order, not the sorted order above.
			// Each format writes its items into its own SectionName.
			foreach (var _ in ofms.Values)
			{
				lst.Begin_SubGroup(group, _.Name.ToUpperInvariant());
				_.Set_Format_PIL(lst, in from, _.SectionName);
				lst.End_SubGroup();
			}
		}

		/// <summary>
		/// Builds per-format loading-settings items into a scratch list. After each subgroup,
		/// AddNode hands that list to root (if any), appends its items to commonList and starts a
		/// new list. commonList ends up with every item, while each node gets only its own
		/// subgroup. The forPrinting flag adds print-only items, and useABC adds the certificate
		/// icon option.
		/// </summary>
		public void Set_FormatLoadingSettings_PIL(PropertyItemList commonList, in IniFile from, bool forPrinting, PrEdNode root = null)
		{
			var lst = new PropertyItemList();
			string subGroup;

			subGroup = "CAD";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// Keys are read from "CADLib", the section LoadAdditionalSettings uses, not the "CAD."
			// keys written to LoadingSettings.
			lst.AddString(null, "CADLib", "WorksheetName", T._("Worksheet name", ""), from.GetString("CADLib", "WorksheetName", "*all*"), "*all*").HelpTooltip = T._("Select which worksheets should be processed: all, default, or a specific worksheet", "");
			lst.AddBool(null, "CADLib", "SplitWorksheets", T._("Split worksheets", ""), from.GetBool("CADLib", "SplitWorksheets", false), false).HelpTooltip = T._("Split multi-sheet drawings when processing Excel files and process each sheet independently", "");
			// The labels for each enum value are supplied inline. Values not listed in the switch
			// fall back to the enum name.
			lst.AddListBox(null, "CADLib", "PrintModelView", T._("\"Model view\" tab processing", ""), from.GetInt("CADLib", "PrintModelView", 1), 1, LocalizedEnums.NamesOf<CadPrintModelView>(x =>
				{
					switch (x)
					{
					case CadPrintModelView.Skip:
						return T._("Ignore \"Model view\" tab", "");
					case CadPrintModelView.Print:
						return T._("Process all tabs", "");
					case CadPrintModelView.PrintOnlyModelView:
						return T._("Process \"Model view\" tab only", "");
					default:
						return x.ToString();
					}
				})).HelpTooltip = T._("Check whether you want to ignore the \"Model view\" tab, process only the \"Model view\" tab, or process all worksheet tabs", "");
			lst.AddBool(null, "CADLib", "SkipLayersWithoutPlotEnabledFlag", T._("Disable \"Not to Plot\" layers", ""), from.GetBool("CADLib", "SkipLayersWithoutPlotEnabledFlag", false), false).HelpTooltip = T._("Some layers have \"Plot\" property turned off. By default, the program will process them like any other layer. Enable this option to skip \"Not to Plot\" layers processing", "");
			lst.AddBool(null, "CADLib", "FontsToBold", T._("Fonts to bold", ""), from.GetBool("CADLib", "FontsToBold", false), false).HelpTooltip = T._("Try making fonts bold to make the text look thicker", "");
			lst.AddInt(null, "CADLib", "DefaultLineWeight", T._("Default line weight", ""), from.GetInt("CADLib", "DefaultLineWeight", -1), -1).HelpTooltip = T._("Change how the lines of a CAD drawing should be rendered. You can make them thinner or thicker", "");
			lst.AddListBox(null, "CADLib", "DisplayLineWeight", T._("Display line weight", ""), from.GetInt("CADLib", "DisplayLineWeight", -1), -1, LocalizedEnums.NamesOf<CadDisplayLineWeight>(x =>
				{
					switch (x)
					{
					case CadDisplayLineWeight.Yes:
						return T._("Yes", "");
					case CadDisplayLineWeight.No:
						return T._("No", "");
					case CadDisplayLineWeight.AsInDocument:
						return T._("As in document", "");
					default:
						return x.ToString();
					}
				})).HelpTooltip = T._("\"Yes\" means that the program uses line weights as in DWG or DXF drawing it processes;\n\"No\" means that the program uses the same standard thickness without applying any special size;\n\"As in document\" means that the program gets the line weight value from the DWG or DXF file header", "");
			lst.AddPaperSizePicker(null, "CADLib", "PaperSizeLimit", T._("Paper size limit", ""), PageSize.FromIni(from, "CADLib", "PaperSizeLimit", "A3"), new PageSize(Format.A3, -1M, -1M), Unit.Millimetre, false).HelpTooltip = T._("Set the maximum paper size for processing CAD drawings. Select between \"Standard\" or \"Custom\" paper size", "");
			lst.AddBool(null, "CADLib", "TryUseSHXFonts", T._("Try to use SHX fonts", ""), from.GetBool("CADLib", "TryUseSHXFonts", true), true).HelpTooltip = T._("By default, the program tries to use SHX fonts (if your drawings have them). This setting is enabled by default", "");
			// Edits the same "Convert"/"Grayscale" key as the checkbox in the document converting
			// group, so both items change one setting.
			lst.AddBool(null, "Convert", "Grayscale", T._("Grayscale", ""), from.GetBool("Convert", "Grayscale", false), false).HelpTooltip = T._("Make CAD drawings grayscale (in shades of gray)", "");
			// An absent list becomes a single empty entry, the same value SaveAdditionalSettings
			// writes for a null list.
			var shxFolders = from.GetStringList("CADLib", "SHXFontFolders") ?? new List<string> { "" };
			lst.AddFolderListPicker(null, "CADLib", "SHXFontFolders", T._("SHX font folders", ""), shxFolders, "").HelpTooltip = T._("Specify the folder(s) with SHX fonts that are usually included with CAD software (AutoCAD, SolidWorks, etc.)", "");
			// The four margins are indexed values 0 to 3 of one PageMargins key, in the order
			// left, top, right, bottom, each defaulting to 0 here.
			var left = from.GetDecimal("CADLib", "PageMargins", 0M, 0);
			var top = from.GetDecimal("CADLib", "PageMargins", 0M, 1);
			var right = from.GetDecimal("CADLib", "PageMargins", 0M, 2);
			var bottom = from.GetDecimal("CADLib", "PageMargins", 0M, 3);
			lst.AddMarginsPicker(null, "CADLib", "PageMargins", T._("Page margins", ""), left, top, right, bottom, new Tp_Margins()).HelpTooltip = T._("Set custom page margins for CAD drawings in points: left, right, top, and bottom", "");
			lst.End_SubGroup();
			// End_SubGroup must come before AddNode, because AddNode replaces lst. The next
			// Begin_SubGroup then starts on the new, empty list.
			AddNode(subGroup, root);

			subGroup = "Email message";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// The email page size is stored under "Format.PDF", the same key
			// LoadAdditionalSettings reads into pdf_FromMailPageSize.
			var mailPageSize = PageSize.FromIni(from, "Format.PDF", "FromMailPageSize", "Default");
			lst.AddPaperSizePicker(null, "Format.PDF", "FromMailPageSize", T._("Page size", ""), mailPageSize, new PageSize(), Unit.Inch, true).HelpTooltip = T._("Set a specific page size when processing Email message files (e.g., EML, MSG)", "");
			// Only the print variant offers a page break after the message header.
			if (forPrinting)
				lst.AddBool(null, "MSG", "PageBreakAfterMessageHeader", T._("Print header on separate page", ""), from.GetBool("MSG", "PageBreakAfterMessageHeader", false), false).HelpTooltip = T._("Print message header on separate page", "");
			// The message margins fall back to 20 on each side, matching msg_PageMargins and its
			// loader.
			left = from.GetDecimal("MSG", "PageMargins", 20M, 0);
			top = from.GetDecimal("MSG", "PageMargins", 20M, 1);
			right = from.GetDecimal("MSG", "PageMargins", 20M, 2);
			bottom = from.GetDecimal("MSG", "PageMargins", 20M, 3);
			lst.AddMarginsPicker(null, "MSG", "PageMargins", T._("Page margins", ""), left, top, right, bottom, new Tp_Margins { left = 20M, top = 20M, right = 20M, bottom = 20M }).HelpTooltip = T._("Set custom page margins for MSG files in points: left, right, top, and bottom margin", "");
			lst.AddBool(null, "MSG", "KeepHeader", T._("Keep message header", ""), from.GetBool("MSG", "KeepHeader", true), true).HelpTooltip = T._("Save the header of the message", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "Visio";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// Passes null as the reset default, unlike the other integer items here, which pass
			// their fallback value.
			lst.AddInt(null, "Visio", "PauseAfterLoadingFile", T._("Pause after loading the file, in seconds", ""), from.GetInt("Visio", "PauseAfterLoadingFile", 3), null).HelpTooltip = T._("Adds a time delay before processing a MS Visio file", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "Excel";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddBool(null, "EXCEL", "SplitWorksheets", T._("Split worksheets", ""), from.GetBool("EXCEL", "SplitWorksheets", false), false).HelpTooltip = T._("Split multi-sheet drawings of Excel files and process each sheet independently", "");
			lst.AddBool(null, "EXCEL", "HideMainWnd", T._("Hide main window", ""), from.GetBool("EXCEL", "HideMainWnd", true), true).HelpTooltip = T._("Keep the Microsoft Excel window hidden while Excel files are processed", "");
			// The scale-mode dialog stores two values, ScaleMode and ZoomLevel, and is only
			// offered when building the print variant.
			if (forPrinting)
				lst.AddCustomDialogPicker(null, "EXCEL", "", T._("Scale mode", ""), new ScaleMode_2PlacesToSave_CustomDialogData(in from, "EXCEL", "ScaleMode", "ZoomLevel", ScaleMode.AsIs)).HelpTooltip = T._("Use a suitable scaling option so that Excel worksheets fit better", "");
			// The numbers stored for each label are the literals given here (AsIs as 2, Fit as 1),
			// with 2 as the default. LoadAdditionalSettings casts the stored int to ScaleMode, so
			// these literals must match that enum.
			var exportScaleModes = new List<Tuple<string, int>> { new Tuple<string, int>(LocalizedEnums.GetNameOf_ScaleMode(ScaleMode.AsIs), 2), new Tuple<string, int>(LocalizedEnums.GetNameOf_ScaleMode(ScaleMode.Fit), 1) };
			lst.AddListBox(null, "EXCEL", "ExportScaleMode", T._("Export scale mode", ""), from.GetInt("EXCEL", "ExportScaleMode", 2), 2, exportScaleModes).HelpTooltip = T._("Set output scaling mode when the \"Cnv2Pdf\" engine is used for processing XLS, XLSX or CSV files", "");
			var worksheetNames = lst.AddTextEditorPicker(null, "EXCEL", "WorksheetNames", T._("Worksheet names", ""), from.GetStringList("EXCEL", "WorksheetNames", new List<string> { "*all*" }), "*all*", false);
			// Adds the comma as another separator, so names typed on one comma-separated line are
			// split as well.
			worksheetNames.AdditionalSeparators.Add(',');
			worksheetNames.HelpTooltip = T._("Select which worksheets should be processed: all, default, or a specific worksheet", "");
			lst.AddBool(null, "EXCEL", "PrintHeadings", T._("Keep headings", ""), from.GetBool("EXCEL", "PrintHeadings", false), false).HelpTooltip = T._("Add row and column headings (titles) on every page", "");
			lst.AddListBox(null, "EXCEL", "PrintComments", T._("Keep comments", ""), from.GetInt("EXCEL", "PrintComments", 1), 1, LocalizedEnums.NamesOf<XlsPrintCommentsLocation>(LocalizedEnums.GetNameOf_NL_XlsPrintCommentsLocation)).HelpTooltip = T._("Set how to handle comments (notes used for adding annotations or reminders in cells): add them at the end of sheet, as displayed on sheet, or ignore them", "");
			lst.AddListBox(null, "EXCEL", "ExportPageOrientation", T._("Export page orientation", ""), from.GetInt("EXCEL", "ExportPageOrientation", 3), 3, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation)).HelpTooltip = T._("Choose page orientation when exporting from Excel", "");
			lst.AddBool(null, "EXCEL", "GridLines", T._("Show gridlines", ""), from.GetBool("EXCEL", "GridLines", false), false).HelpTooltip = T._("Show the lines between rows and columns to make the sheet easier to read", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "CSV";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddString(null, "CSV", "Separator", T._("Separator", ""), from.GetString("CSV", "Separator", ";"), ";");
			lst.AddBool(null, "CSV", "AutoFitColumns", T._("Auto fit columns", ""), from.GetBool("CSV", "AutoFitColumns", true), true);
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "PowerPoint";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddListBox(null, "PPT", "PrintOutputType", T._("Slide layout", ""), from.GetInt("PPT", "PrintOutputType", 1), 1, LocalizedEnums.NamesOf<PptPrintOutputType>(LocalizedEnums.GetNameOf_NL_PptPrintOutputType)).HelpTooltip = T._("Set Power point print output type", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "HTML";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// -1 is the fallback and reset default for the HTML code page, matching html_CodePage.
			lst.AddListBox(null, "Format.HTML", "CodePage", T._("Code page", ""), from.GetInt("Format.HTML", "CodePage", -1), -1, Tp_DataStructExtender.GetCodepagesList()).HelpTooltip = T._("Select character encoding for HTML files, e.g., \"Unicode\" or \"ASCII\"", "");
			// The HTML page size is stored under "Format.PDF"/"FromHtmlPageSize", the key
			// LoadAdditionalSettings reads into pdf_FromHtmlPageSize.
			var htmlPageSize = PageSize.FromIni(from, "Format.PDF", "FromHtmlPageSize", "Default");
			lst.AddPaperSizePicker(null, "Format.PDF", "FromHtmlPageSize", T._("Page size", ""), htmlPageSize, new PageSize(), Unit.Inch, true).HelpTooltip = T._("Set a specific page size for processing HTML files", "");
			// HTML margins default to 0 on every side, unlike the 20-unit defaults for message and
			// text files.
			left = from.GetDecimal("Format.HTML", "PageMargins", 0M, 0);
			top = from.GetDecimal("Format.HTML", "PageMargins", 0M, 1);
			right = from.GetDecimal("Format.HTML", "PageMargins", 0M, 2);
			bottom = from.GetDecimal("Format.HTML", "PageMargins", 0M, 3);
			lst.AddMarginsPicker(null, "Format.HTML", "PageMargins", T._("Page margins", ""), left, top, right, bottom, new Tp_Margins()).HelpTooltip = T._("Set custom page margins for HTML files in points: left, right, top, and bottom margin", "");
			lst.AddFloat(null, "Format.HTML", "ZoomLevel", T._("Zoom level", ""), from.GetDecimal("Format.HTML", "ZoomLevel", 0M), 0M).HelpTooltip = T._("Set \"Zoom level\" that allows you to fine-tune the scaling by setting a percentage of the original page size", "");
			lst.AddListBox(null, "Format.HTML", "AutoFitX", T._("Auto fit X", ""), from.GetInt("Format.HTML", "AutoFitX", 1), 1, LocalizedEnums.NamesOf<HtmlToPdfAutoFitMode>(LocalizedEnums.GetNameOf_NL_HtmlToPdfAutoFitMode)).HelpTooltip = T._("Automatically fit HTML pages into paper size by X-axis", "");
			// AutoFitY defaults to 0, while AutoFitX above defaults to 1; both use the same set of
			// labels.
			var autoFitY = lst.AddListBox(null, "Format.HTML", "AutoFitY", T._("Auto fit Y", ""), from.GetInt("Format.HTML", "AutoFitY", 0), 0, LocalizedEnums.NamesOf<HtmlToPdfAutoFitMode>(LocalizedEnums.GetNameOf_NL_HtmlToPdfAutoFitMode));
			autoFitY.HelpTooltip = T._("Automatically fit HTML pages into paper size by Y-axis", "");
			lst.AddBool(null, "Format.HTML", "AllowProprietaryMediaFormats", T._("Allow proprietary media formats", ""), from.GetBool("Format.HTML", "AllowProprietaryMediaFormats", true), true).HelpTooltip = T._("Allow proprietary media formats such as MP3/MP4, etc.", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "Raster images";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// ColorProfileAction defaults to 1, and the loader falls back to ApplyEmbeddedProfile.
			lst.AddListBox(null, "ImageRaster", "ColorProfileAction", T._("Color profile action", ""), from.GetInt("ImageRaster", "ColorProfileAction", 1), 1, LocalizedEnums.NamesOf<ColorProfileAction>(LocalizedEnums.GetNameOf_ColorProfileAction)).HelpTooltip = T._("Define what to do if the source image has an embedded or if you have an external color profile for it.\nUsing the image's embedded or external color profile, you can make printing more accurate with the use of actual colors", "");
			lst.AddFilePicker(null, "ImageRaster", "IccProfilePath", T._("ICC profile filepath", ""), from.GetString("ImageRaster", "IccProfilePath", ""), null, null);
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "PDF";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddBool(null, "Format.PDF", "DrawAnnotations", T._("Draw annotations", ""), from.GetBool("Format.PDF", "DrawAnnotations", true), true).HelpTooltip = T._("Turn on/off PDF annotations when processing PDF documents", "");
			// Overprint is saved in the "Print" section and only appears in the print variant.
			if (forPrinting)
				lst.AddBool(null, "Print", "Overprint", T._("Overprint", ""), from.GetBool("Print", "Overprint", false), false).HelpTooltip = T._("Simulate overprinting. This feature simulates the blending and overprinting of colors in the color-separated output. When it's disabled, the color is painted over another and replaces the underlying color", "");
			// The stored values are "" (unsorted) and "index". Reading with a null default keeps
			// pdf_PortfolioFilesSorting null when the key is absent.
			lst.AddListBox(null, "Format.PDF", "PortfolioFilesSorting", T._("Portfolio files pre-sorting", ""), from.GetString("Format.PDF", "PortfolioFilesSorting", null), "",
				new List<Tuple<string, string>> { new Tuple<string, string>("Unsorted", ""), new Tuple<string, string>("By index", "index") }).HelpTooltip = T._("Enable pre-sorting of PDF Portfolio attachment files by index", "");
			// The certificate icon option is added only when useABC is true.
			if (useABC)
				lst.AddBool(null, "Format.PDF", "UpdateCertificateIcon", T._("Update certificate icon", ""), from.GetBool("Format.PDF", "UpdateCertificateIcon", false), false);
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = T._("Image to PDF embedding", "");
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddBool(null, "Format.PDF", "LoadImageAsJPEG", T._("Load image as JPEG", ""), from.GetBool("Format.PDF", "LoadImageAsJPEG", false), false).HelpTooltip = T._("When the program converts images (all image types except for JPEG) to PDF format, you can set the image to PDF embedding type to JPEG. It usually reduces the output file size", "");
			// The quality is kept within 25 to 100 percent, as the tooltip states, and defaults to
			// 75 like the loader.
			lst.AddLongUpDown(null, "Format.PDF", "LoadImageAsJPEGQuality", T._("JPEG quality", ""), from.GetInt("Format.PDF", "LoadImageAsJPEGQuality", 75), 75, 25, 100, 1, "{0}%").HelpTooltip = T._("Set JPEG image quality within 25-100% when using the Load image as JPEG setting", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "TEXT";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddListBox(null, "TextRender", "CodePage", T._("Code page", ""), from.GetInt("TextRender", "CodePage", -1), -1, Tp_DataStructExtender.GetCodepagesList()).HelpTooltip = T._("Select character encoding for plain text files, e.g., \"Unicode\" or \"ASCII\"", "");
			// Font items are built by Tp_DataStructExtender.Set from the "TextRender" font read
			// with an empty prefix, the same prefix txt_Font.Get and Set use.
			Tp_DataStructExtender.Set(Tp_Font.FromIni(from, "TextRender", ""), lst, null, "TextRender", "", null, new Tp_Font()).HelpTooltip = T._("Adjust stylistic attributes of a font: font type, color, size, style", "");
			// Line spacing defaults to 0.15, matching txt_LineSpacing and its loader.
			lst.AddFloat(null, "TextRender", "LineSpacing", T._("Line spacing", ""), from.GetDecimal("TextRender", "LineSpacing", 0.15M), 0.15M).HelpTooltip = T._("Define a custom spacing between lines of text in points", "");
			lst.AddPaperSizePicker(null, "TextRender", "PaperSize", T._("Paper size", ""), PageSize.FromIni(from, "TextRender", "PaperSize", "A4"), new PageSize(Format.A4, -1M, -1M), Unit.Millimetre, false).HelpTooltip = T._("Set a specific page size for your text documents, e.g., A4 or Legal", "");
			left = from.GetDecimal("TextRender", "PageMargins", 20M, 0);
			top = from.GetDecimal("TextRender", "PageMargins", 20M, 1);
			right = from.GetDecimal("TextRender", "PageMargins", 20M, 2);
			bottom = from.GetDecimal("TextRender", "PageMargins", 20M, 3);
			lst.AddMarginsPicker(null, "TextRender", "PageMargins", T._("Page margins", ""), left, top, right, bottom, new Tp_Margins { left = 20M, top = 20M, right = 20M, bottom = 20M }).HelpTooltip = T._("Set custom page margins for text drawings in points: left, right, top, and bottom", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "Word";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddBool(null, "WORD", "UpdateFields", T._("Update fields", ""), from.GetBool("WORD", "UpdateFields", false), false).HelpTooltip = T._("Automatically update dynamic fields in Microsoft Word files (e.g., [Date], [Time], [Name]). As a result, the up-to-date values of Microsoft Word's built-in dynamic fields will be displayed in the outputs", "");
			lst.AddBool(null, "WORD", "HideRevisions", T._("Hide revisions", ""), from.GetBool("WORD", "HideRevisions", false), false).HelpTooltip = T._("Process Word documents without revision marks (e.g., inserted and deleted text, formatting changes, moved paragraphs)", "");
			lst.AddBool(null, "WORD", "SkipComments", T._("Skip comments", ""), from.GetBool("WORD", "SkipComments", false), false).HelpTooltip = T._("Process Word documents without comments if they were made inside a document", "");
			lst.AddListBox(null, "WORD", "MarkupMode", T._("Markup mode", ""), from.GetInt("WORD", "MarkupMode", -1), -1, LocalizedEnums.NamesOf<DOCMarkupMode>(LocalizedEnums.GetNameOf_NL_DOCMarkupMode)).HelpTooltip = T._("Select which revisions should be displayed on the output: balloon, inline or mixed revisions (or keep as is)", "");
			lst.AddListBox(null, "WORD", "ExportCreateBookmarks", T._("Keep bookmarks", ""), from.GetInt("WORD", "ExportCreateBookmarks", 2), 2, LocalizedEnums.NamesOf<DOCExportCreateBookmarks>(LocalizedEnums.GetNameOf_NL_DOCExportCreateBookmarks)).HelpTooltip = T._("Select which bookmarks should be displayed on a document: in-text, heading bookmarks (or disable all)", "");
			lst.AddBool(null, "WORD", "EnableMacros", T._("Enable macros", ""), from.GetBool("WORD", "EnableMacros", false), false).HelpTooltip = T._("Enable or disable macros when converting a macro-enabled Word document", "");
			lst.AddBool(null, "WORD", "DownscaleShapesToPageSize", T._("Downscale shapes to page size", ""), from.GetBool("WORD", "DownscaleShapesToPageSize", false), false).HelpTooltip = T._("Downscale shapes to page size", "");
			lst.AddBool(null, "WORD", "MailMerge", T._("Mail merge", ""), from.GetBool("WORD", "MailMerge", false), false).HelpTooltip = T._("Enable the mail merge feature if you're printing a Word file with embedded data from an Excel file. Specify the path to this Excel file next to the \"Mail merge data source\" setting. Use this feature together with the AsposeWords print engine selected for DOC and DOCX files.", "");
			lst.AddFilePicker(null, "WORD", "MailMergeDataSource", T._("Mail merge data source", ""), from.GetString("WORD", "MailMergeDataSource", ""), null, null).HelpTooltip = T._("Set the path to an Excel file (XLS, XLSX, or CSV) to be used as the source file for the mail merge feature (\"Mail merge\" setting)", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "PCL";
			lst.Begin_SubGroup("File loading settings", subGroup);
			// These two items take their initial values from the pcl_ fields rather than from
			// from, so they show what was last loaded into this instance.
			lst.AddInt(null, "PCL", "PCL.LinesPerPage", T._("Lines per page", ""), pcl_LinesPerPage, -1).HelpTooltip = T._("Set the number of lines per page. \"-1\" stands for the default value", "");
			lst.AddSeparator(null);
			lst.AddBool(null, "PCL", "PCL.DetectPLTFileDimension", T._("Detect .PLT file dimension", ""), pcl_DetectPLTFileDimension, true).HelpTooltip = T._("Detects PLT file format which is a vector-based plotter file that contains information for a certain CAD file", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			subGroup = "ZPL";
			lst.Begin_SubGroup("File loading settings", subGroup);
			lst.AddInt(null, "ZPL", "Dpmm", T._("Dpmm", ""), from.GetInt("ZPL", "Dpmm", 8), 8).HelpTooltip = T._("Set ZPL print density (dpmm). It is a specific resolution that matches printhead spacing (8 dpmm = ~203 dpi, 12 dpmm =~ 300 dpi)", "");
			lst.AddSeparator(null);
			// Both label and clamp give the allowed width range in inches.
			var zplWidth = lst.AddFloat(null, "ZPL", "Width", T._("Width (0.001 inches to 15 inches)", ""), from.GetDecimal("ZPL", "Width", 4M), 4M);
			zplWidth.HelpTooltip = T._("Set width for ZPL files, in inches", "");
			// Clamps the entered value into 0.001..15 inches; for example 20 becomes 15, 0 becomes
			// 0.001 and 4 stays 4.
			zplWidth.ValueConverter = item => Math.Min(15M, Math.Max(0.001M, (item as DecimalItem).Value));
			var zplHeight = lst.AddFloat(null, "ZPL", "Height", T._("Height (0.001 inches to 15 inches)", ""), from.GetDecimal("ZPL", "Height", 6M), 6M);
			zplHeight.HelpTooltip = T._("Set height for ZPL files, in inches", "");
			zplHeight.ValueConverter = item => Math.Min(15M, Math.Max(0.001M, (item as DecimalItem).Value));
			lst.AddSeparator(null);
			lst.AddString(null, "ZPL", "ProxyHost", T._("Proxy host", ""), from.GetString("ZPL", "ProxyHost", ""), "").HelpTooltip = T._("Configure ZPL proxy host settings. You can change it to the needed value", "");
			lst.AddInt(null, "ZPL", "ProxyPort", T._("Proxy port", ""), from.GetInt("ZPL", "ProxyPort", 0), 0).HelpTooltip = T._("Configure ZPL proxy port settings. You can change it to the needed value", "");
			lst.AddInt(null, "ZPL", "MaxLabelsPerRequest", T._("Max labels per request", ""), from.GetInt("ZPL", "MaxLabelsPerRequest", 30), 30).HelpTooltip = T._("Configure ZPL maximum labels per request. You can change it to the needed value", "");
			lst.End_SubGroup();
			AddNode(subGroup, root);

			// A local function that captures lst; assigning a new list here also replaces the list
			// the outer method uses. When node is null the items still reach commonList and null
			// is returned.
			PrEdNode AddNode(string name, PrEdNode node)
			{
				var result = node?.Add(name, lst);
				commonList.AddRange(lst);
				lst = new PropertyItemList();
				return result;
			}
		}

		/// <summary>
		/// Adds the colour-page and empty-page detection thresholds as percentages from 0 to 100 in
		/// "FileInfo". The empty-page thresholds use the same keys and defaults (0.5 and 4) as
		/// Set_BlankPages_PIL.
		/// </summary>
		public void Set_FileInfo_PIL(PropertyItemList lst, in IniFile from, string group = null)
		{
			if (group == null)
				group = T._("File info", "");
			lst.AddFloatUpDown(null, "FileInfo", "ColorPage_PixelThreshold", T._("Min pixels quantity threshold", ""), from.GetDecimal("FileInfo", "ColorPage_PixelThreshold", 0M), 0M, 0M, 100M, 1M, "{0}%");
			lst.AddFloatUpDown(null, "FileInfo", "ColorPage_ChannelThreshold", T._("Min channels difference threshold", ""), from.GetDecimal("FileInfo", "ColorPage_ChannelThreshold", 0M), 0M, 0M, 100M, 1M, "{0}%");
			lst.AddFloatUpDown(null, "FileInfo", "EmptyPage_PixelThreshold", T._("Min pixels quantity threshold (for empty pages)", ""), from.GetDecimal("FileInfo", "EmptyPage_PixelThreshold", 0.5M), 0.5M, 0M, 100M, 1M, "{0}%");
			lst.AddFloatUpDown(null, "FileInfo", "EmptyPage_ChannelThreshold", T._("Min channels difference threshold (for empty pages)", ""), from.GetDecimal("FileInfo", "EmptyPage_ChannelThreshold", 4M), 4M, 0M, 100M, 1M, "{0}%");
		}

		/// <summary>
		/// Static because it reads only its arguments. RemoveBlankPages lives in "General", while
		/// the thresholds share the "FileInfo" keys with Set_FileInfo_PIL.
		/// </summary>
		public static void Set_BlankPages_PIL(PropertyItemList lst, in IniFile from, string group = null)
		{
			if (group == null)
				group = T._("Blank pages", "");
			lst.AddBool(group, "General", "RemoveBlankPages", T._("Remove blank pages", ""), from.GetBool("General", "RemoveBlankPages", false), false).HelpTooltip = T._("Remove blank pages from document", "");
			lst.AddFloatUpDown(group, "FileInfo", "EmptyPage_PixelThreshold", T._("Min pixels quantity threshold", ""), from.GetDecimal("FileInfo", "EmptyPage_PixelThreshold", 0.5M), 0.5M, 0M, 100M, 1M, "{0}%").HelpTooltip = T._("Set the minimal number of pixels per page as a tolerance threshold to determine whether a page is blank", "");
			lst.AddFloatUpDown(group, "FileInfo", "EmptyPage_ChannelThreshold", T._("Min channels difference threshold", ""), from.GetDecimal("FileInfo", "EmptyPage_ChannelThreshold", 4M), 4M, 0M, 100M, 1M, "{0}%").HelpTooltip = T._("Set the minimal difference of R, G, and B channels' values as a tolerance threshold to determine whether a page is blank", "");
		}

		/// <summary>
		/// Each accessor indexes ofms. The indexer throws KeyNotFoundException if the key was
		/// removed, and the as cast gives null if the stored object has another type. DocX has an
		/// entry but no accessor.
		/// </summary>
		public Bmp_SaveSettings S_Bmp => ofms[FileType.Bmp] as Bmp_SaveSettings;
		public Gif_SaveSettings S_Gif => ofms[FileType.Gif] as Gif_SaveSettings;
		public Jpeg_SaveSettings S_Jpeg => ofms[FileType.Jpeg] as Jpeg_SaveSettings;
		public Pdf_SaveSettings S_Pdf => ofms[FileType.Pdf] as Pdf_SaveSettings;
		public Xps_SaveSettings S_Xps => ofms[FileType.Xps] as Xps_SaveSettings;
		public XlsX_SaveSettings S_XlsX => ofms[FileType.XlsX] as XlsX_SaveSettings;
		public Ods_SaveSettings S_Ods => ofms[FileType.Ods] as Ods_SaveSettings;
		public Dxf_SaveSettings S_Dxf => ofms[FileType.Dxf] as Dxf_SaveSettings;
		public Csv_SaveSettings S_Csv => ofms[FileType.Csv] as Csv_SaveSettings;
		public Png_SaveSettings S_Png => ofms[FileType.Png] as Png_SaveSettings;
		public Text_SaveSettings S_Text => ofms[FileType.Text] as Text_SaveSettings;
		public Tiff_SaveSettings S_Tiff => ofms[FileType.Tiff] as Tiff_SaveSettings;

		/// <summary>
		/// Replaced by LoadConvertSetting. A missing or empty list is replaced by six defaults:
		/// Jpeg, Pdf, Png, Text, Tiff, Bmp.
		/// </summary>
		public List<FileType> outFormats = new List<FileType>();
		/// <summary>
		/// The keys set which output types ConvertFile accepts and which subgroups
		/// Set_OutFormats_PIL shows. There are thirteen entries, each holding the save settings of
		/// one format.
		/// </summary>
		public Dictionary<FileType, FormatSaveSettings> ofms = new Dictionary<FileType, FormatSaveSettings>
		{
			[FileType.Bmp] = new Bmp_SaveSettings(),
			[FileType.DocX] = new DocX_SaveSettings(),
			[FileType.Gif] = new Gif_SaveSettings(),
			[FileType.Jpeg] = new Jpeg_SaveSettings(),
			[FileType.Pdf] = new Pdf_SaveSettings(),
			[FileType.Png] = new Png_SaveSettings(),
			[FileType.Text] = new Text_SaveSettings(),
			[FileType.Tiff] = new Tiff_SaveSettings(),
			[FileType.Xps] = new Xps_SaveSettings(),
			[FileType.XlsX] = new XlsX_SaveSettings(),
			[FileType.Ods] = new Ods_SaveSettings(),
			[FileType.Dxf] = new Dxf_SaveSettings(),
			[FileType.Csv] = new Csv_SaveSettings(),
		};

// Internal processing
		internal Dictionary<Tuple<FileType, FileType>, List<HelperId>> userPreferences = new Dictionary<Tuple<FileType, FileType>, List<HelperId>>();

		/// <summary>
		/// Same default template as the editor item and LoadConvertSetting; ConvertFile sends it
		/// unchanged as Query/OutFileNameTemplate.
		/// </summary>
		public string outFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}";
		public TreatAttachments convertAttachments = TreatAttachments.Separate;
		public string dstPwd = "";
		public bool keepOutputFilesOnAnyError = true;

		/// <summary>
		/// Starts empty; LoadConvertSetting clears it instead of replacing it when OcrLanguages is
		/// absent.
		/// </summary>
		public List<OCRLanguage> ocrLanguages = new List<OCRLanguage>();
		/// <summary>
		/// Fixed list of thirteen languages offered by the OCR picker; it does not restrict the
		/// values loaded into ocrLanguages.
		/// </summary>
		public readonly OCRLanguage[] supportedLangs = { OCRLanguage.English, OCRLanguage.French, OCRLanguage.German, OCRLanguage.Hebrew, OCRLanguage.Italian,
			OCRLanguage.Japanese, OCRLanguage.Korean, OCRLanguage.Dutch, OCRLanguage.Portuguese, OCRLanguage.Russian, OCRLanguage.Spanish, OCRLanguage.Polish, OCRLanguage.ChineseSimplified };
		public string OCRPageRange = "all";
		public int OCRRasterizationResolution = 200;
		public int OCRTaskNumberLimit = 10;

		public bool OCRRemoveNoise;
		public bool OCRSimdEnabled = true;

		/// <summary>
		/// Asks for a PNG preview of one file. Returns RC.ProcessBusy at once when Busy, otherwise
		/// sends a GetDocumentPreview query. On a zero result, previewFilepath is read back from
		/// Result/Filepath of the same ini object; on any other result it stays null and an error
		/// is logged. The log record is closed in finally with whatever rc holds, and if
		/// SendCommand throws that is still UndefinedError.
		/// </summary>
		public virtual RC GetDocumentPreview(string filepath, string archive, string outFolder, out string previewFilepath, List<string> srcPwd)
		{
			previewFilepath = null;
			if (Busy)
				return RC.ProcessBusy;
			var rc = RC.UndefinedError;
			var rec = CreateLogRecord("Get document preview");
			try
			{
				var ini = new IniFile();
				ini.SetString("Query", "Verb", "GetDocumentPreview");
				ini.SetString("Query", "Filepath", filepath);
				// The Archive key is written only for a non-empty archive; the outFolder and
				// srcPwd arguments are sent as given.
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query", "Archive", archive);
				ini.SetString("Query", "OutFolder", outFolder);
				// A fixed file name is used as the template, so a second preview into the same
				// folder asks for the same name.
				ini.SetString("Query", "OutFileNameTemplate", "Preview.png");
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				// The output is forced to PNG with a fixed pixel type and 96 dpi in both
				// directions; these values are written as literals, not taken from S_Png.
				ini.SetUInt("OutFormat_Png", "PixelType", 50397960u);
				ini.SetInt("OutFormat_Png", "HorResolution", 96);
				ini.SetInt("OutFormat_Png", "VerResolution", 96);
				// The time is taken just before sending, so the attached log covers only the
				// command itself.
				var start = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(rec, rc, start);
				if (rc == 0)
					previewFilepath = ini.GetString("Result", "Filepath", "");
				else
					log?.Error("Get document preview failed: " + rc.GetDescription() + "\n" + filepath);
			}
			finally
			{
				CloseLogRecord(rec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Converts one source to outFileType. Query values are taken from the fields, then merged
		/// with the format save settings, the EditOper_ sections and additionalIni. After sending,
		/// the whole ini is returned through result. It returns RC.ProcessBusy while the executor
		/// is working, without creating a log record.
		/// </summary>
		public RC ConvertFile(FileSource fs, string outFolder, FileType outFileType, out IniFile result, IniFile additionalIni = null)
		{
			result = null;
			if (executorDoing)
				return RC.ProcessBusy;
			var start = DateTime.Now;
			// Uses the size stored in fs when it is positive and asks the file system only
			// otherwise; the text goes only into the log record.
			var fileSize = Func.ByteSize2ShortString(fs.fileSize > 0 ? fs.fileSize : FSExtensions.GetFileSize(fs.filepath));
			var rc = RC.UndefinedError;
			var rec = CreateLogRecord(string.Format("Convert \"{0}\" (file size: {1}) to {2}, out folder: \"{3}\"", FSExtensions.ToTempVariablePath(fs.filepath), fileSize, outFileType, FSExtensions.ToTempVariablePath(outFolder)));
			try
			{
				var ini = new IniFile();
				ini.SetString("Query", "Job", "Query");
				ini.SetString("Query", "Verb", "ConvertFile");
				ini.SetString("Query", "Filepath", fs.filepath);
				// For an archive member, the archive path goes in value 0 of Query/Archive and the
				// duplicate index in value 1.
				if (!fs.archive.IsNullOrEmpty())
				{
					ini.SetString("Query", "Archive", fs.archive);
					ini.SetInt("Query", "Archive", fs.archiveDuplicateIndex, 1);
				}
				// Whitespace or empty ranges are sent as "all", the same rule
				// SaveCommunicatorSetting applies.
				ini.SetString("Query", "PageRange", string.IsNullOrWhiteSpace(pageRange) ? "all" : pageRange);
				ini.SetBool("Query", "RemoveBlankPages", removeBlankPages);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetString("Query", "DstPwd", dstPwd);
				ini.SetBool("Query", "KeepOutputFilesOnAnyError", keepOutputFilesOnAnyError);
				// The flag and the timestamp share one key, flag at index 0 and time at index 1.
				// They are written only when the option is on and the last write time was read;
				// otherwise the key is absent.
				if (keepOriginalDateTime && LongFile.TryGetLastWriteTime(fs.filepath, out var lastWriteTime))
				{
					ini.SetBool("Query", "KeepOriginalDateTime", keepOriginalDateTime);
					ini.SetNullableDateTime("Query", "KeepOriginalDateTime", lastWriteTime, 1);
				}
				ini.SetStringList("Query", "ExtractIncludeMask", extractIncludeMask);
				ini.SetStringList("Query", "ExtractExcludeMask", extractExcludeMask);
				ini.SetInt("Query", "SortAttachments", (int)sortAttachments);
				ini.SetInt("Query", "UnknownAttachmentAction", (int)unknownAttachmentAction);
				ini.SetString("Query", "PlaceholderPath", placeholderPath);
				ini.SetString("Query", "OutFolder", FSExtensions.NormalizePath(outFolder));
				ini.SetInt("Query", "RasterizationResolution", rasterizationResolution);
				ini.SetBool("Query", "UseAntialiasing", useAntialiasing);
				ini.SetInt("Query", "ConvertAttachments", (int)convertAttachments);
				ini.SetBool("Query", "Grayscale", grayscale);
				ini.SetString("Query", "OutFileNameTemplate", outFileNameTemplate);
				ini.SetInt("Query", "ExistingFileActions", (int)existingFileActions);
				// A null saveMetadata is passed on as a null list instead of being turned into an
				// empty one.
				ini.SetIntList("Query", "SaveMetadata", saveMetadata?.Cast<int>().ToList());
				ini.SetBool("Query", "SaveIccProfile", saveIccProfile);
				ini.SetBool("Query", "UseInternalEnginesWheneverPossible", useInternalEnginesWheneverPossible);
				// The demo watermark gets its own section, whose name starts with "EditOper_", the
				// same prefix used to pick sections out of EditOperSettings.
				if (!DemoVersionText.IsNullOrEmpty())
					CreateDemoVersionTextWatermark().Set(ini, "EditOper_666_AddDemoLabel", "");
				// Adds the "FileInfo" section before the output type and OCR values;
				// SaveFileInfoSetting comes from the base class.
				SaveFileInfoSetting(ini, "FileInfo");
				// The target type is written through fileInfo into value 0 of Query/OutFormat.
				ini.SetFileType("Query", "OutFormat", fileInfo, outFileType, 0);
				ini.SetIntList("Query", "OcrLanguages", ocrLanguages.Cast<int>().ToList());
				ini.SetString("Query", "OcrPageRange", OCRPageRange);
				ini.SetInt("Query", "OCRRasterizationResolution", OCRRasterizationResolution);
				ini.SetInt("Query", "OCRTaskNumberLimit", OCRTaskNumberLimit);
				ini.SetBool("Query", "OCRRemoveNoise", OCRRemoveNoise);
				ini.SetBool("Query", "OCRSimdEnabled", OCRSimdEnabled);
				// Only output types that have an entry in ofms can be saved. Any other type
				// returns UnsupportedFileType before anything is sent, and the finally block still
				// closes the log record with UndefinedError.
				if (ofms.TryGetValue(outFileType, out var settings))
					settings.Set(ini, settings.SectionName);
				else
				{
					log?.Error(string.Format("{0} doesn't support for saving\n", outFileType));
					return RC.UnsupportedFileType;
				}
				// For every non-PDF target, the PDF save settings are written into their section
				// as well. The null-conditional call skips this when S_Pdf yields null.
				if (outFileType != FileType.Pdf)
					S_Pdf?.Set(ini, S_Pdf.SectionName);
				// Merges only when EditOperSettings is set and contains at least one EditOper_
				// section, and then only those sections are cloned in.
				var editOpers = EditOperSettings?.GetSectionNames("EditOper_");
				if (!editOpers.IsNullOrEmpty())
					ini.MergeFrom(EditOperSettings.CloneFiltered("EditOper_"), true);
				// additionalIni is merged last, after all settings built above.
				if (additionalIni != null)
					ini.MergeFrom(additionalIni, true);
				rc = SendCommand(ini);
				// result is assigned only after SendCommand returns; on the unsupported-type
				// return or an exception it stays null.
				result = ini;
				AttachLogFromTL(rec, rc, start);
			}
			finally
			{
				CloseLogRecord(rec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Reads the conversion settings from one section into the fields. It also changes the ini
		/// it is given: an Internal_Cnv_Eng text is turned back into SetHelper_ keys and removed.
		/// userPreferences is then rebuilt from those keys. Type casts are not range-checked.
		/// </summary>
		public void LoadConvertSetting(IniFile ini, string section)
		{
			restoreSubfolders = ini.GetBool(section, "RestoreSubfolders", true);
			recurseSubfolders = ini.GetBool(section, "RecurseSubfolders", Def_RecurseSubfolders);
			subfolderExcludeMasks = ini.GetStringList(section, "SubfolderExcludeMasks");
			// The stored int is cast directly, so any number becomes a TreatAttachments value.
			convertAttachments = (TreatAttachments)ini.GetInt(section, "ConvertAttachments", (int)TreatAttachments.Separate);
			grayscale = ini.GetBool(section, "Grayscale");
			existingFileActions = (ExistingFileMode)ini.GetInt(section, "ExistingFileActions", (int)ExistingFileMode.CreateNewFile);

			// An absent list leaves saveMetadata null, which SaveConvertSetting and ConvertFile
			// both pass on as null.
			saveMetadata = ini.GetIntList(section, "SaveMetadata")?.Cast<MetadataType>().ToList();
			saveIccProfile = ini.GetBool(section, "SaveIccProfile");

			// Reads the packed form written by SetEncodedString in SaveConvertSetting.
			dstPwd = ini.GetPackedString(section, "DstPwd");

			keepOutputFilesOnAnyError = ini.GetBool(section, "KeepOutputFilesOnAnyError", true);
			keepOriginalDateTime = ini.GetBool(section, "KeepOriginalDateTime");

			// GetFileTypesList maps the stored names through fileInfo; a null or empty result
			// falls back to the six defaults below.
			outFormats = ini.GetFileTypesList(section, "OutFormats", fileInfo);
			if (outFormats.IsNullOrEmpty())
				outFormats = new List<FileType>(6) { FileType.Jpeg, FileType.Pdf, FileType.Png, FileType.Text, FileType.Tiff, FileType.Bmp };
			outFileNameTemplate = ini.GetString(section, "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}");

			// When the key is absent the existing list is cleared, so the same list object stays
			// in use.
			int[] ocrLang = ini.GetIntList(section, "OcrLanguages")?.ToArray();
			if (ocrLang != null)
				ocrLanguages = ocrLang.Cast<OCRLanguage>().ToList();
			else
				ocrLanguages.Clear();
			OCRPageRange = ini.GetString(section, "OcrPageRange", "all");
			OCRRasterizationResolution = ini.GetInt(section, "OCRRasterizationResolution", 200);
			OCRTaskNumberLimit = ini.GetInt(section, "OCRTaskNumberLimit", 10);
			OCRRemoveNoise = ini.GetBool(section, "OCRRemoveNoise");
			OCRSimdEnabled = ini.GetBool(section, "OCRSimdEnabled", true);

			// Turns the editor text back into keys. First all old SetHelper_ keys are removed,
			// then only lines starting with "SetHelper_" are gathered under a "[section]" header
			// and parsed as an ini. For example, the line SetHelper_Pdf_Png="X","Y" becomes that
			// key with its values. Finally the text key is removed so the conversion runs only
			// once.
			if (ini.HasValue(section, "Internal_Cnv_Eng"))
			{
				var ea = ini.GetKeyNames(section, "SetHelper_");
				if (ea != null)
					foreach (var entry in ea)
						ini.RemoveKey(section, entry);

				var names = ini.GetStringList(section, "Internal_Cnv_Eng");
				var si = "[" + section + "]\n";
				foreach (var _ in names.Where(x => x.StartsWith("SetHelper_")))
					si += _ + "\n";
				ini.MergeFrom(IniFile.FromResource(si), true);
				ini.RemoveKey(section, "Internal_Cnv_Eng");
			}
			// Cleared first, so reloading never keeps pairs from an earlier load.
			userPreferences.Clear();
			var hlpIds = ini.GetKeyNames(section, "SetHelper_");
			if (hlpIds != null)
				foreach (var _ in hlpIds)
				{
					// A key must be longer than 13 characters. "SetHelper_a_b" is exactly 13 and
					// is skipped, while "SetHelper_pdf_png" (17) goes on.
					if (_.Length <= 13)
						continue;
					// Substring(10) drops the ten-character "SetHelper_" prefix, so
					// "SetHelper_pdf_png" gives "pdf_png", split into "pdf" and "png".
					var names = _.Substring(10).Split('_');
					if (names.Length < 2)
						continue;
					// Each part is looked up as the extension of a dummy file "A.<part>"; only a
					// zero result for both parts counts. Keys written by SaveConvertSetting use
					// enum names, so loading them back depends on GetFileType recognising those
					// names.
					if (fileInfo.GetFileType("A." + names[0], out var sourceFileType, false) == 0 &&
						fileInfo.GetFileType("A." + names[1], out var outFileType, false) == 0)
					{
						var preferredHelpers = new List<HelperId>();
						int i = 0;
						// Reads indexed values 0, 1, 2… until the first empty one. Names that do
						// not parse as HelperId are skipped, but they do not stop the loop.
						while (true)
						{
							var s = ini.GetString(section, _, "", i);
							if (string.IsNullOrEmpty(s))
								break;
							var h_id = s.ToEnumOrDefault(HelperId.Unknown, true);
							if (h_id != HelperId.Unknown)
								preferredHelpers.Add(h_id);
							i++;
						}
						// A pair with no recognised helper is not added. If two keys resolve to
						// the same pair, only the first is kept.
						if (preferredHelpers.Count > 0)
						{
							var uit = new Tuple<FileType, FileType>(sourceFileType, outFileType);
							if (!userPreferences.ContainsKey(uit))
								userPreferences.Add(uit, preferredHelpers);
						}
					}
				}
		}

		/// <summary>
		/// Writes the same conversion settings LoadConvertSetting reads. The password is encoded,
		/// and each helper preference becomes a SetHelper_&lt;source&gt;_&lt;target&gt; key with
		/// one indexed value per helper, in list order.
		/// </summary>
		public void SaveConvertSetting(IniFile ini, string section)
		{
			ini.SetInt(section, "ConvertAttachments", (int)convertAttachments);
			ini.SetInt(section, "ExistingFileActions", (int)existingFileActions);
			ini.SetEncodedString(section, "DstPwd", dstPwd);
			ini.SetBool(section, "KeepOutputFilesOnAnyError", keepOutputFilesOnAnyError);

			ini.SetBool(section, "KeepOriginalDateTime", keepOriginalDateTime);

			ini.SetBool(section, "RecurseSubfolders", recurseSubfolders);
			ini.SetStringList(section, "SubfolderExcludeMasks", subfolderExcludeMasks);
			ini.SetBool(section, "RestoreSubfolders", restoreSubfolders);
			ini.SetBool(section, "Grayscale", grayscale);

			ini.SetIntList(section, "SaveMetadata", saveMetadata?.Cast<int>().ToList());
			ini.SetBool(section, "SaveIccProfile", saveIccProfile);

			ini.SetFileTypesList(section, "OutFormats", fileInfo, outFormats);
			ini.SetString(section, "OutFileNameTemplate", outFileNameTemplate);

			ini.SetIntList(section, "OcrLanguages", ocrLanguages.Cast<int>().ToList());
			ini.SetString(section, "OcrPageRange", OCRPageRange);
			ini.SetInt(section, "OCRRasterizationResolution", OCRRasterizationResolution);
			ini.SetInt(section, "OCRTaskNumberLimit", OCRTaskNumberLimit);
			ini.SetBool(section, "OCRRemoveNoise", OCRRemoveNoise);
			ini.SetBool(section, "OCRSimdEnabled", OCRSimdEnabled);

			// Key names use the FileType enum names, e.g. SetHelper_Pdf_Png, with helper names at
			// indexes 0, 1, …
			foreach (var _ in userPreferences)
				for (int i = 0; i < _.Value.Count; i++)
					ini.SetString(section, $"SetHelper_{_.Key.Item1}_{_.Key.Item2}", Enum.GetName(typeof(HelperId), _.Value[i]), i);
		}

		/// <summary>
		/// Copies the helper preferences into the "ConvertSettings" section in the same key format
		/// SaveConvertSetting uses. OnFillLoadingSettings calls it last.
		/// </summary>
		protected void OnFillConvertSettings(IniFile ini)
		{
			if (!userPreferences.IsNullOrEmpty())
				foreach (var _ in userPreferences)
					for (int i = 0; i < _.Value.Count; i++)
						ini.SetString("ConvertSettings", $"SetHelper_{_.Key.Item1}_{_.Key.Item2}", Enum.GetName(typeof(HelperId), _.Value[i]), i);
		}

		/// <summary>
		/// Calls the base first, then writes all loading options into the "LoadingSettings" section
		/// under prefixed keys (CAD., DOC., XLS., TEXT. and so on). These names differ from the
		/// sections used by LoadAdditionalSettings, such as "CADLib" and "EXCEL".
		/// </summary>
		protected override void OnFillLoadingSettings(IniFile ini)
		{
			base.OnFillLoadingSettings(ini);

			ini.SetString("LoadingSettings", "CAD.WorksheetName", cad_worksheetName);
			ini.SetBool("LoadingSettings", "CAD.SplitWorksheets", cad_splitWorksheets);
			ini.SetInt("LoadingSettings", "CAD.PrintModelView", (int)cad_printModelView);
			ini.SetBool("LoadingSettings", "CAD.SkipLayersWithoutPlotEnabledFlag", cad_skipLayersWithoutPlotEnabledFlag);
			ini.SetBool("LoadingSettings", "CAD.FontsToBold", cad_fontsToBold);
			// Page sizes and margins write themselves through their own helpers, given a section
			// and a key prefix.
			cad_paperSizeLimit.SetToIni(ini, "LoadingSettings", "CAD.PaperSizeLimit");
			ini.SetInt("LoadingSettings", "CAD.DefaultLineWeight", cad_defaultLineWeight);
			ini.SetInt("LoadingSettings", "CAD.DisplayLineWeight", (int)cad_displayLineWeight);

			cad_PageMargins.Set(ini, "LoadingSettings", "CAD.Page");

			ini.SetBool("LoadingSettings", "DOC.UpdateFields", doc_updateFields);
			ini.SetInt("LoadingSettings", "DOC.MarkupMode", (int)doc_markupMode);
			ini.SetInt("LoadingSettings", "DOC.ExportCreateBookmarks", (int)doc_exportCreateBookmarks);
			ini.SetBool("LoadingSettings", "DOC.HideRevisions", doc_hideRevisions);
			ini.SetBool("LoadingSettings", "DOC.SkipComments", doc_skipComments);
			ini.SetBool("LoadingSettings", "DOC.EnableMacros", doc_enableMacros);
			ini.SetBool("LoadingSettings", "DOC.DownscaleShapesToPageSize", doc_DownscaleShapesToPageSize);
			ini.SetBool("LoadingSettings", "DOC.MailMerge", doc_MailMerge);
			ini.SetString("LoadingSettings", "DOC.MailMergeDataSource", doc_MailMergeDataSource);

			ini.SetStringList("LoadingSettings", "XLS.WorksheetNames", excel_worksheetNames);
			ini.SetBool("LoadingSettings", "XLS.SplitWorksheets", excel_splitWorksheets);
			ini.SetBool("LoadingSettings", "XLS.HideMainWnd", excel_hideMainWnd);
			ini.SetInt("LoadingSettings", "XLS.ExportScaleMode", (int)excel_exportScaleMode);
			ini.SetInt("LoadingSettings", "XLS.ExportZoomPercent", excel_exportZoomPercent);
			ini.SetBool("LoadingSettings", "XLS.PrintHeadings", excel_PrintHeadings);
			ini.SetInt("LoadingSettings", "XLS.PrintComments", (int)excel_PrintComments);
			ini.SetInt("LoadingSettings", "XLS.ExportPageOrientation", (int)excel_ExportPageOrientation);
			ini.SetBool("LoadingSettings", "XLS.Gridlines", excel_GridLines);

			ini.SetString("LoadingSettings", "CSV.Separator", csv_Separator);
			ini.SetBool("LoadingSettings", "CSV.AutoFitColumns", csv_AutoFitColumns);

			ini.SetInt("LoadingSettings", "PPT.PrintOutputType", (int)ppt_PrintOutputType);

			msg_PageMargins.Set(ini, "LoadingSettings", "MSG.Page");
			ini.SetBool("LoadingSettings", "MSG.KeepHeader", msg_keepHeader);

			ini.SetInt("LoadingSettings", "Visio.PauseAfterLoadingFile", visio_PauseAfterLoadingFile);

			ini.SetBool("LoadingSettings", "PDF.DrawAnnotations", pdf_DrawAnnotations);
			ini.SetString("LoadingSettings", "PDF.PortfolioFilesSorting", pdf_PortfolioFilesSorting);
			pdf_FromHtmlPageSize.SetToIni(ini, "LoadingSettings", "PDF.FromHtmlPageSize");
			pdf_FromMailPageSize.SetToIni(ini, "LoadingSettings", "PDF.FromMailPageSize");
			ini.SetBool("LoadingSettings", "PDF.UpdateCertificateIcon", pdf_UpdateCertificateIcon);
			ini.SetBool("LoadingSettings", "PDF.LoadImageAsJPEG", pdf_LoadImageAsJPEG);
			ini.SetInt("LoadingSettings", "PDF.LoadImageAsJPEGQuality", pdf_LoadImageAsJPEGQuality);

			// The font uses "TEXT." as its key prefix here but an empty prefix inside
			// "TextRender".
			txt_Font.Set(ini, "LoadingSettings", "TEXT.");
			ini.SetInt("LoadingSettings", "TEXT.CodePage", txt_CodePage);
			ini.SetDecimal("LoadingSettings", "TEXT.LineSpacing", txt_LineSpacing);
			txt_PaperSize.SetToIni(ini, "LoadingSettings", "TEXT.PaperSize");

			txt_PageMargins.Set(ini, "LoadingSettings", "TEXT.Page");

			ini.SetInt("LoadingSettings", "PCL.LinesPerPage", pcl_LinesPerPage);
			ini.SetBool("LoadingSettings", "PCL.DetectPLTFileDimension", pcl_DetectPLTFileDimension);

			ini.SetInt("LoadingSettings", "ZPL.dpmm", zpl_dpmm);
			ini.SetDecimal("LoadingSettings", "ZPL.Width", zpl_Width);
			ini.SetDecimal("LoadingSettings", "ZPL.Height", zpl_Height);
			ini.SetString("LoadingSettings", "ZPL.ProxyHost", zpl_ProxyHost);
			ini.SetInt("LoadingSettings", "ZPL.ProxyPort", zpl_ProxyPort);
			ini.SetInt("LoadingSettings", "ZPL.MaxLabelsPerRequest", zpl_MaxLabelsPerRequest);

			ini.SetInt("LoadingSettings", "HTML.CodePage", html_CodePage);
			html_PageMargins.Set(ini, "LoadingSettings", "HTML.Page");
			ini.SetDecimal("LoadingSettings", "HTML.ZoomLevel", html_ZoomLevel);
			ini.SetInt("LoadingSettings", "HTML.AutoFitX", (int)html_AutoFitX);
			ini.SetInt("LoadingSettings", "HTML.AutoFitY", (int)html_AutoFitY);
			ini.SetBool("LoadingSettings", "HTML.AllowProprietaryMediaFormats", html_AllowProprietaryMediaFormats);

			ini.SetInt("LoadingSettings", "ImageRaster.ColorProfileAction", (int)imageRaster_colorProfileAction);
			ini.SetString("LoadingSettings", "ImageRaster.IccProfilePath", imageRaster_IccProfilePath);

			// SkipRepeatedPages and CorruptFileAction are sent here, not in the Query section
			// built by ConvertFile.
			ini.SetBool("LoadingSettings", "SkipRepeatedPages", skipRepeatedPages);
			ini.SetInt("LoadingSettings", "CorruptFileAction", (int)corruptFileAction);

			// Runs last, so the helper preferences go into the same ini after all loading
			// settings.
			OnFillConvertSettings(ini);
		}

		/// <summary>
		/// Calls the base first, then reads the general processing settings from the given section,
		/// using the same defaults as the field initialisers. iniFileReadenOk is only passed on to
		/// the base.
		/// </summary>
		public override void LoadCommunicatorSetting(IniFile ini, string section, bool iniFileReadenOk)
		{
			base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);

			rasterizationResolution = ini.GetInt(section, "RasterizationResolution", 300);
			useAntialiasing = ini.GetBool(section, "UseAntialiasing", true);
			pageRange = ini.GetString(section, "PageRange", "all");

			skipRepeatedPages = ini.GetBool(section, "SkipRepeatedPages");
			removeBlankPages = ini.GetBool(section, "RemoveBlankPages");

			corruptFileAction = (CorruptFileAction)ini.GetInt(section, "CorruptFileAction", (int)CorruptFileAction.TryToProcess);

			// Reads the packed form written by SetEncodedStringList in SaveCommunicatorSetting.
			srcPwd = ini.GetPackedStringList(section, "SrcPwd");

			// A missing include mask becomes a one-entry "*.*" list; a missing exclude mask stays
			// null.
			extractIncludeMask = ini.GetStringList(section, "ExtractIncludeMask", new List<string>() { "*.*" });
			extractExcludeMask = ini.GetStringList(section, "ExtractExcludeMask");
			sortAttachments = (SortAttachments)ini.GetInt(section, "SortAttachments", (int)SortAttachments.Name);
			// Falls back to UnknownAttachmentAction.Ignore, though the field itself starts at the
			// enum's zero value before any load.
			unknownAttachmentAction = (UnknownAttachmentAction)ini.GetInt(section, "UnknownAttachmentAction", (int)UnknownAttachmentAction.Ignore);
			placeholderPath = ini.GetString(section, "PlaceholderPath", "Filename");

			killHangingProcesses = ini.GetBool(section, "KillHangingProcesses", true);
			useInternalEnginesWheneverPossible = ini.GetBool(section, "UseInternalEnginesWheneverPossible");
		}

		/// <summary>
		/// Mirror of LoadCommunicatorSetting. It calls the base first and writes blank page ranges
		/// as "all".
		/// </summary>
		public override void SaveCommunicatorSetting(IniFile ini, string section)
		{
			base.SaveCommunicatorSetting(ini, section);

			ini.SetInt(section, "RasterizationResolution", rasterizationResolution);
			ini.SetBool(section, "UseAntialiasing", useAntialiasing);
			ini.SetString(section, "PageRange", string.IsNullOrWhiteSpace(pageRange) ? "all" : pageRange);

			ini.SetBool(section, "SkipRepeatedPages", skipRepeatedPages);
			ini.SetBool(section, "RemoveBlankPages", removeBlankPages);

			ini.SetInt(section, "CorruptFileAction", (int)corruptFileAction);

			ini.SetEncodedStringList(section, "SrcPwd", srcPwd);

			ini.SetStringList(section, "ExtractIncludeMask", extractIncludeMask);
			ini.SetStringList(section, "ExtractExcludeMask", extractExcludeMask);
			ini.SetInt(section, "SortAttachments", (int)sortAttachments);
			ini.SetInt(section, "UnknownAttachmentAction", (int)unknownAttachmentAction);
			ini.SetString(section, "PlaceholderPath", placeholderPath);

			ini.SetBool(section, "KillHangingProcesses", killHangingProcesses);
			ini.SetBool(section, "UseInternalEnginesWheneverPossible", useInternalEnginesWheneverPossible);
		}

		/// <summary>
		/// Reads the per-format loading options from fixed sections (CADLib, WORD, EXCEL, CSV, PPT,
		/// MSG, Visio, Format.PDF, TextRender, PCL, ZPL, Format.HTML, ImageRaster), plus the two
		/// post-processing actions. The defaults match the field initialisers and the editor items
		/// in Set_FormatLoadingSettings_PIL.
		/// </summary>
		public virtual void LoadAdditionalSettings(IniFile ini)
		{
			cad_worksheetName = ini.GetString("CADLib", "WorksheetName", "*all*");
			cad_splitWorksheets = ini.GetBool("CADLib", "SplitWorksheets", false);
			cad_printModelView = (CadPrintModelView)ini.GetInt("CADLib", "PrintModelView", (int)CadPrintModelView.Print);
			cad_skipLayersWithoutPlotEnabledFlag = ini.GetBool("CADLib", "SkipLayersWithoutPlotEnabledFlag", false);
			cad_fontsToBold = ini.GetBool("CADLib", "FontsToBold", false);
			cad_tryUseSHXFonts = ini.GetBool("CADLib", "TryUseSHXFonts", true);
			cad_SHXFontFolders = ini.GetStringList("CADLib", "SHXFontFolders");
			// FromIni falls back to "A3" when the key is missing, the same fallback the paper-size
			// picker uses.
			cad_paperSizeLimit = PageSize.FromIni(ini, "CADLib", "PaperSizeLimit", "A3");
			cad_defaultLineWeight = ini.GetInt("CADLib", "DefaultLineWeight", -1);
			cad_displayLineWeight = (CadDisplayLineWeight)ini.GetInt("CADLib", "DisplayLineWeight", (int)CadDisplayLineWeight.AsInDocument);
			// Margins are read through the "Page" key with zero defaults; the same key is passed
			// to Set in SaveAdditionalSettings.
			cad_PageMargins.Get(ini, "CADLib", "Page", 0M, 0M, 0M, 0M);

			doc_updateFields = ini.GetBool("WORD", "UpdateFields", false);
			doc_markupMode = (DOCMarkupMode)ini.GetInt("WORD", "MarkupMode", (int)DOCMarkupMode.AsIs);
			doc_exportCreateBookmarks = (DOCExportCreateBookmarks)ini.GetInt("WORD", "ExportCreateBookmarks", (int)DOCExportCreateBookmarks.ExportCreateWordBookmarks);
			doc_hideRevisions = ini.GetBool("WORD", "HideRevisions", false);
			doc_skipComments = ini.GetBool("WORD", "SkipComments", false);
			doc_enableMacros = ini.GetBool("WORD", "EnableMacros", false);
			doc_DownscaleShapesToPageSize = ini.GetBool("WORD", "DownscaleShapesToPageSize", false);
			doc_MailMerge = ini.GetBool("WORD", "MailMerge", false);
			doc_MailMergeDataSource = ini.GetString("WORD", "MailMergeDataSource", "");

			excel_worksheetNames = ini.GetStringList("EXCEL", "WorksheetNames", new List<string> { "*all*" });
			excel_splitWorksheets = ini.GetBool("EXCEL", "SplitWorksheets", false);
			excel_hideMainWnd = ini.GetBool("EXCEL", "HideMainWnd", true);
			excel_exportScaleMode = (ScaleMode)ini.GetInt("EXCEL", "ExportScaleMode", (int)ScaleMode.AsIs);
			excel_exportZoomPercent = ini.GetInt("EXCEL", "ExportZoomPercent", 100);
			excel_PrintHeadings = ini.GetBool("EXCEL", "PrintHeadings", false);
			excel_PrintComments = (XlsPrintCommentsLocation)ini.GetInt("EXCEL", "PrintComments", (int)XlsPrintCommentsLocation.PrintSheetEnd);
			excel_ExportPageOrientation = (PageOrientation)ini.GetInt("EXCEL", "ExportPageOrientation", (int)PageOrientation.AsInDocument);
			excel_GridLines = ini.GetBool("EXCEL", "GridLines", false);

			csv_Separator = ini.GetString("CSV", "Separator", ";");
			csv_AutoFitColumns = ini.GetBool("CSV", "AutoFitColumns", true);

			ppt_PrintOutputType = (PptPrintOutputType)ini.GetInt("PPT", "PrintOutputType", (int)PptPrintOutputType.ppPrintOutputSlides);

			msg_PageMargins.Get(ini, "MSG", "Page", 20M, 20M, 20M, 20M);
			msg_keepHeader = ini.GetBool("MSG", "KeepHeader", true);

			visio_PauseAfterLoadingFile = ini.GetInt("Visio", "PauseAfterLoadingFile", 3);

			pdf_DrawAnnotations = ini.GetBool("Format.PDF", "DrawAnnotations", true);
			// A null fallback keeps the field null when no sorting is stored; the picker shows
			// that as "Unsorted".
			pdf_PortfolioFilesSorting = ini.GetString("Format.PDF", "PortfolioFilesSorting", null);
			pdf_FromHtmlPageSize = PageSize.FromIni(ini, "Format.PDF", "FromHtmlPageSize", "Default");
			pdf_FromMailPageSize = PageSize.FromIni(ini, "Format.PDF", "FromMailPageSize", "Default");
			pdf_UpdateCertificateIcon = ini.GetBool("Format.PDF", "UpdateCertificateIcon", false);
			pdf_LoadImageAsJPEG = ini.GetBool("Format.PDF", "LoadImageAsJPEG", false);
			pdf_LoadImageAsJPEGQuality = ini.GetInt("Format.PDF", "LoadImageAsJPEGQuality", 75);

			// The font is filled in place from "TextRender" with an empty key prefix rather than
			// being replaced.
			txt_Font.Get(in ini, "TextRender", "");
			txt_CodePage = ini.GetInt("TextRender", "CodePage", -1);
			txt_LineSpacing = ini.GetDecimal("TextRender", "LineSpacing", 0.15M);
			txt_PaperSize = PageSize.FromIni(ini, "TextRender", "PaperSize", "A4");
			txt_PageMargins.Get(ini, "TextRender", "Page", 20M, 20M, 20M, 20M);

			pcl_LinesPerPage = ini.GetInt("PCL", "PCL.LinesPerPage", -1);
			pcl_DetectPLTFileDimension = ini.GetBool("PCL", "PCL.DetectPLTFileDimension", true);

			zpl_dpmm = ini.GetInt("ZPL", "Dpmm", 8);
			zpl_Width = ini.GetDecimal("ZPL", "Width", 4M);
			zpl_Height = ini.GetDecimal("ZPL", "Height", 6M);
			zpl_ProxyHost = ini.GetString("ZPL", "ProxyHost", "");
			zpl_ProxyPort = ini.GetInt("ZPL", "ProxyPort", 0);
			zpl_MaxLabelsPerRequest = ini.GetInt("ZPL", "MaxLabelsPerRequest", 30);

			html_CodePage = ini.GetInt("Format.HTML", "CodePage", -1);
			html_PageMargins.Get(ini, "Format.HTML", "Page", 0M, 0M, 0M, 0M);
			html_ZoomLevel = ini.GetDecimal("Format.HTML", "ZoomLevel", 0M);
			html_AutoFitX = (HtmlToPdfAutoFitMode)ini.GetInt("Format.HTML", "AutoFitX", (int)HtmlToPdfAutoFitMode.ShrinkToFit);
			html_AutoFitY = (HtmlToPdfAutoFitMode)ini.GetInt("Format.HTML", "AutoFitY", (int)HtmlToPdfAutoFitMode.None);
			html_AllowProprietaryMediaFormats = ini.GetBool("Format.HTML", "AllowProprietaryMediaFormats", true);

			imageRaster_colorProfileAction = (ColorProfileAction)ini.GetInt("ImageRaster", "ColorProfileAction", (int)ColorProfileAction.ApplyEmbeddedProfile);
			imageRaster_IccProfilePath = ini.GetString("ImageRaster", "IccProfilePath", "");

			// Each post-process action reads its own section, so changing those section names
			// breaks the round trip with SaveAdditionalSettings.
			passedFilesAction.Get(ini, "PassedFilesAction");
			failedFilesAction.Get(ini, "FailedFilesAction");
		}

		/// <summary>
		/// Mirror of LoadAdditionalSettings. It writes every field back to the same section and key
		/// it was read from, so a load followed by a save keeps all values.
		/// </summary>
		public virtual void SaveAdditionalSettings(IniFile ini)
		{
			ini.SetString("CADLib", "WorksheetName", cad_worksheetName);
			ini.SetBool("CADLib", "SplitWorksheets", cad_splitWorksheets);
			ini.SetInt("CADLib", "PrintModelView", (int)cad_printModelView);
			ini.SetBool("CADLib", "SkipLayersWithoutPlotEnabledFlag", cad_skipLayersWithoutPlotEnabledFlag);
			ini.SetBool("CADLib", "FontsToBold", cad_fontsToBold);
			ini.SetBool("CADLib", "TryUseSHXFonts", cad_tryUseSHXFonts);
			// A null folder list is written as one empty entry, which the folder picker also uses
			// as its starting value.
			ini.SetStringList("CADLib", "SHXFontFolders", cad_SHXFontFolders ?? new List<string> { "" });
			cad_paperSizeLimit.SetToIni(ini, "CADLib", "PaperSizeLimit");
			ini.SetInt("CADLib", "DefaultLineWeight", cad_defaultLineWeight);
			ini.SetInt("CADLib", "DisplayLineWeight", (int)cad_displayLineWeight);
			cad_PageMargins.Set(ini, "CADLib", "Page");

			ini.SetBool("WORD", "UpdateFields", doc_updateFields);
			ini.SetInt("WORD", "MarkupMode", (int)doc_markupMode);
			ini.SetInt("WORD", "ExportCreateBookmarks", (int)doc_exportCreateBookmarks);
			ini.SetBool("WORD", "HideRevisions", doc_hideRevisions);
			ini.SetBool("WORD", "SkipComments", doc_skipComments);
			ini.SetBool("WORD", "EnableMacros", doc_enableMacros);
			ini.SetBool("WORD", "DownscaleShapesToPageSize", doc_DownscaleShapesToPageSize);
			ini.SetBool("WORD", "MailMerge", doc_MailMerge);
			ini.SetString("WORD", "MailMergeDataSource", doc_MailMergeDataSource);

			ini.SetStringList("EXCEL", "WorksheetNames", excel_worksheetNames);
			ini.SetBool("EXCEL", "SplitWorksheets", excel_splitWorksheets);
			ini.SetBool("EXCEL", "HideMainWnd", excel_hideMainWnd);
			ini.SetInt("EXCEL", "ExportScaleMode", (int)excel_exportScaleMode);
			ini.SetInt("EXCEL", "ExportZoomPercent", excel_exportZoomPercent);
			ini.SetBool("EXCEL", "PrintHeadings", excel_PrintHeadings);
			ini.SetInt("EXCEL", "PrintComments", (int)excel_PrintComments);
			ini.SetInt("EXCEL", "ExportPageOrientation", (int)excel_ExportPageOrientation);
			ini.SetBool("EXCEL", "GridLines", excel_GridLines);

			ini.SetString("CSV", "Separator", csv_Separator);
			ini.SetBool("CSV", "AutoFitColumns", csv_AutoFitColumns);

			ini.SetInt("PPT", "PrintOutputType", (int)ppt_PrintOutputType);

			msg_PageMargins.Set(ini, "MSG", "Page");
			ini.SetBool("MSG", "KeepHeader", msg_keepHeader);

			ini.SetInt("Visio", "PauseAfterLoadingFile", visio_PauseAfterLoadingFile);

			ini.SetBool("Format.PDF", "DrawAnnotations", pdf_DrawAnnotations);
			pdf_FromHtmlPageSize.SetToIni(ini, "Format.PDF", "FromHtmlPageSize");
			pdf_FromMailPageSize.SetToIni(ini, "Format.PDF", "FromMailPageSize");
			ini.SetString("Format.PDF", "PortfolioFilesSorting", pdf_PortfolioFilesSorting);
			ini.SetBool("Format.PDF", "UpdateCertificateIcon", pdf_UpdateCertificateIcon);
			ini.SetBool("Format.PDF", "LoadImageAsJPEG", pdf_LoadImageAsJPEG);
			ini.SetInt("Format.PDF", "LoadImageAsJPEGQuality", pdf_LoadImageAsJPEGQuality);

			txt_Font.Set(ini, "TextRender", "");
			ini.SetInt("TextRender", "CodePage", txt_CodePage);
			ini.SetDecimal("TextRender", "LineSpacing", txt_LineSpacing);
			txt_PaperSize.SetToIni(ini, "TextRender", "PaperSize");
			txt_PageMargins.Set(ini, "TextRender", "Page");

			ini.SetInt("PCL", "PCL.LinesPerPage", pcl_LinesPerPage);
			ini.SetBool("PCL", "PCL.DetectPLTFileDimension", pcl_DetectPLTFileDimension);

			ini.SetInt("ZPL", "Dpmm", zpl_dpmm);
			ini.SetDecimal("ZPL", "Width", zpl_Width);
			ini.SetDecimal("ZPL", "Height", zpl_Height);
			ini.SetString("ZPL", "ProxyHost", zpl_ProxyHost);
			ini.SetInt("ZPL", "ProxyPort", zpl_ProxyPort);
			ini.SetInt("ZPL", "MaxLabelsPerRequest", zpl_MaxLabelsPerRequest);

			ini.SetInt("Format.HTML", "CodePage", html_CodePage);
			html_PageMargins.Set(ini, "Format.HTML", "Page");
			ini.SetDecimal("Format.HTML", "ZoomLevel", html_ZoomLevel);
			ini.SetInt("Format.HTML", "AutoFitX", (int)html_AutoFitX);
			ini.SetInt("Format.HTML", "AutoFitY", (int)html_AutoFitY);
			ini.SetBool("Format.HTML", "AllowProprietaryMediaFormats", html_AllowProprietaryMediaFormats);

			ini.SetInt("ImageRaster", "ColorProfileAction", (int)imageRaster_colorProfileAction);
			ini.SetString("ImageRaster", "IccProfilePath", imageRaster_IccProfilePath);

			passedFilesAction.Set(ini, "PassedFilesAction");
			failedFilesAction.Set(ini, "FailedFilesAction");
		}

		/// <summary>
		/// Builds the demo watermark that ConvertFile adds when DemoVersionText is set. The text
		/// template is DemoVersionText and it appears only on DemoVersionText_DefPageRange. The
		/// label is rotated 90 degrees counterclockwise with a font size of 1.75 in percent units,
		/// and it links to DemoVersionLink or to an empty url. It is marked as not for printing.
		/// </summary>
		public virtual Tp_TextWatermark CreateDemoVersionTextWatermark()
		{
			return new Tp_TextWatermark
			{
				enabled = true,
				forPrinting = false,
				pageRange = DemoVersionText_DefPageRange,
				template = DemoVersionText,
				font = new Tp_Font
				{
					family = "Arial",
					size = 1.75M,
					color = 0xFF081040u,
					sizeUnit = Unit.Percent
				},
				horPos = Utils.Position.super,
				verPos = Utils.Position.super,
				horOffset = -0.75M,
				verOffset = -60.0M,
				rotationAngle = 90,
				rotationClockwise = false,
				backgroundColor = 0x30FFFFFFu,
				url = DemoVersionLink ?? ""
			};
		}

		// Стоит только умирающему Task processor'у
		protected override void OnExecutorUnexpectedEnd()
		{
			// Only acts when killHangingProcesses is set, which LoadCommunicatorSetting turns on
			// by default.
			if (killHangingProcesses) KnownAppsCleaner.KillAll(log);
		}

		/// <summary>
		/// Sends a one-key query that sets Interface/DbgDumpScript to the flag; the result of
		/// SendCommand is ignored.
		/// </summary>
		public void DbgDumpScript(bool flag = true)
		{
			var ini = new IniFile();
			ini.SetBool("Interface", "DbgDumpScript", flag);
			SendCommand(ini);
		}

		/// <summary>
		/// Only marks the given ini by setting Query/CloseAfterJob; nothing is sent. It must be
		/// called before that ini is passed to a send, and Query is the section ConvertFile and
		/// GetDocumentPreview build.
		/// </summary>
		public void CloseAfterJob(IniFile ini)
		{
			ini.SetBool("Query", "CloseAfterJob", true);
		}
	}
}
