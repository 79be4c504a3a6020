/*
 * Runs TLCore's console diagnostic commands and its conversion verbs. The diagnostics list the
 * helpers registered for a file format, print font-folder settings and report which processes lock
 * a file. Processing callbacks are shown either as debug text or as a bar drawn with block
 * characters. Each conversion verb reads its parameters from the "Query" section of an IniFile and
 * hands the work to Cfw, tpImpl, a GhostScript process or an external tool. On success it clears
 * the ini, writes a "Result" section and turns that into the result string. The GhostScript CMYK
 * path goes back through ConvertFile to recompress its output as TIFF in a temp folder, then
 * copies the first file produced over the destination.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;

using CaldaZa;
using TaskProcessor.Communicator;
using System.Drawing;
using Utils;

namespace TaskLauncher
{
	internal partial class TLCore
	{
		/// <summary>
		/// Prints the helper ids from Pwr.FormatsAndHelpers for one format extension, or for every
		/// format when given "all", with each format's ids joined by " / ". It stops early if
		/// standalone init fails, if the extension is unknown and isn't "all", or if the table is
		/// empty.
		/// </summary>
		void ShowPrnHelpersForFormat(string frm)
		{
			if(!Init_Standalone())
			{
				return;
			}

			FileType frmt;
			// A dummy file name is built so that the type is detected from the extension alone. A
			// value of FileType.Unknown means the type is unknown.
			fileInfo.GetFileType("A." + frm, out frmt);
			con.Print(string.Format("format: {0}\n", frmt), Color.White);
			// The "all" keyword skips this check, and the filter below then prints every table
			// entry whatever frmt turned out to be.
			if(frmt == FileType.Unknown && frm != "all")
			{
				con.Error("Unknown file type!\n");
				return;
			}

			if(Pwr.FormatsAndHelpers.IsEmpty())
			{
				con.Error("\tFormatsAndHelpers is EMPTY\n");
				return;
			}

			foreach(var item in Pwr.FormatsAndHelpers)
			{
				if(frm == "all" || frmt == item.Key)
				{
					string s = "";
					foreach(HelperId hid in item.Value)
					{
						s += (Enum.GetName(typeof(HelperId), hid));
						// The separator is left out for any element equal to the last one, so
						// helpers {A, B, C} print as "A / B / C".
						if(hid != item.Value.Last())
						{
							s += " / ";
						}
					}
					con.Print(string.Format("\t{0}: Helpers={1}\n", item.Key, s), Color.White);
				}
			}

			con.Ok(" Ok \n");
		}

		/// <summary>
		/// Does the same listing as ShowPrnHelpersForFormat, but reads the
		/// Fiwr.FormatsAndHelpers_GetPagesCount table.
		/// </summary>
		void ShowGetInfoHelpersForFormat(string frm)
		{
			if(!Init_Standalone())
			{
				return;
			}

			FileType frmt;
			fileInfo.GetFileType("A." + frm, out frmt);
			con.Print(string.Format("format: {0}\n", frmt), Color.White);
			if(frmt == FileType.Unknown && frm != "all")
			{
				con.Error("Unknown file type!\n");
				return;
			}

			if(Fiwr.FormatsAndHelpers_GetPagesCount.IsEmpty())
			{
				con.Error("\tFormatsAndHelpers is EMPTY\n");
				return;
			}

			foreach(var item in Fiwr.FormatsAndHelpers_GetPagesCount)
			{
				if(frm == "all" || frmt == item.Key)
				{
					string s = "";
					foreach(HelperId hid in item.Value)
					{
						s += (Enum.GetName(typeof(HelperId), hid));
						if(hid != item.Value.Last())
						{
							s += " / ";
						}
					}
					con.Print(string.Format("\t{0}: Helpers={1}\n", item.Key, s), Color.White);
				}
			}

			con.Ok(" Ok \n");
		}
		/// <summary>
		/// The "CAD.FontsFolders" setting is read with an `as` cast, so a missing value and a value
		/// that isn't an IEnumerable&lt;string&gt; both print the "is null" line.
		/// </summary>
		void Sinfo()
		{
			con.Info("===Info===\n");
			var fonts = tpImpl.LoadingSettings.GetValue("CAD.FontsFolders") as IEnumerable<string>;
			if(fonts != null)
			{
				fonts.ToList().ForEach(x => con.Print("CAD_FontsFolders=\"" + x + "\"\n", Color.White));
			}
			else
			{
				con.Print("CAD_FontsFolders is null\n", Color.White);
			}
			con.Info("========\n");
		}

		void WhoIsLocking(string filepath)
		{
			List<Process> Lockers;
			string errmsg;
			// errmsg is checked after both branches, so one lookup can print "not found" and then
			// the error text.
			if(Logging.WindowsHelper.FindFileLockers(filepath, out Lockers, out errmsg))
			{
				con.Print("Who is locking \"" + filepath + "\"?\n", Color.White);
				con.Print(string.Format("{0} locking process(es) found:\n", Lockers.Count), Color.White);
				foreach(Process p in Lockers)
				{
					// Reading ProcessName throws if the process has exited since it was
					// enumerated; catching it per item lets the remaining lockers still be listed.
					try
					{
						con.Print("\t" + p.ProcessName + "\n", Color.White);
					}
					catch(Exception ex)
					{
						con.Error("\tCan't get process name: \"" + ex.Message + "\"\n");
					}
				}
			}
			else
			{
				con.Print("Locking process(es) not found\n", Color.White);
			}

			if(!errmsg.IsNullOrEmpty())
			{
				con.Error(errmsg + "\n");
			}
		}

		/// <summary>
		/// Writes one debug line per callback stage. nActualGrain is zero-based, so it is shown
		/// plus one, and stages that have no case print nothing.
		/// </summary>
		void DebugCallback(ITaskProc.CDataCallback cbData)
		{
			string s = "?\n";
			switch(cbData.ps)
			{
			case ITaskProc.CDataCallback.EProcStage.BeginDoc:
				string sgrains = "";
				foreach(ITaskProc.CDataCallback.CGrain g in cbData.grains)
				{
					sgrains += g.pid.ToString() + ": " + g.duration.ToString();
					if(g != cbData.grains.Last())
					{
						sgrains += "; ";
					}
				}
				con.Debug(s = string.Format("{0}, grains={1} {2}\n", cbData.ps, cbData.grains.Count, sgrains.IsEmpty() ? "" : "[" + sgrains + "]"));
				break;
			case ITaskProc.CDataCallback.EProcStage.EndDoc:
				con.Debug(s = string.Format("{0}\n", cbData.ps));
				break;

			case ITaskProc.CDataCallback.EProcStage.Alive:
				con.Debug(s = string.Format("\t{0}\n", cbData.ps));
				break;
			case ITaskProc.CDataCallback.EProcStage.StartGrain:
				con.Debug(s = string.Format("\t{0} {1} of {2}\n", cbData.ps, cbData.nActualGrain + 1, cbData.grains.Count));
				break;
			case ITaskProc.CDataCallback.EProcStage.InProcess:
				// Indexes grains by nActualGrain, so this stage relies on that index being inside
				// the grains list.
				var g2 = cbData.grains[cbData.nActualGrain];
				con.Debug(s = string.Format("\t\t{0}, grain={1}: {2}, progressIsValid={3}; unit={4} of {5}\n", cbData.ps, cbData.nActualGrain + 1, g2.pid, g2.bProgressIsValid, g2.nActual, g2.nTotal));
				break;

			}
		}

		/// <summary>
		/// Prints nothing while the main window is hidden or disableConsoleCallback is set. When
		/// dbgCallback is on it hands off to DebugCallback; otherwise it redraws a one-line
		/// progress bar.
		/// </summary>
		void ConsoleCallback(ITaskProc.CDataCallback cbData)
		{
			if(!tlapp.IsMainWindowVisible || disableConsoleCallback)
			{
				return;
			}
			if(dbgCallback)
			{
				DebugCallback(cbData);
			}
			else
			{
				// The glyph pair alternates between even and odd grains (i & 1), so neighbouring
				// segments stay distinct. Hollow glyphs mark pending work and solid glyphs mark
				// finished work.
				char[] HollowRect = { '▯', '○' };
				char[] SolidRect = { '▮', '◙' };
				// Each grain gets 16 × duration characters, so durations of 0.25 and 0.75 give
				// segments of 4 and 12. Grains before the current one are solid, grains after it
				// are hollow, and the current one is filled in the ratio nActual/nTotal.
				void Draw(ITaskProc.CDataCallback cd)
				{
					string s = "";
					for(int i = 0; i < cd.grains.Count; ++i)
					{
						ITaskProc.CDataCallback.CGrain g = cd.grains[i];
						double ww = 16 * (double)g.duration;
						if(i == cd.nActualGrain)
						{
							if((bool)g.bProgressIsValid)
							{
								string sd = "";
								// Worked example: with ww = 8, nActual = 3 and nTotal = 6,
								// maxProgress = (int)(4 + 0.5) = 4. The loop then runs j = 0..7,
								// and j <= 4 draws five solid characters followed by three hollow
								// ones.
								int maxProgress = (int)(ww * g.nActual / g.nTotal + 0.5);
								// The bound compares an int with the double ww, so a fractional
								// width rounds up here: ww = 4.2 gives five characters, while the
								// other branches use (int)(ww + 0.5) and give four.
								for(int j = 0; j < ww; ++j)
								{
									sd += (j <= maxProgress ? SolidRect[i & 1] : HollowRect[i & 1]).ToString();
								}
								s += sd;
							}
							else
							{
								// When the grain has no valid progress, its whole segment is drawn
								// solid.
								s += new string(SolidRect[i & 1], (int)(ww + 0.5));
							}
						}
						else
						{
							char c = (i < cd.nActualGrain) ? SolidRect[i & 1] : HollowRect[i & 1];
							s += (new string(c, (int)(ww + 0.5)));
						}
					}
					s += "\n";
					con.CR();
					con.Progress(s);
				}
				switch(cbData.ps)
				{
				case ITaskProc.CDataCallback.EProcStage.BeginDoc:
					con.Progress(" ");
					Draw(cbData);
					break;
				case ITaskProc.CDataCallback.EProcStage.EndDoc:
					con.CR();
					// On EndDoc a fixed 16-character solid bar in the even-grain glyph is printed,
					// whatever the grain widths were.
					con.Progress(new string(SolidRect[0], 16) + "\n");
					break;
				case ITaskProc.CDataCallback.EProcStage.StartGrain:
					Draw(cbData);
					break;
				case ITaskProc.CDataCallback.EProcStage.InProcess:
					// The counter is only incremented here. On the 255th InProcess event a note is
					// stored in postCallbackMessage, and from then on InProcess events stop
					// drawing while StartGrain still redraws.
					if(++procStageInProcess_Counter < 256)
					{
						Draw(cbData);
						if(procStageInProcess_Counter == 255)
						{
							postCallbackMessage = "Drawing progress was suspended due to large amount of 'procStageInProcess_Counter'\n";
						}
					}
					break;
				}
			}
		}

		/// <summary>
		/// Reads Filepath and UseGhostScript from "Query". The GhostScript branch renders through
		/// ConvertCmykPdf2Tiff_GS; the other branch calls ABCCMYKHelper.PDFToCMYK with the
		/// destination, the page range (default "all"), the resolution (default 300), the alpha
		/// flag and the ICC profile. On RC.Ok the ini is reduced to Result/Retcode and serialized
		/// into result.
		/// </summary>
		RC ConvertToCmyk(IniFile ini, ref string result, ref string errorDetails)
		{
			string filepath = ini.GetString("Query", "Filepath", "");
			bool gs = ini.GetBool("Query", "UseGhostScript");
			log.Info(string.Format("Convert 2 CMYK: {0}; using: {1}; timeout: {2}\n", LongPath.GetFileNameOnly(filepath), gs ? "GhostScript" : "ABCPDF",TimeSpan.FromMilliseconds(globalSettings.nTimeoutInMilliseconds)));
			RC rc;
			try
			{
				if(gs)
				{
					rc = ConvertCmykPdf2Tiff_GS(filepath, ini, globalSettings.nTimeoutInMilliseconds, out errorDetails);
				}
				else
				{
					rc = ABCCMYKHelper.PDFToCMYK(filepath,
											ini.GetString("Query", "DstFilepath", ""),
											ini.GetString("Query", "PageRange", "all"),
											ini.GetDecimal("Query", "RasterizationResolution", 300),
											ini.GetBool("Query", "SaveAlpha"),
											ini.GetString("Query", "ExternalIccProfile", ""),
											this.log,
											tempFolderPath
											);
				}
			}
			catch(Exception ex)
			{
				// An exception returns RC.InternalError straight away, before ForceRefreshUI and
				// without a log entry; its message only goes into errorDetails.
				errorDetails += "\n" + ex.Message;
				return RC.InternalError;
			}

			if(rc == RC.Ok)
			{
				con.Ok("Ok\n");
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)rc, 0);
				result = ini.ToString();
			}
			else
			{
				log.Error("Error: " + rc.GetDescription() + "\n" + errorDetails);
			}
			tlapp.ForceRefreshUI();

			return rc;
		}

		/// <summary>
		/// Removes every double quote so that each value can be wrapped in quotes on the command
		/// line without splitting an argument; null stays null.
		/// </summary>
		static string StripQuotes(string s)
		{
			return s == null ? null : s.Replace("\"", "");
		}

		/// <summary>
		/// Runs GhostScript with the tiff32nc device to render the PDF into dstFilepath. It then
		/// recompresses that file through Convert2Tiff into a private temp folder and copies the
		/// first result back over dstFilepath. errorDetails collects GhostScript's stderr and any
		/// exception text.
		/// </summary>
		RC ConvertCmykPdf2Tiff_GS(string pdfFilepath, IniFile ini, int timeoutInMilliseconds, out string errorDetails)
		{
			errorDetails = null;
			string GhostScriptExePath = GhostScriptHelper.GetGhostScriptExePath();
			if(GhostScriptExePath.IsNullOrEmpty())
			{
				log.Error("GhostScript is not installed");
				return RC.FileNotFound;
			}

			// The "GS2" folder serves as GhostScript's TMPDIR and also receives the recompressed
			// TIFF. Once it has been created, the finally block deletes it on every exit path,
			// including success and timeout.
			string tempFolder = LongPath.CombineTwo(tempFolderPath, "GS2");
			if (!tempFolder.CreateFolder())
			{
				log.Error("Create \"" + tempFolder + "\" failed");
				return RC.CantCreateFolder;
			}

			string dstFilepath = ini.GetString("Query", "DstFilepath", "");
			string externalIccProfile = ini.GetString("Query", "ExternalIccProfile", "");
			int resolution = (int)ini.GetDecimal("Query", "RasterizationResolution", 300);
			// Resolution is truncated to an int, so 150.7 in the ini gives "-r150". Each path is
			// stripped of quotes and then re-quoted.
			string cmdline = string.Format("-q -dNOPAUSE -sDEVICE=tiff32nc -dTextAlphaBits=4 -dDOINTERPOLATE -sOutputICCProfile=\"{0}\" -sOutputFile=\"{1}\" -r{2} \"{3}\" -c quit", StripQuotes(externalIccProfile), StripQuotes(dstFilepath), resolution, StripQuotes(pdfFilepath));
			string err = null;
			try
			{
				var p = new Process();
				p.StartInfo.FileName = GhostScriptExePath;
				p.StartInfo.Arguments = cmdline;
				p.StartInfo.UseShellExecute = false;
				// Only stderr is redirected. BeginErrorReadLine delivers it line by line to the
				// handler, which appends it to err.
				p.StartInfo.RedirectStandardError = true;
				p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
				p.StartInfo.CreateNoWindow = true;
				p.StartInfo.ErrorDialog = false;
				p.StartInfo.EnvironmentVariables["TMPDIR"] = tempFolder;

				// Lines are joined with no separator, and the null Data that marks end of stream
				// adds nothing to the string.
				p.ErrorDataReceived += (s, e) => err += e.Data;
				p.Start();
				p.BeginErrorReadLine();
				p.WaitForExit(timeoutInMilliseconds);
				// WaitForExit(timeout) returns without killing the process. HasExited tells a
				// timeout apart from a normal exit, and a process still running is killed
				// before its temp folder is deleted.
				if(!p.HasExited)
				{
					p.Kill();
					return RC.PluginTimeout;
				}
				// Any nonzero GhostScript exit code becomes RC.Error, and Convert2Tiff is skipped.
				RC rc = p.ExitCode == 0 ? RC.Ok : RC.Error;

				if(rc == RC.Ok)
				{
					List<string> outFiles;
					rc = Convert2Tiff(dstFilepath, out outFiles, tempFolder);
					if(rc == RC.Ok)
					{
						// Only outFiles[0] is copied. Convert2Tiff returns RC.Ok only when that
						// list has at least one entry.
						if(!FSExtensions.CopyFileLogged(outFiles[0], dstFilepath, FSExtensions.CopyCollisionMode.Overwrite, log))
						{
							rc = RC.CopyFileFailed;
						}
					}
				}
				return rc;
			}
			catch(Exception ex)
			{
				err += ex.ToString();
			}
			finally
			{
				tempFolder.DeleteFolder();
				// errorDetails was set to null on entry, so afterwards it holds just the collected
				// stderr and exception text, or an empty string if there was none.
				errorDetails += err;
			}
			// Reached only when the try block threw; every other path has already returned.
			return RC.Error;
		}

		/// <summary>
		/// Builds a ConvertFile request in memory: TIFF output with CMYK_32 pixels, the source
		/// colorspace kept, the ICC profile saved and the LZW/Flate predictor on, written into
		/// tempFolder. The inner errorDetails stays local; failures are only logged and returned as
		/// an RC.
		/// </summary>
		RC Convert2Tiff(string filepath, out List<string> outFiles, string tempFolder)
		{
			outFiles = null;
			IniFile cfg = new IniFile();
			cfg.SetString("Query", "Verb", "ConvertFile");
			cfg.SetString("Query", "OutFolder", tempFolder);
			cfg.SetFileType("Query", "OutFormat", fileInfo, FileType.Tiff, 0);
			cfg.SetInt("Query", "ExistingFileActions", (int)ITaskProc.ExistingFileActions.CreateNewFile);
			cfg.SetString("Query", "Filepath", filepath);
			cfg.SetBool("Query", "SaveIccProfile", true);
			cfg.SetBool("OutFormat_Tiff", "LeaveSrcColorspaceAsIs", true);
			cfg.SetBool("OutFormat_Tiff", "LZW_Flate_Predictor", true);
			cfg.SetInt("OutFormat_Tiff", "PixelType", (int)PixelType.CMYK_32);

			List<string> rawOutFileList = new List<string>();
			log.Info("Try to recompress TIFF\n");
			string errorDetails = "";
			List<Archive.Entry> extractedFiles;
			RC rc = ConvertFile(cfg, rawOutFileList, ref errorDetails, out extractedFiles);

			if(rc != RC.Ok)
			{
				log.Error("Recompress failed: " + rc.GetDescription());
				return rc;
			}

			// A successful conversion that lists no output files is still reported as
			// RC.FileConvertingFailed.
			if(rawOutFileList.IsNullOrEmpty())
			{
				return RC.FileConvertingFailed;
			}

			outFiles = rawOutFileList;
			return RC.Ok;
		}

		/// <summary>
		/// Gathers the source file, the output ini path and the headers from "Query", picks a
		/// helper and calls tpImpl.GetFilesList. EHelperID.Excel is chosen only when its
		/// helper-info query (with checkInstalledApps) succeeds and FileList2IniHelperId isn't
		/// AsposeCells; in every other case AsposeCells is used.
		/// </summary>
		RC ConvertExcelToIniFile(IniFile ini, ref string result, ref string errorDetails)
		{
			ITaskProc.GetList_DataExchange gld = new ITaskProc.GetList_DataExchange()
			{
				sFile = ini.GetString("Query", "Filepath", ""),
				sINIFilePath = ini.GetString("Query", "OutIniFilepath", ""),
				headers = new HashSet<string>()
			};
			gld.headers.AddAll(ini.GetStringList("Query", "Headers"));
			bool msaccessInstalled = false;
			ITaskProc.CHelperInfo hi = new ITaskProc.CHelperInfo
			{
				procedureID = ITaskProc.EProcID.FilesList2INI,
				checkInstalledApps = true
			};
			if(tpImpl.GetHelperInfo(ITaskProc.EHelperID.Excel, ref hi) == RC.Ok)
			{
				msaccessInstalled = true;
			}
			object filelist2inihelperid = tpImpl.LoadingSettings.GetValue("FileList2IniHelperId");
			if(filelist2inihelperid is ITaskProc.EHelperID)
			{
				ITaskProc.EHelperID f2iid = (ITaskProc.EHelperID)filelist2inihelperid;
				if(f2iid == ITaskProc.EHelperID.Excel || f2iid == ITaskProc.EHelperID.AsposeCells)
				{
					gld.helperID = msaccessInstalled && f2iid == ITaskProc.EHelperID.Excel ? ITaskProc.EHelperID.Excel : ITaskProc.EHelperID.AsposeCells;
				}
				else
				{
					gld.helperID = msaccessInstalled ? ITaskProc.EHelperID.Excel : ITaskProc.EHelperID.AsposeCells;
				}
			}
			else
			{
				gld.helperID = msaccessInstalled ? ITaskProc.EHelperID.Excel : ITaskProc.EHelperID.AsposeCells;
			}

			// This check comes after helper selection, so the helper-info query runs even when
			// Filepath is empty.
			if(gld.sFile.IsNullOrEmpty())
			{
				return RC.InvalidParameter;
			}

			con.Print("Processing: " + gld.sFile + "\n", Color.White);

			RC rc = RC.InternalError;
			try
			{
				rc = tpImpl.GetFilesList(ref gld);
			}
			catch(Exception ex)
			{
				errorDetails += "\n" + ex.Message;
				// The helper's own log is appended before RC.InternalError is returned, so the
				// exception's context is kept.
				log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
				return RC.InternalError;
			}

			if(rc == RC.Ok)
			{
				con.Ok("Ok\n");
				log.TryAppendFromTPHelperLog_IfVerbose(rc, true);
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)rc, 0);
				result = ini.ToString();
			}
			else
			{
				con.Error("Error: " + rc.GetDescription() + "\n");
				log.TryAppendFromTPHelperLog(rc, true);
			}
			tlapp.ForceRefreshUI();

			return rc;
		}

		/// <summary>
		/// Creates one ConvertFileWrapper on first access and keeps it in _cfw. The instance that
		/// SetConvertSettings configures is therefore the same one that later Convert and
		/// CanConvert calls use.
		/// </summary>
		internal ConvertFileWrapper Cfw
		{
			get
			{
				return _cfw ?? (_cfw = new ConvertFileWrapper());
			}
		}

		/// <summary>
		/// Returns RC.Ok without looking at what Cfw.SetConvertSettings returns; any detail comes
		/// back only through result and errorDetails.
		/// </summary>
		RC SetConvertSettings(IniFile ini, ref string result, ref string errorDetails)
		{
			con.Print("SetConvertSettings\n", Color.White);
			Cfw.SetConvertSettings(ini, ref result, ref errorDetails);
			tlapp.ForceRefreshUI();
			return RC.Ok;
		}
		/// <summary>
		/// Verb-level wrapper: result is built from the output list only on RC.Ok, and the archive
		/// entries are discarded.
		/// </summary>
		RC ConvertFile(IniFile ini, ref string result, ref string errorDetails)
		{
			List<string> commonOutFilesList = new List<string>();
			List<Archive.Entry> archiveEntries;
			RC rc =ConvertFile(ini, commonOutFilesList, ref errorDetails, out archiveEntries);
			if(rc == RC.Ok)
			{
				result = GetOutFilesAsString_IfSuccess(commonOutFilesList);
			}

			return rc;
		}

		/// <summary>
		/// The shared conversion path, used both by the verb and by Convert2Tiff. Paths it produces
		/// are appended to the caller's commonOutFilesList. An empty Filepath returns
		/// RC.InvalidParameter with no console output.
		/// </summary>
		internal RC ConvertFile(IniFile ini, List<string> commonOutFilesList, ref string errorDetails, out List<Archive.Entry> extractedFiles)
		{
			extractedFiles = null;
			string filepath = ini.GetString("Query", "Filepath", "");
			if(filepath.IsNullOrEmpty())
			{
				return RC.InvalidParameter;
			}
			con.Print(string.Format("Convert \"{0}\" to {1}\n", filepath, ini.GetFileType("Query", "OutFormat", fileInfo, 0, FileType.Unknown)), Color.White);
			RC rc = Cfw.Convert(ini, filepath, ref errorDetails, commonOutFilesList, out extractedFiles);
			if(rc == RC.Ok)
			{
				con.Ok(" Ok \n");
			}
			else
			{
				con.Error("Error: " + rc.GetDescription() + "\n");
				if(!errorDetails.IsNullOrEmpty())
				{
					con.Error("Error: " + errorDetails + "\n");
				}
			}
			tlapp.ForceRefreshUI();
			return rc;
		}

		/// <summary>
		/// Detects the file's real type. If the extension doesn't match it, correctExtension gets
		/// the detected type's enum name. Returns false when detection fails; the conversion ways
		/// that Cfw finds are discarded.
		/// </summary>
		internal bool CanConvert(string filepath, FileType dstf, out string correctExtension)
		{
			correctExtension = null;
			FileType filetype;
			bool wrongext;
			if(GetFileType(filepath, out filetype, out wrongext) == RC.Ok)
			{
				if(wrongext)
				{
					correctExtension = filetype.ToString();
				}
				return Cfw.CanConvert(filetype, dstf, out List<List<List<ConvertFileWrapper.Codec>>> conversionWays_Level34);
			}
			return false;
		}

		internal bool CanConvert(FileType srcf, FileType dstf)
		{
			return Cfw.CanConvert(srcf, dstf, out List<List<List<ConvertFileWrapper.Codec>>> conversionWays_Level34);
		}

		RC GetConversionsForFormat(IniFile ini, ref string result, ref string errorDetails)
		{
			List<FileType> dstfs = new List<FileType>();
			while(true)
			{
				// Reads DstFormat_0, DstFormat_1, … in order and stops at the first value equal to
				// FileType.Unknown. For example, two valid keys followed by one holding Unknown
				// give two targets.
				FileType ft = (FileType)ini.GetInt("Query", string.Format("DstFormat_{0}", dstfs.Count), -1);
				if(ft == FileType.Unknown)
				{
					break;
				}
				dstfs.Add(ft);
			}

			List<List<FileType>> srcfs;
			RC rc = Cfw.GetConversionsForFormatList(dstfs, out srcfs);
			if(rc == RC.Ok)
			{
				con.Ok(" Ok \n");
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)rc, 0);
				int i = 0;
				foreach(List<FileType> s in srcfs)
				{
					int j = 0; foreach(FileType sf in s)
					{
						// For each target i, its source formats are written to key SrcFormat_i
						// with j = 0, 1, 2, … as the final argument, after the sections were
						// cleared.
						ini.SetInt("Query", string.Format("SrcFormat_{0}", i), (int)sf, j++);
					}
					++i;
				}

				HashSet<AppId> appsList = new HashSet<AppId>();
				ITaskProc.CHelperInfo hi = new ITaskProc.CHelperInfo
				{
					procedureID = ITaskProc.EProcID.ConvertFile,
					checkInstalledApps = false
				};
				// Collects external app ids from every helper except Unknown into a set, so
				// duplicates collapse. An exception from one helper is logged, and the loop moves
				// on to the next.
				foreach(object e in Enum.GetValues(typeof(ITaskProc.EHelperID)))
				{
					ITaskProc.EHelperID hid = (ITaskProc.EHelperID)e;
					if(hid == ITaskProc.EHelperID.Unknown)
					{
						continue;
					}
					try
					{
						if(tpImpl.GetHelperInfo(hid, ref hi) == RC.Ok)
						{
							if(hi.externalAppsIDs != null)
							{
								foreach(AppId id in hi.externalAppsIDs)
								{
									appsList.Add(id);
								}
							}
						}
					}
					catch(Exception ex)
					{
						log?.Error(ex.ToString());
					}
				}

				if(!appsList.IsNullOrEmpty())
				{
					ini.SetIntList("Query", "AllPossibleApps", appsList.Cast<int>().ToList());
				}

				result = ini.ToString();
			}
			else
			{
				con.Error(@"GetConversionsForFormat: """ + rc.GetDescription() + @"""" + "\n");
			}

			tlapp.ForceRefreshUI();
			return rc;
		}

		internal bool TryRunScript(string scriptName, object contextData = null)
		{
			return true;
		}
		async Task<bool> TryRunScriptAsync(string scriptName, object contextData = null)
		{
			return true;
		}
		/// <summary>
		/// Returns RC.Ok with an empty token unless authentication is OAuth20. Otherwise it writes
		/// the verb and mailbox settings to token.ini, runs fctools.exe from the assembly's folder
		/// with that path, and waits without a timeout. A Cancel exit also returns RC.Ok with an
		/// empty token. The finally block disposes the process and deletes the temp file.
		/// </summary>
		RC TryGenerateOAuth20Token(Tp_IncomingEMailSettings ims, ref string errorDetails, out string accessToken)
		{
			accessToken = "";
			if(ims.authentication != AuthenticationData.Authentication.OAuth20)
			{
				return RC.Ok;
			}

			Process p = null;
			string tempFile = LongPath.CombineTwo(tempFolderPath, "token.ini");
			RC rcreal = RC.FileNotFound;
			try
			{
				IniFile tempini = new IniFile();
				tempini.SetString("Query", "Verb", "GenerateOAuth20Token");
				ims.Set(tempini, "MailBox");
				tempini.SaveToFile(tempFile);

				p = Process.Start(new ProcessStartInfo(LongPath.CombineTwo(LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location), "fctools.exe"), @"""" + tempFile + @"""")
				{
					WindowStyle = ProcessWindowStyle.Hidden
				});
				p.WaitForExit();

				// The child's exit code is cast straight to RC, so the tool's exit codes must use
				// the same numeric values.
				rcreal = (RC)p.ExitCode;

				if(rcreal == RC.Cancel)
				{
					return RC.Ok;
				}

				tempini.ClearSections();
				// If reloading fails, rcreal becomes InvalidParameter and the error branch then
				// reads ErrorDetails from the emptied ini, which adds nothing.
				if(!tempini.LoadFromFile(tempFile))
				{
					rcreal = RC.InvalidParameter;
				}
				if(rcreal == RC.Ok)
				{
					accessToken = tempini.GetString("Result", "Token", "");
					if(string.IsNullOrWhiteSpace(accessToken))
					{
						rcreal = RC.InvalidParameter;
					}
				}
				else
				{
					string e = tempini.GetString("Result", "ErrorDetails", "");
					if(!e.IsNullOrEmpty())
					{
						errorDetails += "\n" + e;
					}
				}
			}
			catch(FileNotFoundException ex)
			{
				// A FileNotFoundException while starting the tool maps to RC.PluginLaunchError;
				// any other exception maps to RC.ConnectFailed.
				errorDetails += "\nGenerateOAuth20Token failed: " + ex.ToString();
				rcreal = RC.PluginLaunchError;
			}
			catch(Exception ex)
			{
				errorDetails += "\nGenerateOAuth20Token failed: " + ex.ToString();
				rcreal = RC.ConnectFailed;
			}
			finally
			{
				p?.Dispose();
				tempFile.DeleteFile();
			}

			return rcreal;
		}
	}
}
