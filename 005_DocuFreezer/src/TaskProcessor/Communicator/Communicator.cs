/*
 * Drives an external TaskLauncher.exe through DataTransfer by sending it INI text. Setup creates a
 * unique temp folder and log path and configures the base with the timeout. SendCommand sends
 * global settings when the base is not ReadyForWork, then loading settings when OnLoad has flagged
 * a refresh, then the command itself. Subclasses supply settings and failure handling through the
 * virtual hooks. Cleanup clears the base and deletes the temp folder.
 */
using System;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// The provider to run TaskProcessor to do different tasks
	/// </summary>
	public class Communicator : DataTransfer
	{
		/// <summary>
		/// Marks a command in progress; SendCommand checks it to refuse overlapping calls.
		/// </summary>
		protected volatile bool executorDoing = false;
		/// <summary>
		/// Set by OnLoad so the next SendCommand resends loading settings.
		/// </summary>
		internal volatile bool refreshExecutorSettings = false;
		protected string logTPFilepath;
		public string TempFolderPath
		{
			get;
			private set;
		}
		public bool Busy
		{
			get { return executorDoing; }
		}
		#region Settings
		/// <summary>
		/// Converted to milliseconds by multiplying by 60000, so 5 becomes 300000.
		/// </summary>
		private int timeout = 5; //Timeout for task in minutes
		private int leaksLimitMb = 512; //Limit of total memory leaks
		#endregion
		public Communicator() : base() { }

		protected override Const.ERetcode OnLoad()
		{
			refreshExecutorSettings = true;
			return Const.ERetcode.rc_Ok;
		}
		public virtual void Setup(string AppName, Utils.Logger log, bool tlVisible = false)
		{
			// Setup reads timeout, so LoadCommunicatorSetting must run first for a loaded value to
			// reach the base.
			this.TempFolderPath = Utils.Func.GetUniqueFolder(System.IO.Path.GetTempPath(), AppName, true);
			var tpError = TempFolderPath + @"\tp_logs";
			logTPFilepath = tpError + @"\tp_log.html";
			Utils.Func.CreateFolder(tpError);
			base.Set(log, "TaskLauncher.exe", false, timeout * 60000, tlVisible);
		}
		public void Cleanup()
		{
			Clear();
			Utils.Func.DeleteFolder(TempFolderPath);
		}
		public void LoadCommunicatorSetting(Utils.IniFile ini, string section)
		{
			timeout = ini.GetInt(section, "Timeout", 5);
			leaksLimitMb = ini.GetInt(section, "LeaksLimitMb", 512);
		}
		public void SaveCommunicatorSetting(Utils.IniFile ini, string section)
		{
			ini.SetInt(section, "Timeout", timeout);
			ini.SetInt(section, "LeaksLimitMb", leaksLimitMb);
		}
		protected virtual void OnAbnormalExit(string reason) { }
		protected virtual void OnFillGlobalSettings(Utils.IniFile ini) { }
		protected virtual void OnFillLoadingSettings(Utils.IniFile ini) { }

		public Const.ERetcode SendCommand(Utils.IniFile cmd)
		{
			if (executorDoing)
				return Const.ERetcode.rc_ProcessBusy;
			Const.ERetcode Prepare()
			{
				Const.ERetcode prepareRc = Const.ERetcode.rc_Ok;
				if (!base.ReadyForWork)
				{
					var glSettings = new Utils.IniFile();
					glSettings.SetString("Settings", "TempFolderPath", TempFolderPath);
					glSettings.SetString("Settings", "LogFilePath", logTPFilepath);
					glSettings.SetEnum("Settings", "LogVerbosity", this.log != null ? this.log.VerbosityLevel : Utils.Logger.Verbosity.Regular);
					glSettings.SetInt("Settings", "LeaksLimitMb", leaksLimitMb);
					glSettings.SetInt("Settings", "Timeout", timeout * 60000);
					OnFillGlobalSettings(glSettings);
					// A cancel is returned quietly; any other failure reports ErrorDetails, or the
					// error-code text, through OnAbnormalExit.
					if ((prepareRc = base.Execute(glSettings.ToString(), out _)) != Const.ERetcode.rc_Ok)
					{
						if (prepareRc == Const.ERetcode.rc_Cancel) return prepareRc;
						var reason = !Utils.StringExtensions.IsNullOrEmpty(base.ErrorDetails) ? base.ErrorDetails : Utils.Func.GetErrorCodeString(prepareRc) + "\n";
						OnAbnormalExit(reason);
						return prepareRc;
					}
				}
				if (refreshExecutorSettings)
				{
					// Cleared before sending, so this payload is not resent even if this Execute
					// fails.
					refreshExecutorSettings = false;
					var loadSettings = new Utils.IniFile();
					OnFillLoadingSettings(loadSettings);
					prepareRc = base.Execute(loadSettings.ToString(), out _);
				}
				return prepareRc;
			}
			Const.ERetcode rc = Prepare();
			if (rc != Const.ERetcode.rc_Ok) return rc;
			// Stays the result if Execute throws.
			rc = Const.ERetcode.rc_PluginTerminatedUnexpectedly;
			try
			{
                executorDoing = true;
                rc = base.Execute(cmd.ToString(), out string result);
                // cmd doubles as the output: it is emptied, then refilled from the result, and
                // stays empty if there is none.
                cmd.Clear();
                if (!Utils.StringExtensions.IsNullOrEmpty(result)) cmd.LoadFromString(result);
            }
            catch (Exception e)
			{
                this.log?.Error("TaskLauncher failed: " + e.Message + "\n");
			}
            finally
            {
                // Resets the busy flag even after an exception, so later commands are accepted.
                executorDoing = false;
            }
            return rc;
		}
	}
}
