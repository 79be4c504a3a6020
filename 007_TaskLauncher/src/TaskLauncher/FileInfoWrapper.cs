/*
 * Answers document-information queries passed in as IniFile objects: page count, page colors, page
 * sizes, non-empty pages, pages with barcodes, color/gray page counts and embedded files. Most
 * query methods read Filepath, PageRange (default "all") and SrcPwd from the Query section, fill a
 * GetInfo_DataExchange and hand it to tlc.tpImpl.GetDocInfo or GetFileInfo. On success they wipe
 * the caller's ini, write a Result section into it and return its text through result. Formats
 * that the helpers cannot read directly are first converted by Convert2PDF_TIFF to a temporary PDF
 * or TIFF, and the parent folder of that file is deleted afterwards. Exceptions from the helpers
 * become RC.InternalError, and in most methods the exception message is appended to errorDetails.
 */
using CaldaZa;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using TaskProcessor.Communicator;
using Utils;
using static Utils.Archive;

namespace TaskLauncher
{
	internal partial class FileInfoWrapper
	{
		/// <summary>
		/// Shared singleton that supplies the logger, console, file-type detection, the task
		/// processor and the temp folder used by every method here.
		/// </summary>
		private readonly TLCore tlc = TLCore.Instance;
		private readonly TPLog log;
		private Dictionary<FileType, List<HelperId>> formatsAndHelpers_GetPagesCount;

		internal FileInfoWrapper()
		{
			// The log is cached from the singleton once, so it stays tied to whatever logger the
			// singleton held when this wrapper was built.
			log = tlc.log;
		}

		// Operations

		internal int FastGetPagesCount(string filepath)
		{
			// Builds a throwaway query with the exact-but-slow option turned off, so GetPageCount
			// takes its fast helper path and never forces a conversion just to count pages.
			IniFile par = new IniFile();
			par.SetString("Query", "Filepath", filepath);
			par.SetString("Query", "Verb", "PagesCount");
			par.SetBool("Query", "PagesNumber_ExactButSlowly", false);

			string sResult = ""; string errorDetails = "";
			if(GetPageCount(par, ref sResult, ref errorDetails) == RC.Ok)
			{
				// On success GetPageCount returns the rewritten ini as text, so it is parsed back
				// here to read Result/PagesCount; a parse failure or any non-Ok code gives -1.
				if(par.LoadFromResource(sResult))
				{
					return par.GetInt("Result", "PagesCount", -1);
				}
			}
			return -1;
		}

