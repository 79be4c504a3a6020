namespace DocuFreezer.Expressions
{
    using System.Windows;

    using DocuFreezer.Connections;
    using Utils;
    using Utils.Localization;
    using static Utils.Styles.WindowChrome_Style;

    /// <summary>
    /// Represents Activation Finish window.
    /// </summary>
    public partial class ActivationFinish_Dialog : Printer
    {
        private Printer nextPage;

        /// <summary>
        /// The show as wizard page.
        /// </summary>
        /// <returns>
        /// The <see cref="Printer"/>.
        /// </returns>
        public Printer ShowAsWizardPage()
        {
            this.ShowFinishDialog();
            return this.nextPage;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivationFinish_Dialog"/> class.
        /// </summary>
        /// <param name="owner">
        /// The owner.
        /// </param>
        public ActivationFinish_Dialog(Window owner)
        {
            base.Owner = owner;
            (Application.Current as Mocks.App).SetWindowStyle(this, WindowKind.Dialog);
            this.InitializeComponent();
            base.Title = string.Format(T._("{0} Activation"), "DocuFreezer");
        }

        /// <summary>
        /// The finish.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Finish_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Shows the finish dialog.
        /// </summary>
        public bool? ShowFinishDialog()
        {
            this.Text_txt.Text = string.Format(T._("Thank You! We appreciate you taking the time to activate {0} software."), "DocuFreezer");
            return this.ShowDialog();
        }
    }
}
