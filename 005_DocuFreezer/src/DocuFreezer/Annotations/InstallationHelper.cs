using System;
using System.Diagnostics;
using System.Reflection;
using Utils;

namespace DocuFreezer
{
    /// <summary>Where an installation keeps its settings and activation.</summary>
    public enum UserResourceShareMode
    {
        CurrentUser,
        AllUsers,
    }

    /// <summary>How the program runs.</summary>
    public enum AppType
    {
        Gui,
        Console,
    }

    /// <summary>
    /// The program's installation (the base of DocuFreezerInstallation, App.installation): the
    /// install INI (e.g. df-install.ini beside the program) that -install writes and every start
    /// checks, the installation's scope (settings and activation for all users or the current
    /// one), the serial, and the user agent of the program's web requests.
    /// </summary>
    public class InstallationHelper
    {
        /// <summary>Product, version and kind of the running program.</summary>
        public sealed class ProductInfo
        {
            public string name;
            public int verMajor, verMinor;
            public AppType appType;
        }

        protected readonly ProductInfo product;

        /// <summary>The install INI as read at start ("Install": InstallTime, AllUsers, Language, CheckForUpdates).</summary>
        public IniFile loadedIni = new IniFile();

        /// <summary>Path of the install INI.</summary>
        public string InstallIniPath { get; protected set; }

        public InstallationHelper(string productName, int verMajor, int verMinor, bool console, string installIniName)
        {
            product = new ProductInfo { name = productName, verMajor = verMajor, verMinor = verMinor, appType = console ? AppType.Console : AppType.Gui };
            InstallIniPath = LongPath.Combine(LongPath.GetDirectoryName(Assembly.GetEntryAssembly()?.Location ?? Assembly.GetExecutingAssembly().Location), installIniName);
            loadedIni.LoadFromFile(InstallIniPath);
        }

        /// <summary>The installed serial (empty when none).</summary>
        public string Serial
        {
            get { return new Activation(product.name, product.verMajor, product.verMinor).GetSerial(); }
        }

        /// <summary>The settings are kept for all users (common application data).</summary>
        public bool SettingsForAllUsers()
        {
            return loadedIni.GetBool("Install", "AllUsers", false, 0);
        }

        /// <summary>The activation is kept for all users of the machine.</summary>
        public bool PopModel()
        {
            return loadedIni.GetBool("Install", "AllUsers", false, 0);
        }

        /// <summary>The activation state, for the log header.</summary>
        public string LoginModel()
        {
            return new Activation(product.name, product.verMajor, product.verMinor).Check().ToString();
        }

        /// <summary>Where the settings are kept, for the log header.</summary>
        public string GetSettingsScope()
        {
            return SettingsForAllUsers() ? "all users" : "current user";
        }

        /// <summary>
        /// Integrity check of the installation: the install INI must have been written by -install.
        /// Any other result than Ok ends the start, with message telling why.
        /// </summary>
        public RC CheckInstallIntegrity(out string message)
        {
            message = "";
            if (loadedIni.HasValue("Install", "InstallTime"))
                return RC.Ok;
            message = string.Format("{0} is not installed properly: \"{1}\" is missing or unreadable.\nPlease reinstall {0}.", product.name, InstallIniPath);
            return RC.InstallationError;
        }

        /// <summary>User agent of the program's web requests (update check, activation).</summary>
        internal virtual string GetUserAgent()
        {
            return VisitorExceptionMock.CloneModel(product.name, product.verMajor, product.verMinor, Func.GetBuildNumberAsShortTimestamp(),
                                                   product.appType == AppType.Console ? "c" : "f", 0, Serial, null);
        }

        /// <summary>
        /// Writes the install INI: the install time (settings older than it are reset), the scope
        /// of settings and activation, the interface language and the update check choice.
        /// </summary>
        public virtual RC OnInstallImpl(AppLogger logger, bool allUsers, bool checkForUpdates, string language,
                                        UserResourceShareMode settingsMode, UserResourceShareMode activationMode, bool silent)
        {
            var ini = new IniFile();
            ini.SetLong("Install", "InstallTime", DateTime.Now.ToBinary(), 0);
            ini.SetBool("Install", "AllUsers", allUsers || settingsMode == UserResourceShareMode.AllUsers || activationMode == UserResourceShareMode.AllUsers, 0);
            ini.SetString("Install", "Language", language.IsNullOrEmpty() ? "en" : language, 0);
            ini.SetBool("Install", "CheckForUpdates", checkForUpdates, 0);
            if (!ini.SaveToFile(InstallIniPath))
            {
                logger?.Error("Can't write \"" + InstallIniPath + "\"");
                return RC.CantCreateFile;
            }
            loadedIni = ini;
            logger?.Ok("Installed: \"" + InstallIniPath + "\"");
            return RC.Ok;
        }

        /// <summary>
        /// -install: writes the install INI (scope, update check, the current interface language),
        /// then opens the welcome page. The scope and update check come in the order of
        /// OnInstallImpl's flags.
        /// </summary>
        public RC Install(bool allUsers, bool checkForUpdates, string welcomeUrl)
        {
            var mode = allUsers ? UserResourceShareMode.AllUsers : UserResourceShareMode.CurrentUser;
            RC rc = OnInstallImpl(null, allUsers, checkForUpdates, System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, mode, mode, false);
            if (rc == RC.Ok)
                OpenUrl(welcomeUrl);
            return rc;
        }

        /// <summary>
        /// -uninstall: removes the install INI and opens the uninstall page (uninstallUrl; the
        /// version-info address is the fallback).
        /// </summary>
        public RC Uninstall(string versionInfoUrl, string uninstallUrl)
        {
            if (LongFile.Exists(InstallIniPath) && !Func.DeleteFile(InstallIniPath))
                return RC.FileAccessDenied;
            loadedIni = new IniFile();
            OpenUrl(uninstallUrl.IsNullOrEmpty() ? versionInfoUrl : uninstallUrl);
            return RC.Ok;
        }

        /// <summary>
        /// The update check: the version-info file at versionInfoUrl holds "version page" (e.g.
        /// "4.1 https://.../download"); a comma may stand for the point. Null when the file can't be
        /// had (error tells why) or isn't of that form; else whether its version is above current.
        /// </summary>
        public static bool? CheckForNewVersion(string versionInfoUrl, string userAgent, decimal current, out string version, out string pageUrl, out string error)
        {
            version = pageUrl = error = null;
            var webClient = new WebClientEx();
            string strRes;
            if (!webClient.GetFile(out strRes, versionInfoUrl, userAgent))
            {
                error = webClient.errorMsg ?? "";
                return null;
            }

            // Verison\tDataUrl
            string[] web_file = strRes.Split();
            if (web_file.Length != 2)
            {
                return null;
            }

            web_file[0] = web_file[0].Replace(',', '.');

            decimal result;
            if (!Decimal.TryParse(web_file[0], System.Globalization.NumberStyles.Any,
                                  System.Globalization.CultureInfo.InvariantCulture, out result))
            {
                return null;
            }

            version = web_file[0];
            pageUrl = web_file[1];
            return current < result;
        }

        private static void OpenUrl(string url)
        {
            if (url.IsNullOrEmpty())
                return;
            try
            {
                Process.Start(url);
            }
            catch
            {
            }
        }
    }
}
