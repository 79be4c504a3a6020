/*
 * Implements verbs of the task launcher's core: collaging and combining files through the task
 * processor, and a small interactive console for inspecting and driving it. CollageFiles and
 * CombineFiles each read a "Query" section from an IniFile, call tpImpl, and on success rewrite
 * the same IniFile into a "Result" section whose text becomes the result string. Console commands
 * are split into words by RunCmd and dispatched to helpers, most of which first call
 * Init_Standalone so tpImpl and Cfw exist before use. SetupConsoleCallback and
 * CleanupConsoleCallback share conPos and postCallbackMessage and are meant to bracket a run that
 * prints progress to the console.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.IO;
using System.Text;
using Utils;
using CaldaZa;
using Microsoft.Win32;
using Microsoft.Win32.SafeHandles;

namespace TaskLauncher
{
	internal partial class TLCore
	{
		/// <summary>
		/// Toggled by the "dbg-callback" console command; any non-zero integer argument turns it
		/// on.
		/// </summary>
		private bool dbgCallback;
		private bool disableConsoleCallback;
		private bool dbgDumpScript;
		/// <summary>
		/// Console position saved by SetupConsoleCallback; CleanupConsoleCallback clears text from
		/// one before it.
		/// </summary>
		private int conPos;
		private int procStageInProcess_Counter;
		/// <summary>
		/// Warning shown once by CleanupConsoleCallback after the progress text is cleared; reset
		/// to null at setup.
		/// </summary>
		private string postCallbackMessage;

		#region Codecs
		internal ConvertFileWrapper _cfw = null;
		internal ExtractContentWrapper _ecw = null;
		private FileInfoWrapper _fiwr = null;
		private PrintWrapper _pwr = null;
		private PrintListWrapper _plwr = null;
		#endregion

		#region Fields
		internal const string AppName = "TaskLauncher";
		internal DateTime tm2, tm3;
		internal bool isVisibleInSlaveMode;
		internal TPLog log;
		internal CaldaZa.CTaskProc tpImpl = null;  // Task processor
		internal IntPtr thisHWND, ownerHWND;  // The program's handle
		internal bool terminating;  // Used in CallbackImpl to skip status message.
		internal ITLApp tlapp; // GUI
		internal ConsoleBase con;  // A GUI wrapper for faster output.
		internal string userConfigError;  // Error in user configuration file.
		internal string tempFolderPath;

		private int jobCount; //Used for creating unique temp folders 
		private List<string> garbageFolders;
		#endregion

		internal long processMemory0;
		#region singleton
		private static TLCore _tlc;
		#endregion

		/// <summary>
		/// Builds collages from the F_ files in [Query]: raster inputs are used as they are, other
		/// inputs are first converted to BMP in a temporary folder. BuildMode 0 makes one collage
		/// per file, named after that file; any other value makes a single collage of all files.
		/// Returns Cancel as soon as CallbackImpl reports false, and NotImplemented for output
		/// formats other than PDF and TIFF.
		/// </summary>
		public RC CollageFiles(IniFile ini, ref string result, ref string errorDetails)
		{
			var rc = RC.Ok;
			string tempFolderForRasterize = null;
			try {
				con.Print("Collage files:\n");
				// The output format picks the helper: PDF goes to PatagamesPdfium, TIFF to
				// GPHelper.
				var outType = ini.GetFileType("Query", "OutFormat", fileInfo, 0, FileType.Unknown);
				ITaskProc.EHelperID helperID;
				switch (outType) {
				case FileType.Pdf: helperID = ITaskProc.EHelperID.PatagamesPdfium; break;
				case FileType.Tiff: helperID = ITaskProc.EHelperID.GPHelper; break;
				default: return RC.NotImplemented;
				}
				var saFilesList_orig = ini.GetIndexedStrings("Query", "F_");
				if (saFilesList_orig.IsNullOrEmpty()) {
					return RC.FileListIsEmpty;
				}
				// A single progress grain whose total is the number of input files; it is prepared
				// here but is not attached to callbackData in this method.
				var callbacks = new List<ITaskProc.CDataCallback.CGrain>();
				callbacks.Add(new ITaskProc.CDataCallback.CGrain() {
					pid = ITaskProc.EProcID.Undefined,
					duration = 1,
					nActual = 0,
					nTotal = saFilesList_orig.Count,
                    bProgressIsValid = true
				});
				var callbackData = new ITaskProc.CDataCallback() {
					ps = ITaskProc.CDataCallback.EProcStage.Alive
				};

				int buildMode = ini.GetInt("Query", "BuildMode", 0);
				// A fresh unique folder for rasterized copies; the finally block deletes it on
				// every exit path, including cancel and exceptions.
				tempFolderForRasterize = tempFolderPath.GetUniqueFolder("collage").NormEndSlash();
				string image_path = "";
				var saFilesList_forCollage = new List<string>();
				// Conversion settings shared by every non-raster file; only Filepath changes per
				// file. CreateNewFile avoids overwriting when two sources produce the same name.
				var convIni = new IniFile();
				convIni.SetString("Query", "Verb", "ConvertFile");
				convIni.SetString("Query", "OutFolder", tempFolderForRasterize);
				convIni.SetFileType("Query", "OutFormat", fileInfo, FileType.Bmp, 0);
				convIni.SetInt("Query", "ExistingFileActions", (int)ITaskProc.ExistingFileActions.CreateNewFile);
				convIni.SetInt("Query", "MultipageType", (int)ITaskProc.EMultipageMode.AsIs);
				convIni.CopyKey(ini, "Query", "RasterizationResolution");
				convIni.CopyKey(ini, "Query", "SrcPwd");
				List<Archive.Entry> tmp_file_lst;
				foreach (var it in saFilesList_orig) {
					if (!CallbackImpl(ref callbackData))
						return RC.Cancel;
					var filepath = it;
					FileType ft;
					fileInfo.GetFileType(filepath, out ft);
					if (FilesInfo.IsRaster(ft)) {
						saFilesList_forCollage.Add(filepath);
						continue;
					}
					convIni.SetString("Query", "Filepath", filepath);
					// The collage list is handed to ConvertFile together with the per-file
					// settings.
					ConvertFile(convIni, saFilesList_forCollage, ref image_path, out tmp_file_lst);
				}
				if (saFilesList_forCollage.IsNullOrEmpty())
					return RC.FileListIsEmpty;

				//Prepare inifile
				var clgIni = ini.CloneFiltered("Query");
				clgIni.RenameSection("Query", "Collage");
				clgIni.GetKeyNames("Collage", "F_")?.ForEach(x => clgIni.RemoveKey("Collage", x));

				var saDataEx = new ITaskProc.Collage_DataExchange() {
					saFilesList = saFilesList_forCollage.ToArray(),
					helperID = helperID,
					jobIniFile = clgIni,
					SaveSettings = new ITaskProc.CTIFFSaveSettings {
						sOutFolder = ini.GetString("Query", "OutFolder", ""),
					},
				};

				// Default name template; in mode 0 it is replaced per file by that file's name.
				saDataEx.mw.outFileNameTemplate = ini.GetString("Query", "OutFileNameTemplate", "Collaged.{*DstFileExt}");

				// Mode 0: one CollageFilesList call per file, with F_0 overwritten each time. The
				// loop stops at the first error or empty output, so with three files and a failure
				// on the second, the third is never processed.
				if (buildMode == 0) { 
					foreach (var filepath in saFilesList_forCollage) {
						if (!CallbackImpl(ref callbackData))
							return RC.Cancel;
						con.Print(filepath + "\n");
						saDataEx.mw.outFileNameTemplate = Path.GetFileName(filepath);
						saDataEx.jobIniFile.SetString("Collage", "F_0", filepath);
						rc = tpImpl.CollageFilesList(ref saDataEx);

						if (rc == RC.Ok && saDataEx.saOutFilesList.IsEmpty())
							rc = RC.FileListIsEmpty;
						if (rc != RC.Ok)
							break;
					}
				} 
				else {
					if (!CallbackImpl(ref callbackData))
						return RC.Cancel;
					saDataEx.jobIniFile.SetIndexedStrings(saFilesList_forCollage, "Collage", "F_");
					rc = tpImpl.CollageFilesList(ref saDataEx);
				}
				// An Ok result with no output files is still reported as FileListIsEmpty; in mode
				// 0 this checks only the last call's output.
				if (rc == RC.Ok && saDataEx.saOutFilesList.IsEmpty())
						rc = RC.FileListIsEmpty;

				if (rc == RC.Ok) {
					con.Ok(" Ok \n");
					// The input IniFile is reused as the reply: cleared, then filled with Retcode,
					// Files and one F_i key per output file.
					ini.ClearSections();
					ini.SetInt("Result", "Retcode", (int)RC.Ok);
					ini.SetInt("Result", "Files", saDataEx.saOutFilesList.Count);
					for (int i = 0; i < saDataEx.saOutFilesList.Count; i++)
						ini.SetString("Result", "F_" + i, saDataEx.saOutFilesList[i].m_sFileName);
					result = ini.ToString();
					tlapp.ForceRefreshUI();
				}
				else
					con.Error("TL.Error: " + errorDetails + "\n" + rc.GetDescription() + "\n");
				return rc;
			}
			catch(Exception e) {
				// Exceptions are reduced to their message appended to errorDetails, and the task
				// processor's helper log is copied into the log.
				errorDetails += "\n" + e.Message;
				log.TryAppendFromTPHelperLog(RC.Error, true, "TP exception log:");
				return RC.Error;
			}
			finally {
				FSExtensions.TryDeleteDirectory(tempFolderForRasterize);
			}
		}

		/// <summary>
		/// Combines the F_ files of [Query] into one output through PatagamesPdfium. Files whose
		/// type the helper does not accept as a source are returned untouched as Result F_ keys,
		/// and the combined file is written as Result OutFile.
		/// </summary>
		public RC CombineFiles(IniFile ini, ref string result, ref string errorDetails)
		{
			RC rc = RC.Ok;
			var helper = new ITaskProc.CHelperInfo();
			try {
				// Asks the helper which source types it accepts for CombineList;
				// checkInstalledApps requests that installed applications be checked as well.
				helper.procedureID = ITaskProc.EProcID.CombineList;
				helper.checkInstalledApps = true;
				tpImpl.GetHelperInfo (ITaskProc.EHelperID.PatagamesPdfium, ref helper);
			}
			catch(Exception pe) {
				log?.Error(pe.ToString());
				log.TryAppendFromTPHelperLog(RC.BadOpen, true, "TP exception log:");
				return RC.BadOpen;
			}

			var uncombinedFiles = new List<string>();
			var saFilesList_in = new List<string>();
			// Reads F_0, F_1, ... until the first missing or empty key, so a gap ends the list:
			// with F_0 and F_2 set, only F_0 is read.
			for (int i = 0; ; ++i) {
				string path = ini.GetString("Query", string.Format("F_{0}", i), "");

				if (path.IsNullOrEmpty())
					break;

				FileType ft;
				fileInfo.GetFileType(path, out ft);
				// When the helper reports no source list at all, every file goes to
				// uncombinedFiles and the method returns FileListIsEmpty.
				if (helper.srcFilesList != null && helper.srcFilesList.Contains((ITaskProc.EFileType)ft))
					saFilesList_in.Add(path);
				else
					uncombinedFiles.Add(path);
			}

			if (saFilesList_in.IsNullOrEmpty())
				return RC.FileListIsEmpty;
			con.Print($"CombineFiles: {saFilesList_in.Count}\n");
			var saDataEx = new ITaskProc.Combine_DataExchange() {
				helperID = ITaskProc.EHelperID.PatagamesPdfium,
				saFilesList = saFilesList_in.ToArray(),
				SaveSettings = new ITaskProc.CPDFSaveSettings {
					sPageRange = "all",
					sOutFolder = ini.GetString("Query", "OutFolder", ""),
					nOverwriteExistingFile = (ITaskProc.ExistingFileActions) ini.GetInt("Query", "ExistingFileActions", 0),
				},
			};
			saDataEx.mw.outFileNameTemplate = ini.GetString("Query", "OutFileNameTemplate", "Combined.{*DstFileExt}");

			// The helper log is cleared first so the later appends show only this combine run.
			log.ClearTPHelperLog();
			try {
				rc = tpImpl.CombineFilesList(ref saDataEx);
			}
			catch(Exception ex) {
				errorDetails = $"{ex}\n";
			}

			if (rc == RC.Ok && saDataEx.saOutFilesList.IsEmpty())
				rc = RC.FileListIsEmpty;

			if (rc == RC.Ok) {
				con.Ok(" Ok \n");
				log.TryAppendFromTPHelperLog_IfVerbose(rc, true);
				ini.ClearSections();
				ini.SetInt("Result", "Retcode", (int)rc);
				// Only the first output file is reported.
				ini.SetString("Result", "OutFile", saDataEx.saOutFilesList[0].m_sFileName);
				ini.SetIndexedStrings(uncombinedFiles, "Result", "F_");
				result = ini.ToString();
			}
			else {
				con.Error(" Error: " + rc.GetDescription() + "\n" + errorDetails);
				log.TryAppendFromTPHelperLog(rc, true, null);
			}
			tlapp.ForceRefreshUI();
			return rc;
		}

		/// <summary>
		/// Records where progress output begins. Does nothing when the main window is hidden,
		/// matching CleanupConsoleCallback, which also checks visibility before clearing.
		/// </summary>
		internal void SetupConsoleCallback()
		{
			if (!tlapp.IsMainWindowVisible)
				return;
			conPos = con.GetConsolePos();
			procStageInProcess_Counter = 0;
			postCallbackMessage = null;
		}

		internal void CleanupConsoleCallback()
		{
			if (!tlapp.IsMainWindowVisible)
				return;
			// Removes everything printed since setup, then shows any pending message so it
			// survives the clearing.
			con.ClearTextFromPos(conPos - 1);
			if (!postCallbackMessage.IsNullOrEmpty())
				con.Warning(postCallbackMessage);
		}

		/// <summary>
		/// Splits a command line on double quotes: even pieces lie outside quotes and are split on
		/// spaces, odd pieces are quoted text kept whole. For example, run "C:\a b\s.txt" 3 yields
		/// run, C:\a b\s.txt and 3. An empty line gives no words and nothing runs.
		/// </summary>
		internal void RunCmd(string cmdLine)
		{
			var arr = from element in cmdLine.Split('\"').Select((element, index) => index % 2 == 0 ? element.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries) : new string[] { element })
					  from element2 in element
					  select element2;
			var args = arr.ToList();
			if (!args.IsEmpty())
				RunCmd(args);
		}

		/// <summary>
		/// Dispatches on the first word. Commands given too few arguments are ignored silently;
		/// unknown verbs print an "Illegal" warning.
		/// </summary>
		internal void RunCmd(List<string> argv)
		{
			string verb = argv[0];
			switch (verb) {
			case "?": //alias
			case "help":
				con.Print("=== Commands: ===\n");
				con.Print("cls - clear console\n");
				con.Print("run <script path> [N] - N is repeat count\n");

				con.Print("show-cnv-helpers <from> <to>\n");
				con.Print("show-cnv-helpers-for-format\n");
				con.Print("show-cnv-chains-for-format <to> [from]: from == null -> from all formats\n");
				con.Print("show-prn-helpers-for-format - format OR all\n");
				con.Print("show-getinfo-helpers-for-format - format OR all\n");
				con.Print("hl show helpers list\n");
				con.Print("dh <HelperName> - disable helper\n");
				con.Print("dbg-callback <0/1> - on/off callback debug mode\n");
				con.Print("dbg-dump-script <0/1> - on/off get current script\n");
				con.Print("dbg-stop <0/1> - 1: load debugger\n");
				con.Print("who-is-locking <filepath> - detect who is locking a file\n");
				con.Print("sinfo - print settings info\n");
				// The integral test commands are listed only in standalone mode, but are
				// dispatched below in any mode.
				if (IsStandalone) {
					con.Print("itestconf <outfolder> <samplefolder>\n");
					con.Print("itest [<hid:HELPER-ID/*> <pid:PROC-ID/*> [<srcf/*>] [<dstf/*>]] - integral test TaskProc\n");
				}
				con.Print("\n");
				break;
			case "cls":
				con.Cls();
				con.Print("");
				break;
			case "run":
				if (argv.Count < 2)
					break;
				// The repeat count defaults to "1" when no third word is given.
				RunScript(argv[1], argv.Count >= 3 ? argv[2] : "1");
				break;
			case "show-cnv-helpers":
				if (argv.Count < 3)
					break;
				ShowCnvHelpers(argv[1], argv[2]);
				break;
			case "show-cnv-helpers-for-format":
				if (argv.Count < 2)
					break;
				ShowCnvHelpersForFormat(argv[1]);
				break;
			case "show-cnv-chains-for-format":
				if (argv.Count < 2)
					break;
				ShowConversionsForFormat(argv[1], argv.Count >= 3 ? argv[2] : null);
				break;
			case "show-prn-helpers-for-format":
				if (argv.Count < 2)
					break;
				ShowPrnHelpersForFormat(argv[1]);
				break;
			case "show-getinfo-helpers-for-format":
				if (argv.Count < 2)
					break;
				ShowGetInfoHelpersForFormat(argv[1]);
				break;
			case "hl":
				HelpersList();
				break;
			case "dh":
				if (argv.Count < 2)
					break;
				DisableHelper(argv[1]);
				break;
			case "dbg-callback":
				if (argv.Count < 2)
					break;
				if (int.TryParse(argv[1], out int dbgCb)) {
					dbgCallback = (dbgCb == 0) ? false : true;
					con.Print($"dbgCallback={dbgCallback}\n");
				}
				else
					con.Warning("Invalid param: " + argv[1] + "\n");
				break;
			case "dbg-dump-script":
				if (argv.Count < 2)
					break;
				if (int.TryParse(argv[1], out int dbgDmp)) {
					dbgDumpScript = (dbgDmp == 0) ? false : true;
					con.Print($"dbgDumpScript={dbgDumpScript}\n");
				}
				else
					con.Warning("Invalid param: " + argv[1] + "\n");
				break;
			case "dbg-stop":
				if (argv.Count < 2)
					break;
				if (int.TryParse(argv[1], out int dbgStop)) {
					DbgStop = (dbgStop == 0) ? false : true;
					con.Print($"DbgStop={DbgStop}\n");
				}
				else
					con.Warning("Invalid param: " + argv[1] + "\n");
				break;
			case "sinfo":
				Sinfo();
				break;
			case "who-is-locking":
				if (argv.Count < 2)
					break;
				WhoIsLocking(argv[1]);
				break;
			case "itestconf":
				Tp_IntegralTestConf(argv);
				break;
			case "itest":
				Tp_IntegralTest(argv);
				break;
			case "test":
				Test();
				break;
			default:
				con.Warning("Illegal: " + argv[0]+"\n");
				break;
			}
		}

		/// <summary>
		/// Prepares the task processor for console commands using a built-in user configuration
		/// with OCR on and verbose logging. Returns true at once when tpImpl is already set.
		/// </summary>
		internal bool Init_Standalone()
		{
			if (tpImpl != null)
				return true;

			tlapp.SetMainWindowTitle("TaskLauncher (Standalone mode)");
			var result = "";
			var errorDetails = "";
			var sUserConfig =
				"[Settings]" +
				"\nUseABC=0" +
				"\nUseOCR=1" +
				"\nLogVerbosity=\"Verbose\"\n";
			var rc = Init_TaskProc(IniFile.FromResource(sUserConfig), ref result, ref errorDetails);
			if (rc != RC.Ok)
				con.Error($"Init-TP failed: {rc.GetDescription()}\n{result}\n");

			// Reads the Cfw property only to run its getter; the value is discarded.
			_ = Cfw;
			return rc == RC.Ok;
		}

		/// <summary>
		/// Prints each helper ID except Unknown: its name is shown as Ok if it reports ConvertFile
		/// support with installed applications checked, otherwise as Info. Each name is followed by
		/// every procedure it reports support for without that check. Exceptions are printed and
		/// the loop moves on to the next helper.
		/// </summary>
		private void HelpersList()
		{
			if (!Init_Standalone())
				return;

			// A single info object is reused for every query, so procedureID and
			// checkInstalledApps are set before each call.
			var info = new ITaskProc.CHelperInfo();
			foreach (ITaskProc.EHelperID helperID in Enum.GetValues(typeof(ITaskProc.EHelperID))) {
				if (helperID == ITaskProc.EHelperID.Unknown)
					continue;
				bool idIsValid = false;
				try {
					info.procedureID = ITaskProc.EProcID.ConvertFile;
					info.checkInstalledApps = true;
					if (tpImpl.GetHelperInfo(helperID, ref info) == RC.Ok)
						idIsValid = true;
				} catch (Exception e) {
					con.Error($"{e}\n");
				}

				if (idIsValid)
					con.Ok($"\"{helperID}\"\t");
				else
					con.Info($"\"{helperID}\"\t");

				try {
					foreach (ITaskProc.EProcID procID in Enum.GetValues(typeof(ITaskProc.EProcID))) {
						info.procedureID = procID;
						info.checkInstalledApps = false;
						if (tpImpl.GetHelperInfo(helperID, ref info) == RC.Ok)
							con.Print($" {procID}");
					}
				} catch (Exception e) {
					con.Error($"{e}\n");
				}

				con.Print("\n");
			}
		}

		/// <summary>
		/// Removes all codecs of the named helper from Cfw and adds the ID to disabledHelpers even
		/// when none were found. A name that does not match becomes Unknown.
		/// </summary>
		private void DisableHelper(string helperName)
		{
			if (!Init_Standalone())
				return;

			ITaskProc.EHelperID hid = helperName.ToEnumOrDefault(ITaskProc.EHelperID.Unknown, true);
			con.Print($"dh {hid}: " +
				$"{(Cfw.codecs.RemoveAll(x => x.helperId == hid) > 0 ? "Helper disabled" : "Helper not found")}\n");
			disabledHelpers.Add(hid);
		}

		private void RunScript(string scriptFilepath, string repeat)
		{
			if (!Init_Standalone())
				return;

			string script;
			try {
				script = File.ReadAllText(scriptFilepath);
			}
			catch (Exception e) {
				con.Error($"Read error: {scriptFilepath}, {e.Message}\n");
				return;
			}

			con.Print($"Run script: {scriptFilepath}\n");
			tlapp.ForceRefreshUI();

			int.TryParse(repeat, out int nRepeat);
			for (int i = 0; i < nRepeat; ++i) {
				if (nRepeat > 1)
					con.Print($"Run script {i + 1} of {nRepeat}\n");

				RC rc = RunJob(script, out string errorDetails);
				if (rc != RC.Ok)
					con.Error($"RunScript-rc={rc.GetDescription()}\n{errorDetails}\n");
				tlapp.ForceRefreshUI();
			}
		}

		/// <summary>
		/// Formats are given as extensions and resolved by asking fileInfo about a dummy name
		/// "A.&lt;ext&gt;".
		/// </summary>
		private void ShowCnvHelpers(string from, string to)
		{
			if (!Init_Standalone())
				return;

			fileInfo.GetFileType($"A.{from}", out FileType ft_from);
			fileInfo.GetFileType($"A.{to}", out FileType ft_to);

			if (ft_from == FileType.Unknown) {
				con.Error($"Unknown file type \"{from}\"\n");
				return;
			}
			if (ft_to == FileType.Unknown) {
				con.Error($"Unknown file type \"{to}\"\n");
				return;
			}
			con.Print($"{ft_from}->{ft_to}\n");

			// Builds a ready-to-paste settings line; helpers A and B give
			// SetHelper_<from>_<to>="A","B". The list is printed in the order returned, not by
			// priority.
			var settingsTxt = $"SetHelper_{ft_from}_{ft_to}=";
			List<ITaskProc.EHelperID> helpers = Cfw.GetConvertHelpers(ft_from, ft_to);
			con.Print($"Found {helpers.Count} helpers:\n");
			foreach (var helper in helpers) {
				con.Print($"\t{helper}\n");
				if (helper != helpers.First())
					settingsTxt += ",";
				settingsTxt += $"\"{helper}\"";
			}
			con.Info(settingsTxt + "\nUnsorted by priority!\n");
		}

		/// <summary>
		/// Lists every source format that can be converted to the given format, along with the
		/// helpers for each.
		/// </summary>
		private void ShowCnvHelpersForFormat(string to)
		{
			if (!Init_Standalone())
				return;

			fileInfo.GetFileType($"A.{to}", out FileType ft);
			con.Print($"dst: {ft}\n");
			if (ft == FileType.Unknown) {
				con.Error($"Unknown file type!\n");
				return;
			}

			RC rc = Cfw.GetConversionsForFormat(ft, out var cnvs);
			if (rc == RC.Ok) {
				// Orders entries by number of helpers, fewest first. Entries with equal counts and
				// different lists are ordered by the numeric value of their first helper, so a
				// list starting with value 1 comes before one starting with 3. Equal lists,
				// including two empty ones, compare as 0.
				cnvs.Sort((a, b) => 
						a.Item2.Count < b.Item2.Count ? -1 
						: a.Item2.Count == b.Item2.Count ? (a.Item2.SequenceEqual(b.Item2) ? 0 : (int)a.Item2[0] - (int)b.Item2[0])
						: 1
				);
				foreach (var x in cnvs) {
					string sCnv = "";
					foreach (var y in x.Item2) {
						sCnv += System.Enum.GetName(typeof(ITaskProc.EHelperID), y);
						if (y != x.Item2.Last())
							sCnv += " / ";
					}
					con.Print($"\t{x.Item1} -> {ft}; Helpers={sCnv}\n");
				}
				if (cnvs.Count == 0)
					con.Print($"\tEMPTY\n");
				con.Ok(" Ok \n");
			}
			else
				con.Error($"Error: {rc.GetDescription()}\n");
		}

		/// <summary>
		/// Prints conversion chains to the target format, optionally only those from one source
		/// format. Each entry holds a source format and its chains; a chain is a list of steps, and
		/// a step is a list of alternative helpers. Chains print in braces, steps in parentheses
		/// joined by " -&gt; ", and alternatives joined by " / ".
		/// </summary>
		private void ShowConversionsForFormat(string to, string from)
		{
			if (!Init_Standalone())
				return;

			fileInfo.GetFileType($"A.{to}", out FileType ft_to);
			con.Print($"dst: {ft_to}\n");
			if (ft_to == FileType.Unknown) {
				con.Error($"Unknown file type!\n");
				return;
			}
			FileType ft_from = FileType.Unknown;
			// Without a source argument, ft_from stays Unknown, which disables the filter below.
			if (from != null)
				fileInfo.GetFileType($"A.{from}", out ft_from);

			RC rc = Cfw.GetConversionsForFormat(out var cnvs, ft_to);
			if (rc == RC.Ok) {
				foreach (var x in cnvs) {
					if (ft_from != FileType.Unknown)
						if (x.Item1 != ft_from)
							continue;
					string sCnv = "";
					foreach (var lst in x.Item2) {
						// When a source has several chains, a newline comes before the first, so
						// each chain starts on its own line.
						sCnv += (x.Item2.Count > 1 && lst == x.Item2.First()) ? "\n{ " : "{ ";
						foreach (var y in lst) {
							// One settings line is printed per step, built from that step's
							// alternatives in their listed order.
							string setting = $"SetHelper_{ft_from}_{ft_to}=";
							sCnv += "(";
							foreach (var z in y) {
								sCnv += System.Enum.GetName(typeof(ITaskProc.EHelperID), z.helperId);
								if ((object)z != (object)y.Last())
									sCnv += " / ";
								if ((object)z != (object)y.First())
									setting += ",";
								setting += $"\"{z.helperId}\"";
							}
							sCnv += ")";
							if (y != lst.Last())
								sCnv += " -> ";
							con.Info(setting + "\nSorted by priority\n");
						}
						sCnv += ((lst != x.Item2.Last()) ? " }\n" : " }");
					}
					con.Print($"\t{x.Item1} -> {ft_to}; Cnv-Chain(s)={sCnv}\n");
				}
				con.Ok(" Ok \n");
			}
			else
				con.Error($"Error: {rc.GetDescription()}\n");
		}
	}
}
