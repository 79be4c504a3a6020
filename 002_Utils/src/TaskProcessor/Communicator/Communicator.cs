/*
 * Drives a separate worker process by sending it commands written as INI text through the
 * DataTransfer base class. The worker's reply is read back into the same IniFile. Setup picks a
 * unique temp folder, derives the worker log paths beneath it and calls the base Set. SendCommand
 * allows one command at a time through the volatile executorDoing flag. Before a command it pushes
 * global settings while the base reports it is not ready for work, and pushes loading settings
 * whenever refreshExecutorSettings is raised. Each public operation fills a "Query" section with a
 * "Verb", calls SendCommand, attaches the worker's XML log to a log entry and reads "Result" keys.
 * The same settings are also loaded from, saved to and edited in INI sections.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using Utils.Localization;
using static Utils.Archive;

namespace TaskProcessor.Communicator {
	public class Communicator
	: DataTransfer {
		/// %TEMP% is usually equal "C:\Users\[User]\AppData\Local\Temp"
		public const string Def_TempFolderTemplate = "%TEMP%";
		/// <summary>
		/// True for the whole run of SendCommand and cleared in its finally block; volatile so a
		/// thread reading Busy sees the latest write.
		/// </summary>
		protected volatile bool executorDoing;
		/// <summary>
		/// Raised by OnLoad and consumed by the next SendCommand, which clears it and sends the
		/// OnFillLoadingSettings output before the command itself.
		/// </summary>
		public 	volatile bool refreshExecutorSettings;

		/// <summary>
		/// Sent to the worker as value 0 of the "Timeout" key, in milliseconds; 5 minutes becomes
		/// 300000.
		/// </summary>
		public TimeSpan responseTimeout = TimeSpan.FromMinutes(5);
		/// <summary>
		/// May contain %TEMP%, which Setup expands through FSExtensions.ExpandTempVariablePath; an
		/// empty template makes Setup use the system temp directory instead.
		/// </summary>
		public string tempFolderTemplate = Def_TempFolderTemplate;
		/// <summary>
		/// Unique folder chosen in Setup; the worker log folder lives beneath it, it is sent as
		/// "TempFolderPath", and Cleanup deletes it.
		/// </summary>
		public string TempFolderPath { get; private set; }

		/// <summary>
		/// Worker log, "&lt;TempFolderPath&gt;\tp_logs\tp_log.xml"; attached to the current log
		/// entry and deleted after every command that goes through AttachLogFromTL.
		/// </summary>
		protected string logTL_Filepath;
		/// <summary>
		/// Second worker log, the first path with ".2.xml" appended; attached only when the worker
		/// terminated unexpectedly or timed out.
		/// </summary>
		protected string logTP_Filepath;
		/// <summary>
		/// Both flags are sent in the global "Settings" push; useABC also decides whether the PDF
		/// page resize picker is offered.
		/// </summary>
		public bool useABC;
		public bool useOCR;
		public bool useCopyOfTheSourceFile;
		public bool tryUseActiveComInstance;
		/// <summary>
		/// Sent as value 1 of "Timeout"; 100 minutes is 6000000 ms.
		/// </summary>
		public TimeSpan taskProcessingTimeout = TimeSpan.FromMinutes(100);
		/// <summary>
		/// 10080 minutes is seven days; it is saved as value 2 of "Timeout" but not sent by
		/// SendCommand.
		/// </summary>
		public TimeSpan taskListProcessingTimeout = TimeSpan.FromMinutes(10080);
		public bool Def_ShowTaskListTimeout = false;
		/// <summary>
		/// These defaults equal the fallbacks used when loading the "LeaksLimitMb" and
		/// "RestartAfterJobs" keys and the defaults of their pickers.
		/// </summary>
		int leaksLimitMb = 512;
		int restartAfterJobs = 4096;
		public bool enableCustomScripts = true;
		public bool enableCallback = true;
		/// <summary>
		/// Stored as a plain int; the raster engine picker offers the values 0 and 1.
		/// </summary>
		internal Utils.RasterImageHelperId rasterImageHelperId;
		/// <summary>
		/// Rebuilt from the "DisabledHelpers" list on each load; the set drops duplicate entries.
		/// </summary>
		internal HashSet<Utils.HelperId> disabledHelpers = new HashSet<HelperId>();
		public bool Def_UseInternalEnginesWheneverPossible = false;
		/// <summary>
		/// Default engine choices; LoadCommunicatorSetting and the pickers use the same values as
		/// fallbacks, so a missing key keeps these.
		/// </summary>
		internal HelperId rebexMHT2PDFHelperId = HelperId.AsposeWords;
		internal HelperId pdfExtractAttachmentsHelperId = HelperId.PatagamesPdfium;
		internal HelperId msgExtractAttachmentsHelperId = HelperId.Rebex;
		internal HelperId fileList2IniHelperId = HelperId.AsposeCells;
		internal HelperId ocrHelperId = HelperId.PatagamesOCR;
		internal HelperId pdfPageResizeHelperId = HelperId.ABCPDF;

		/// <summary>File extensions alias for scripts</summary>
		public Dictionary<string, List<string>> additionalExts = new Dictionary<string, List<string>>();

		/// <summary>User/UI setting</summary>
		public Dictionary<FileType, List<HelperId>> pagesCountUserPreferences = new Dictionary<FileType, List<HelperId>>();

		/// <summary>User/UI setting</summary>
		public decimal colorPage_PixelThreshold;
		/// <summary>
		/// Both color thresholds fall back to 0 in LoadFileInfoSetting.
		/// </summary>
		public decimal colorPage_ChannelThreshold;
		public decimal emptyPage_PixelThreshold = 0.5m; //  default value: 0.5
		public decimal emptyPage_ChannelThreshold = 4; //  default value: 4 bits per pixel

		/// <summary>
		/// Defaults in minutes, used as load fallbacks and handed to the timeout picker.
		/// </summary>
		public decimal Def_ResponseTimeout_min = 5;
		public decimal Def_TaskProcessingTimeout_min = 100;
		public decimal Def_TaskListProcessingTimeout_min = 10080; // 60 * 24 * 7 (a week) in minutes


		/// <summary>
		/// Every public operation checks this first and returns RC.ProcessBusy while a command is
		/// running.
		/// </summary>
		public bool Busy => executorDoing;
		public bool IsInitialized => masterHWND != IntPtr.Zero;

		public Communicator() {
		}

		/// <summary>
		/// Raising the flag makes the next SendCommand resend the loading settings before its
		/// command.
		/// </summary>
		protected override RC OnLoad() {
			refreshExecutorSettings = true;
			return RC.Ok;
		}
		/// <summary>
		/// Setup picks the temp folder. An empty template uses the system temp directory. Otherwise
		/// the template is expanded, and if no folder results it is reset to %TEMP% and tried
		/// again. The reset template is kept in the field, so SaveCommunicatorSetting later writes
		/// %TEMP%.
		/// </summary>
		public virtual bool Setup(string AppName, XmlLogger log, out string errorDetails, bool tlVisible = false) {
			if (tempFolderTemplate.IsNullOrEmpty()) {
				TempFolderPath = FSExtensions.GetUniqueFolderName(LongPath.GetTempDirectory(), AppName, true);
			} else {
				TempFolderPath = FSExtensions.GetUniqueFolderName(FSExtensions.ExpandTempVariablePath(tempFolderTemplate), AppName, true); // eg, custom user temp folder
				if (TempFolderPath.IsNullOrEmpty()) {
					tempFolderTemplate = Def_TempFolderTemplate; // fallback to default
					TempFolderPath = FSExtensions.GetUniqueFolderName(FSExtensions.ExpandTempVariablePath(tempFolderTemplate), AppName, true);
				}
			}
			return _Setup(log, out errorDetails, tlVisible);
		}
		/// <summary>
		/// Uses the caller's base folder and prefix directly, with no fallback when no folder
		/// results.
		/// </summary>
		public virtual bool Setup(string tempFolder, string subFolderPrefix, XmlLogger log, out string errorDetails, bool tlVisible = false) {
			TempFolderPath = FSExtensions.GetUniqueFolderName(tempFolder, subFolderPrefix, true);
			return _Setup(log, out errorDetails, tlVisible);
		}
		/// <summary>
		/// Example: with TempFolderPath "C:\T\App1", the logs are "C:\T\App1\tp_logs\tp_log.xml"
		/// and "C:\T\App1\tp_logs\tp_log.xml.2.xml". The log folder is created before Set is
		/// called, and both timeouts are converted to milliseconds.
		/// </summary>
		bool _Setup(XmlLogger log, out string errorDetails, bool tlVisible) {
			errorDetails = null;
			string tpLogsFolder = TempFolderPath + "\\tp_logs";
			logTL_Filepath		= tpLogsFolder + "\\tp_log.xml";
			logTP_Filepath		= logTL_Filepath + ".2.xml";
			FSExtensions.TryCreateDirectory(tpLogsFolder);
			return Set(log, "TaskLauncher.exe", false, (long)responseTimeout.TotalMilliseconds, (long)taskProcessingTimeout.TotalMilliseconds, tlVisible, out errorDetails);
		}
		/// <summary>
		/// Writes the base fields directly; the TimeSpan fields stay unchanged, so a later global
		/// settings push still sends their values.
		/// </summary>
		public void SetTimeout(TimeSpan responseTimeout, TimeSpan taskProcessingTimeout) {
			this.responseTimeout_msec		= (long)responseTimeout.TotalMilliseconds;
			this.taskProcessingTimeout_msec = (long)taskProcessingTimeout.TotalMilliseconds;
		}

		/// <summary>
		/// Clears the base first, then deletes the temp folder with the logs inside it.
		/// </summary>
		public virtual void Cleanup() {
			Clear();
			FSExtensions.TryDeleteDirectory(TempFolderPath);
		}

		/// <summary>
		/// File extensions alias for scripts
		/// </summary>
		public static Dictionary<string, List<string>> GetDefault_FileExtensionAliases() => new Dictionary<string, List<string>> {
			{ "txt", ("bat cmd c cpp h java js php ps1 ps1m py vb vbs").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).ToList() }
		};

		#region Setting
		/// <summary>
		/// The three timeouts share the "Timeout" key at value indexes 0, 1 and 2, all in minutes.
		/// For example, "Timeout=5,100,10080" gives 5 minutes, 100 minutes and one week. Missing
		/// values fall back to the Def_ fields.
		/// </summary>
		public virtual void LoadCommunicatorSetting(IniFile ini, string section, bool iniFileReadenOk) {
			responseTimeout					= TimeSpan.FromMinutes((double)ini.GetDecimal(section, "Timeout", Def_ResponseTimeout_min));
			taskProcessingTimeout 			= TimeSpan.FromMinutes((double)ini.GetDecimal(section, "Timeout", Def_TaskProcessingTimeout_min, 1));
			taskListProcessingTimeout 		= TimeSpan.FromMinutes((double)ini.GetDecimal(section, "Timeout", Def_TaskListProcessingTimeout_min, 2));
			leaksLimitMb					= ini.GetInt(section, "LeaksLimitMb", 512);
			restartAfterJobs				= ini.GetInt(section, "RestartAfterJobs", 4096);
			useCopyOfTheSourceFile			= ini.GetBool(section, "UseCopyOfTheSourceFile");
			tryUseActiveComInstance			= ini.GetBool(section, "TryUseActiveComInstance");
			tempFolderTemplate				= ini.GetString(section, "TempFolderPath", Def_TempFolderTemplate);
			enableCustomScripts				= ini.GetBool(section, "EnableCustomScripts", true);
			enableCallback					= ini.GetBool(section, "EnableCallback", true);
			rasterImageHelperId				= (RasterImageHelperId)ini.GetInt(section, "RasterImageHelperId");
			rebexMHT2PDFHelperId			= (HelperId)ini.GetInt(section, "RebexMHT2PDFHelperId", (int)HelperId.AsposeWords);
			pdfExtractAttachmentsHelperId	= (HelperId)ini.GetInt(section, "PdfExtractAttachmentsHelperId", (int)HelperId.PatagamesPdfium);
			msgExtractAttachmentsHelperId	= (HelperId)ini.GetInt(section, "MsgExtractAttachmentsHelperId", (int)HelperId.Rebex);
			fileList2IniHelperId			= (HelperId)ini.GetInt(section, "FileList2IniHelperId", (int)HelperId.AsposeCells);
			ocrHelperId						= (HelperId)ini.GetInt(section, "OcrHelperId", (int)HelperId.PatagamesOCR);
			pdfPageResizeHelperId			= (HelperId)ini.GetInt(section, "PdfPageResizeHelperId", (int)HelperId.ABCPDF);

			// Cleared first so helpers absent from the file are re-enabled; a missing list leaves
			// the set empty.
			disabledHelpers.Clear();
			ini.GetEnumList<HelperId>(section, "DisabledHelpers")?.ForEach(
				delegate(HelperId x) { disabledHelpers.Add(x); }
			);
			
			// When the INI file could not be read, the default aliases are first written into it
			// as "AddExt_<alias>" keys, so the next step reads them back like saved ones.
			additionalExts.Clear();
			if (!iniFileReadenOk) { // collect default
				foreach (KeyValuePair<string, List<string>> i in Communicator.GetDefault_FileExtensionAliases()) {
					ini.SetStringList(section, "AddExt_" + i.Key, i.Value);
				}
			}

			// "AddExt_" has 7 characters, so Substring(7) yields the alias: "AddExt_TXT" becomes
			// "txt". Keys with no alias part or an empty first value are skipped.
			List<string> names		= ini.GetKeyNames(section, "AddExt_");
			if (!names.IsNullOrEmpty()) { // ini already exists (just collected default)
				foreach (string a in names) {
					List<string> values	= ini.GetStringList(section, a);
					if (!values.IsNullOrEmpty() && !values[0].IsNullOrEmpty() && (a.Length > 7)) {
						string name		= a.Substring(7).ToLowerInvariant();
						additionalExts[name] = values;
					}
				}
			}

			// "AddExts" holds a whole INI document as bytes decoded as UTF-16. Its "Exts" section
			// uses keys "E_<ext>", so Substring(2) gives the alias. Entries read here are assigned
			// after the AddExt_ keys and win on equal names. This is the layout that the sub grid
			// in Set_CommunicatorFileExts_PIL builds.
			byte[] exts_ini_b = ini.GetBytes(section, "AddExts");
			if (exts_ini_b != null) {
				IniFile exts_ini = IniFile.FromResource(Encoding.Unicode.GetString(exts_ini_b));
				if (exts_ini != null) {
					exts_ini.GetKeyNames("Exts", "E_")?.ForEach(delegate(string name) {
						if (name.Length > 2) {
							List<string> values = exts_ini.GetStringList("Exts", name);
							if (!values.IsNullOrEmpty() && !values[0].IsNullOrEmpty()) {
								string newName = name.Substring(2).ToLowerInvariant();
								additionalExts[newName] = values;
							}
						}
					});
				}
			}
		}
		/// <summary>
		/// Mirrors LoadCommunicatorSetting key for key. The merged aliases, including any that came
		/// from the "AddExts" blob, are written back as individual "AddExt_" keys.
		/// </summary>
		public virtual void SaveCommunicatorSetting(IniFile ini, string section) {
			ini.SetDecimal(section,	"Timeout",				(decimal)responseTimeout.TotalMinutes);
			ini.SetDecimal(section,	"Timeout",				(decimal)taskProcessingTimeout.TotalMinutes, 1);
			ini.SetDecimal(section,	"Timeout",				(decimal)taskListProcessingTimeout.TotalMinutes, 2);
			ini.SetInt(section,		"LeaksLimitMb",			leaksLimitMb);
			ini.SetInt(section,		"RestartAfterJobs",		restartAfterJobs);
			ini.SetBool(section,	"UseCopyOfTheSourceFile", useCopyOfTheSourceFile);
			ini.SetBool(section,	"TryUseActiveComInstance", tryUseActiveComInstance);
			ini.SetString(section,	"TempFolderPath",		tempFolderTemplate);
			ini.SetBool(section,	"EnableCustomScripts",	enableCustomScripts);
			ini.SetBool(section,	"EnableCallback",		enableCallback);
			ini.SetInt(section,		"RasterImageHelperId",	(int)rasterImageHelperId);
			ini.SetInt(section,		"RebexMHT2PDFHelperId", (int)rebexMHT2PDFHelperId);
			ini.SetInt(section,		"PdfExtractAttachmentsHelperId", (int)pdfExtractAttachmentsHelperId);
			ini.SetInt(section,		"MsgExtractAttachmentsHelperId", (int)msgExtractAttachmentsHelperId);
			ini.SetInt(section,		"FileList2IniHelperId", (int)fileList2IniHelperId);
			ini.SetInt(section,		"OcrHelperId",			(int)ocrHelperId);
			ini.SetInt(section,		"PdfPageResizeHelperId", (int)pdfPageResizeHelperId);
			
			ini.SetEnumList<Utils.HelperId>(section, "DisabledHelpers", disabledHelpers.ToList());
			foreach (KeyValuePair<string, List<string>> i in additionalExts) {
				ini.SetStringList(section, "AddExt_" + i.Key, i.Value);
			}
		}
		/// <summary>
		/// Called from SendCommand's Prepare when the global settings push fails with anything
		/// other than RC.Cancel.
		/// </summary>
		protected virtual void OnAbnormalExit(RC rc, string reason) { }
		/// <summary>
		/// Lets derived classes add keys to the global settings INI before it is sent.
		/// </summary>
		protected virtual void OnFillGlobalSettings(IniFile ini) { }

		/// <summary>
		/// Builds the "LoadingSettings" section. If an override leaves the INI empty, Prepare sends
		/// nothing and treats the step as RC.Ok.
		/// </summary>
		protected virtual void OnFillLoadingSettings(IniFile ini) {
			ini.SetBool("LoadingSettings",  "EnableCustomScripts",		enableCustomScripts);
			ini.SetInt("LoadingSettings",	"RasterImageHelperId",		(int)rasterImageHelperId);
			ini.SetInt("LoadingSettings",	"RebexMHT2PDFHelperId",		(int)rebexMHT2PDFHelperId);
			ini.SetInt("LoadingSettings",	"PdfExtractAttachmentsHelperId", (int)pdfExtractAttachmentsHelperId);
			ini.SetInt("LoadingSettings",	"MsgExtractAttachmentsHelperId", (int)msgExtractAttachmentsHelperId);
			ini.SetInt("LoadingSettings",	"FileList2IniHelperId",		(int)fileList2IniHelperId);
			ini.SetInt("LoadingSettings",	"OcrHelperId",				(int)ocrHelperId);
			ini.SetInt("LoadingSettings",	"PdfPageResizeHelperId",	(int)pdfPageResizeHelperId);
			ini.SetEnumList<Utils.HelperId>("LoadingSettings", "DisabledHelpers", disabledHelpers.ToList());

			foreach (KeyValuePair<string, List<string>> i in additionalExts) {
				ini.SetStringList("LoadingSettings", "AddExt_" + i.Key, i.Value);
			}
		}
		/// <summary>
		/// Sends the "Restart" verb only while the base reports ready for work; the returned code
		/// is not used.
		/// </summary>
		public void Restart() {
			if (ReadyForWork) {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "Restart");
				SendCommand(ini);
			}
		}
		#endregion

		/// <summary>
		/// Sends a command and writes the worker's reply back into cmd, so callers read "Result"
		/// keys from the object they sent.
		/// </summary>
		public RC SendCommand(IniFile cmd) {
			// Prepare runs two optional pushes in order: first the global settings while the
			// worker is not ready, then the loading settings when refreshExecutorSettings is
			// raised. Any non-Ok result stops the command from being sent.
			RC Prepare() {
				RC rc = RC.Ok;
				if (!ReadyForWork) {
					IniFile settings = new IniFile();
					settings.SetString("Settings", "TempFolderPath",	TempFolderPath);
					settings.SetString("Settings", "LogFilePath",		logTL_Filepath);
					settings.SetString("Settings", "LogFilePath_TP",	logTP_Filepath);
					// Falls back to Normal verbosity when no logger is set.
					settings.SetEnum("Settings",	"LogVerbosity",		this.log?.Level ?? IXLogger.Verbosity.Normal);
					settings.SetInt("Settings",		"LeaksLimitMb",		leaksLimitMb);
					settings.SetInt("Settings",		"RestartAfterJobs",	restartAfterJobs);
					// Only the response and task timeouts are sent, in milliseconds, at indexes 0
					// and 1 of "Timeout".
					settings.SetLong("Settings", "Timeout",				(long)responseTimeout.TotalMilliseconds);
					settings.SetLong("Settings", "Timeout",				(long)taskProcessingTimeout.TotalMilliseconds, 1);
					settings.SetBool("Settings", "UseABC",				useABC);
					settings.SetBool("Settings", "UseOCR",				useOCR);
					settings.SetBool("Settings", "UseCopyOfTheSourceFile", useCopyOfTheSourceFile);
					settings.SetBool("Settings", "TryUseActiveComInstance", tryUseActiveComInstance);
					settings.SetBool("Settings", "EnableCallback",		enableCallback);

					OnFillGlobalSettings(settings);
					// Any failure other than Cancel is reported through OnAbnormalExit; either way
					// Prepare returns the rc of that push, so the command is not sent.
					if (RC.Ok != (rc = Execute(settings.ToString(), out string Data2))) {
						if (RC.Cancel == rc) return rc;
						string errorDetails = ErrorDetails.IsNullOrEmpty() ? rc.GetDescription() + "\n" : ErrorDetails;
						OnAbnormalExit(rc, errorDetails);
						return rc;
					}
				}
				// The flag is cleared before the push, so a failed push is not repeated unless
				// something raises the flag again.
				if (refreshExecutorSettings) {
					refreshExecutorSettings = false;
					IniFile iniFile = new IniFile();
					OnFillLoadingSettings(iniFile);
					rc = iniFile.IsEmpty() ? RC.Ok : Execute(iniFile.ToString(), out string Data2);
				}
				return rc;
			}
			// A call made while another command is running returns RC.ProcessBusy without touching
			// the worker.
			if (executorDoing) return RC.ProcessBusy;
			executorDoing = true;
			// This value is returned when Prepare itself throws, because the catch block does not
			// assign rc_.
			RC rc_ = RC.PluginTerminatedUnexpectedly;
			try {
				if (RC.Ok != (rc_ = Prepare()))
					return rc_;
				rc_ = Execute(cmd.ToString(), out string Data);
				// The request sections are cleared and replaced by the reply; an empty reply
				// leaves cmd with no sections.
				cmd.ClearSections();
				if (!Data.IsNullOrEmpty())
					cmd.LoadFromResource(Data);
			} catch (Exception e) {
				// Exceptions are logged rather than rethrown.
				log?.Error($"TaskLauncher failed: {e.Message}\n");
			} finally {
				// Runs on every exit path, including the early return after a failed Prepare and a
				// caught exception.
				executorDoing = false;
			}
			return rc_;
		}

		/// <summary>
		/// Defines file type.
		/// The primary way to define a file type is by its extension.
		/// If unknown, also attempts a more complex way.
		/// </summary>
		public RC GetFileType(string filepath, FilesInfo fi, out FileType result) {
			// The extension is stripped of its dot and lower-cased: "Run.PY" gives "py".
			result = FileType.Unknown;
			string ext = LongPath.GetFileExtension(filepath)?.TrimStart('.').ToLowerInvariant();
			if (ext == null) return RC.InvalidParameter;
			// Aliases are checked first. A match such as "py" inside the "txt" list resolves
			// through the alias name only, and a failed alias lookup returns
			// RC.UnsupportedFileType without trying the extension or the path.
			foreach (KeyValuePair<string, List<string>> a in additionalExts) {
				if (a.Value.Contains(ext, StringComparer.InvariantCultureIgnoreCase)) {
					fi.GetFileType(a.Key, out result);
					return result != FileType.Unknown ? RC.Ok : RC.UnsupportedFileType;
				}
			}
			// Without an alias, the extension is looked up first, then the whole path with the
			// extra flag; any failure of both is reported as RC.UnsupportedFileType.
			RC rc = fi.GetFileType(ext, out result);
			if (RC.Ok == rc) return rc;
			rc = fi.GetFileType(filepath, out result, true);
			return RC.Ok == rc ? rc : RC.UnsupportedFileType;
		}

		#region Public interface
		/// <summary>
		/// Pushes a new entry with status "?" and returns null when there is no logger; callers
		/// pair it with CloseLogRecord in a finally block.
		/// </summary>
		protected XmlLogger.LogEntry CreateLogRecord(string titleMsg) {
			return log?.PushEntry(log?.NewEntry(titleMsg, "?")) ?? null;
		}
		/// <summary>
		/// Attaches the worker log to the entry and logs the elapsed time, with the outcome decided
		/// by rc.
		/// </summary>
		protected void AttachLogFromTL(XmlLogger.LogEntry curRec, RC rc, DateTime startTime) {
			// Formats as hours, minutes, seconds and milliseconds and trims a leading "00:". For
			// example, 75.5 seconds gives "00:01:15.500", which becomes "01:15.500".
			static string TimeSpanToShortString(TimeSpan ts) {
				return ts.ToString(@"hh\:mm\:ss\.fff", System.Globalization.CultureInfo.InvariantCulture)
					.TrimPrefix("00:", false);
			}
			// Without a logger nothing is attached, so the log files are left in place.
			if (log == null) return;
			string timeStr = TimeSpanToShortString(DateTime.Now - startTime);
			curRec.AddRawXml(logTL_Filepath);
			if (RC.Ok == rc) {
				log.Ok("Done. Time spent: " + timeStr);
			} else {
				// The crash log is attached and deleted only for these two codes.
				if (rc == RC.PluginTerminatedUnexpectedly || rc == RC.PluginTimeout) {
					curRec.AddRawXml(logTP_Filepath, "Crash log:");
					FSExtensions.TryDeleteFile(logTP_Filepath);
				}
				log.Error("Error: \"" + rc.GetDescription() + "\". Time spent: " + timeStr);
			}
			// The main worker log is deleted once attached.
			FSExtensions.TryDeleteFile(logTL_Filepath);
		}
		/// <summary>
		/// The RC value is cast straight to a Logging.ErrorCode for the entry's status.
		/// </summary>
		protected void CloseLogRecord(XmlLogger.LogEntry curRec, RC rc) {
			log?.PopEntry(curRec?.SetStatusWithData((Logging.ErrorCode)rc));
		}
		#endregion

		public RC Convert2CMYK(string fromPdf, string to,
			string pageRange,
			double resolution, bool saveAlpha,
			string externalIccProfile, // Path to ICC profile file
			bool useGhostScript,
			IniFile additionalIni = null
		) {
			// Every worker call below follows one pattern. It checks Busy, opens a log entry,
			// builds the query and calls SendCommand. Then it attaches the worker log and closes
			// the entry in finally. rc starts as RC.UndefinedError, so an exception before
			// SendCommand still closes the entry with a status.
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Convert to CMYK");
			try {
				IniFile ini = new ();
				ini.SetString("Query",	"Filepath",				fromPdf);
				ini.SetString("Query",	"DstFilepath",			to);
				ini.SetString("Query",	"PageRange",			pageRange);
				ini.SetDecimal("Query",	"RasterizationResolution", (decimal)resolution);
				ini.SetBool("Query",	"SaveAlpha",			saveAlpha);
				ini.SetString("Query",	"ExternalIccProfile",	externalIccProfile);
				ini.SetBool("Query",	"UseGhostScript",		useGhostScript);
				ini.SetString("Query",	"Verb",					"ConvertToCmyk");
				// Caller keys are merged after the standard ones, so the caller can add keys to
				// the query.
				if (!additionalIni.IsEmptyOrNull())
					ini.MergeFrom(additionalIni); // allow custom settings
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Unlike the other operations, it builds its entry with an empty title. It attaches and
		/// deletes the worker log itself and sets the entry text from the file name and the result.
		/// </summary>
		public virtual RC ConvertExcelToIniFile(string filepath, string outIniFilepath, List<string> headers) {
			if (Busy) return RC.ProcessBusy;
			IniFile ini = new IniFile();
			ini.SetString("Query",	"Verb",					"ConvertExcelToIniFile");
			ini.SetString("Query",	"Filepath",				filepath);
			ini.SetString("Query",	"OutIniFilepath",		outIniFilepath);
			ini.SetStringList("Query", "Headers",			headers);
			// The entry is null when there is no logger; each later use checks for that.
			XmlLogger.LogEntry curRec = log?.PushEntry(log?.NewEntry($"", "?")) ?? null;
			RC rc = SendCommand(ini);
			curRec?.AddRawXml(logTL_Filepath);
			FSExtensions.TryDeleteFile(logTL_Filepath);
			string fileName = LongPath.GetFileNameOnly(filepath);
			if (RC.Ok == rc) {
				if (curRec != null) curRec.Text = $"\"{fileName}\" to ini Ok";
			} else
				if (curRec != null) curRec.Text = $"\"{fileName}\" to ini failed: {rc.GetDescription()}";
			log?.PopEntry(curRec?.SetStatus((Logging.ErrorCode)rc));
			return rc;
		}

		/// <summary>
		/// Both outputs are reset before the Busy check, so a busy call still returns defined
		/// values.
		/// </summary>
		public virtual RC CheckMailBoxSettings(Tp_IncomingEMailSettings ims, out string warning, out int msgCount) {
			warning = null;
			msgCount = 0;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Check MailBox settings");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "CheckMailBoxSettings");
				// The mail settings are written into their own "IncomingEMail" section, next to
				// "Query".
				ims.Set(ini, "IncomingEMail");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					// Read from the reply, which SendCommand loaded into ini.
					warning = ini.GetString("Result", "Warning");
					msgCount = ini.GetInt("Result", "MsgCount");
					log?.Ok($"Ok. {msgCount} message(s)");
				} else
					log?.Error("Test EMail connect error: " + rc.GetDescription());
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Reads "MessagesCount" from the reply. For n from 0 to count-1, value 0 and value 1 of
		/// key "F_n" in its "Query" section form one pair. A count of 0 leaves outFiles null while
		/// rc stays Ok.
		/// </summary>
		public virtual RC GetEMailMessages(Tp_IncomingEMailSettings ims, string outFolder, out List<Tuple<string, string>> outFiles) {
			outFiles = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get EMail messages");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",	"GetEMailMessages");
				ini.SetString("Query", "OutFolder", outFolder);
				ims.Set(ini, "IncomingEMail");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					int count = ini.GetInt("Result", "MessagesCount");
					if (count > 0) {
						outFiles = new List<Tuple<string, string>>();
						for (int n = 0; n < count; n++)
							outFiles.Add(new Tuple<string, string>(
								ini.GetString("Query", string.Format("F_{0}", n)),
								ini.GetString("Query", string.Format("F_{0}", n), "", 1)
							));
						// A list that does not hold exactly count pairs turns the result into
						// RC.InternalError.
						if (outFiles.IsNullOrEmpty() || outFiles.Count != count) {
							rc = RC.InternalError;
							log?.Error("Mail messages i/o error: \"" + rc.GetDescription() + "\"");
						}
					}
				}
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Only post-process entries with work to do are written. n counts only those, so the
		/// sections stay contiguous as M_0, M_1, and so on.
		/// </summary>
		public RC DoEMailMessagesAction(Tp_IncomingEMailSettings ims, List<Tp_EMailPostProcess> epp) {
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Do EMail messages action");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",	"DoEMailMessagesAction");
				ims.Set(ini, "IncomingEMail");
				int n = 0;
				foreach (Tp_EMailPostProcess i in epp) {
					if (i.NothingToDo()) continue;
					i.Set(ini, string.Format("M_{0}", n++));
				}
				// When no entry has work, nothing is sent and RC.Ok is returned; the finally block
				// still closes the log entry.
				if (n == 0) return RC.Ok;
				ini.SetInt("Query",	"MessagesCount", n);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Sends the SMTP settings with the "CheckSmtpSettings" verb; only the return code is
		/// reported back.
		/// </summary>
		public RC CheckSmtpSettings(Tp_SMTPServerSettings oms) {
			if (Busy) return RC.ProcessBusy;

			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Check SMTP settings");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query",	"Verb",				"CheckSmtpSettings");
				oms.Set(ini, "Query");
				// The bare addresses are written after oms.Set, so these keys hold just the part
				// inside the angle brackets.
				ini.SetString("Query",	"FromAddress",		ExtractAddressPart(oms.fromAddress));
				ini.SetString("Query",	"ToAddress",		ExtractAddressPart(oms.toAddress));
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Attachments go into their own "Attachments" section as indexed "F_" keys, and only when
		/// the list is not empty.
		/// </summary>
		public virtual RC SendEMail(Tp_SMTPServerSettings oms, in List<string> attachmentFiles) {
			if (Busy) return RC.ProcessBusy;

			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Send EMail");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",			"SendEMail");
				oms.Set(ini, "Query");
				ini.SetString("Query", "FromAddress",	ExtractAddressPart(oms.fromAddress));
				ini.SetString("Query", "ToAddress",		ExtractAddressPart(oms.toAddress));
				if (!attachmentFiles.IsNullOrEmpty())
					ini.SetIndexedStrings(attachmentFiles, "Attachments", "F_");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		static string ExtractAddressPart(string address) {
			try {
				int start; int end;
				if ((start = address.IndexOf("<")) != -1)
					if ((end = address.IndexOf(">", start + 1)) != -1) {
						address = address.Substring(start + 1, end - start - 1);
					}
			} catch { }
			return address;
		}

		/// <summary>
		/// Extraction always uses the "*.*" mask with nested archives and attachments enabled.
		/// Found names are appended to the caller's outFiles, which must already exist.
		/// </summary>
		public virtual RC ExtractFiles(string filepath, string outFolder, List<string> outFiles, List<string> srcPwd) {
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Extract files");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",					"ExtractContent");
				ini.SetString("Query", "Filepath",				filepath);
				ini.SetString("Query", "OutFolder",				outFolder);
				ini.SetString("Query", "ExtractIncludeMask",	"*.*");
				ini.SetBool("Query", "ExtractNestedArchives",	true);
				ini.SetBool("Query", "ExtractAttachments",		true);
				ini.SetStringList("Query", "SrcPwd",			srcPwd);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				// RC.NoErr_NothingToDo also counts as success, so a container without attachments
				// still reports its count.
				if (RC.Ok == rc || RC.NoErr_NothingToDo == rc) { // e.g., Ok or 'Containers have no attached files'
					int count = ini.GetInt("Result", "Files");
					log?.Ok(string.Format("Extract files Ok; found {0} file(s)", count));
					for (int n = 0; n < count; n++) {
						string suffix = ini.GetString("Result", string.Format("F_{0}", n));
						// Stops at the first missing or empty "F_n" entry even if "Files" claimed
						// more.
						if (suffix.IsNullOrEmpty()) break;
						outFiles.Add(suffix);
					}
				}
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		#region File info
		/// <summary>
		/// Page thresholds fall back to 0, 0, 0.5 and 4. The page count preferences are replaced
		/// when the wrapper reads them, and cleared otherwise.
		/// </summary>
		public void LoadFileInfoSetting(IniFile ini, string section, FilesInfo fileInfo) {
			colorPage_PixelThreshold		= ini.GetDecimal(section, "ColorPage_PixelThreshold",	0);
			colorPage_ChannelThreshold		= ini.GetDecimal(section, "ColorPage_ChannelThreshold", 0);
			emptyPage_PixelThreshold		= ini.GetDecimal(section, "EmptyPage_PixelThreshold",	0.5m);
			emptyPage_ChannelThreshold		= ini.GetDecimal(section, "EmptyPage_ChannelThreshold", 4);
			if (HelperListWrapper.Get(in ini, section, "SetPagesCountHelper_", fileInfo, out Dictionary<FileType, List<HelperId>> lst))
				pagesCountUserPreferences = lst;
			else pagesCountUserPreferences.Clear();
		}
		/// <summary>
		/// Also called by the page queries below, which copy these thresholds into a "FileInfo"
		/// section of the request.
		/// </summary>
		public void SaveFileInfoSetting(IniFile ini, string section) {
			ini.SetDecimal(section, "ColorPage_PixelThreshold",	colorPage_PixelThreshold);
			ini.SetDecimal(section, "ColorPage_ChannelThreshold", colorPage_ChannelThreshold);
			ini.SetDecimal(section, "EmptyPage_PixelThreshold",	emptyPage_PixelThreshold);
			ini.SetDecimal(section, "EmptyPage_ChannelThreshold", emptyPage_ChannelThreshold);
			HelperListWrapper.Set(ini, section, "SetPagesCountHelper_", pagesCountUserPreferences);
		}

		/// <summary>
		/// On success, copies every key of the caller-named reply section into meta. meta stays
		/// null when that section is missing or has no keys.
		/// </summary>
		public virtual RC GetFileMetadata(string filepath, in List<string> srcPwd, string metadataSectionName, out Dictionary<string, string> meta, bool expandBinaryToReadable) {
			meta = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get file metadata");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "GetFileMetadata");
				ini.SetString("Query", "Filepath", filepath);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query", "ExpandBinaryToReadable", expandBinaryToReadable);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					if (ini.HasSection(metadataSectionName)) {
						List<string> meta_ = ini.GetKeyNames(metadataSectionName);
						if (!meta_.IsNullOrEmpty()) {
							meta = new Dictionary<string, string>();
							foreach (string i in meta_)
								meta[i] = ini.GetString(metadataSectionName, i, "");
						}
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Uses the "AttachmentsCount" verb with the file list requested. Each reply section "F_n"
		/// becomes one Entry whose archive is the queried file. An unparsable size becomes 0.
		/// </summary>
		public virtual RC GetAttachments(string filepath, string archive, out List<Archive.Entry> outFiles, in List<string> srcPwd) {
			outFiles = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get attachments");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "AttachmentsCount");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query", "GetAttachmentsFileList", true);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					int count = ini.GetInt("Result", "AttachmentsCount");
					for (int n = 0; n < count; n++) {
						string section = string.Format("F_{0}", n);
						Entry i = new Entry {
							path = ini.GetString(section, "Path"),
							archive = filepath,
							size = long.TryParse(ini.GetString(section, "Size"), out long size) ? size : 0
						};
						// Times are stored as DateTime binary values; a missing or invalid value
						// throws, is ignored, and leaves the field at its default.
						try {
							i.lastModifiedTime = DateTime.FromBinary(
								long.Parse(ini.GetString(section, "LastModifiedTime"))
							);
						} catch { }
						try {
							i.mailDeliveryTime = DateTime.FromBinary(
								long.Parse(ini.GetString(section, "MailDeliveryTime"))
							);
						} catch { }
						if (outFiles == null) {
							outFiles = new List<Entry>();
						}
						outFiles.Add(i);
					}
					// A successful reply with no entries is reported as RC.FileListIsEmpty.
					if (outFiles.IsNullOrEmpty()) {
						rc = RC.FileListIsEmpty;
						log?.Error(rc.GetDescription() ?? "");
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Same verb as GetAttachments, but asks for the count only, without the file list.
		/// </summary>
		public virtual RC GetAttachmentCount(string filepath, string archive, out int count, in List<string> srcPwd) {
			count = 0;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get attachment count");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "AttachmentsCount");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query", "GetAttachmentsFileList", false);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					count = ini.GetInt("Result", "AttachmentsCount");
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Sends the current color and empty page thresholds with the query. pagesCount stays 0
		/// unless the reply is Ok.
		/// </summary>
		public virtual RC GetPagesCount(string filepath, string archive, out int pagesCount, bool exactButSlowly, bool considerEmbeddedFiles, List<string> srcPwd) {
			pagesCount = 0;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord($"Get pages count of \"{FSExtensions.ToTempVariablePath(filepath)}\"");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query",	"Verb", "PagesCount");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query",	"PagesNumber_ExactButSlowly", exactButSlowly);
				ini.SetBool("Query",	"PagesNumber_ConsiderEmbeddedFiles", considerEmbeddedFiles);
				SaveFileInfoSetting(ini, "FileInfo");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					pagesCount = ini.GetInt("Result", "PagesCount");
					log?.Ok($"Pages count: {pagesCount}");
				}
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// The worker's "GrayPagesCount" is returned as bwPagesCount.
		/// </summary>
		public virtual RC GetColorBWPagesCount(string filepath, string archive, out int pagesCount, out int colorPagesCount, out int bwPagesCount, bool exactButSlowly, List<string> srcPwd) {
			pagesCount = 0;
			colorPagesCount = 0;
			bwPagesCount = 0;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord($"Get color/BW pages count of \"{FSExtensions.ToTempVariablePath(filepath)}\"");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "ColorBWPagesCount");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query", "PagesNumber_ExactButSlowly", exactButSlowly);
				SaveFileInfoSetting(ini, "FileInfo");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					colorPagesCount = ini.GetInt("Result", "ColorPagesCount");
					bwPagesCount = ini.GetInt("Result", "GrayPagesCount");
					pagesCount = ini.GetInt("Result", "PagesCount");
					log?.Ok($"Color pages: {colorPagesCount}, BW pages: {bwPagesCount}");
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Returns the worker's page range string for the non-empty pages of the requested range,
		/// unparsed.
		/// </summary>
		public virtual RC GetNotEmptyPages(string filepath, string archive, string pageRange, out string notEmptyPageRange, List<string> srcPwd) {
			notEmptyPageRange = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get not blank pages");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query",	"Verb", "NotEmptyPages");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetString("Query",	"PageRange", pageRange);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				SaveFileInfoSetting(ini, "FileInfo");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					notEmptyPageRange = ini.GetString("Result", "NotEmptyPages");
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// The reply has no count key. Sections P_0, P_1, and so on are read until "Page" is
		/// missing, which yields -1. With no pages the list stays null while rc is Ok.
		/// </summary>
		public virtual RC GetPagesWithBarcodes(string filepath, string archive, string pageRange, List<int> acceptableBarcodeFormats, List<string> srcPwd, out List<Tuple<int /*page*/, List<string> /*data*/>> pagesWithBarcodes) {
			pagesWithBarcodes = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get pages with barcodes");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "PagesWithBarcodes");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetString("Query",	"PageRange", pageRange);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetIntList("Query", "AcceptableBarcodeFormats", acceptableBarcodeFormats);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					for (int n = 0; ; n++) {
						string section = $"P_{n}";
						int page = ini.GetInt(section, "Page", -1);
						if (page < 0) break;
						List<string> data = ini.GetStringList(section, "Data");
						(pagesWithBarcodes ??= new List<Tuple<int /*page*/, List<string> /*data*/>>()).Add(new Tuple<int, List<string>>(page, data));
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Reads at most "PagesCount" entries and stops at the first missing "PageColor_n". Value 0
		/// is the page index and value 1 is the color flag, which defaults to true. An empty result
		/// becomes RC.FileListIsEmpty.
		/// </summary>
		public virtual RC GetColorInfoPageList(string filepath, string archive, string pageRange, List<string> srcPwd, out List<Tuple<int /*pageIndex*/, bool /*color*/>> pageColors) {
			pageColors = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get color info page list");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "PageColors");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetString("Query",	"PageRange", pageRange);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					int count = ini.GetInt("Result", "PagesCount");
					for (int n = 0; n < count; n++) {
						string section = $"PageColor_{n}";
						if (!ini.HasValue("Result", section))
							break;
						(pageColors ??= new List<Tuple<int, bool>>()).Add(new Tuple<int, bool>(
							ini.GetInt("Result", section),
							ini.GetBool("Result", section, true, 1)
						));
					}
					if (pageColors.IsNullOrEmpty()) {
						rc = RC.FileListIsEmpty;
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// The unit comes from "Units", defaulting to Unknown. Each "PageSize_n" holds the page
		/// index, width and height at indexes 0, 1 and 2, with 0 for missing sizes.
		/// </summary>
		public virtual RC GetPageSizes(string filepath, string archive, string pageRange, bool exactButSlowly, List<string> srcPwd, out List<Tuple<int /*pageIndex*/, decimal /*width*/, decimal /*height*/>> pageSizes, out Measurement.LengthUnit unit) {
			pageSizes = null;
			unit = Measurement.LengthUnit.Unknown;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get page sizes");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "PageSizes");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetString("Query",	"PageRange", pageRange);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				ini.SetBool("Query",	"PagesNumber_ExactButSlowly", exactButSlowly);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					unit = (Measurement.LengthUnit)ini.GetInt("Result", "Units", (int)Measurement.LengthUnit.Unknown);
					int count = ini.GetInt("Result", "PagesCount");
					for (int n = 0; n < count; n++) {
						string section = $"PageSize_{n}";
						if (!ini.HasValue("Result", section))
							break;
						(pageSizes ??= new List<Tuple<int, decimal, decimal>>()).Add(new Tuple<int, decimal, decimal>(
							ini.GetInt("Result", section),
							ini.GetDecimal("Result", section, 0, 1),
							ini.GetDecimal("Result", section, 0, 2)
						));
					}
					if (pageSizes.IsNullOrEmpty()) {
						rc = RC.FileListIsEmpty;
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}
		
		/// <summary>
		/// Reads up to "Count" bookmark strings and stops at the first missing key; no bookmarks
		/// becomes RC.FileListIsEmpty.
		/// </summary>
		public virtual RC GetBookmarkList(string filepath, string archive, string pageRange, List<string> srcPwd, out List<string> bookmarkList) {
			bookmarkList = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get bookmark list");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "GetFileBookmarkList");
				ini.SetString("Query",	"Filepath", filepath);
				if (!archive.IsNullOrEmpty())
					ini.SetString("Query",	"Archive", archive);
				ini.SetString("Query",	"PageRange", pageRange);
				ini.SetStringList("Query", "SrcPwd", srcPwd);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					int count = ini.GetInt("Result", "Count");
					for (int n = 0; n < count; n++) {
						string section = $"Bookmark_{n}";
						if (!ini.HasValue("Result", section))
							break;
						(bookmarkList ??= new List<string>()).Add(
							ini.GetString("Result", section)
						);
					}
					if (bookmarkList.IsNullOrEmpty()) {
						rc = RC.FileListIsEmpty;
					}
				} else
					log?.Error($"Filepath: \"{filepath}\"");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// The check lists items with the "GetFtpItemsList" verb on a clone with recursion turned
		/// off, so the caller's settings object is not changed.
		/// </summary>
		public virtual RC CheckFtpSettings(Tp_FtpSettings ftp) {
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Check FTP settings");
			try {
				Tp_FtpSettings ims = ftp.Clone();
				ims.recurseSubFolders = false;
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "GetFtpItemsList");
				ims.Set(ini, "Query");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// A count of 0 is a success with outFiles left null. Otherwise the indexed "F_" strings
		/// must match the count: none found gives RC.FileListIsEmpty, a different number gives
		/// RC.InternalError.
		/// </summary>
		public virtual RC GetFtpFiles(Tp_FtpSettings ims, string outFolder, out List<string> outFiles) {
			outFiles = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Get FTP file(s)");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",		"GetFtpFiles");
				ims.Set(ini, "Query");
				ini.SetString("Query", "OutFolder",	outFolder);
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc) {
					int count = ini.GetInt("Result", "Files");
					if (count == 0) {
						rc = RC.Ok;
						log?.Info("No files found");
					} else {
						outFiles = ini.GetIndexedStrings("Result", "F_");
						if (outFiles.IsNullOrEmpty()) {
							rc = RC.FileListIsEmpty;
							log?.Error(rc.GetDescription() ?? "");
						} else if (outFiles.Count != count) {
							rc = RC.InternalError;
							log?.Error("outFiles.Count != count; " + rc.GetDescription());
						}
					}
				}
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// One file to upload and the remote subfolder it goes into.
		/// </summary>
		public class FtpFileSource {
			public string filepath;
			public string subfolder;
		}
		/// <summary>
		/// Wraps plain paths with an empty subfolder and passes them to the overload below.
		/// </summary>
		public virtual RC UploadFilesToFtp(Tp_FtpSettings ims, in List<string> files) {
			List<FtpFileSource> src = files.ConvertAll<FtpFileSource>(delegate(string x) {
				return new FtpFileSource { filepath = x, subfolder = "" };
			});
			return UploadFilesToFtp(ims, in src);
		}
		/// <summary>
		/// An empty list returns RC.FileListIsEmpty before any logging. Each file goes into "F_n"
		/// with the path at index 0 and the subfolder at index 1.
		/// </summary>
		public virtual RC UploadFilesToFtp(Tp_FtpSettings ims, in List<FtpFileSource> files) {
			if (Busy) return RC.ProcessBusy;
			if (files.IsNullOrEmpty()) return RC.FileListIsEmpty;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Upload file(s) to FTP");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb",	"UploadFilesToFtp");
				ims.Set(ini, "Query");
				for (int n = 0; n < files.Count; n++) {
					ini.SetString("Query", "F_" + n.ToString(), files[n].filepath);
					ini.SetString("Query", "F_" + n.ToString(), files[n].subfolder, 1);
				}
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// On success, returns the raw "ServerReturn" bytes from the reply, undecoded.
		/// </summary>
		public virtual RC CheckHttpConnection(Tp_UploadToHttpSettings hts, out byte[] serverReturn) {
			serverReturn = null;
			if (Busy) return RC.ProcessBusy;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Check HTTP connection");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "CheckHttpConnection");
				hts.Set(ini, "HTTP");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc)
					serverReturn = ini.GetBytes("Result", "ServerReturn");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}

		/// <summary>
		/// Returns RC.FileListIsEmpty before sending when the settings list no files; the files
		/// travel inside the "HTTP" section written by hts.Set.
		/// </summary>
		public virtual RC UploadFilesToHttp(Tp_UploadToHttpSettings hts, out byte[] serverReturn) {
			serverReturn = null;
			if (Busy) return RC.ProcessBusy;
			if (hts.filesToUpload.IsNullOrEmpty()) return RC.FileListIsEmpty;
			RC rc = RC.UndefinedError;
			XmlLogger.LogEntry curRec = CreateLogRecord("Upload files to HTTP");
			try {
				IniFile ini = new IniFile();
				ini.SetString("Query", "Verb", "UploadFilesToHttp");
				hts.Set(ini, "HTTP");
				DateTime dateTime = DateTime.Now;
				rc = SendCommand(ini);
				AttachLogFromTL(curRec, rc, dateTime);
				if (RC.Ok == rc)
					serverReturn = ini.GetBytes("Result", "ServerReturn");
			} finally {
				CloseLogRecord(curRec, rc);
			}
			return rc;
		}
		#endregion
		#region Commom components for child classes
		/// <summary>
		/// Adds one editor to lst for each requested name, in the order given, with the current
		/// value read from the "General" section of from. Names not handled by the switch add
		/// nothing, and continue moves on to the next name.
		/// </summary>
		public void Set_GeneralSection_PIL(PropertyItemList lst, in IniFile from, string group, params string[] entries) {
			foreach (string i in entries) {
				switch (i) {
				// The timeout editor receives all three default timeouts in minutes.
				case "Timeout":				lst.AddCustomDialogPicker(group, "General", "Timeout",				T._("Timeout"),
					new Timeout_CustomDialogData(in from, Def_ShowTaskListTimeout, "General", "Timeout",
						Def_ResponseTimeout_min, Def_TaskProcessingTimeout_min, Def_TaskListProcessingTimeout_min)).
								HelpTooltip = T._("Set a time limit for processing a single file. After this time is over, the program will proceed to another file"); break;

				// The default 512 matches the fallback used by LoadCommunicatorSetting.
				case "LeaksLimitMb":		lst.AddLongUpDown(group, "General", "LeaksLimitMb",					T._("Memory leaks limit"),	from.GetInt("General", "LeaksLimitMb", 512), 512,	1, 8192, 64, "{0} MB").
								HelpTooltip = T._("Set limit to allocated random-access memory.\nIf the amount of memory leaks exceeds a certain limit, " +
									"the program engine restarts automatically without interruption. This lets the program process any number of files per session"); break;

				case "RestartAfterJobs":	lst.AddLongUpDown(group, "General", "RestartAfterJobs",				T._("Restart after jobs number"),	from.GetInt("General", "RestartAfterJobs", 4096), 4096,	1, long.MaxValue, 1024, "{0} jobs").
								HelpTooltip = T._("Automatically restart the program engine after a certain number of jobs"); break;

				case "EnableCustomScripts":	lst.AddBool(group, "General", "EnableCustomScripts",				T._("Enable custom scripts"),		from.GetBool("General", "EnableCustomScripts", true), true).
								HelpTooltip = T._("Custom Python scripts may be used that change the program's default behavior. They are enabled by default. " +
									"Turning them off returns the program to normal default behavior"); break;

				case "EnableCallback":		lst.AddBool(group, "General", "EnableCallback",						T._("Display progress bar for each file"), from.GetBool("General", "EnableCallback", true), true).
								HelpTooltip = T._("The program displays the status of each file being processed. Turning this setting off may improve the performance when processing small files, but progress bar indicators will not be displayed"); break;

				case "RasterImageHelperId": {
					// Labels map to the stored values 0 and 1.
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new("GDIPlus", 0), new("Graphic Processor", 1) }; // QueryModes
					lst.AddListBox(group, "General", "RasterImageHelperId",	T._("Raster image engine"),		from.GetInt("General", "RasterImageHelperId"), 0, i_).
								HelpTooltip = T._("Set a raster image engine. Select between GPIPlus or Graphic Processor. Don't change this setting unless it was advised by our customer service"); break;
				}

				case "RebexMHT2PDFHelperId": {
					// Each engine list stores the helper id as an int, labelled with its enum
					// name; the default equals the field default above.
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new (nameof(HelperId.AsposeWords), (int)HelperId.AsposeWords), new (nameof(HelperId.Word), (int)HelperId.Word) }; // QueryModes
					lst.AddListBox(group, "General", "RebexMHT2PDFHelperId", T._("Rebex MHT to PDF engine"), from.GetInt("General", "RebexMHT2PDFHelperId", (int)HelperId.AsposeWords), (int)HelperId.AsposeWords, i_).
								HelpTooltip = T._("Select the primary component for MHT to PDF conversion"); break;
				}

				case "PdfExtractAttachmentsHelperId": {
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new (nameof(HelperId.PatagamesPdfium), (int)HelperId.PatagamesPdfium), new (nameof(HelperId.ABCPDF), (int)HelperId.ABCPDF), new (nameof(HelperId.Acrobat), (int)HelperId.Acrobat) }; // QueryModes
					lst.AddListBox(group, "General", "PdfExtractAttachmentsHelperId", T._("Extract PDF attachments engine"), from.GetInt("General", "PdfExtractAttachmentsHelperId", (int)HelperId.PatagamesPdfium), (int)HelperId.PatagamesPdfium, i_).
								HelpTooltip = T._("Select the primary component for extracting attachments from PDF"); break;
				}

				case "MsgExtractAttachmentsHelperId": {
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new (nameof(HelperId.Rebex), (int)HelperId.Rebex), new (nameof(HelperId.Outlook), (int)HelperId.Outlook) }; // QueryModes
					lst.AddListBox(group, "General", "MsgExtractAttachmentsHelperId",	T._("Extract Email attachments engine"), from.GetInt("General", "MsgExtractAttachmentsHelperId", (int)HelperId.Rebex), (int)HelperId.Rebex, i_).
								HelpTooltip = T._("Select the primary component for extracting attachments from Email"); break;
				}

				case "FileList2IniHelperId":{
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new (nameof(HelperId.Excel), (int)HelperId.Excel), new (nameof(HelperId.AsposeCells), (int)HelperId.AsposeCells) }; // QueryModes
					lst.AddListBox(group, "General", "FileList2IniHelperId", T._("Get file list from Excel file engine"), from.GetInt("General", "FileList2IniHelperId", (int)HelperId.AsposeCells), (int)HelperId.AsposeCells, i_).
								HelpTooltip = T._("Select the primary component for get file list from XLS/XLSX/CSV files"); break;
				}

				case "OcrHelperId": {
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> {
						new (nameof(HelperId.PatagamesOCR), (int)HelperId.PatagamesOCR),
						new (nameof(HelperId.Acrobat), (int)HelperId.Acrobat),
					}; // QueryModes
					lst.AddListBox(group, "General", "OcrHelperId", T._("OCR engine"), from.GetInt("General", "OcrHelperId", (int)HelperId.PatagamesOCR), (int)HelperId.PatagamesOCR, i_).
								HelpTooltip = T._("Select the primary component for OCR"); break;
				}

				case "PdfPageResizeHelperId": {
					// Offered only when useABC is set; otherwise the entry is skipped.
					if (!useABC) continue;
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new(nameof(HelperId.ABCPDF), (int)HelperId.ABCPDF), new(nameof(HelperId.PatagamesPdfium), (int)HelperId.PatagamesPdfium) };
					lst.AddListBox(group, "General", "PdfPageResizeHelperId", T._("PDF page resize engine"), from.GetInt("General", "PdfPageResizeHelperId", (int)HelperId.ABCPDF), (int)HelperId.ABCPDF, i_).
								HelpTooltip = T._("Select the primary component for PDF page resize");
					break;
				}

				case "UseCopyOfTheSourceFile": lst.AddBool(group, "General", "UseCopyOfTheSourceFile", T._("Keep source files available for editing"), from.GetBool("General", "UseCopyOfTheSourceFile", false), false).
								HelpTooltip = T._("Allow opening and editing of source files while they are being processed"); break;

				case "TryUseActiveComInstance": lst.AddBool(group, "General", "TryUseActiveComInstance", T._("Try to use active COM-server instance"), from.GetBool("General", "TryUseActiveComInstance", false), false).
								HelpTooltip = T._("Try to use active COM-server instance"); break;

				// The picker receives ExpandTempVariablePath so it can resolve the %TEMP% template
				// to a real folder.
				case "TempFolderPath":		lst.AddFolderPicker(group, "General", "TempFolderPath",				T._("Temp folder"), from.GetString(
									"General", "TempFolderPath", Communicator.Def_TempFolderTemplate), Communicator.Def_TempFolderTemplate, (string fpath) => FSExtensions.ExpandTempVariablePath(fpath)).
									HelpTooltip = T._("Set path to a folder for temporary files. By default, it is %TEMP% which usually opens path \"C:\\Users\\[User]\\AppData\\Local\\Temp\""); break;

				case "DisabledHelpers":     {
					// A local set, separate from the field, dedupes the stored list before it is
					// shown.
					HashSet<Utils.HelperId> disabledHelpers = new HashSet<Utils.HelperId>();
					from.GetEnumList<Utils.HelperId>("General", "DisabledHelpers")?.ForEach(
						delegate(Utils.HelperId x) { disabledHelpers.Add(x); }
					);
					lst.AddEnumMultiSelect<Utils.HelperId>(group, "General",			"DisabledHelpers",	T._("Disabled helpers"), disabledHelpers.ToList(), new List<Utils.HelperId>()).
									HelpTooltip = T._("Disable specific components that the program uses to process certain types of files." +
									" If you want to use Acrobat as an OCR component, uncheck it. Only change this setting if you are sure of what you are doing"); break;
				}

				case "KillHangingProcesses": lst.AddBool(group, "General", "KillHangingProcesses",				T._("Kill hanging processes"), from.GetBool("General", "KillHangingProcesses", true), true).
								HelpTooltip = T._("Application may use the API of Microsoft Office apps during its work. With this option enabled, Application will terminate background processes that were started by third-party software such as Microsoft Word, Excel, etc. if they are no longer needed."); break;

				case "UseInternalEnginesWheneverPossible": lst.AddBool(group, "General", "UseInternalEnginesWheneverPossible", T._("Use internal engines whenever possible"),
								from.GetBool("General", "UseInternalEnginesWheneverPossible", Def_UseInternalEnginesWheneverPossible), Def_UseInternalEnginesWheneverPossible).
								HelpTooltip = T._("Enabling this option will prompt the program to try using its internal (built-in) engines first. If that is not possible, external components will be used for file processing"); break;

				case "PageRange": lst.AddPageRangePicker(group, "General", "PageRange", T._("Page range"), from.GetString("General",
					"PageRange", Utils.Const.AllPages), Utils.Const.AllPages).
								HelpTooltip = T._("Specify a page, specific pages, or a range of pages to be processed"); break;

				case "SkipRepeatedPages": lst.AddBool(group, "General", "SkipRepeatedPages", T._("Skip repeated pages"),
								from.GetBool("General", "SkipRepeatedPages", false), false).
								HelpTooltip = T._("Avoid printing the same page more than once, for example, if you specified overlapping page ranges"); break;

				case "RemoveBlankPages": lst.AddBool(group, "General", "RemoveBlankPages", T._("Remove blank pages"),
								from.GetBool("General", "RemoveBlankPages", false), false).
								HelpTooltip = T._("Remove blank pages from document"); break;

				// The default of 300 dpi is used when "RasterizationResolution" is missing.
				case "RasterizationResolution": lst.AddLongUpDown(group, "General", "RasterizationResolution", T._("Rasterization resolution"),
								from.GetInt("General", "RasterizationResolution", 300),
								300, 54, 16384, 150, "{0} dpi").
								HelpTooltip = T._("Rasterization resolution value (DPI, Dots Per Inch) affects the quality of files when they are rasterized before processing. Default value: 300 DPI"); break;

				case "UseAntialiasing": lst.AddBool(group, "General", "UseAntialiasing", T._("Use rasterization anti-aliasing"),
								from.GetBool("General", "UseAntialiasing", true), true).
								HelpTooltip = T._("Use a rasterization algorithm with anti-aliasing. Anti-aliasing helps make edges of an image smoother (transition is more gradual), and visually reduces the stair-stepped pixels artifact"); break;

				case "SortAttachments": lst.AddListBox(group, "General", "SortAttachments", T._("Sort attachments"), from.GetInt("General",
								"SortAttachments", (int)SortAttachments.Name), (int)SortAttachments.Name,
								LocalizedEnums.NamesOf<SortAttachments>(LocalizedEnums.GetNameOf_SortAttachments)).
								HelpTooltip = T._("Sort attachments alphabetically or using other parameters: by type, date, size, etc. It can be applied, for example, to Outlook MSG or EML files and PDF Portfolio files"); break;

				case "UnknownAttachmentAction": {
					// Stored as 0, 1 or 2 for the three localized choices; 0 is the default.
					List<Tuple<string, int>> i_ = new List<Tuple<string, int>> { new (T._("Ignore"), 0), new (T._("Replace with placeholder"), 1), new (T._("Try to process"), 2) }; // QueryModes
					lst.AddListBox(group, "General", "UnknownAttachmentAction", T._("Attachments of unknown types action"), from.GetInt("General", "UnknownAttachmentAction", 0), 0, i_).
								HelpTooltip = T._("When this setting is \"Ignore\", the software will not process " +
									"file attachment(s) if it can't recognize their format."); break;
				}

				case "PlaceholderPath":
					// Added only when this instance is a TaskInvoker, whose placeholder files fill
					// the list.
					if ((this as TaskInvoker) is not TaskInvoker task) continue;
					lst.AddCoverPageTemplate(group, "General", "PlaceholderPath", T._("Attachments placeholder template"), from.GetString("General", "PlaceholderPath"),
						"Filename", task.EnumPlaceholderFiles()?.ToList(), null, T._("-Open Placeholder Designer-")).
						HelpTooltip = T._("Set an attachment placeholder template with various page layouts, or select your file to be used as an attachment placeholder");
					break;

				case "ExtractIncludeMask": lst.AddTextEditorPicker(group, "General",	"ExtractIncludeMask", T._("Include attachments by file mask"), from.GetStringList("General",
								"ExtractIncludeMask", new List<string> { "*.*" }), "*.*", true).
								HelpTooltip = T._("Use an expression that allows processing only certain attachments by mask. For example, type *.pdf to convert PDF attachments only. Or enter attachment.* to convert only files containing the word \"attachment\" in the filename. " +
									"You can add one or several masks at the same time (each on a separate line)"); break;

				case "ExtractExcludeMask":
					// The returned item is kept in esli so two properties can be set on it after
					// it is added.
					Utils.Controls.EditableStringListItem esli = lst.AddTextEditorPicker(group, "General", "ExtractExcludeMask", T._("Exclude attachments by file mask"), from.GetStringList(
						"General", "ExtractExcludeMask"), "", true);
					esli.SaveDefaultValueToo = false;
					esli.HelpTooltip = T._("If you want to exclude certain types of attachments from processing, use the exclude mask. By default, all names and file extensions are allowed (*.*). " +
				"You can add one or multiple masks at the same time (each on a separate line)");
					break;

				// Passwords are read with GetPackedStringList rather than GetStringList.
				case "SrcPwd": lst.AddPasswordListPicker(group,  "General",			"SrcPwd", T._("Password list"), from.GetPackedStringList("General",
								"SrcPwd"), new List<string>()).
								HelpTooltip = T._("Enter the password for the source files if they are password-protected. If your files are protected with more than one password, you can specify multiple passwords, too (each on a separate line)"); break;
				}
			}
		}

		/// <summary>
		/// Builds two groups: task processor options, then files and folders, each through
		/// Set_GeneralSection_PIL with its list of names.
		/// </summary>
		public void Set_Communicator_PIL(PropertyItemList lst, in IniFile from) {
			string Def_TaskGroup = T._("Task processor");
			Set_GeneralSection_PIL(lst, in from, Def_TaskGroup, "Timeout", "LeaksLimitMb", "RestartAfterJobs", "EnableCustomScripts",
				"EnableCallback", "RasterImageHelperId", "RebexMHT2PDFHelperId", "CorruptFileAction", "PdfExtractAttachmentsHelperId", "MsgExtractAttachmentsHelperId", "FileList2IniHelperId", "OcrHelperId", "PdfPageResizeHelperId");

			string Def_FilesAndFolders = T._("Files and folders");
			Set_GeneralSection_PIL(lst, in from, Def_FilesAndFolders,
				"UseCopyOfTheSourceFile", "TempFolderPath");
		}

		/// <summary>
		/// Adds a sub grid stored under "AddExts" with one editor per known extension, sorted.
		/// Extensions that already have an alias are prefilled from additionalExts. This is the
		/// blob LoadCommunicatorSetting decodes.
		/// </summary>
		public void Set_CommunicatorFileExts_PIL(PropertyItemList lst, in IniFile from, string displayName = null) {
			// Builds the collapsed summary from the edited "Exts" section. For example, E_txt with
			// "py" and "js" gives "TXT=py,js ". Once the text passes 300 characters, "..." is
			// appended and the loop stops.
			string GetTitle(IniFile iniData) {
				string title = "";
				List<string> exts = iniData.GetKeyNames("Exts", "E_");
				if (exts != null) {
					foreach (string j in exts) {
						List<string> words = iniData.GetStringList("Exts", j);
						if (!words.IsNullOrEmpty() && !words[0].IsNullOrEmpty()) {
							title += j.Substring(2).ToUpperInvariant() + "=";
							foreach (string k in words) {
								title += k;
								// A comma goes between words but not after the one equal to the
								// last word.
								if (k != words.Last())
									title += ",";
							}
							title += " ";
							if (title.Length > 300) {
								title += "...";
								break;
							}
						}
					}
				}
				return title;
			}

			string Def_FilesAndFolders = T._("Files and folders");
			PropertyItemList p = new PropertyItemList();
			List<string> exts = FilesInfo.EnumAllExtensions();
			exts.Sort();
			foreach (string i in exts) {
				string ext = i.ToUpperInvariant();
				if (additionalExts.ContainsKey(i))
					p.AddQuotedTextEditorPicker(null, "Exts", "E_" + i, ext, additionalExts[i]);
				else
					p.AddQuotedTextEditorPicker(null, "Exts", "E_" + i, ext);
			}
			lst.AddSubGrid(Def_FilesAndFolders, "General", "AddExts", displayName ?? T._("Add extension"),
				p, new IniFile(), GetTitle);
		}
		#endregion
	} // ~end
} // namespace