		internal int GetAttachmentsCount(string filepath, IniFile ini)
		{
			// Uses the embedded-files listing mode and counts the entries. The caller's ini
			// supplies both the job settings and the SrcPwd passwords, and it is not cleared here.
			var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = ITaskProc.EGetInfoMode.GetEmbeddedFilesList, sFile = filepath };
			// task params
			dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));
			int retVal = -1;
			try
			{
				var rc = tlc.tpImpl.GetDocInfo(ref dx);
				if(rc == RC.Ok)
				{
					retVal = dx.saEmbeddedFilesList.Count;
				}
			}
			catch(Exception ex) { log.Error(ex.ToString()); }
			// Stays -1 when the helper returns a non-Ok code or throws; a thrown exception is only
			// logged and not passed on to the caller.
			return retVal;
		}

		internal RC GetPageCount(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetPages;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			// A missing file path fails at once, before any detection work, and leaves result
			// untouched.
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			RC retcode = RC.InternalError;
			string sPageRange = ini.GetString("Query", "PageRange", "all");
			int pages = -1;
			FileType sd;
			// The return code of type detection is ignored, so sd is used exactly as GetFileType
			// leaves it.
			tlc.fileInfo.GetFileType(sFile, out sd, false);
			bool exactButSlowly = ini.GetBool("Query", "PagesNumber_ExactButSlowly", false);
			bool considerEmbeddedFiles = ini.GetBool("Query", "PagesNumber_ConsiderEmbeddedFiles", false);
			// Counting pages inside attachments needs the conversion route, which is the only
			// route that passes considerEmbeddedFiles on, so it forces the slow path.
			if(considerEmbeddedFiles)
			{
				exactButSlowly = true;
			}

			if(!FilesInfo.CanBeMultipage(sd))
			{
				// Formats that cannot hold more than one page are not sent to any helper; the
				// count comes from the requested range measured against a single page.
				pages = Logging.RangeParser.CountPages(sPageRange, 1);
				retcode = RC.Ok;
			}
			else
			{
				if(!FormatsAndHelpers_GetPagesCount.ContainsKey(sd))
				{
					// A multi-page type that has no page-count helpers configured is rejected
					// rather than guessed.
					return RC.InvalidParameter;
				}
				var hids = FormatsAndHelpers_GetPagesCount[sd];
				Dictionary<FileType, List<HelperId>> formatHelperConfig = null;
				// For non-PDF files the slow path is taken only if PageSizesProvider is among this
				// type's helpers. A PDF needs conversion only when its attachments must be
				// counted, because plain PDFs are read directly. Either way, the slow path leaves
				// PageSizesProvider as the only helper tried.
				if(exactButSlowly && (sd != FileType.Pdf ? hids.Contains(PageSizesProvider) : considerEmbeddedFiles))
				{
					hids = new List<HelperId> { PageSizesProvider };
				}
				else if(HelperListWrapper.Get(ref ini, "FileInfo", "SetPagesCountHelper_", tlc.fileInfo, out formatHelperConfig) && formatHelperConfig.ContainsKey(sd))
				{
					// Copies the list so that the reordering does not change the shared per-format
					// map.
					hids = new List<HelperId>(hids);
					var i = 0;
					// Configured helpers that exist in the list move to the front in configured
					// order, and the unlisted ones are then dropped. Example: hids [A,B,C] with
					// config [C,X,A] gives [C,A,B] with i=2, then RemoveRange trims it to [C,A].
					// If nothing matches, i stays 0 and the list is kept as is.
					foreach(var hid in formatHelperConfig[sd])
					{
						if(hids.IndexOf(hid) != -1)
						{
							hids.Remove(hid);
							hids.Insert(i++, hid);
						}
					}
					if(i > 0)
					{
						hids.RemoveRange(i, hids.Count - i);
					}
				}

				var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = mode, sFile = sFile, sPageRange = sPageRange };
				// task params
				dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));

				tlc.con.Print($"Processing: {sFile}\n");
				// Helpers are tried in order and the first Ok wins. A failing helper just moves
				// on, so retcode holds the last failure, and an empty list leaves it at
				// InternalError. A thrown exception stops the whole loop.
				foreach(var hid in hids)
				{
					if(hid == PageSizesProvider)
					{
						retcode = TryGetPagesCountViaPDF(sFile, sPageRange, considerEmbeddedFiles, ini, ref errorDetails, out pages);
						if(retcode == RC.Ok)
						{
							break;
						}
					}
					else
					{
						// HelperId values are cast straight to the task processor's helper enum,
						// so both enums must keep the same numbering.
						dx.helperID = (ITaskProc.EHelperID)hid;
						try
						{
							retcode = tlc.tpImpl.GetFileInfo(ref dx);
							log.TryAppendFromTPHelperLog_IfVerbose(retcode);
							if(retcode == RC.Ok)
							{
								pages = dx.nPages;
								break;
							}
						}
						catch(Exception ex)
						{
							errorDetails = $"{errorDetails}\n{ex.Message}";
							log.TryAppendFromTPHelperLog(RC.InternalError);
							return RC.InternalError;
						}
					}
				}
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok. Pages: {pages}\n");
				// The caller's whole ini, query keys included, is replaced by the Result section
				// before it is serialised.
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);
				ini.SetInt("Result", "PagesCount", pages);
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get page count failed: {retcode.GetDescription()}\n");
			}

			return retcode;
		}

		internal RC GetPageColors(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetColorPages;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			RC retcode = RC.InternalError;
			string sPageRange = ini.GetString("Query", "PageRange", "all");

			var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = mode, sFile = sFile, sPageRange = sPageRange };
			// task params
			dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));

			tlc.con.Print($"Processing: {sFile}\n");

			try
			{
				retcode = tlc.tpImpl.GetDocInfo(ref dx);
				log.TryAppendFromTPHelperLog_IfVerbose(retcode);
			}
			catch(Exception ex)
			{
				errorDetails = $"{errorDetails}\n{ex.Message}";
				log.TryAppendFromTPHelperLog(RC.InternalError);
				return RC.InternalError;
			}

			// A successful call that reports no pages is turned into FileNotFound, so an empty
			// color list never reaches the caller as Ok.
			if(retcode == RC.Ok && dx.colorInfoPageList.IsNullOrEmpty())
			{
				retcode = RC.FileNotFound;
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok; pages: {dx.colorInfoPageList.Count}\n");
				// The per-page listing is printed only in standalone mode; the ini result is
				// written either way.
				if(tlc.IsStandalone)
				{
					foreach(var x in dx.colorInfoPageList)
					{
						tlc.con.Print($"page: {x.Item1}, color: {x.Item2}\n");
					}
				}

				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);
				ini.SetInt("Result", "PagesCount", dx.colorInfoPageList.Count);
				int i = 0;
				foreach(var x in dx.colorInfoPageList)
				{
					// One key per page, PageColor_0, PageColor_1 and so on. The helper's page
					// number is stored zero-based, so page 1 becomes 0, and the color flag goes
					// under the same key with the extra argument 1.
					var page = $"PageColor_{i++}";
					ini.SetInt("Result", page, x.Item1 - 1);
					ini.SetBool("Result", page, x.Item2, 1);
				}
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get page colors failed: {retcode.GetDescription()}\n");
			}
			// The UI refresh runs after both success and failure, but not when an exception has
			// already returned.
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		internal RC GetPageSizes(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetPageSizes;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			RC retcode = RC.InternalError;

			FileType sdfile; tlc.fileInfo.GetFileType(sFile, out sdfile, false);

			string tmp_folder = null;
			// Raster images and PDFs are measured directly. Any other format is first converted to
			// PDF, and sFile then points at the converted file even though the variable is named
			// tmp_folder.
			if(!sdfile.IsRaster() && sdfile != FileType.Pdf)
			{
				retcode = Convert2PDF_TIFF(FileType.Pdf, sFile, false, ini, ref errorDetails, out tmp_folder);
				if(retcode != RC.Ok) { return retcode; }
				sFile = tmp_folder;
				sdfile = FileType.Pdf;
			}

			string sPageRange = ini.GetString("Query", "PageRange", "all");

			var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = mode, sFile = sFile, sPageRange = sPageRange };
			// task params
			dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));
			// Raster pages are measured in pixels. Other pages keep the exchange object's default
			// unit, which the console listing prints with an inch mark.
			if(sdfile.IsRaster())
			{ dx.getPageSizeUnits = ITaskProc.EUnitMeasure.pixels; }

			tlc.con.Print($"Processing: {sFile}\n");

			try
			{
				retcode = tlc.tpImpl.GetDocInfo(ref dx);
				log.TryAppendFromTPHelperLog_IfVerbose(retcode);
			}
			catch(Exception ex)
			{
				errorDetails = $"{errorDetails}\n{ex.Message}";
				log.TryAppendFromTPHelperLog(RC.InternalError);
				return RC.InternalError;
			}
			finally
			{
				// Runs on success, failure and exception alike, so the conversion's temp folder is
				// removed as soon as the helper is done with the file.
				LongPath.GetParentDirectory(tmp_folder).DeleteFolder();
			}

			if(retcode == RC.Ok && dx.pageSizesList.IsNullOrEmpty())
			{
				retcode = RC.FileNotFound;
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok; pages: {dx.pageSizesList.Count}\n");
				if(tlc.IsStandalone)
				{
					foreach(var x in dx.pageSizesList)
					{
						if(dx.getPageSizeUnits == ITaskProc.EUnitMeasure.pixels)
						{ tlc.con.Print($"page: {x.Item1}, size: {x.Item2.Width} x {x.Item2.Height} px\n"); }
						else
						{ tlc.con.Print($"page: {x.Item1}, size: {x.Item2.Width}\" x {x.Item2.Height}\"\n"); }
					}
				}

				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);
				// Units is written so the caller knows whether PageSize_ widths and heights are
				// pixels or the other unit.
				ini.SetInt("Result", "Units", (int)dx.getPageSizeUnits);
				ini.SetInt("Result", "PagesCount", dx.pageSizesList?.Count ?? 0);
				int i = 0;
				foreach(var x in dx.pageSizesList)
				{
					// Each PageSize_ key holds the zero-based page, then the width with argument 1
					// and the height with argument 2, following the same per-key layout as
					// PageColor_.
					var page = $"PageSize_{i++}";
					ini.SetInt("Result", page, x.Item1 - 1);
					ini.SetDecimal("Result", page, (decimal)x.Item2.Width, 1);
					ini.SetDecimal("Result", page, (decimal)x.Item2.Height, 2);
				}
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get page sizes failed: {retcode.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		internal RC GetNotEmptyPages(IniFile ini, ref string result, ref string errorDetails)
		{
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			RC retcode;
			// Both emptiness thresholds come from the FileInfo section, with defaults 4 and 0.5,
			// and are passed on as the percentage thresholds of the exchange object.
			decimal ct = ini.GetDecimal("FileInfo", "EmptyPage_ChannelThreshold", 4m);
			decimal pt = ini.GetDecimal("FileInfo", "EmptyPage_PixelThreshold", 0.5m);

			// errorDetails is an out argument of the overload, so any text the caller had already
			// put in it is replaced.
			retcode = GetNotEmptyPages(sFile, ini.GetString("Query", "PageRange", "all")
				, ct, pt , ini.GetStringList("Query", "SrcPwd")
				, out string r, out errorDetails);
			if(retcode == RC.Ok)
			{
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);
				// The non-empty pages come back as one range string rather than as one key per
				// page.
				ini.SetString("Result", "NotEmptyPages", r);
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get not empty pages failed: {retcode.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		internal RC GetNotEmptyPages(string filepath, string pageRange, decimal ct, decimal pt, List<string> srcPwd,
			out string notEmptyPageRange, out string errorDetails)
		{
			notEmptyPageRange = null;
			errorDetails = "";

			RC rc;
			// task params
			rc = tlc.fileInfo.GetFileType(filepath, out var fileType, false);
			if(rc != RC.Ok) { return rc; }
			string tmp_folder = "";

			// Checks whether a GetDocInfo helper with the Unknown id is available; the answer
			// decides how non-raster files are handled.
			bool openCVPresent = tlc.IsHelperPresent(ITaskProc.EProcID.GetDocInfo, ITaskProc.EHelperID.Unknown);
			ITaskProc.EHelperID helperID;
			// Raster files go straight to ABCPDF. Non-raster files use the Unknown helper, after
			// conversion to PDF if needed, when it is present; otherwise they are rasterised to
			// TIFF for ABCPDF.
			if(fileType.IsRaster())
			{
				helperID = ITaskProc.EHelperID.ABCPDF;
			}
			else if(openCVPresent)
			{
				helperID = ITaskProc.EHelperID.Unknown;
				if(fileType != FileType.Pdf)
				{
					// null is passed as the source ini, so SrcPwd is not copied into the
					// conversion job, and the srcPwd list only reaches the detection step.
					rc = Convert2PDF_TIFF(FileType.Pdf, filepath, false, null, ref errorDetails, out tmp_folder);
					if(rc != RC.Ok) { return rc; }
					filepath = tmp_folder;
				}
			}
			else
			{
				helperID = ITaskProc.EHelperID.ABCPDF;
				rc = Convert2PDF_TIFF(FileType.Tiff, filepath, false, null, ref errorDetails, out tmp_folder);
				if(rc != RC.Ok) { return rc; }
				filepath = tmp_folder;
			}

			// No job ini is attached; the two thresholds travel on the exchange object instead.
			var dx = new ITaskProc.GetInfo_DataExchange { helperID = helperID, jobIniFile = null, nMode = ITaskProc.EGetInfoMode.GetNotEmptyPages, sFile = filepath, sPageRange = pageRange
				, minColorChannelsDifferencePercentThreshold = ct, minEmptyPagePixelsQtyPercentThreshold = pt };
			dx.saPassword.AddAll(srcPwd);


			tlc.con.Print($"Processing: {filepath}\n");

			try
			{
				rc = tlc.tpImpl.GetFileInfo(ref dx);
				log.TryAppendFromTPHelperLog_IfVerbose(rc);
			}
			catch(Exception ex)
			{
				// Here the exception goes to the log and not into errorDetails, unlike the other
				// query methods.
				log.Error($"{ex.ToString()}\n");
				log.TryAppendFromTPHelperLog(RC.InternalError);
				return RC.InternalError;
			}
			LongPath.GetParentDirectory(tmp_folder).DeleteFolder();

			if(rc == RC.Ok)
			{
				tlc.con.Ok($"Ok; \"{dx.sNotEmptyPages}\"\n");

				// notEmptyPageRange stays null unless the helper succeeded.
				notEmptyPageRange = dx.sNotEmptyPages;
			}
			else
			{
				tlc.con.Error($"Get not empty pages failed: {rc.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return rc;
		}

		internal RC GetPagesWithBarcodes(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetBarcodes;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			// The Unknown helper id leaves the helper choice to the task processor.
			// AcceptableBarcodeFormats is read as integers that limit which barcode types are
			// reported.
			var dx = new ITaskProc.GetInfo_DataExchange {
				helperID = ITaskProc.EHelperID.Unknown,
				nMode = mode, jobIniFile = ini,
				sFile = sFile,
				sPageRange = ini.GetString("Query", "PageRange", "all"),
				naAcceptableBarcodeFormats = ini.GetIntList("Query", "AcceptableBarcodeFormats")
			};
			// task params
			dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));


			tlc.con.Print($"Processing: {sFile}\n");

			RC retcode = RC.InternalError;
			try
			{
				retcode = tlc.tpImpl.GetFileInfo(ref dx);
				log.TryAppendFromTPHelperLog_IfVerbose(retcode);
			}
			catch(Exception ex)
			{
				errorDetails = $"{errorDetails}\n{ex.Message}";
				log.TryAppendFromTPHelperLog(RC.InternalError);
				return RC.InternalError;
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok\n");

				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);
				// Each reported page gets its own section, P_0, P_1 and so on. Page keeps the
				// helper's number unchanged, with no -1 shift unlike PageColor_ and PageSize_.
				// Data is written only when barcodes were decoded on that page.
				for(var p = 0; p < dx.saPagesWithBarcodes.Count; p++)
				{
					var k = $"P_{p}";
					ini.SetInt(k, "Page", dx.saPagesWithBarcodes[p].Item1);
					if(!dx.saPagesWithBarcodes[p].Item2.IsNullOrEmpty())
					{
						ini.SetStringList(k, "Data", dx.saPagesWithBarcodes[p].Item2);
					}
				}
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get pages with barcodes failed: {retcode.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		internal RC GetColorBWPageCount(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetColorPages;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			tlc.fileInfo.GetFileType(sFile, out var sdfile, false);

			// No helper id is set. Both color thresholds default to 0 when the FileInfo section
			// leaves them out.
			var dx = new ITaskProc.GetInfo_DataExchange {
				nMode = mode,
				sFile = sFile,
				sPageRange = ini.GetString("Query", "PageRange", "all"),
				minColorPixelsQtyPercentThreshold = ini.GetDecimal("FileInfo", "ColorPage_PixelThreshold", 0),
				minColorChannelsDifferencePercentThreshold = ini.GetDecimal("FileInfo", "ColorPage_ChannelThreshold", 0),
				jobIniFile = ini
			};
			// task params
			dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));

			tlc.con.Print($"Processing: {sFile}\n");

			RC retcode = RC.InternalError;
			try
			{
				retcode = tlc.tpImpl.GetDocInfo(ref dx);
				log.TryAppendFromTPHelperLog_IfVerbose(retcode);
			}
			catch(Exception ex)
			{
				errorDetails = $"{errorDetails}\n{ex.Message}";
				log.TryAppendFromTPHelperLog(RC.InternalError);
				return RC.InternalError;
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok\n");

				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)retcode);

				// Only totals are written, not per-page colors; for those, GetPageColors must be
				// used.
				ini.SetInt("Result", "PagesCount", dx.nPages);
				ini.SetInt("Result", "ColorPagesCount", dx.nColorPages);
				ini.SetInt("Result", "GrayPagesCount", dx.nGrayPages);
				result = ini.ToString();
			}
			else
			{
				tlc.con.Error($"Get color/BW page count failed: {retcode.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		internal RC GetEmbeddedFileList(IniFile ini, ref string result, ref string errorDetails)
		{
			CaldaZa.ITaskProc.EGetInfoMode mode = ITaskProc.EGetInfoMode.GetEmbeddedFilesList;
			// task params
			string sFile = ini.GetString("Query", "Filepath");
			if(sFile.IsNullOrEmpty()) { return RC.InvalidParameter; }

			RC retcode = RC.InternalError;
			string sPageRange = ini.GetString("Query", "PageRange", "all");

			tlc.fileInfo.GetFileType(sFile, out var sdfile, false);
			// Formats that cannot carry attachments fail with FileFormatNotSupported and are never
			// sent to a helper.
			var correctFormat = sdfile.CanHasAttachments();

			if(!correctFormat)
			{
				retcode = RC.FileFormatNotSupported;
			}
			else
			{
				var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = mode, sFile = sFile, sPageRange = sPageRange };
				// task params
				dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));

				tlc.con.Print($"Processing: {sFile}\n");

				try
				{
					retcode = tlc.tpImpl.GetDocInfo(ref dx);
					log.TryAppendFromTPHelperLog_IfVerbose(retcode);
					if(retcode == RC.Ok)
					{
						// The flag is read before ClearSections, which would otherwise erase it
						// along with the rest of the query.
						bool saveFileList = ini.GetBool("Query", "GetAttachmentsFileList", false);
						ini.ClearSections();
						ini.SetInt("Result", "Retcode", (int)retcode);
						ini.SetInt("Result", "AttachmentsCount", dx.saEmbeddedFilesList.Count);
						if(saveFileList)
						{
							// Each file gets a section F_0, F_1 and so on. The timestamps are
							// stored as DateTime.ToBinary values in text form, so readers must
							// rebuild them with DateTime.FromBinary.
							for(int i = 0; i < dx.saEmbeddedFilesList.Count; i++)
							{
								ITaskProc.CFileData file = dx.saEmbeddedFilesList[i];
								var idx = $"F_{i}";
								ini.SetString(idx, "Path", file.m_sFileName);
								ini.SetString(idx, "Size", file.m_nFileSize.ToString());
								ini.SetString(idx, "LastModifiedTime", file.m_nLastModifiedTime.ToBinary().ToString());
								// DateTime.MinValue marks an entry with no mail delivery time, and
								// the key is left out for it.
								if(file.m_MessageDeliveryTime != DateTime.MinValue)
								{
									ini.SetString(idx, "MailDeliveryTime", file.m_MessageDeliveryTime.ToBinary().ToString());
								}
							}
						}
						result = ini.ToString();
					}
				}
				catch(Exception ex)
				{
					errorDetails = errorDetails + "\n" + ex.Message;
					log.TryAppendFromTPHelperLog(RC.InternalError);
					return RC.InternalError;
				}
			}

			if(retcode == RC.Ok)
			{
				tlc.con.Ok($"Ok\n");
			}
			else
			{
				tlc.con.Error($"Get embedded file list failed: {retcode.GetDescription()}\n");
			}
			tlc.tlapp.ForceRefreshUI();

			return retcode;
		}

		// Helpers

		private void OrderByPriority(List<HelperId> hids, params HelperId[] order)
		{
			// Moves the given ids to the front in the order listed and keeps the rest after them
			// in their old order; hids is changed in place. Example: hids [A,B,C] with order (C,A)
			// gives [C,A,B]. Remove deletes only the first occurrence of a duplicated id.
			List<HelperId> ordered = new List<HelperId>();
			foreach(var o in order)
			{
				if(hids.Contains(o))
				{
					ordered.Add(o);
					hids.Remove(o);
				}
			}
			hids.InsertRange(0, ordered);
		}

		private RC TryGetPagesCountViaPDF(string filepath, string pageRange, bool considerEmbeddedFiles, IniFile ini, ref string errorDetails, out int pages)
		{
			// pages stays -1 unless a PDF helper succeeds. A failed conversion returns before the
			// try, so there is no temp folder to delete on that path.
			pages = -1;
			RC rc;
			rc = Convert2PDF_TIFF(FileType.Pdf, filepath, considerEmbeddedFiles, ini, ref errorDetails, out var tmpPDF);
			if(rc != RC.Ok) { return rc; }
			try
			{
				var dx = new ITaskProc.GetInfo_DataExchange { jobIniFile = ini, nMode = ITaskProc.EGetInfoMode.GetPages, sFile = tmpPDF, sPageRange = pageRange };
				// task params
				dx.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));

				// The converted file is always a PDF, so the PDF helper list is used whatever the
				// original format was.
				foreach(var hid in FormatsAndHelpers_GetPagesCount[FileType.Pdf])
				{
					dx.helperID = (ITaskProc.EHelperID)hid;
					try
					{
						rc = tlc.tpImpl.GetFileInfo(ref dx);
						log.TryAppendFromTPHelperLog_IfVerbose(rc);
						if(rc == RC.Ok)
						{
							pages = dx.nPages;
							break;
						}
					}
					catch(Exception ex)
					{
						errorDetails = $"{errorDetails}\n{ex.Message}";
						log.TryAppendFromTPHelperLog(RC.InternalError);
						return RC.InternalError;
					}
				}
			}
			finally
			{
				// Deletes the unique folder the conversion wrote into, including when a helper
				// throws.
				LongPath.GetParentDirectory(tmpPDF).DeleteFolder();
			}
			return rc;
		}

		private RC Convert2PDF_TIFF(FileType dstf, string filepath, bool considerEmbeddedFiles, in IniFile from,
			ref string errorDetails, out string outFile)
		{
			outFile = null;
			// Each call gets its own temp subfolder, so conversions running at the same time do
			// not share output names.
			var outf = tlc.tempFolderPath.GetUniqueFolder("inf");

			var tasks = new IniFile();

			tasks.SetString("Query", "Verb", TLCore.VERB_ConvertFile);
			tasks.SetString("Query", "OutFolder", outf);
			tasks.SetString("Query", "Filepath", filepath);
			// Passwords are copied only when a source ini is given; callers that pass null convert
			// without SrcPwd.
			if(from != null)
			{
				tasks.CopyKey(from, "Query", "SrcPwd");
			}
			Func.SetFileType(tasks, "Query", "OutFormat", tlc.fileInfo, dstf, 0);
			tasks.SetInt("Query", "ExistingFileActions", (int)ITaskProc.ExistingFileActions.CreateNewFile);
			tasks.SetInt("Query", "RasterizationResolution", 54); // set small for speed
			tasks.SetInt("Query", "MultipageType", (int)ITaskProc.EMultipageMode.AsIs); // make sure we convert only the 1st page
			// The attachments setting differs only by whether embedded files must be counted; all
			// other conversion options are fixed for speed.
			tasks.SetInt("Query", "ConvertAttachments", considerEmbeddedFiles ? 2 : 0);
			tasks.SetBool("Query", "ExtractNestedArchives", false);
			tasks.SetBool("Query", "ExtractAttachments", false); // do not extract embedded files if this embedded into archive file otherwise the name will differ between multipages
			

			log.Info($"Info-Cnv2PDF \"{filepath.ToTempVariablePath()}\", out folder: \"{outf.ToTempVariablePath()}\"");

			var outFiles = new List<string>();
			// ConvertFile fills outFiles with the paths it produced. The list of unpacked archive
			// entries is not used here.
			RC rc = tlc.ConvertFile(tasks, outFiles, ref errorDetails, out List<Entry> unpackedFiles);

			if(rc != RC.Ok) { return rc; }
			// A reported success that produced no file is turned into FileNotFound, so callers
			// never get Ok with a null outFile.
			if(outFiles.IsNullOrEmpty()) { return RC.FileNotFound; }

			// Only the first output is returned. Callers delete this path's parent directory once
			// they are done with it.
			outFile = outFiles[0];
			return rc;
		}
	}
}
