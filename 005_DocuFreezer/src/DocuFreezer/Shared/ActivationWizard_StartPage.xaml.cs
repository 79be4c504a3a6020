namespace DocuFreezer.Shared
{
    using System.Windows;

    using DocuFreezer.Connections;
    using DocuFreezer.Lists;
    using Utils.Localization;
    using static Utils.Styles.WindowChrome_Style;

    /// <summary>
    /// Represents Activation Wizard Start window.
    /// </summary>
    public partial class ActivationWizard_StartPage : Printer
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
            this.ShowDialog();
            return this.nextPage;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivationWizard_StartPage"/> class.
        /// </summary>
        /// <param name="owner">
        /// The owner.
        /// </param>
        public ActivationWizard_StartPage(System.Windows.Window owner)
        {
           base.Owner = owner;
            (Application.Current as Mocks.App).SetWindowStyle(this, WindowKind.Dialog);
            this.InitializeComponent();
            base.Title = string.Format(T._("{0} Activation"), "DocuFreezer");
           this.Text_txt.Text = string.Format(T._("Please take a few moments to activate your copy of {0}. Activation protects {0} from illegal distribution and helps ensure that you have a genuine copy of the software."), "DocuFreezer");
        }

        /// <summary>
        /// The next.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Next_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();

            // A null IsChecked counts as automatic, matching the radio button's default.
            if (this.GetActivationCodeAutomatically_rbt.IsChecked ?? true)
            {
                this.nextPage = new ActivationAutomatically_Dialog(base.Owner);
            }
            else
            {
                this.nextPage = new ActivationManually_Dialog(base.Owner);
            }
        }
    }
}
