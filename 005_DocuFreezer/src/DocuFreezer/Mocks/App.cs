#pragma warning disable 1591

using System;
using System.Collections.Generic;
using System.Windows;

namespace DocuFreezer.Mocks {
    
    public class App : System.Windows.Application {

        public DocuFreezer.Annotations.DocuFreezerInstallation installation;

        internal DocuFreezer.Configurations.DocuFreezerLogger log;

        private bool _contentLoaded;
        
        public const string Name = "DocuFreezer";

        private string GetVersionStr(int major = 4, int minor = 0, bool addSuffix = true) {
            string version = string.Format("s_df{0}.{1}", major, minor);
            if (addSuffix) {
                version
 += "_c";
            }
            return version;
        }

        public string MoveSingleton(string task, string ord) {
            return string.Format("https://www.vendor.example/order?utm_source=docufreezer&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D", task, GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair(), ord);
        }

        public string GetContactSupportLink(string campaign, string id) {
            return string.Format("https://www.vendor.example/support?utm_source=docufreezer&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D", campaign, GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair(), id);
        }

        public string GetUninstallLink() {
            return string.Format("https://www.vendor.example/uninstall?utm_source=docufreezer&utm_medium=app&utm_campaign=uninstall&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D", GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair());
        }
        
        public string GetHelpLink(string campaign) {
            return string.Format("https://www.vendor.example/features/settings?utm_source=docufreezer&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D", campaign, GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair());
        }

        public string GetFeaturedProductLink(string linkFormat) {
            return string.Format(linkFormat, GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair());
        }

        public string GetNewVersionLink(string version, string pageUrl) {
            return string.Format(pageUrl + "?utm_source=docufreezer&utm_medium=app&utm_campaign=getnewversion&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D%7Brequested_version%3D{2}%7D", GetVersionStr(), Utils.Win32.GetCurrentLangCountryPair(), "newversion_" + version);
        }

        public string GetVersionInfoLink(string query) {
            return DocuFreezer.Properties.Settings.Default.VersionInfoUrl + query;
        }

        public string ChangeSingleton() {
            return "https://www.vendor.example";
        }

        [System.Security.SecurityCritical]
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        private void UnhandledException_Handler(object sender, UnhandledExceptionEventArgs e) {
            try {
                if (log != null)
                {
                    log.RestoreOutput(null, "e");
                    var logRecord = log.RedirectOutputTo(log.NewRec_Fatal("An unhandled exception occurred. DocuFreezer crashed"));
                    {
                        var ex = e.ExceptionObject as Exception;
                        if (ex != null)
                        {
                            log.Error(ex.ToString());
                        }
                    }
                    log.RestoreOutput(logRecord, null);
                    log.CloseLog();
                }
            }
            catch
            {
            }
        }

        public List<string> commandLineArgs = new List<string>();

        internal string language = "en";
        
        private void Application_Startup(object sender, StartupEventArgs e) {
            AppDomain.CurrentDomain.UnhandledException += UnhandledException_Handler;

            installation = new DocuFreezer.Annotations.DocuFreezerInstallation();
            for (int index = 1; index < System.Environment.GetCommandLineArgs().Length; index++)
            {
                string param = System.Environment.GetCommandLineArgs()[index].ToLowerInvariant();
                if (param.Length > 1 && (param[0] == '-' || param[0] == '/')) {
                    switch(param = ("-" + param.Substring(1)))
                    {
                        case "-install":
                            installation.Install(false, true, GetVersionInfoLink("?welcome"));
                            System.Diagnostics.Process.GetCurrentProcess().Kill();
                            return;
                        case "-uninstall":
                            installation.Uninstall(GetVersionInfoLink("?uninstall"), GetUninstallLink());
                            System.Diagnostics.Process.GetCurrentProcess().Kill();
                            return;
                        case "-savekey":
                            {
                                var wrapper = new DocuFreezer.Wrappers.InstanceExceptionWrapper(Name, 4, 0, true);
                                if (index < System.Environment.GetCommandLineArgs().Length - 1)
                                {
                                    wrapper.PopAdapter(System.Environment.GetCommandLineArgs()[index + 1]);
                                }
                                System.Diagnostics.Process.GetCurrentProcess().Kill();
                                return;
                            }
                    }
                }
                commandLineArgs.Add(param);
            }

            if (installation.CheckInstallIntegrityOrAlert() != ERetcode.Ok)
            {
                System.Diagnostics.Process.GetCurrentProcess().Kill();
                return;
            }
            
            Utils.Controls.RichMsgBox.SetWindowStyle = SetWindowStyle;
            FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement), new FrameworkPropertyMetadata(System.Windows.Markup.XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)));
        }

        public void SetWindowStyle(Window window, Utils.Styles.WindowChrome_Style.WindowKind kind) {
            Utils.Styles.WindowChrome_Style setting = Utils.Styles.WindowChrome_Style.Instance;

            window.BorderBrush = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xff193f7b));
            window.Background = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xffdff5ff));

            setting.BorderBrushActive = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xff017acb));
            setting.BorderBrushInactive = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xff003d65));

            setting.CaptionBrush = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xff193f7b));

            if (kind == Utils.Styles.WindowChrome_Style.WindowKind.Main)
            {
                setting.CaptionHeight = 34;
                setting.BorderThickness = new Thickness(5, 5, 5, 5);
                setting.CustomCaptionText = Resources["DF_CustomCaption"] as System.Windows.DataTemplate;
            }
            else
            {
                setting.CaptionHeight = 26;
                setting.BorderThickness = new Thickness(3, 3, 3, 3);
            }

            setting.IconSource = Resources["DFLogo"] as System.Windows.Media.ImageSource;
            setting.IconMargin = new Thickness(1, 0, 0, 4);
            setting.Setup(window, kind, Utils.Styles.WindowChrome_Style.WindowStyle.Default);

            System.Windows.Media.TextOptions.SetTextRenderingMode(window, System.Windows.Media.TextRenderingMode.ClearType);
            System.Windows.Media.TextOptions.SetTextFormattingMode(window, System.Windows.Media.TextFormattingMode.Display);
        }
        
        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        public void InitializeComponent() {
            if (_contentLoaded) {
                return;
            }
            _contentLoaded = true;
            this.Startup += new System.Windows.StartupEventHandler(this.Application_Startup);
            this.StartupUri = new System.Uri("MainWindow.xaml", System.UriKind.Relative);
            
            System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/app.xaml", System.UriKind.Relative);
            
            System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        [System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")]
        [System.STAThreadAttribute()]
        public static void Start() {
            DocuFreezer.Mocks.App app = new DocuFreezer.Mocks.App();
            app.InitializeComponent();
            app.Run();
        }
    }
}
