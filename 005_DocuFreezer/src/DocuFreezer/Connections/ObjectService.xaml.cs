namespace DocuFreezer.Connections
{
    using DocuFreezer.Mocks;
    using Utils.Localization;
    using Utils.Styles;
    using System.Diagnostics;
    using System.Windows;

    public partial class ObjectService : Window
    {
        /// <summary>
        /// Link passed to Process.Start when the user clicks the button; set by PostProccesor
        /// before the dialog is shown.
        /// </summary>
        private string m_ContainerService;
        private string m_AdapterService;

        public ObjectService()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Fit2Text);
            this.InitializeComponent();
        }

        private void InsertProccesor(object sender, RoutedEventArgs e)
        {
            // Runs on Loaded, so m_AdapterService is already set by PostProccesor; the current
            // version is fixed at 4.0.
            this.Text_txt.Text = string.Format(T._("The new version of {0} is ready!\n\nYou use version {1}.{2}.\n{3} version {4} is available now."), "DocuFreezer", 4, 0, "DocuFreezer", this.m_AdapterService);
        }

        public bool? PostProccesor(string var1, string counter)
        {
            this.m_ContainerService = var1;
            this.m_AdapterService = counter;
            // Blocks until closed; true only when the user clicked the button, otherwise false.
            return this.ShowDialog();
        }

        private void QueryProccesor(object sender, RoutedEventArgs e)
        {
            Process.Start(this.m_ContainerService);
            this.DialogResult = true;
            this.Close();
        }
    }
}
