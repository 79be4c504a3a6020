/*
 * Runs a job script, given as INI text, against the task processor. Call_TaskProcessor parses the
 * script and initializes the processor on the first call. It then applies the settings sections
 * and either runs a chain of named jobs, where each step's output files become the next step's
 * inputs, or sends one Query/Verb to its handler. After every job it deletes folders queued by
 * AddToGarbage, forces a garbage collection, and turns the return code into a restart request when
 * memory growth or the job count passes its limit. The watermark, file-type, macro and download
 * helpers share the instance's fileInfo, log, con and tempFolderPath.
 */
using CaldaZa;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using TaskProcessor.Communicator;
using Utils;

namespace TaskLauncher
{
	internal partial class TLCore
	{
		internal bool DbgStop
		{
			get;
			set;
		}

		/// <summary>
		/// Returns the job's code and fills result and errorDetails along the way. closeTL comes
		/// from Query/CloseAfterJob and stays false on every return before that key is read.
		/// </summary>
		private Utils.RC Call_TaskProcessor(string job, ref string result, ref string errorDetails, ref string debugMsg, out bool closeTL)
		{
			closeTL = false;
			IniFile ini = new IniFile();
			if (!ini.LoadFromResource(job))
			{
				return RC.InvalidParameter;
			}
			// While no processor exists, the call only initializes it from this script and returns
			// that code, so none of the script's verbs run on this call.
			if (this.tpImpl == null)
			{
				return this.Init_TaskProc(ini, ref errorDetails, ref debugMsg);
			}
			// A DbgDumpScript key, when present, replaces the stored flag, and the flag then stays
			// in force for later scripts that omit the key.
			bool? dumpScript = ini.GetBool("Interface", "DbgDumpScript", null, 0u);
			if (dumpScript.HasValue)
			{
				this.dbgDumpScript = dumpScript.GetValueOrDefault();
			}
			if (this.dbgDumpScript)
			{
				// Errors writing the copy or starting the editor are swallowed, so dumping never
				// stops the job.
				try
				{
					string uniqueFilepath = FSExtensions.GetUniqueFileName(this.tempFolderPath, "script", "tscript");
					File.WriteAllText(uniqueFilepath, job);
					Process.Start("notepad.exe", uniqueFilepath);
				}
				catch
				{
				}
			}
			// Counts the LoadingSettings and Interface sections applied. A script with only such
			// sections and no known Verb then returns Ok instead of UnsupportedFeature in the
			// default case below.
			int handledSections = 0;
			if (ini.HasSection("LoadingSettings"))
			{
				this.SetLoadingSettings(ini);
				handledSections++;
			}
			// ConvertSettings without a Query section is a settings-only call: it returns
			// SetConvertSettings' code before the log is even set up.
			if (ini.HasSection("ConvertSettings"))
			{
				Utils.RC settingsRc = this.SetConvertSettings(ini, ref result, ref errorDetails);
				if (!ini.HasSection("Query"))
				{
					return settingsRc;
				}
			}
			// Runs after the settings sections so that their values are in place; on failure the
			// setup message and log path are appended to errorDetails.
			if (!this.log.Setup(out string setupError, out string logFilepath))
			{
				errorDetails += string.Format("{0}\nFilepath: {1}", setupError, logFilepath);
				return RC.FileIOError;
			}
			if (ini.HasSection("Interface"))
			{
				this.Interface(ini);
				handledSections++;
			}
			closeTL = ini.GetBool("Query", "CloseAfterJob", false, 0u);
			// In Append mode CombineFile is completed and written back before any work: a missing
			// stem becomes Combined and a missing extension comes from OutFormat. For example, an
			// empty CombineFile with OutFormat set to PDF becomes Combined plus "." and the
			// extension fileInfo gives for PDF.
			if (ini.GetInt("Query", "MultipageType", 2, 0u) == (int)ITaskProc.EMultipageMode.Append)
			{
				string combineFile = ini.GetString("Query", "CombineFile", "", 0u);
				bool combineFileComplete = true;
				if (combineFile.IsNullOrEmpty())
				{
					combineFile = "Combined";
					combineFileComplete = false;
				}
				string fileNameWithoutExtension = LongPath.GetFileStem(combineFile);
				if (fileNameWithoutExtension.IsNullOrEmpty())
				{
					fileNameWithoutExtension = "Combined";
					combineFileComplete = false;
				}
				string extension = LongPath.GetFileExtension(combineFile);
				if (extension.IsNullOrEmpty())
				{
					Utils.FileType type = Utils.Func.GetFileType(ini, "Query", "OutFormat", this.fileInfo, 0, Utils.FileType.Unknown);
					extension = "." + this.fileInfo.GetFileExtensionByType(type, "ext");
					combineFileComplete = false;
				}
				if (!combineFileComplete)
				{
					ini.SetString("Query", "CombineFile", fileNameWithoutExtension + extension, 0u);
				}
			}
			// Any non-Ok code from either settings step ends the job before a verb or chain runs.
			Utils.RC rc = this.Pre_Settings(ref errorDetails, ini);
			if (rc != RC.Ok)
			{
				return rc;
			}
			rc = this.Post_LoadSettings(ini);
			if (rc != RC.Ok)
			{
				return rc;
			}
			// A Job list runs its named sections in order as a chain. Each section is cloned,
			// renamed to Query, given MacrosInfo, and run once per current input file, starting
			// from the single Query/Filepath.
			if (ini.HasValue("Query", "Job", -1))
			{
				List<string> jobs = ini.GetStringList("Query", "Job", null);
				string finalOutFolder = ini.GetString("Query", "OutFolder", string.Empty, 0u);
				List<string> inputFiles = new List<string>();
				inputFiles.Add(ini.GetString("Query", "Filepath", string.Empty, 0u));
				List<string> tempFolders = new List<string>();
				// Overwritten by every ConvertFile step, so the detail report below reflects the
				// last ConvertFile run and stays null when the chain has none.
				List<Utils.Archive.Entry> extractedEntries = null;
				foreach (string jobName in jobs)
				{
					IniFile jobIni = ini.CloneFiltered(jobName);
					jobIni.RenameSection(jobName, "Query");
					jobIni.MergeSection(ini, "MacrosInfo", true);
					foreach (string inputFile in inputFiles)
					{
						jobIni.SetString("Query", "Filepath", inputFile, 0u);
						jobIni.CopyKey(ini, "Query", "ExistingFileActions");
						string outFolder;
						// Every step before the last gets a fresh unique temp folder per input
						// file, and those folders are deleted after the chain whatever its
						// outcome; only the last step writes to the caller's OutFolder.
						if (jobName != jobs.Last())
						{
							outFolder = FSExtensions.GetUniqueFolderName(this.tempFolderPath, "job-" + jobName, true);
							tempFolders.Add(outFolder);
						}
						else
						{
							outFolder = finalOutFolder;
						}
						jobIni.SetString("Query", "OutFolder", outFolder, 0u);
						List<string> outFiles = new List<string>();
						switch (jobIni.GetString("Query", "Verb", "", 0u))
						{
						case "ConvertFile":
							// Edit-operation and output-format sections go only to the first job
							// in the chain; FileInfo is merged into every ConvertFile step.
							if (jobName == jobs.First())
							{
								jobIni.MergeFrom(ini.CloneFiltered("EditOper_"), true);
								jobIni.MergeFrom(ini.CloneFiltered("OutFormat_"), true);
							}
							jobIni.MergeFrom(ini.CloneFiltered("FileInfo"), true);
							rc = this.ConvertFile(jobIni, outFiles, ref errorDetails, out extractedEntries);
							break;
						// A watermark step also receives the main Query's multipage keys, so its
						// Append mode and CombineFile match the caller's request, and it gets the
						// whole original ini as its job ini.
						case "AddWatermark":
							jobIni.MergeFrom(ini.CloneFiltered("Watermark_"), true);
							jobIni.CopyKey(ini, "Query", "MultipageType");
							jobIni.CopyKey(ini, "Query", "InsertTo");
							jobIni.CopyKey(ini, "Query", "CombineFile");
							jobIni.MergeFrom(ini.CloneFiltered("OutFormat_"), true);
							rc = this.AddWatermark(jobIni, ini, outFiles, ref errorDetails);
							break;
						default:
							rc = RC.InternalError;
							this.con.Warning("Illegal job item: " + jobName + "\n");
							break;
						}
						// The first non-Ok code leaves both loops; that code is returned after the
						// temp folders are removed.
						if (rc != RC.Ok)
						{
							break;
						}
						// After each run, inputFiles holds that run's output files, which feed the
						// next job in the chain.
						inputFiles = outFiles;
					}
					if (rc != RC.Ok)
					{
						break;
					}
				}
				if (rc == RC.Ok)
				{
					// The final file list is reported only on success. When GetDetailedInfo is
					// set, the extracted archive entries are appended as E_0, E_1 and so on, after
					// the first two characters of the serialized details are dropped.
					result = this.GetOutFilesAsString_IfSuccess(inputFiles);
					if (ini.GetBool("Query", "GetDetailedInfo", false, 0u) && !extractedEntries.IsNullOrEmpty())
					{
						IniFile detailsIni = new IniFile();
						detailsIni.SetInt("Result", "ExtractedFiles", extractedEntries.Count, 0u, null);
						for (int i = 0; i < extractedEntries.Count; i++)
						{
							detailsIni.SetString("Result", "E_" + i, extractedEntries[i].path, 0u);
						}
						result = result + "\n" + detailsIni.ToString().Substring(2);
					}
				}
				foreach (string tempFolder in tempFolders)
				{
					this.log.Trace("TL.Delete temp folder: \"" + tempFolder.ToTempVariablePath() + "\"\n");
					tempFolder.DeleteFolder();
				}
			}
			else
			{
				// Single-verb path: each Verb maps to one handler. Restart returns a restart
				// request directly, and an unknown verb is Ok only when a settings section was
				// handled.
				switch (ini.GetString("Query", "Verb", "", 0u))
				{
				case "PagesCount":
					rc = this.Fiwr.GetPageCount(ini, ref result, ref errorDetails);
					break;
				case "ColorBWPagesCount":
					rc = this.Fiwr.GetColorBWPageCount(ini, ref result, ref errorDetails);
					break;
				case "NotEmptyPages":
					rc = this.Fiwr.GetNotEmptyPages(ini, ref result, ref errorDetails);
					break;
				case "PagesWithBarcodes":
					rc = this.Fiwr.GetPagesWithBarcodes(ini, ref result, ref errorDetails);
					break;
				case "PageSizes":
					rc = this.Fiwr.GetPageSizes(ini, ref result, ref errorDetails);
					break;
				case "PageColors":
					rc = this.Fiwr.GetPageColors(ini, ref result, ref errorDetails);
					break;
				case "AttachmentsCount":
					rc = this.Fiwr.GetEmbeddedFileList(ini, ref result, ref errorDetails);
					break;
				case "ConvertExcelToIniFile":
					rc = this.ConvertExcelToIniFile(ini, ref result, ref errorDetails);
					break;
				case "ConvertFile":
					rc = this.ConvertFile(ini, ref result, ref errorDetails);
					break;
				case "CombineFiles":
					rc = this.CombineFiles(ini, ref result, ref errorDetails);
					break;
				case "CollageFiles":
					rc = this.CollageFiles(ini, ref result, ref errorDetails);
					break;
				case "ExtractContent":
					rc = this.ExtractContent(ini, ref result, ref errorDetails);
					break;
				case "GetConversionsForFormat":
					rc = this.GetConversionsForFormat(ini, ref result, ref errorDetails);
					break;
				case "AddWatermark":
					rc = this.AddWatermark(ini, ref result, ref errorDetails);
					break;
				case "GetWebFile":
					rc = this.GetWebFile(ini, ref result, ref errorDetails);
					break;
				case "GetDocumentPreview":
					rc = this.GetDocumentPreview(ini, ref result, ref errorDetails);
					break;
				case "GetFileMetadata":
					rc = this.GetFileMetadata(ini, ref result, ref errorDetails);
					break;
				case "GetFileBookmarkList":
					rc = this.GetFileBookmarkList(ini, ref result, ref errorDetails);
					break;
				case "GetFileType":
					rc = this.GetFileType(ini, ref result, ref errorDetails);
					break;
				case "GetEMailMessages":
					rc = this.GetEMailMessages(ini, ref result, ref errorDetails);
					break;
				case "CheckMailBoxSettings":
					rc = this.CheckMailBoxSettings(ini, ref result, ref errorDetails);
					break;
				case "CheckSmtpSettings":
					rc = this.CheckSmtpSettings(ini, ref result, ref errorDetails);
					break;
				case "SendEMail":
					rc = this.SendEMail(ini, ref result, ref errorDetails);
					break;
				case "DoEMailMessagesAction":
					rc = this.DoEMailMessagesAction(ini, ref result, ref errorDetails);
					break;
				case "GetFtpItemsList":
					rc = this.GetFtpItemsList(ini, ref result, ref errorDetails);
					break;
				case "GetFtpFiles":
					rc = this.GetFtpFiles(ini, ref result, ref errorDetails);
					break;
				case "UploadFilesToFtp":
					rc = this.UploadFilesToFtp(ini, ref result, ref errorDetails);
					break;
				case "CheckHttpConnection":
					rc = this.CheckHttpConnection(ini, ref result, ref errorDetails);
					break;
				case "UploadFilesToHttp":
					rc = this.UploadFilesToHttp(ini, ref result, ref errorDetails);
					break;
				case "GetPrintFormats":
					rc = this.Pwr.GetPrintFormats(ini, ref result, ref errorDetails);
					break;
				case "GetResolvedPrintSettingsForFile":
					rc = this.Pwr.GetResolvedPrintSettingsForFile(ini, ref result, ref errorDetails);
					break;
				case "PrintFile":
					rc = this.Pwr.PrintFile(ini, ref result, ref errorDetails);
					break;
				case "PrintFileList":
					rc = this.Plwr.PrintFileList(ini, ref result, ref errorDetails);
					break;
				case "PrintFileListAsCollage":
					rc = this.Plwr.PrintFileListAsCollage(ini, ref result, ref errorDetails);
					break;
				case "ConvertToCmyk":
					rc = this.ConvertToCmyk(ini, ref result, ref errorDetails);
					break;
				case "CsScript":
					rc = RC.UnsupportedFeature;
					break;
				case "Restart":
					rc = RC.PluginRestartRequest;
					break;
				default:
					rc = ((handledSections > 0) ? RC.Ok : RC.UnsupportedFeature);
					break;
				}
			}
			// Folders queued during this job are removed and the queue is emptied. A full
			// collection, a wait for finalizers and a second collection come before the memory
			// reading, so objects freed by finalizers are reclaimed first.
			garbageFolders?.ForEach(delegate(string f)
			{
				f.DeleteFolder();
			});
			garbageFolders?.Clear();
			GC.Collect();
			GC.WaitForPendingFinalizers();
			GC.Collect();
			// Growth is measured against the baseline processMemory0. For example, a 100 MB
			// baseline, 700 MB now and a 500 MB limit give 600 MB, which is over the limit. The
			// job's code is then kept in Result/Retcode of the result text and the call returns
			// PluginRestartRequest.
			long memoryOverhead = this.GetProcessMemory() - this.processMemory0;
			if (memoryOverhead > this.leaksLimit)
			{
				this.log.Warning($"TL.Memory leaks limit exceeded: {Func.ByteSize2ShortString(memoryOverhead)} > {Func.ByteSize2ShortString(this.leaksLimit)}. TL will be reload");
				IniFile resultIni = new IniFile();
				if (!result.IsNullOrEmpty())
				{
					resultIni.LoadFromResource(result);
				}
				resultIni.SetInt("Result", "Retcode", (int)rc, 0u, null);
				result = resultIni.ToString();
				rc = RC.PluginRestartRequest;
			}
			else if (memoryOverhead > 0)
			{
				this.log.Info("TL.Memory overhead " + Func.ByteSize2ShortString(memoryOverhead));
			}
			// jobCount grows on every call that reaches this point. Scripts carrying
			// LoadingSettings are counted but never trigger this restart, and the original code is
			// kept in Retcode the same way as for the memory limit.
			if (++this.jobCount >= this.restartAfterJobs && !ini.HasSection("LoadingSettings"))
			{
				this.log.Warning($"TL.Maximum job count ({this.jobCount}) exceeded. TL will be reload\n");
				IniFile resultIni = new IniFile();
				if (!result.IsNullOrEmpty())
				{
					resultIni.LoadFromResource(result);
				}
				resultIni.SetInt("Result", "Retcode", (int)rc, 0u, null);
				result = resultIni.ToString();
				rc = RC.PluginRestartRequest;
			}
			return rc;
		}

