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

    public class ValueContainerConfig : AppLogger
    {
        private MainWindow m_ExceptionService;

        public ValueContainerConfig(string init)
            : base(init)
        {
        }

        /// <summary>
        /// Returns false when the log cannot be opened, with the reason in i; requires the main
        /// window to be a MainWindow.
        /// </summary>
        public bool ComputeProccesor(out string i)
        {
            this.m_ExceptionService = Application.Current.MainWindow as MainWindow;
            VerMajor = 4;
            VerMinor = 0;
            // Serial is shown in parentheses only when present, e.g. "commercial license (X),
            // built on ...".
            AppComment = "commercial license" + (this.m_ExceptionService.app.poolService.Serial.IsNullOrEmpty() ? "" : " (" + this.m_ExceptionService.app.poolService.Serial + ")") + ", built on " + Func.GetBuildTimeAsString() + ", Activation=" + this.m_ExceptionService.app.poolService.LoginModel() + ", settings=" + this.m_ExceptionService.app.poolService.RegisterModel();
            if (!OpenAppLog(out i))
                return false;

            var buf = new StringBuilder();
            var versions = new List<uint>();
            // No .NET section is written when the query itself fails; an empty result is
            // highlighted in red.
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
            foreach (AppId appId in Enum.GetValues(typeof(AppId))) {
                AppsInfo.AppItemInfo app = ((TaskInvoker)this.m_ExceptionService.converter).appInfo.GetAppInfo(appId);
                // Apps with no info or any other status are left out of the list.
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

        internal void PatchProccesor(string spec)
        {
            if ((int)VerbosityLevel > 1)
                Info("DF." + spec);
        }

        public void SelectProccesor()
        {
            // Output is restored before the footer is written and the file closed; clearing
            // Filename comes last.
            RestoreOutput(null, "e");
            this.PrintFooter();
            this.Close();
            this.Filename = "";
        }

        internal void WriteProccesor()
        {
            if ((int)VerbosityLevel <= 1)
                return;
            // Localization is off while settings are collected so names are logged untranslated,
            // and is turned back on afterwards.
            T.Enabled = false;
            var list = this.m_ExceptionService.appSettings.RunProccesor(this.m_ExceptionService.appSettings);
            // Keeps only the output-format settings of the currently selected outFileType.
            _ = list.RemoveAll(IncludeProccesor);
            foreach (var kvItem in SettingsDialog.ResetSingleton(this.m_ExceptionService.appSettings))
                if (!kvItem.IsDefault)
                    list.Add(kvItem);

            LogSettingsAs2ColumnTable(list, "Settings");
            T.Enabled = true;
        }

        /// <summary>
        /// Matches output-format items whose SubGroup1 differs from the upper-cased current outFileType
        /// name.
        /// </summary>
        private bool IncludeProccesor(ItemBase reference)
        {
            return reference.GroupName == "Output formats" && reference.SubGroup1 != this.m_ExceptionService.outFileType.ToString().ToUpperInvariant();
        }
    }
}
