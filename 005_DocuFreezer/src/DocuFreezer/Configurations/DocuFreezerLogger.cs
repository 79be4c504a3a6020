/*
 * Writes the application log. OpenLog records version, license, activation and settings details,
 * opens the log, and prints a header listing the installed .NET versions and the usable or
 * unsupported applications. Later, user actions and the current settings are logged only when
 * verbosity is above 1. CloseLog writes a footer, closes the log and clears the filename. OpenLog
 * stores the main window that LogSettings and IsOtherOutputFormat read, so it must run before
 * them.
 */
namespace DocuFreezer.Configurations
{
    using DocuFreezer.Annotations;
    using DocuFreezer.Attributes;
    using DocuFreezer.Expressions;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Windows;
    using TaskProcessor.Communicator;
    using Utils;
    using Utils.Controls;
    using Utils.Localization;

    public class DocuFreezerLogger : AppLogger
    {
        private MainWindow mainWindow;

        public DocuFreezerLogger(string appName)
            : base(appName)
        {
        }

        /// <summary>
        /// Returns false when the log cannot be opened, with the reason in i; requires the main
        /// window to be a MainWindow.
        /// </summary>
        public bool OpenLog(out string logPath)
        {
            // Kept in a field because LogSettings and IsOtherOutputFormat read the same window
            // later.
            this.mainWindow = Application.Current.MainWindow as MainWindow;
            VerMajor = 4;
            VerMinor = 0;
            // The serial appears in parentheses only when it is non-empty; otherwise the comment
            // goes straight to the build time.
            AppComment = "commercial license" + (this.mainWindow.app.installation.Serial.IsNullOrEmpty() ? "" : " (" + this.mainWindow.app.installation.Serial + ")") + ", built on " + Func.GetBuildTimeAsString() + ", Activation=" + this.mainWindow.app.installation.LoginModel() + ", settings=" + this.mainWindow.app.installation.GetSettingsScope();
            if (!OpenAppLog(out logPath))
                return false;

            var buf = new StringBuilder();
            var versions = new List<uint>();
            // When the version query fails, no .NET line is written at all; a successful query
            // with an empty list writes a red warning span instead.
            if (Win32.GetDotNetVersion(ref versions))
                if (versions.IsNullOrEmpty())
                    buf.Append("\n<<Span Background=\"Red\" Foreground=\"White\">>Any .NET not installed<</Span>>\n");
                else
                {
                    buf.Append($"\nInstalled {versions.Count} .NET version(s):\n");
                    for (int ii = 0; ii < versions.Count; ii++)
                        buf.Append(string.Format("{0}.{1}{2}", versions[ii] >> 16, versions[ii] & 0xFFFF, ii == versions.Count - 1 ? "" : ", "));
                    buf.Append("\n");
                }
            buf.Append("\nInstalled Application(s):\n");
            // AppIds with no info, or with a status other than the two checked here, add nothing
            // to the list.
            foreach (AppId appId in Enum.GetValues(typeof(AppId))) {
                AppsInfo.AppItemInfo app = this.mainWindow.converter.appInfo.GetAppInfo(appId);
                if (app != null)
                    if (app.status == AppStatus.CanUsed)
                        buf.Append(app.fullname + "\n");
                    else if (app.status == AppStatus.WrongVersion) {
                        buf.Append(app.fullname + ". This version is not supported! Please contact support for detail.\n");
                    }
            }
            this.PrintHeader(buf.ToString());
            return true;
        }

        internal void LogUserAction(string text)
        {
            // Only verbosity above 1 logs actions, each prefixed with "DF.".
            if ((int)VerbosityLevel > 1)
                Info("DF." + text);
        }

        public void CloseLog()
        {
            RestoreOutput(null, "e");
            this.PrintFooter();
            this.Close();
            this.Filename = "";
        }

        internal void LogSettings()
        {
            if ((int)VerbosityLevel <= 1)
                return;
            T.Enabled = false;
            var list = this.mainWindow.appSettings.BuildPropertyItems(this.mainWindow.appSettings);
            // Keeps only the output-format settings of the currently selected outFileType.
            _ = list.RemoveAll(IsOtherOutputFormat);
            // Only file-extension alias items that differ from their default are added to the
            // table.
            foreach (var kvItem in SettingsDialog.BuildFileExtensionAliasItems(this.mainWindow.appSettings))
                if (!kvItem.IsDefault)
                    list.Add(kvItem);

            LogSettingsAs2ColumnTable(list, "Settings");
            T.Enabled = true;
        }

        /// <summary>
        /// Matches output-format items whose SubGroup1 differs from the upper-cased current outFileType
        /// name.
        /// </summary>
        private bool IsOtherOutputFormat(ItemBase item)
        {
            // For example, when outFileType is Pdf, the comparison is with "PDF", so an "Output
            // formats" item in SubGroup1 "TIFF" matches and is removed.
            return item.GroupName == "Output formats" && item.SubGroup1 != this.mainWindow.outFileType.ToString().ToUpperInvariant();
        }
    }
}
