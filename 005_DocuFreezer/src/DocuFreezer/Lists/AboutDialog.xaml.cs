namespace DocuFreezer.Lists
{
    using System.Windows;

    using DocuFreezer.Expressions;

    using Utils;
    using Utils.Controls;
    using Utils.Localization;
    using static Utils.Styles.WindowChrome_Style;

    /// <summary>
    /// Represents the About window.
    /// </summary>
    public partial class AboutDialog
    {
        private readonly Mocks.App app =
            Application.Current as Mocks.App;

        private System.Collections.ObjectModel.ObservableCollection
            <AppListItem> appItems = 
                new System.Collections.ObjectModel.ObservableCollection
                    <AppListItem>();

        /// <summary>
        /// Initializes a new instance of the <see cref="AboutDialog" /> class.
        /// </summary>
        public AboutDialog()
        {
            // This runs before InitializeComponent, so it sees the window before any named element
            // exists.
            app.SetWindowStyle(this, WindowKind.Dialog);
            this.InitializeComponent();

            // The main window must be a MainWindow. Otherwise mainWindow is null and the next line
            // throws.
            var mainWindow = Application.Current.MainWindow as MainWindow;
            // This must run before the two loops below, which read allPossibleApps and appInfo
            // from the same converter.
            mainWindow.converter.FillConversionsList();

            this.BuiltText_txt.Text = T._("Built on") + " " + Func.GetBuildTimeAsString(null);

            this.Copyright_txt.Text = "(c) zenbeZo SIA 2022";

            this.AppName_txt.Text = string.Format(
                "{0} {1}.{2}",
                "DocuFreezer",
                4,
                0);

            // Hidden rather than Collapsed, so the button keeps its space in the DockPanel and the
            // serial text does not move.
            this.OrderCommercialVersionNow_btn.Visibility = Visibility.Hidden;

            this.Serial_txt.Visibility = Visibility.Visible;
            this.License_txt.Text = T._("Commercial license");
            this.License_txt.Foreground = System.Windows.Media.Brushes.Black;

            // A true _Params is shown as "not activated", in red, in place of the serial number.
            if (mainWindow._Params)
            {
                this.Serial_txt.Text = T._("Your version has not been activated yet!");
                this.Serial_txt.Foreground = System.Windows.Media.Brushes.Red;
            }
            else
            {
                // A null or empty serial shows as an empty line, not as null.
                this.Serial_txt.Text = app.installation.Serial.IsNullOrEmpty()
                                           ? ""
                                           : app.installation.Serial;
            }

            // With no successful conversions, row 6 (the GlobalCounterOk_txt row) is set to zero
            // height, so no blank gap is left.
            if (mainWindow.GlobalCounterOk < 1)
            {
                this.ClientGrid.RowDefinitions[6].Height = new GridLength(0);
            }
            else
            {
                this.GlobalCounterOk_txt.Text =
                               string.Format(
                                   T._("{0} has already helped you convert {1} documents in total since you installed it."),
                                   "DocuFreezer",
                                   mainWindow.GlobalCounterOk);
            }

            // The first pass adds only registered apps, so installed entries always come before
            // the rest. Entries with null info are skipped in both passes.
            foreach (var appId in mainWindow.converter.allPossibleApps)
            {
                var ai = mainWindow.converter.appInfo.GetAppInfo(appId);
                if (ai != null && ai.status == AppStatus.CanUsed)
                {
                    var item = new AppListItem(ai);
                    this.appItems.Add(item);
                }
            }

            // The second pass adds every non-registered app, in the same allPossibleApps order.
            foreach (var appId in mainWindow.converter.allPossibleApps)
            {
                var appInfo = mainWindow.converter.appInfo.GetAppInfo(appId);
                if (appInfo != null)
                {
                    if (appInfo.status != AppStatus.CanUsed)
                    {
                        this.appItems.Add(new AppListItem(appInfo));
                    }
                }
            }

            // The ListView binds ItemsSource to its DataContext, so this collection becomes the
            // list. Later additions appear because it is observable.
            this.AppList.DataContext = this.appItems;
        }

        /// <summary>
        /// Closes the window.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Opens the page for requesting a new feature.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void RequestNewFeature_Click(object sender, RoutedEventArgs e)
        {
            // Process.Start hands the returned string to the shell, which opens it with the
            // default handler.
            System.Diagnostics.Process.Start(((Application.Current as Mocks.App).GetContactSupportLink( "about", "df-about-frequest")));
        }

        /// <summary>
        /// Opens the order page of the commercial version.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void OrderCommercialVersionNow_Click(object sender, RoutedEventArgs e)
        {
            // The button that triggers this is hidden in the constructor.
            System.Diagnostics.Process.Start(((Application.Current as Mocks.App).MoveSingleton("about", "df-about")));
        }

        /// <summary>
        /// Opens the help page.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Help_RequestNavigate(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start((Application.Current as Mocks.App).GetHelpLink("about-help"));
        }

        /// <summary>
        /// Shows the third-party components information.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void ThirdPartyComponents_Click(object sender, RoutedEventArgs e)
        {
            // The text is passed through T._ as a whole, so any translation must keep the link
            // inside it.
            RichMsgBox.Show(
                T._(
                    "Some features of the application are based on Qt framework used by LGPL license.Qt source codes are accessible to download for free from: http://qt-project.org/"),
                T._("Third-party components"),
                RichMsgBox.ButtonKind.OK,
                System.Windows.MessageBoxImage.Asterisk);
        }

        /// <summary>
        /// Represents an application row in the list.
        /// </summary>
        public class AppListItem
        {
            /// <summary>
            /// One list row. It is built either from an app's info or, through the string
            /// constructor, as the fixed "Internal Engine" row. The Foreground and Icon bindings
            /// read its state.
            /// </summary>
            private bool isInstalled;
            private string name;
            private string exts;

            /// <summary>
            /// This is left null by the string constructor.
            /// </summary>
            private string exePath;

            /// <summary>
            /// Initializes a new instance of the <see cref="AppListItem"/> class.
            /// </summary>
            /// <param name="extensions">
            /// The extensions.
            /// </param>
            public AppListItem(string extensions)
            {
                this.name = "Internal Engine";
                this.isInstalled = true;
                // Outer commas and spaces are trimmed and ", " is normalised to ",". Then
                // duplicates are dropped in first-seen order. Example: " doc, docx,doc ," becomes
                // "doc, docx". Inner empty entries such as from ",," survive once.
                var ed = extensions.Trim(new[] { ',', ' ' }).Replace(", ", ",").Split(new[] { ',' });
                var edr = new System.Collections.Generic.List<string>();
                foreach (var ss in ed)
                {
                    if (!edr.Contains(ss))
                    {
                        edr.Add(ss);
                    }
                }

                this.exts = string.Join(", ", edr);
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="AppListItem"/> class.
            /// </summary>
            /// <param name="appInfo">
            /// The application info.
            /// </param>
            public AppListItem(AppsInfo.AppItemInfo appInfo)
            {
                this.name = appInfo.name;
                this.exePath = appInfo.exePath;

                // Non-registered apps get no extensions, a grey colour and no icon. External ones
                // point the user to support instead of "not installed".
                if (appInfo.status != AppStatus.CanUsed)
                {
                    this.isInstalled = false;
                    if (appInfo.status == AppStatus.WrongVersion)
                    {
                        this.exts = T._("Please, contact support for instructions");
                    }
                    else
                    {
                        this.exts = T._("-not installed-");
                    }
                }
                else
                {
                    this.isInstalled = true;
                    // Example: "pdf;xps" is shown as "pdf, xps".
                    this.exts = appInfo.exts.Replace(";", ", ");
                }
            }

            /// <summary>
            /// Gets the name.
            /// </summary>
            public string Name
            {
                get
                {
                    return this.name;
                }
            }

            /// <summary>
            /// Gets the exts.
            /// </summary>
            public string Exts
            {
                get
                {
                    return this.exts;
                }
            }

            /// <summary>
            /// Gets the fore color.
            /// </summary>
            public System.Windows.Media.SolidColorBrush ForeColor
            {
                get
                {
                    // Uninstalled rows are greyed in both the name and the extensions text.
                    if (!this.isInstalled)
                    {
                        return System.Windows.Media.Brushes.DarkGray;
                    }

                    return System.Windows.Media.Brushes.Black;
                }
            }

            /// <summary>
            /// Gets the file icon image path.
            /// </summary>
            public System.Windows.Media.ImageSource FileIconImagePath
            {
                get
                {
                    // An icon is produced only for installed rows with a non-empty path. Otherwise
                    // the Image binds to null.
                    if (this.isInstalled && this.exePath != "")
                    {
                        return Func.GetIcon(this.exePath, true);
                    }

                    return null;
                }
            }
        }
    }
}
