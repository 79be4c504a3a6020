using System;

namespace DocuFreezer.Properties
{
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0")]
    internal sealed class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static global::DocuFreezer.Properties.Settings defaultInstance;

        public static global::DocuFreezer.Properties.Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("548")]
        public double WindowHeight
        {
            get
            {
                return ((double)(this["WindowHeight"]));
            }
            set
            {
                this["WindowHeight"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("822")]
        public double WindowWidth
        {
            get
            {
                return ((double)(this["WindowWidth"]));
            }
            set
            {
                this["WindowWidth"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Normal")]
        public global::System.Windows.WindowState WindowState
        {
            get
            {
                return ((global::System.Windows.WindowState)(this["WindowState"]));
            }
            set
            {
                this["WindowState"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string AddDocuments_Folder
        {
            get
            {
                return ((string)(this["AddDocuments_Folder"]));
            }
            set
            {
                this["AddDocuments_Folder"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string AddFolders_Folder
        {
            get
            {
                return ((string)(this["AddFolders_Folder"]));
            }
            set
            {
                this["AddFolders_Folder"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string LoadFileList_Folder
        {
            get
            {
                return ((string)(this["LoadFileList_Folder"]));
            }
            set
            {
                this["LoadFileList_Folder"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string SaveFileList_Folder
        {
            get
            {
                return ((string)(this["SaveFileList_Folder"]));
            }
            set
            {
                this["SaveFileList_Folder"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("True")]
        public bool CheckForUpdates
        {
            get
            {
                return ((bool)(this["CheckForUpdates"]));
            }
            set
            {
                this["CheckForUpdates"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1753-01-01")]
        public global::System.DateTime CheckNewVerDate
        {
            get
            {
                return ((global::System.DateTime)(this["CheckNewVerDate"]));
            }
            set
            {
                this["CheckNewVerDate"] = value;
            }
        }

        /// <summary>The version-info file of the update check ("version page"); -install and -uninstall open it with "?welcome" and "?uninstall".</summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://www.vendor.example/docufreezer-version-info.txt")]
        public string VersionInfoUrl
        {
            get
            {
                return ((string)(this["VersionInfoUrl"]));
            }
        }

        /// <summary>The activation server of automatic activation.</summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://activation.example/activation.php")]
        public string ActivationUrl
        {
            get
            {
                return ((string)(this["ActivationUrl"]));
            }
        }

        /// <summary>The password of the error report's sender account, used where the machine name holds "dt".</summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("<SMTP_PASSWORD>")]
        public string ErrorReportSmtpPassword
        {
            get
            {
                return ((string)(this["ErrorReportSmtpPassword"]));
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int GlobalCounterOk
        {
            get
            {
                return ((int)(this["GlobalCounterOk"]));
            }
            set
            {
                this["GlobalCounterOk"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("*.*")]
        public string CustomFileTypesFilter
        {
            get
            {
                return ((string)(this["CustomFileTypesFilter"]));
            }
            set
            {
                this["CustomFileTypesFilter"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("")]
        public string ColumnsOrder
        {
            get
            {
                return ((string)(this["ColumnsOrder"]));
            }
            set
            {
                this["ColumnsOrder"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("500")]
        public double ViewLogWndHeight
        {
            get
            {
                return ((double)(this["ViewLogWndHeight"]));
            }
            set
            {
                this["ViewLogWndHeight"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("700")]
        public double ViewLogWndWidth
        {
            get
            {
                return ((double)(this["ViewLogWndWidth"]));
            }
            set
            {
                this["ViewLogWndWidth"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("630")]
        public double SettingsDialogWidth
        {
            get
            {
                return ((double)(this["SettingsDialogWidth"]));
            }
            set
            {
                this["SettingsDialogWidth"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("630")]
        public double SettingsDialogHeight
        {
            get
            {
                return ((double)(this["SettingsDialogHeight"]));
            }
            set
            {
                this["SettingsDialogHeight"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int SettingsDialogTabIndex
        {
            get
            {
                return ((int)(this["SettingsDialogTabIndex"]));
            }
            set
            {
                this["SettingsDialogTabIndex"] = value;
            }
        }

        [global::System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static Settings()
        {
            global::DocuFreezer.Containers.CandidateParser.InitMock();
            global::DocuFreezer.Containers.CandidateParser.MapMock();
            global::DocuFreezer.Instances.NoticeWindows.AssetCode();
            defaultInstance = ((global::DocuFreezer.Properties.Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new global::DocuFreezer.Properties.Settings())));
        }

        [global::System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public Settings()
            : base()
        {
        }

        private void SettingChangingEventHandler(object sender, global::System.Configuration.SettingChangingEventArgs e)
        {
        }

        private void SettingsSavingEventHandler(object sender, global::System.ComponentModel.CancelEventArgs e)
        {
        }
    }
}
