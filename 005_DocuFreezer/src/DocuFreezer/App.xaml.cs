/*
 * Handles application startup. It first hooks a process-wide handler for unhandled exceptions.
 * Then it processes install and uninstall command-line arguments or runs an integrity check, and
 * any of these can end the process before a window appears. Finally it sets the UI language from
 * the current culture. The link builders share GetVersionStr and the current language-country
 * pair, so every tracking query carries the same version tag. SetWindowStyle configures one shared
 * chrome style object and then applies it to the given window.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Windows;
using System.Windows.Markup;
using DocuFreezer.Utils.Styles;
using DocuFreezer.Utils;
using System.Runtime.ExceptionServices;

namespace DocuFreezer
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        public const string Name = "DocuFreezer";
        public const int VersionMajor = 3;
        public const int VersionMinor = 0;
        public const int maxFilesInReport = 1024;
        public InstallationHelper ihlp = new InstallationHelper();


        /// <summary>
        /// The list includes the executable path as its first element, which is why the startup
        /// checks skip one entry.
        /// </summary>
        public List<string> args = Environment.GetCommandLineArgs().ToList();

        /// <summary>
        /// With the defaults the result is "s_df3.0_f", and with addSuffix false it is "s_df3.0".
        /// </summary>
        private string GetVersionStr(int major = App.VersionMajor, int minor = App.VersionMinor, bool addSuffix = true)
        {
            string s = string.Format("s_df{0}.{1}", major, minor);
            if (addSuffix) { s += "_f";}
            return s;
        }

        /// <summary>
        /// The campaign is the caller's whence value, and the content part packs version, language
        /// pair and the caller's id into percent-encoded brace groups.
        /// </summary>
        public string GetOrderLink(string whence, string id) 
        {
            return string.Format("https://www.vendor.example/order?utm_source=docufreezer&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D", whence, GetVersionStr(), Win32.GetCurrentLangCountryPair(), id);
        }
        public string GetContactSupportLink(string whence, string id)
        {
            return string.Format("https://www.vendor.example/support?utm_source=docufreezer&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D", whence, GetVersionStr(), Win32.GetCurrentLangCountryPair(), id);
        }

        public string GetUninstallLink()
        {
            return string.Format("https://www.vendor.example/uninstall?utm_source=docufreezer&utm_medium=app&utm_campaign=uninstall&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D", GetVersionStr(), Win32.GetCurrentLangCountryPair());
        }
        /// <summary>
        /// frm is itself the format string: {0} receives the version tag and {1} the language pair,
        /// and any higher placeholder makes string.Format throw.
        /// </summary>
        public string GetFeaturedProductLink(string frm)
        {
            return string.Format(frm, GetVersionStr(), Win32.GetCurrentLangCountryPair());            
        }
        /// <summary>
        /// frm is concatenated into the format string, so it should carry no query string of its
        /// own, and any braces in it are read as format items; the requested version gets a
        /// newversion_ prefix.
        /// </summary>
        public string GetNewVersionLink(string newversion, string frm)
        {
            return string.Format(frm + "?utm_source=docufreezer&utm_medium=app&utm_campaign=getnewversion&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D%7Brequested_version%3D{2}%7D", GetVersionStr(), Win32.GetCurrentLangCountryPair(), "newversion_" + newversion);
        }
        public string GetGeneralLink() 
        {
            return "https://www.vendor.example";
        }
        
        /// <summary>
        /// The attribute lets the catch block below also see corrupted-state exceptions instead of
        /// having them bypass it.
        /// </summary>
        [HandleProcessCorruptedStateExceptions, System.Security.SecurityCritical]
        private void UnhandledException_Handler(object sender, System.UnhandledExceptionEventArgs args)
        {

          // Any failure while reporting is swallowed so the handler itself never throws; an
          // exception object that is not an Exception makes the cast fail and nothing is logged.
          try
          {
            // The exception is reported only to the main window's log; if the main window is
            // absent or of another type, nothing is written.
            MainWindow w = App.Current.MainWindow as MainWindow;
            if (w != null)
            {
                Exception e = (Exception)args.ExceptionObject;
                // Start and end tags are paired in reverse order so the size and weight apply only
                // to the heading line.
                w.log.SetFontSizeStartTag(2);
                w.log.SetFontWeightStartTag("normal");
                w.log.Warning("\nAn unhandled exception occurred:\n");
                w.log.SetFontWeightEndTag();
                w.log.SetFontSizeEndTag();
                w.log.Error(e.ToString() + "\n");
                // Both cleanups run only after the error text has been written to the log.
                w.tpc.Cleanup();
                w.log.Cleanup();
            }
          } catch { }
            
        }

        private void Application_Startup(object sender, StartupEventArgs e)
        {
            // The handler is registered before any other startup step runs.
            AppDomain.CurrentDomain.UnhandledException += 
                new System.UnhandledExceptionEventHandler(UnhandledException_Handler);

            // The executable path is skipped, and only a whole "uninstall" or "install" argument
            // (with an optional leading "/" or "-") selects the matching path.
            if (args.Skip(1).Any(x => string.Equals(x.TrimStart('/', '-'), "uninstall", StringComparison.OrdinalIgnoreCase)))
            {
                ihlp.OnUninstall();
                // Killing the process after uninstall ends it at once, so startup never continues
                // to the main window.
                Process.GetCurrentProcess().Kill();
                return;
            }
            if (args.Skip(1).Any(x => string.Equals(x.TrimStart('/', '-'), "install", StringComparison.OrdinalIgnoreCase)))
            {
                ihlp.OnInstall();
                Process.GetCurrentProcess().Kill();
                return;
            }
            // Any result other than OK ends the process without a message, before any window is
            // shown.
            if (ihlp.CheckInstallIntegrity() != InstallationHelper.CheckInstallIntegrity_Result.OK)
            {
                Process.GetCurrentProcess().Kill();
                return;                
            }

            // Set language
            FrameworkElement.LanguageProperty.OverrideMetadata(   
            typeof(System.Windows.FrameworkElement),   
            new FrameworkPropertyMetadata(   
            XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)));  

        }
        

        /// <summary>
        /// Every chrome property is set on the shared instance before Setup applies them to the
        /// window, so Setup must stay the last call.
        /// </summary>
        public void SetWindowStyle(Window window, WindowChrome_Style.WindowKind windowKind)
        {
            WindowChrome_Style windowChromeStyle = WindowChrome_Style.Instance;

            window.BorderBrush = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(25, 63, 123));
            window.Background = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(0xDF, 0xF5, 0xFF));

            windowChromeStyle.BorderBrushInactive = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(9, 47, 107));
            windowChromeStyle.BorderBrushInactive = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(13, 165, 238)); // light blue         #0DA5EE
            windowChromeStyle.CaptionBrush = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(25, 63, 123)); 

            // Main windows get a taller caption, a thicker border and a caption text template from
            // application resources, while other kinds use a smaller caption and border.
            if (windowKind == WindowChrome_Style.WindowKind.MAIN)
            {
                windowChromeStyle.CaptionHeight = 34;
                windowChromeStyle.BorderThickness = new Thickness(5);
                windowChromeStyle.CustomCaptionText = Application.Current.Resources["DF_CaptionText"] as DataTemplate;
            } 
            else
            {
                windowChromeStyle.CaptionHeight = 26;
                windowChromeStyle.BorderThickness = new Thickness(3);
            }

            // The as cast yields null rather than throwing if the resource is missing or of
            // another type.
            windowChromeStyle.IconSource = App.Current.Resources["DFLogo"] as System.Windows.Media.ImageSource;
            windowChromeStyle.IconMargin = new Thickness(1, 0, 0, 4);
            windowChromeStyle.Setup(window, windowKind);
        }
    }
}