		/// <summary>
		/// The list is created on first use; queued folders are deleted at the end of the current
		/// Call_TaskProcessor.
		/// </summary>
		private void AddToGarbage(string folder)
		{
			if (this.garbageFolders == null)
			{
				this.garbageFolders = new List<string>();
			}
			this.garbageFolders.Add(folder);
		}

		/// <summary>
		/// Private bytes of the current process, compared with processMemory0 after each job.
		/// </summary>
		private long GetProcessMemory()
		{
			return Process.GetCurrentProcess().PrivateMemorySize64;
		}

		/// <summary>
		/// Builds the success result with Retcode Ok, a Files count and keys F_0 to F_(n-1). For
		/// example, two paths give Files=2, F_0 and F_1; an empty list gives Files=0.
		/// </summary>
		internal string GetOutFilesAsString_IfSuccess(List<string> commonOutFilesList)
		{
			IniFile iniFile = new IniFile();
			iniFile.SetInt("Result", "Retcode", (int)RC.Ok, 0u, null);
			iniFile.SetInt("Result", "Files", commonOutFilesList.Count, 0u, null);
			for (int i = 0; i < commonOutFilesList.Count; i++)
			{
				iniFile.SetString("Result", "F_" + i, commonOutFilesList[i], 0u);
			}
			return iniFile.ToString();
		}

