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
    public class SystemService : RefExceptionMock
    {
        private App _ModelService = Application.Current as App;

        public SystemService() : base("DocuFreezer", 4, 0, false, "df-install.ini")
        {
        }

        internal override string GetUserAgent()
        {
            // Holds the product name and version 4.0; "c" marks the console build and "f" any
            // other.
            return VisitorExceptionMock.CloneModel("DocuFreezer", 4, 0, Func.GetBuildNumberAsShortTimestamp(),
                                                   _StubService.appType == AppType.Console ? "c" : "f",
                (_ModelService.MainWindow as MainWindow)?.GlobalCounterOk ?? Properties.Settings.Default.GlobalCounterOk,
                Serial, null);
        }

        public override ERetcode OnInstallImpl(AppLogger logger, bool firstFlag, bool secondFlag, string value, UserResourceShareMode firstShareMode, UserResourceShareMode secondShareMode, bool thirdFlag)
        {
            ERetcode result = base.OnInstallImpl(logger, firstFlag, secondFlag, value, firstShareMode, secondShareMode, thirdFlag);

            // Keeps the success counter across the settings reset that installation does.
            int num = Properties.Settings.Default.GlobalCounterOk;

            Properties.Settings.Default.Reset();

            Properties.Settings.Default.GlobalCounterOk = num;

            Properties.Settings.Default.Save();
            return result;
        }

        public ERetcode ListProccesor()
        {
            string message;
            ERetcode result = ConcatModel(out message);

            // Only a failure shows the alert; the code is returned in both cases.
            if (result != ERetcode.Ok)
                RichMsgBox.Show(message, Localization.T._("Alert"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Hand);
            return result;
        }
    }
}
