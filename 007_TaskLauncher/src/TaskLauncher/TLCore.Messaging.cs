/*
 * Runs TaskLauncher either standalone or as a child of an owner window, whose handle is passed as
 * the first command-line argument. In slave mode the owner sends a job as UTF-16 text in
 * WM_COPYDATA. WndProc queues RunJob on the UI thread, and RunJob hands the text to
 * Call_TaskProcessor and sends the result INI back through SendResultToOwner, with the return code
 * in dwData. Progress goes back the same way as non-final messages from CallbackImpl. Startup must
 * run before SetupMainWindow or any job, because it sets tlapp, con and log, which the rest of
 * this code uses. The FTP/SFTP, interface and preview handlers each rewrite the job INI into a
 * Result section and return it as text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security;
using System.Runtime.ExceptionServices;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Text;
using TaskProcessor.Communicator;
using Utils;
using static Utils.Win32;
using static Utils.NativeMethods;
using static Logging.XmlLogWriter;
using static Utils.FileType;
using CaldaZa;

namespace TaskLauncher
{
	partial class TLCore
	{
		/// <summary>
		/// Pwr and Plwr are created on first read and then reused for the life of the instance.
		/// </summary>
		internal PrintWrapper Pwr => _pwr ?? (_pwr = new PrintWrapper());
		internal PrintListWrapper Plwr => _plwr ?? (_plwr = new PrintListWrapper());
		internal DateTime tm1 = DateTime.Now;
		internal HashSet<ITaskProc.EHelperID> disabledHelpers = new HashSet<ITaskProc.EHelperID>();
		internal Dictionary<string, string> additionalExts = new Dictionary<string, string>();
		internal AppsInfo appInfo = new AppsInfo();
		internal FilesInfo fileInfo = new FilesInfo();
		public bool enableCustomScripts = true;
		internal bool IsStandalone { get; set; }
		long leaksLimit = 0x20000000;
		int restartAfterJobs = 4096;

		/// <summary>
		/// TLCore is a singleton: the constructor is private and the instance is built on first
		/// access.
		/// </summary>
		internal static TLCore Instance => _tlc ?? (_tlc = new TLCore());

		/// <summary>
		/// Picks the mode from the command line; args[0] is the executable. For example "TL.exe
		/// 1234 1" gives a visible slave, "TL.exe 1234 0" a slave with isVisibleInSlaveMode left
		/// unchanged, and "TL.exe" alone gives standalone.
		/// </summary>
		private TLCore()
		{
			var args = Environment.GetCommandLineArgs();
			if (args.Length < 3)
			{
				IsStandalone = true;
				return;
			}
			else if (args.Length >= 3 && args[2] == "1")
			{
				IsStandalone = false;
				isVisibleInSlaveMode = true;
				return;
			}

			IsStandalone = false;
		}

		/// <summary>
		/// Subscribing to UnhandledException here lets a crash still be logged and, in slave mode,
		/// reported to the owner.
		/// </summary>
		internal void Startup(ITLApp app, ConsoleBase con)
		{
			this.tlapp = app;
			this.con = con;
			log = new TPLog(this) { con = con };
			AppDomain.CurrentDomain.UnhandledException += UnhandledException_Handler;
			tm2 = DateTime.Now;
		}

		internal void SetupMainWindow()
		{
			if (IsStandalone)
			{
				Init_Standalone();				
			}
			else
			{
				// The hook routes the queue window's messages to WndProc, which needs ownerHWND to
				// be set before the owner starts sending.
				thisHWND = tlapp.QueueWindowHWND;
				tlapp.AddWndProcHook(WndProc);
				var args = Environment.GetCommandLineArgs();

				long handle;
				// If args[1] does not parse, handle stays 0, so ownerHWND becomes IntPtr.Zero.
				long.TryParse(args[1], out handle);
				ownerHWND = (IntPtr)handle;

				tm3 = DateTime.Now;
				// The ready notice carries this window's handle, which the owner needs in order to
				// send jobs here.
				SendMessage(ownerHWND, TaskLauncherCommon.WM_NOTIFY_OWNER_IAMREADY, thisHWND, ownerHWND);
				if (args.Length >= 4)
					if (args[3].StartsWith("ownerId:"))
						tlapp.SetMainWindowTitle($"TaskLauncher {args[3]}");
			}

			if (!userConfigError.IsNullOrEmpty())
				con.Warning("\n"+userConfigError);

			con.Print(DateTime.Now.ToShortTimeString() + " Waiting for work\n\n", 0xFFFFFFFF, 0xFF000000);
			// Memory use right after setup is kept as the baseline.
			processMemory0 = GetProcessMemory();
		}

		IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			// Only messages whose wParam equals the owner's handle are handled; any other message
			// passes through with handled left false.
			if (wParam != ownerHWND)
				return IntPtr.Zero;

			handled = true;

			if (msg == WM_COPYDATA)
			{
				try
				{
					var data = Marshal.PtrToStructure(lParam, typeof(COPYDATASTRUCT));
					if (data is COPYDATASTRUCT cds)
					{
						// cbData is a byte count and UTF-16 uses two bytes per character, so 20
						// bytes read as 10 characters. The string is copied here because the
						// WM_COPYDATA buffer is valid only while the message is being processed.
						string job = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2);
						// BeginInvoke returns at once, so the owner's SendMessage is released
						// before the job runs.
						tlapp.BeginInvokeMethod(() => RunJob(job, out string errorDetails));
					}
					else
					{
						log.Error("TL.WM_COPYDATA recieve failed; bad PtrToStructure()");
					}
				}
				catch (Exception e)
				{
					log.Error($"TL.WM_COPYDATA recieve failed w/err {e}");
				}

				// The nonzero reply acknowledges receipt even when the payload could not be read.
				return new IntPtr(1);
			}
			else if (msg == TaskLauncherCommon.WM_HOW_ARE_YOU)
			{
				// Answered at once with a fixed value, so the owner can poll this process while a
				// job is running.
				return new IntPtr(TaskLauncherCommon.HOW_ARE_YOU_REPLY);
			}
			else if (msg == TaskLauncherCommon.WM_RELEASE_ALL)
			{
				tlapp.BeginInvokeMethod(() => tlapp.QuitApp());
			}

			// Other owner messages are still marked handled, with a zero result.
			return IntPtr.Zero;
		}

		internal void Cleanup()
		{
			// Set first, so CallbackImpl starts returning false and the engine can stop while
			// resources are being released.
			terminating = true;
			
			try
			{
				tpImpl?.Release();
				log?.Cleanup();
			}
			catch (Exception e)
			{
				con.Error(e.ToString());
			}

			if (IsStandalone)
			{
				tempFolderPath.DeleteFolder();
			}
			else
			{
				// PostMessage does not wait for the owner, so closing cannot block on it.
				PostMessage(ownerHWND, TaskLauncherCommon.WM_NOTIFY_OWNER_IAMCLOSING, thisHWND, IntPtr.Zero);
			}
		}

		/// <summary>
		/// With these attributes the handler also runs for corrupted-state exceptions; every step
		/// is wrapped so the handler itself never throws.
		/// </summary>
		[HandleProcessCorruptedStateExceptions, SecurityCritical]
		void UnhandledException_Handler(object sender, UnhandledExceptionEventArgs args)
		{
			try
			{
				var oldOutput = log.PushEntry(log.CreateFatal("TL.An unhandled exception occurred. TaskLauncher crashed"));
				log.TryAppendFromTPHelperLog(RC.UndefinedError, true, "TP Crash log:");
				var e = args.ExceptionObject as Exception;
				if (e != null)
				{
					log.Error(e.ToString());
				}
				log.PopEntry(oldOutput);

				if (!IsStandalone)
				{
					IniFile result = new IniFile();
					result.SetInt(TLResult, RESULT_Retcode, (int)RC.PluginTerminatedUnexpectedly);
					// In slave mode the owner receives a final result with
					// PluginTerminatedUnexpectedly instead of waiting for an answer that will not
					// come.
					SendResultToOwner(result.ToString(), RC.PluginTerminatedUnexpectedly, true);
				}

				tpImpl?.Release();
			}
			catch
			{ }
		}


		internal void SendResultToOwner(string result, RC resultRc, bool final)
		{
			IntPtr ptr = IntPtr.Zero;
			try
			{
				if (final)
				{
					// A final send closes the log first, so everything written so far is flushed
					// before the owner sees the result.
					log.Cleanup();
				}
				byte[] bytes = Encoding.Unicode.GetBytes(result);
				// The UTF-16 bytes are placed in unmanaged memory because COPYDATASTRUCT carries a
				// raw pointer. The return code travels separately in dwData.
				ptr = Marshal.AllocHGlobal(bytes.Length);
				Marshal.Copy(bytes, 0, ptr, bytes.Length);
				COPYDATASTRUCT cds;
				cds.dwData = (IntPtr)(uint)resultRc;
				cds.cbData = bytes.Length;
				cds.lpData = ptr;

				// The error is reset so that the value read afterwards belongs to this SendMessage
				// and not to an earlier call.
				SetLastError(0);
				IntPtr r = SendMessage(ownerHWND, WM_COPYDATA, thisHWND, ref cds);
				int err = Marshal.GetLastWin32Error();
				if (r == IntPtr.Zero)
					log.Warning("TL.send data failed\n");
				if (err != 0)
					log.Error($"TL.WM_COPYDATA send failed w/err 0x{err:X8}, {SysErrorMessage(err)}\n");
			}
			catch (Exception e)
			{
				log.Error($"TL.SendResultToOwner err={e}\n");
			}
			finally
			{
				// SendMessage is synchronous, so the buffer can be freed once it returns, or after
				// an exception.
				if (ptr != IntPtr.Zero)
					Marshal.FreeHGlobal(ptr);
			}
		}


		/// <summary>
		/// Lists the remote items, keeps those whose file name matches any include mask, drops
		/// those matching any exclude mask, then downloads the rest in one engine call. For
		/// example, with "in/a.pdf" and "in/b.txt" and include "*.pdf", only "in/a.pdf" is fetched.
		/// An empty list at any stage returns Success without writing a result.
		/// </summary>
		RC GetFtpFiles(IniFile ini, ref string result, ref string errorDetails)
		{
			var ftpSettings = Tp_FtpSettings.FromIni(ini, "Query");

			// 1) Make a list of items to be downloaded

			var rc = GetFtpItemsList(ftpSettings, out List<string> foundItemsList, ref errorDetails);
			if (rc != RC.Ok)
				return rc;

			if (foundItemsList.IsNullOrEmpty())
				return RC.Ok;

			// 2) Filter items according to "include" and "exclude" masks

			if (!ftpSettings.includeMasks.IsNullOrEmpty())
			{
				var newList = new List<string>();
				foreach (var itemPath in foundItemsList)
				{
					string item = LongPath.GetFileNameOnly(itemPath);
					foreach (var mask in ftpSettings.includeMasks)
					{
						if (FSExtensions.IsWildcardMatch(item, mask))
						{
							newList.Add(itemPath);
							break;
						}
					}
				}

				if (newList.IsNullOrEmpty())
					return RC.Ok;

				foundItemsList = newList;
			}

			if (!ftpSettings.excludeMasks.IsNullOrEmpty())
			{
				var newList = new List<string>();
				foreach (var itemPath in foundItemsList)
				{
					string item = LongPath.GetFileNameOnly(itemPath);
					bool excluded = false;
					foreach (var mask in ftpSettings.excludeMasks)
					{
						if (FSExtensions.IsWildcardMatch(item, mask))
						{
							excluded = true;
							break;
						}
					}
					if (!excluded)
						newList.Add(itemPath);
				}

				if (newList.IsNullOrEmpty())
					return RC.Ok;

				foundItemsList = newList;
			}

			List<ITaskProc.CFileData> saOutFilesList = null;
			try
			{
				var traversalMode = ITaskProc.ETraversalMode.NonRecursive;
				var transferMethod = ftpSettings.moveFiles ? ITaskProc.ETransferMethod.Move : ITaskProc.ETransferMethod.Copy;
				var keepOriginalSubfolders = ftpSettings.keepOriginalSubfolders;
				var nMoveMode = ftpSettings.deleteEmptySubfolders ? ITaskProc.EMoveMode.All : ITaskProc.EMoveMode.FilesOnly;

				if (ftpSettings.type == Tp_FtpSettings.ServerType.SFTP)
				{
					var itemsIn = new ITaskProc.SFTP_Items_DataExchange
					{
						sHostName = ftpSettings.hostName,
						sUserName = ftpSettings.userName,
						sPassword = ftpSettings.password,
						nServerPort = ftpSettings.port,

						sOutFolder = ini.GetString(TLQuery, "OutFolder", ""),

						// What to download
						itemsList = new List<ITaskProc.CFTPItem>()
						,
						nMoveMode = nMoveMode,
						fts = ftpSettings,
					};
					foreach (var item in foundItemsList)
					{
						ITaskProc.CFTPItem ci = new ITaskProc.CFTPItem
						{
							sMaskToFindItems = item.Replace(@"\", "/"),
							nTransferMethod = transferMethod,
							nTraversalMode = traversalMode,
							nOverwriteExistingFile = (ITaskProc.ExistingFileActions)ftpSettings.existingFileMode
						};
						// With keepOriginalSubfolders, each item goes into OutFolder combined with
						// its remote parent folder, so "in/a.pdf" lands under OutFolder and "in".
						if (keepOriginalSubfolders)
							ci.sOutFolder = LongPath.CombineTwo(itemsIn.sOutFolder, LongPath.GetParentDirectory(item));

						itemsIn.itemsList.Add(ci);
					}

					rc = tpImpl.GetSFTPItems(ref itemsIn);
					if (rc != RC.Ok)
						return rc;

					saOutFilesList = itemsIn.saOutFilesList;
				}


				else
				{
					var itemsIn = new ITaskProc.FTP_Items_DataExchange
					{
						sHostName = ftpSettings.hostName,
						sUserName = ftpSettings.userName,
						sPassword = ftpSettings.password,
						nServerPort = ftpSettings.port,

						ssl = (ITaskProc.SslMode)ftpSettings.sslMode,
						bSslAcceptAllCertificates = false,
						nTransferMode = ITaskProc.EFtpTransferMode.Stream,

						sOutFolder = ini.GetString(TLQuery, "OutFolder", ""),

						// What to download
						itemsList = new List<ITaskProc.CFTPItem>(),
						nMoveMode = nMoveMode,
					};
					foreach (var item in foundItemsList)
					{
						ITaskProc.CFTPItem ci = new ITaskProc.CFTPItem
						{
							sMaskToFindItems = item.Replace(@"\", "/"),
							nTransferMethod = transferMethod,
							nTraversalMode = traversalMode,
							nOverwriteExistingFile = (ITaskProc.ExistingFileActions)ftpSettings.existingFileMode
						};
						if (keepOriginalSubfolders)
							ci.sOutFolder = LongPath.CombineTwo(itemsIn.sOutFolder, LongPath.GetParentDirectory(item));

						itemsIn.itemsList.Add(ci);
					}
				
					rc = tpImpl.GetFTPItems(ref itemsIn);
					if (rc != RC.Ok)
						return rc;

					saOutFilesList = itemsIn.saOutFilesList;
				}
			}
			catch (Exception e)
			{
				errorDetails += $"\n{e.Message}";
				log.TryAppendFromTPHelperLog(RC.PluginTerminatedUnexpectedly, true, "TP exception log:");
				// rc is set as well as returned, so the finally block takes its error branch.
				rc = RC.PluginTerminatedUnexpectedly;
				return RC.PluginTerminatedUnexpectedly;
			}
			finally
			{
				// finally also runs after the early returns and the catch. Only on success is the
				// job INI cleared and replaced with Retcode, the file count and F_0, F_1, ... with
				// the downloaded names.
				if (rc == RC.Ok)
				{
					con.Ok($"Ok. Downloaded: {saOutFilesList.Count} file(s)\n");
					log.TryAppendFromTPHelperLog(rc, true);

					ini.ClearSections();
						
					ini.SetInt(TLResult, RESULT_Retcode, (int)rc);
					ini.SetInt(TLResult, RESULT_Files, saOutFilesList.Count);
					ini.SetIndexedStrings(saOutFilesList.Select(x => x.m_sFileName).ToList(), TLResult, RESULT_F_);

					result = ini.ToString();
				}
				else
				{
					con.Error($"Error: {rc.GetDescription()}\n");
					log.TryAppendFromTPHelperLog(rc, true);
				}
				tlapp.ForceRefreshUI();
			}
			return rc;
		}

		public virtual RC UploadFilesToFtp(IniFile ini, ref string result, ref string errorDetails)
		{
			RC rc = RC.FtpError;
			List<ITaskProc.CFTPUploadItem> saOutFilesList = null;
			var ftpSettings = Tp_FtpSettings.FromIni(ini, TLQuery);
			try
			{
				var filesToUpload = new List<Communicator.FtpFileSource>();
				// Reads Query/F_0, F_1, ... until the first empty value. Index 1 of the same key
				// holds that file's subfolder.
				for (int i = 0; ; i++)
				{
					var path = ini.GetString(TLQuery, string.Concat(RESULT_F_, i.ToString()));
					if (path.IsNullOrEmpty())
						break;

					filesToUpload.Add(new Communicator.FtpFileSource
					{
						filepath = path,
						subfolder = ini.GetString(TLQuery, string.Concat(RESULT_F_, i.ToString()), "", 1),
					});
				}

				// Проверярем список на наличие файлов для выгрузки
				if (filesToUpload.IsNullOrEmpty())
				{
					return RC.FilesNotFound;
				}

				// Заполняем стстуру данных для выгрузки файлов на FTP
				if (ftpSettings.type == Tp_FtpSettings.ServerType.SFTP)
				{
					var itemsIn = new ITaskProc.SFTP_UploadItems_DataExchange
					{
						sHostName = ftpSettings.hostName,
						sUserName = ftpSettings.userName,
						sPassword = ftpSettings.password,
						nServerPort = ftpSettings.port,
						fts = ftpSettings,
						itemsList = new List<ITaskProc.CFTPUploadItem>()
					};

					foreach (var item in filesToUpload)
					{
						// The server folder is startFolder plus the subfolder, with a '/' added
						// when missing. For example "/in" and "docs" give "/in/docs", and an empty
						// startFolder gives "/docs".
						string fullOutPath = ftpSettings.startFolder;
						if (ftpSettings.keepOriginalSubfolders && !item.subfolder.IsNullOrEmpty())
						{
							if (fullOutPath.IsNullOrEmpty())
								fullOutPath = "/";
							else
							{
								if (!fullOutPath.EndsWithChar('/'))
									fullOutPath += "/";
							}
							fullOutPath += item.subfolder;
						}

						itemsIn.itemsList.Add(new ITaskProc.CFTPUploadItem()
						{
							sMaskToFindLocalItems = item.filepath,
							sDirOnServer = fullOutPath,
							nOverwriteExistingFile = (ITaskProc.ExistingFileActions)ftpSettings.existingFileMode,

							nTransferMethod = ITaskProc.ETransferMethod.Copy,
							nTraversalMode = ITaskProc.ETraversalMode.NonRecursive
						});
					}

					rc = tpImpl.UploadSFTPItems(ref itemsIn);
					if (rc != RC.Ok)
					{
						// The engine's login details are added to any existing text, on a new
						// line.
						if (!errorDetails.IsEmpty())
							errorDetails += "\n";
						errorDetails += itemsIn.loginErrorDetails;
						return rc;
					}

					saOutFilesList = itemsIn.itemsList;
				}
				else
				{
					var itemsIn = new ITaskProc.FTP_UploadItems_DataExchange
					{
						sHostName = ftpSettings.hostName,
						sUserName = ftpSettings.userName,
						sPassword = ftpSettings.password,
						nServerPort = ftpSettings.port,

						ssl = (ITaskProc.SslMode)ftpSettings.sslMode,
						bSslAcceptAllCertificates = false,
						nTransferMode = ITaskProc.EFtpTransferMode.Stream,

						itemsList = new List<ITaskProc.CFTPUploadItem>()
					};

					foreach (var item in filesToUpload)
					{
						string fullOutPath = ftpSettings.startFolder;
						if (ftpSettings.keepOriginalSubfolders && !item.subfolder.IsNullOrEmpty())
						{
							if (fullOutPath.IsNullOrEmpty())
								fullOutPath = "/";
							else
							{
								if (!fullOutPath.EndsWithChar('/'))
									fullOutPath += "/";
							}
							fullOutPath += item.subfolder;
						}

						itemsIn.itemsList.Add(new ITaskProc.CFTPUploadItem()
						{
							sMaskToFindLocalItems = item.filepath,
							sDirOnServer = fullOutPath,
							nOverwriteExistingFile = (ITaskProc.ExistingFileActions)ftpSettings.existingFileMode,

							nTransferMethod = ITaskProc.ETransferMethod.Copy,
							nTraversalMode = ITaskProc.ETraversalMode.NonRecursive
						});
					}

					rc = tpImpl.UploadFTPItems(ref itemsIn);
					if (rc != RC.Ok)
					{
						if (!errorDetails.IsEmpty())
							errorDetails += "\n";
						errorDetails += itemsIn.loginErrorDetails;
						return rc;
					}

					saOutFilesList = itemsIn.itemsList;
				}
			}
			catch (Exception e)
			{
				errorDetails += $"\n{e.Message}";
				log.TryAppendFromTPHelperLog(RC.PluginTerminatedUnexpectedly, true, "TP exception log:");
				return RC.PluginTerminatedUnexpectedly;
			}
			finally
			{
				if (rc == RC.Ok)
				{
					con.Ok($"Ok\n");
				
					ini.ClearSections();
						
					ini.SetInt(TLResult, RESULT_Retcode, (int)rc);
					ini.SetInt(TLResult, RESULT_Files, saOutFilesList.Count);
					// The result lists the local paths of the uploaded items.
					ini.SetIndexedStrings(saOutFilesList.Select(x => x.sMaskToFindLocalItems).ToList(), TLResult, RESULT_F_);
				
					result = ini.ToString();
				}
				else
				{
					con.Error($"Error: {rc.GetDescription()}\n");
					log.TryAppendFromTPHelperLog(rc, true);
				}

				tlapp.ForceRefreshUI();
			}
			return rc;
		}

		/// <summary>
		/// Applies interface commands: SwitchVisibility toggles the window, RunCmd runs a command
		/// line, and DbgDumpScript is reread on every call. Any exception is ignored so that an
		/// interface request cannot fail.
		/// </summary>
		void Interface(IniFile ini)
		{
			try
			{
				if (ini.HasValue(TLInterface, "SwitchVisibility"))
				{
					if (!tlapp.IsMainWindowVisible)
					{
						tlapp.ShowApp();
						con.Print("Interface: Visible=true\n", 0xFFFFFFFF, 0xFF000000);
					}
					else
						tlapp.HideApp();
				}

				string cmdline = ini.GetString(TLInterface, "RunCmd");
				if (!cmdline.IsNullOrEmpty())
				{
					RunCmd(cmdline);
				}

				dbgDumpScript = ini.GetBool(TLInterface, "DbgDumpScript");
			}
			catch
			{ }
			tlapp.ForceRefreshUI();
		}

		/// <summary>
		/// Builds a ConvertFile job for page 1 to PNG at 96 dpi. OutFolder, the name template, the
		/// passwords and every EditOper_ and OutFormat_ key are taken from the request, and the
		/// first output file is returned as Result/Filepath.
		/// </summary>
		RC GetDocumentPreview(IniFile ini, ref string result, ref string errorDetails)
		{
			var path = ini.GetString(TLQuery, QUERY_Filepath);
			if (path.IsNullOrEmpty())
				return RC.InvalidParameter;
			con.Print("GetDocumentPreview: " + path + "\n", 0xFFFFFFFF, 0xFF000000);

			var subIni = new IniFile();

			subIni.SetString(TLQuery, QUERY_Verb, VERB_ConvertFile);
			subIni.SetString(TLQuery, QUERY_Filepath, path);
			subIni.CopyKey(ini, TLQuery, QUERY_OutFolder);

			subIni.SetFileType(TLQuery, QUERY_OutFormat, fileInfo, FileType.Png, 0);
			subIni.SetInt(TLQuery, QUERY_ExistingFileActions, (int)ITaskProc.ExistingFileActions.Overwrite);
			subIni.CopyKey(ini, TLQuery, QUERY_OutFileNameTemplate);
			subIni.SetString(TLQuery, QUERY_PageRange, "1");
			subIni.SetInt(TLQuery, QUERY_RasterizationResolution, 96);
			subIni.CopyKey(ini, TLQuery, QUERY_SrcPwd);
			subIni.SetInt(TLQuery, QUERY_ConvertAttachments, 0);

			subIni.MergeFrom(ini.CloneFiltered("EditOper_"), true);
			subIni.MergeFrom(ini.CloneFiltered("OutFormat_"), true);

			var imjobs = new List<string>();
			var rc = ConvertFile(subIni, imjobs, ref errorDetails, out List<Archive.Entry> __ /* unimportant */);

			// A conversion that succeeds but writes nothing is reported as FilesNotFound, so
			// imjobs[0] below is always present.
			if (rc == RC.Ok && imjobs.IsEmpty())
				rc = RC.FilesNotFound;

			if (rc == RC.Ok)
			{
				con.Ok("Ok\n");
				ini.ClearSections();

				ini.SetInt(TLResult, RESULT_Retcode, (int)rc);
				ini.SetString(TLResult, RESULT_Filepath, imjobs[0]);

				result = ini.ToString();
			}
			else
				con.Error("Error: " + rc.GetDescription() + "\n");

			tlapp.ForceRefreshUI();
			return rc;
		}

		RC RunJob(string job, out string p_errorDetails)
		{
			// This initial value is what is reported if Call_TaskProcessor throws.
			RC rc = RC.PluginTerminatedUnexpectedly;
			string result = "";
			var errorDetails = "";
			string guiReport = "";
			bool needCloseCmd = false;

			try
			{
				rc = Call_TaskProcessor(job, ref result, ref errorDetails, ref guiReport, out needCloseCmd);
			}
			catch (Exception e)
			{
				errorDetails += $"\n{e}";
				rc = RC.PluginTerminatedUnexpectedly;
			}
			finally
			{
				if (!IsStandalone)
				{
					// With no result text, a minimal INI is built: Retcode, then ErrorDetails and
					// DebugMsg as UTF-16 bytes when present.
					if (result.IsNullOrEmpty())
					{
						IniFile r = new IniFile();
						r.SetInt(TLResult, RESULT_Retcode, (int)rc);
						if (!errorDetails.IsNullOrEmpty())
							r.SetBytes(TLResult, RESULT_ErrorDetails, errorDetails.ToUnicodeBytes());

						if (!guiReport.IsNullOrEmpty())
							r.SetBytes(TLResult, "DebugMsg", guiReport.ToUnicodeBytes());

						result = r.ToString();
					}

					else if (rc != RC.Ok && !errorDetails.IsNullOrEmpty())
					{
						// A failure with details is merged into the handler's own result, appended
						// on a new line after any ErrorDetails already there.
						IniFile r = IniFile.FromResource(result) ?? new IniFile();
						if (r.HasValue(TLResult, RESULT_ErrorDetails))
						{
							var old = r.GetBytes(TLResult, RESULT_ErrorDetails)?.FromUnicodeBytes();
							r.SetBytes(TLResult, RESULT_ErrorDetails, ((old ?? "") + "\n" + errorDetails).ToUnicodeBytes());
						}
						else
							r.SetBytes(TLResult, RESULT_ErrorDetails, errorDetails.ToUnicodeBytes());
						result = r.ToString();
					}

					if (needCloseCmd)
						log.Warning("TL.Сlose on command");

					// The owner always gets exactly one final message per job, in this finally
					// block.
					SendResultToOwner(result, rc, true);
				}

				p_errorDetails = errorDetails;

				log.Cleanup();

				// Quitting comes after the result has been sent, so the owner is not left waiting.
				if (needCloseCmd && !IsStandalone)
				{
					tlapp.QuitApp();
				}
			}
			return rc;
		}

		bool CallbackImpl(ref ITaskProc.CDataCallback cbData)
		{
			// Returning false once Cleanup has begun tells the engine to stop.
			if (terminating)
				return false;

			if (tlapp.IsMainWindowVisible)
			{
				ConsoleCallback(cbData);
				return true;
			}
			else
			{
				// When the window is hidden, progress reaches only an owner; a hidden standalone
				// process reports nothing and keeps going.
				if (!IsStandalone)
				{
					IniFile res = new IniFile();
					res.SetBool("Callback", "Alive", true);

					int grain = cbData.nActualGrain;
					// An out-of-range grain index falls back to 0. The Grain key holds the current
					// index at index 0 and the grain count at index 1.
					if (grain < 0 || grain >= cbData.grains.Count)
						grain = 0;
					res.SetInt("Callback", "Grain", grain);
					res.SetInt("Callback", "Grain", cbData.grains.Count, 1);

					switch (cbData.ps)
					{
					case ITaskProc.CDataCallback.EProcStage.BeginDoc:
						res.SetBool("Callback", "BeginDoc", true);
						break;
					case ITaskProc.CDataCallback.EProcStage.EndDoc:
						res.SetBool("Callback", "EndDoc", true);
						break;
					case ITaskProc.CDataCallback.EProcStage.InProcess:
						if (!cbData.grains.IsNullOrEmpty())
						{
							var currGrain = cbData.grains[grain];

							// A zero total is treated as 1 to avoid dividing by zero. For example,
							// 30 of 120 gives 0.25, and -1 marks progress that is not valid.
							decimal total = currGrain.nTotal == 0 ? 1 : currGrain.nTotal;
							decimal pos = (bool)currGrain.bProgressIsValid ? (decimal)currGrain.nActual / total : -1;
							res.SetDecimal("Callback", "Pos", pos);
							res.SetInt("Callback", "Pid", (int)currGrain.pid);
						}
						else
						{
							res.SetDecimal("Callback", "Pos", -1);
							res.SetInt("Callback", "Pid", -1);
						}
						break;
					case ITaskProc.CDataCallback.EProcStage.StartGrain:
						res.SetDecimal("Callback", "Pos", 0);
						break;
					}

					// Sent as non-final, so the log stays open and the owner can tell progress
					// from the result by NoErr_CallbackData.
					SendResultToOwner(res.ToString(), RC.NoErr_CallbackData, false);
				}
			}

			// Checked again because Cleanup may have started while the callback was running.
			return !terminating;
		}
	}
}