		/// <summary>
		/// With DbgStop set, it asks for a debugger to be attached, and it breaks into that
		/// debugger only when running standalone.
		/// </summary>
		internal void DebugStop()
		{
			if (this.DbgStop)
			{
				Debugger.Launch();
				if (this.IsStandalone)
				{
					Debugger.Break();
				}
			}
		}

		/// <summary>
		/// Every EHelperID value, in enum order, except Unknown and the IDs listed in
		/// disabledHelpers.
		/// </summary>
		internal List<ITaskProc.EHelperID> GetEnabledHelperIdList()
		{
			return (from ITaskProc.EHelperID x in Enum.GetValues(typeof(ITaskProc.EHelperID)).OfType<ITaskProc.EHelperID>()
				where x != ITaskProc.EHelperID.Unknown && !this.disabledHelpers.Contains(x)
				select x).ToList();
		}

		/// <summary>
		/// True only for the two helper IDs compared below.
		/// </summary>
		internal static bool IsAspose(ITaskProc.EHelperID hid)
		{
			if (hid == ITaskProc.EHelperID.AsposeWords || hid == ITaskProc.EHelperID.AsposeCells)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Asks the processor for helper info with the installed-application check on; a non-Ok
		/// code or any exception counts as absent.
		/// </summary>
		internal bool IsHelperPresent(ITaskProc.EProcID pid, ITaskProc.EHelperID hid)
		{
			try
			{
				ITaskProc.CHelperInfo hi = new ITaskProc.CHelperInfo
				{
					procedureID = pid,
					checkInstalledApps = true
				};
				if (this.tpImpl.GetHelperInfo(hid, ref hi) == RC.Ok)
				{
					return true;
				}
			}
			catch
			{
			}
			return false;
		}

		/// <summary>
		/// Looks the type up by lowercased extension, first mapping entries in additionalExts to
		/// their target extension. If that fails, a second lookup on the full path with the flag
		/// set is tried. wrongExtension is true when the alias map was used or only the second
		/// lookup succeeded; a path with no extension returns InvalidParameter.
		/// </summary>
		internal Utils.RC GetFileType(string filepath, out Utils.FileType result, out bool wrongExtension)
		{
			result = Utils.FileType.Unknown;
			wrongExtension = false;
			string extLower = filepath.GetExtLower();
			if (extLower == null)
			{
				return RC.InvalidParameter;
			}
			if (this.additionalExts.ContainsKey(extLower))
			{
				extLower = this.additionalExts[extLower];
				wrongExtension = true;
			}
			Utils.RC fileType = this.fileInfo.GetFileType(extLower, out result);
			if (fileType == RC.Ok)
			{
				return fileType;
			}
			fileType = this.fileInfo.GetFileType(filepath, out result, true);
			if (fileType == RC.Ok)
			{
				wrongExtension = true;
				return fileType;
			}
			return RC.UnsupportedFileType;
		}

		/// <summary>
		/// Adds an Exif expander to the wrapper's extra macro handlers for one Expand call and
		/// restores the previous handler state in finally. exifDict is a captured local passed by
		/// ref, so what Exif.Expand stores persists across handler calls within this expansion. Any
		/// exception yields null.
		/// </summary>
		private string ExpandMacro(string template, Utils.MacrosWrapper mw)
		{
			Dictionary<string, string> exifDict = null;
			Func<string, string[], string> additionalMacroshandler = (string src2, string[] p2) => Exif.Expand(src2, p2, ref exifDict);
			bool hadHandler = mw.AdditionalMacroshandler != null;
			try
			{
				if (hadHandler)
				{
					mw.AdditionalMacroshandler += additionalMacroshandler;
				}
				else
				{
					mw.AdditionalMacroshandler = additionalMacroshandler;
				}
				return mw.Expand(template);
			}
			catch
			{
			}
			finally
			{
				if (hadHandler)
				{
					mw.AdditionalMacroshandler -= additionalMacroshandler;
				}
				else
				{
					mw.AdditionalMacroshandler = null;
				}
			}
			return null;
		}

		private void Test()
		{
		}

		/// <summary>
		/// With fewer than three arguments it only prints the current folders; otherwise argv[1]
		/// and argv[2], with single quotes trimmed, become the output and sample folders, and
		/// argv[0] is not read.
		/// </summary>
		private void Tp_IntegralTestConf(List<string> argv)
		{
			if (argv.Count < 3)
			{
				this.con.Print("itestconf: Out folder: \"" + TaskLauncher.TpTest.OutFolder + "\", Sample folder: \"" + TaskLauncher.TpTest.SampleFolder + "\"\n");
				return;
			}
			TaskLauncher.TpTest.OutFolder = argv[1].Trim('\'');
			TaskLauncher.TpTest.SampleFolder = argv[2].Trim('\'');
			this.con.Print("set itest config: Out folder: \"" + TaskLauncher.TpTest.OutFolder + "\", Sample folder: \"" + TaskLauncher.TpTest.SampleFolder + "\"\n");
		}

		/// <summary>
		/// Needs standalone initialization and empty loading settings; the console callback is
		/// switched off while the tests run.
		/// </summary>
		private void Tp_IntegralTest(List<string> argv)
		{
			if (!this.Init_Standalone())
			{
				return;
			}
			this.SetLoadingSettings(new IniFile());
			this.disableConsoleCallback = true;
			new TaskLauncher.TpTest().TestAllMethods(argv);
			this.disableConsoleCallback = false;
		}

		/// <summary>
		/// Single-verb form: the same ini serves as both settings and job ini, and the result text
		/// is built only on success.
		/// </summary>
		private Utils.RC AddWatermark(IniFile ini, ref string result, ref string errorDetails)
		{
			List<string> outFiles = new List<string>();
			Utils.RC rc = this.AddWatermark(ini, ini, outFiles, ref errorDetails);
			if (rc == RC.Ok)
			{
				result = this.GetOutFilesAsString_IfSuccess(outFiles);
			}
			return rc;
		}

		/// <summary>
		/// ini supplies the settings and jobIniFile is handed to the processor. A missing Filepath
		/// returns InternalError; an unsupported type is logged and returns Ok with no output
		/// files, so a following chain step receives an empty input list.
		/// </summary>
		private Utils.RC AddWatermark(IniFile ini, IniFile jobIniFile, List<string> commonOutFilesList, ref string errorDetails)
		{
			string filepath = ini.GetString("Query", "Filepath", "", 0u);
			if (filepath.IsNullOrEmpty())
			{
				return RC.InternalError;
			}
			this.fileInfo.GetFileType(filepath, out Utils.FileType type, false);
			if (type != Utils.FileType.Pdf && type != Utils.FileType.Jpeg && type != Utils.FileType.Png && type != Utils.FileType.Tiff)
			{
				this.log.Warning($"Watermark on {type} not supported yet");
				return RC.Ok;
			}
			// OutFormat is forced to the source type, so the watermarked output keeps the input's
			// format; PDF uses its own helper and the raster types use GPHelper.
			Func.SetFileType(ini, "Query", "OutFormat", this.fileInfo, type, 0);
			ITaskProc.Convert_DataExchange convert_DataExchange = new ITaskProc.Convert_DataExchange
			{
				sFile = filepath,
				jobIniFile = jobIniFile,
				helperID = ((type != Utils.FileType.Pdf) ? ITaskProc.EHelperID.GPHelper : ITaskProc.EHelperID.PatagamesPdfium)
			};
			convert_DataExchange.mw.srcFilepath = filepath;
			convert_DataExchange.mw.outFileNameTemplate = ini.GetString("Query", "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}", 0u);
			convert_DataExchange.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd", null));
			switch (type)
			{
			case Utils.FileType.Pdf:
				convert_DataExchange.SaveSettings = new ITaskProc.CPDFSaveSettings
				{
					ps = FormatSaveSettings.FromIni<Pdf_SaveSettings>(ini)
				};
				break;
			case Utils.FileType.Jpeg:
				convert_DataExchange.SaveSettings = new ITaskProc.CJPEGSaveSettings
				{
					js = FormatSaveSettings.FromIni<Jpeg_SaveSettings>(ini)
				};
				break;
			case Utils.FileType.Png:
				convert_DataExchange.SaveSettings = new ITaskProc.CPNGSaveSettings
				{
					ps = FormatSaveSettings.FromIni<Png_SaveSettings>(ini),
					nResolution = ini.GetInt("Query", "RasterizationResolution", 300, 0u)
				};
				break;
			case Utils.FileType.Tiff:
				convert_DataExchange.SaveSettings = new ITaskProc.CTIFFSaveSettings
				{
					ts = FormatSaveSettings.FromIni<Tiff_SaveSettings>(ini),
					nResolution = ini.GetInt("Query", "RasterizationResolution", 300, 0u)
				};
				break;
			}
			// Applies the common output settings. In Append mode the name template is replaced by
			// CombineFile, which defaults to Combine plus the source type's extension.
			if (convert_DataExchange.SaveSettings is ITaskProc.CSaveSettings cSaveSettings)
			{
				cSaveSettings.sOutFolder = ini.GetString("Query", "OutFolder", "", 0u);
				cSaveSettings.sPageRange = ini.GetString("Query", "PageRange", "all", 0u);
				cSaveSettings.nOverwriteExistingFile = (ITaskProc.ExistingFileActions)ini.GetInt("Query", "ExistingFileActions", 0, 0u);
				if (cSaveSettings is ITaskProc.CMultipageSaveSettings cMultipageSaveSettings)
				{
					ITaskProc.EMultipageMode nMultipageMode = (cMultipageSaveSettings.nMultipageMode = (ITaskProc.EMultipageMode)ini.GetInt("Query", "MultipageType", 2, 0u));
					if (nMultipageMode == ITaskProc.EMultipageMode.Append)
					{
						convert_DataExchange.mw.outFileNameTemplate = ini.GetString("Query", "CombineFile", "Combine." + this.fileInfo.GetFileExtensionByType(type, "ext"), 0u);
					}
				}
			}
			// Reads Watermark_1, Watermark_2 and so on up to the first missing index. For example,
			// sections 1, 2 and 4 give two watermarks. A non-empty ImagePath makes an image
			// watermark, prepared through PrepareImageWatermark; otherwise a text watermark is
			// made.
			for (int i = 0; ini.HasSection($"Watermark_{i + 1}"); i++)
			{
				string section = $"Watermark_{i + 1}";
				ITaskProc.CPerPageWatermark cPerPageWatermark;
				if (!ini.GetString(section, "ImagePath", "", 0u).IsNullOrEmpty())
				{
					cPerPageWatermark = new ITaskProc.CImageFileOnPageWatermark();
					Tp_Data_Extensions.To_CImageFileOnPageWatermark(Tp_ImageWatermark.FromIni(ini, section, ""), (ITaskProc.CImageFileOnPageWatermark)cPerPageWatermark, (ITaskProc.CImageFileOnPageWatermark x, Utils.MacrosWrapper y) => this.PrepareImageWatermark(x, y));
				}
				else
				{
					cPerPageWatermark = new ITaskProc.CTextOnPageWatermark();
					Tp_Data_Extensions.To_CTextOnPageWatermark(Tp_TextWatermark.FromIni(ini, section, ""), (ITaskProc.CTextOnPageWatermark)cPerPageWatermark);
				}
				convert_DataExchange.EditOperationsList.Add(cPerPageWatermark);
			}
			this.con.Print("Adding watermark: " + convert_DataExchange.sFile + "\n");
			// An exception returns PluginMayBeDamaged with its message appended, and Ok with no
			// output files becomes FileListIsEmpty.
			Utils.RC rc = RC.Error;
			try
			{
				this.log.ClearTPHelperLog();
				rc = this.tpImpl.ConvertFile(ref convert_DataExchange);
				this.log.TryAppendFromTPHelperLog(rc, true, null);
				if (rc == RC.Ok && convert_DataExchange.saOutFilesList.IsEmpty())
				{
					rc = RC.FileListIsEmpty;
				}
			}
			catch (Exception ex)
			{
				errorDetails = errorDetails + "\n" + ex.Message;
				this.log.TryAppendFromTPHelperLog(RC.PluginMayBeDamaged, true, "TP exception log:");
				return RC.PluginMayBeDamaged;
			}
			if (rc == RC.Ok)
			{
				this.con.Ok(" Ok \n");
				for (int j = 0; j < convert_DataExchange.saOutFilesList.Count; j++)
				{
					commonOutFilesList.Add(convert_DataExchange.saOutFilesList[j].m_sFileName);
				}
			}
			else
			{
				this.con.Error(" Error: " + Utils.RCExtensions.GetDescription(rc) + "\n");
			}
			this.tlapp.ForceRefreshUI();
			return rc;
		}

		/// <summary>
		/// Expands macros only when the path contains "{". An unrecognized type fails and a raster
		/// type is used as is. Other types first write any embedded data to an EmbeddedImage file
		/// in the temp folder and clear the embedding, then go through PrepareImage, whose new path
		/// replaces sImageFilePath.
		/// </summary>
		internal bool PrepareImageWatermark(ITaskProc.CImageFileOnPageWatermark wmr, Utils.MacrosWrapper pathResolver)
		{
			if (pathResolver != null && wmr.sImageFilePath.Contains("{"))
			{
				wmr.sImageFilePath = pathResolver.Expand(wmr.sImageFilePath, null, true);
			}
			Utils.FileType type;
			if (this.fileInfo.GetFileType(wmr.sImageFilePath, out type, false) == RC.Ok)
			{
				if (Utils.FilesInfo.IsRaster(type))
				{
					return true;
				}
			}
			else
			{
				this.SetImageWatermarkError(wmr);
				return false;
			}
			if (wmr.embedImage && !wmr.embeddedImageData.IsNullOrEmpty())
			{
				wmr.sImageFilePath = LongPath.CombineTwo(this.tempFolderPath, "EmbeddedImage" + LongPath.GetFileExtension(wmr.sImageFilePath));
				try
				{
					LongFile.WriteBytes(wmr.sImageFilePath, wmr.embeddedImageData);
				}
				catch
				{
					this.log.Error("Can not write \"" + wmr.sImageFilePath + "\"");
					this.SetImageWatermarkError(wmr);
					return false;
				}
				wmr.embedImage = false;
				wmr.embeddedImageData = null;
			}
			if (this.PrepareImage(wmr.sImageFilePath, out string newFilepath, wmr) != RC.Ok)
			{
				this.SetImageWatermarkError(wmr);
				return false;
			}
			wmr.sImageFilePath = newFilepath;
			return true;
		}

		/// <summary>
		/// Url and OutFolder are required and UserAgent is optional; a failed download returns
		/// FileIOError with the client's message appended to errorDetails.
		/// </summary>
		internal Utils.RC GetWebFile(IniFile ini, ref string result, ref string errorDetails)
		{
			string url = ini.GetString("Query", "Url", string.Empty, 0u);
			string outFolder = ini.GetString("Query", "OutFolder", string.Empty, 0u);
			string userAgent = ini.GetString("Query", "UserAgent", string.Empty, 0u);
			if (url.IsNullOrEmpty() || outFolder.IsNullOrEmpty())
			{
				return RC.InvalidParameter;
			}
			Utils.WebClientEx webClientEx = new Utils.WebClientEx();
			this.con.Print("Downloading: " + url + "\n");
			Utils.RC rc = RC.Error;
			if (webClientEx.SaveFileToFolder(outFolder, url, userAgent, out string fileName))
			{
				rc = RC.Ok;
				this.con.Ok(" Ok \n");
			}
			else
			{
				rc = RC.FileIOError;
				errorDetails = errorDetails + "\n" + webClientEx.errorMsg;
				this.con.Error(" Error: " + Utils.RCExtensions.GetDescription(rc) + "\n" + errorDetails + "\n");
			}
			this.tlapp.ForceRefreshUI();
			return rc;
		}
	}
}
