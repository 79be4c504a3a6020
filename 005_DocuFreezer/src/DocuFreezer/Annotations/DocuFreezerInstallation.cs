/*
 * Customizes the DocuFreezer installer: it builds the user-agent string, keeps one counter setting
 * through a settings reset on install, and checks install integrity with an alert dialog. Each
 * override adds its own step to what InstallationHelper already does.
 */
using System;
using System.Windows;
using DocuFreezer.Attributes;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;
using Utils;
using Utils.Controls;
using Localization = Utils.Localization;

namespace DocuFreezer.Annotations
{
    public class DocuFreezerInstallation : InstallationHelper
    {
        /// <summary>
        /// Read once when the object is built, from the running WPF application.
        /// </summary>
        private App app = Application.Current as App;

        public DocuFreezerInstallation() : base("DocuFreezer", 4, 0, false, "df-install.ini")
        {
        }

        internal override string GetUserAgent()
        {
            // The string joins name, version 4.0, the build timestamp, "c" for console or "f"
            // otherwise, the counter and Serial. The counter comes from the main window when there
            // is one, else from saved settings.
            return VisitorExceptionMock.CloneModel("DocuFreezer", 4, 0, Func.GetBuildNumberAsShortTimestamp(),
                                                   product.appType == AppType.Console ? "c" : "f",
                (app.MainWindow as MainWindow)?.GlobalCounterOk ?? Properties.Settings.Default.GlobalCounterOk,
                Serial, null);
        }

        public override ERetcode OnInstallImpl(AppLogger logger, bool allUsers, bool checkForUpdates, string language, UserResourceShareMode settingsMode, UserResourceShareMode activationMode, bool silent)
        {
            ERetcode result = base.OnInstallImpl(logger, allUsers, checkForUpdates, language, settingsMode, activationMode, silent);

            // The counter is read before Reset, which would put it back to its default; it is then
            // restored and saved.
            int num = Properties.Settings.Default.GlobalCounterOk;

            Properties.Settings.Default.Reset();

            Properties.Settings.Default.GlobalCounterOk = num;

            Properties.Settings.Default.Save();
            return result;
        }

        public ERetcode CheckInstallIntegrityOrAlert()
        {
            string message;
            ERetcode result = CheckInstallIntegrity(out message);

            // The alert shows only on a non-Ok result, but the result is returned either way.
            if (result != ERetcode.Ok)
                RichMsgBox.Show(message, Localization.T._("Alert"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand);
            return result;
        }
    }
}
