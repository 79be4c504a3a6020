namespace DocuFreezer.Connections
{
    using DocuFreezer.Mocks;
    using Utils.Localization;
    using Utils.Styles;
    using System.Diagnostics;
    using System.Windows;

    public partial class NewVersionDialog : Window
    {
        /// <summary>
        /// Link passed to Process.Start when the user clicks the button; set by ShowNewVersion
        /// before the dialog is shown.
        /// </summary>
        private string link;
        private string newVersion;

        public NewVersionDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Fit2Text);
            this.InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs on Loaded, so newVersion is already set by ShowNewVersion; the current
            // version is fixed at 4.0.
            this.Text_txt.Text = string.Format(T._("The new version of {0} is ready!\n\nYou use version {1}.{2}.\n{3} version {4} is available now."), "DocuFreezer", 4, 0, "DocuFreezer", this.newVersion);
        }

        public bool? ShowNewVersion(string pageLink, string version)
        {
            this.link = pageLink;
            this.newVersion = version;
            // Blocks until closed; true only when the user clicked the button, otherwise false.
            return this.ShowDialog();
        }

        private void GetItNow_btn_Click(object sender, RoutedEventArgs e)
        {
            Process.Start(this.link);
            this.DialogResult = true;
            this.Close();
        }
    }
}
