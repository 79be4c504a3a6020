namespace DocuFreezer.Connections
{
    using System;
    using System.Windows;

    using DocuFreezer.Expressions;
    using DocuFreezer.Mocks;
    using Utils;
    using Utils.Controls;
    using Utils.Localization;
    using static Utils.Styles.WindowChrome_Style;

    /// <summary>
    /// Represents Activation Manually window.
    /// </summary>
    public partial class ActivationManually_Dialog : Printer
    {
        /// <summary>
        /// The main window must be a MainWindow. The serial, authentication and key calls go through
        /// its activation object.
        /// </summary>
        private readonly MainWindow mainWindow = Application.Current.MainWindow as MainWindow;

        private Printer nextPage;

        /// <summary>
        /// The show as wizard page.
        /// </summary>
        /// <returns>
        /// The <see cref="Printer"/>.
        /// </returns>
        public Printer ShowAsWizardPage()
        {
            ShowManualActivationDialog();
            return this.nextPage;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivationManually_Dialog"/> class.
        /// </summary>
        /// <param name="owner">
        /// The owner.
        /// </param>
        public ActivationManually_Dialog(Window owner)
        {
            Owner = owner;
            (Application.Current as Mocks.App).SetWindowStyle(this, WindowKind.Dialog);
            InitializeComponent();
            Title = string.Format(T._("{0} Activation"), "DocuFreezer");
            Text_txt.Text =
                string.Format(
                    T._(
                        "Please take the following steps in order to activate {0} {1} installed on this computer for user \"{2}\":"),
                    "DocuFreezer",
                    string.Format("{0}.{1}", 4, 0),
                    Environment.UserName);
        }

        /// <summary>
        /// The collect.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void CollectKeys(object sender, RoutedEventArgs e)
        {
            // This is the Loaded handler. It fills the two read-only boxes that are later appended
            // to the web-form link.
            this.SerialNumber_edt.Text = this.mainWindow.activation.InstantiateModel(6);
            this.AuthenticationNumber_edt.Text = this.mainWindow.activation.RemoveModel();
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
        private void Next_Click(object sender, RoutedEventArgs e)
        {
            // The code is checked again here, even though Next is only enabled for a valid code.
            if (!this.IsActivationCodeValid())
            {
                RichMsgBox.Show(
                    T._("Activation Code is not correct.\nPlease try again or contact support service."),
                    "",
                    RichMsgBox.ButtonKind.OK,
                    MessageBoxImage.Asterisk);
                return;
            }

            // A code that passes the check can still fail to save. The dialog then stays open.
            if (!this.mainWindow.activation.PopAdapter(this.ActivationCode_edt.Text))
            {
                RichMsgBox.Show(T._("Activation error: save activation key."), "", RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk);
                return;
            }

            this.Close();
            this.nextPage = new ActivationFinish_Dialog(Owner);
        }

        /// <summary>
        /// The back.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Back_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
            this.nextPage = new Shared.ActivationWizard_StartPage(Owner);
        }

        /// <summary>
        /// The goto activation.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void GotoActivation_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            // Both values are escaped so characters such as '&' or '+' cannot break the query
            // string.
            System.Diagnostics.Process.Start(e.Uri.ToString() + "?RegKey=" + Uri.EscapeDataString(this.SerialNumber_edt.Text) + "&AuthID=" + Uri.EscapeDataString(this.AuthenticationNumber_edt.Text));
        }

        /// <summary>
        /// The call client manual activation dialog.
        /// </summary>
        public bool? ShowManualActivationDialog()
        {
            // The initial state is computed before showing, since TextChanged has not fired yet
            // for the empty box.
            this.Next_btn.IsEnabled = this.IsActivationCodeValid();
            return this.ShowDialog();
        }

        /// <summary>
        /// The check.
        /// </summary>
        private bool IsActivationCodeValid()
        {
            // This is the same acceptance rule the automatic page applies to the server's key.
            var res = this.mainWindow.activation.MapModel(this.ActivationCode_edt.Text, 6);
            return res == VisitorExceptionMock.ServerProcessing.Comparator
                   || res == VisitorExceptionMock.ServerProcessing.Activation;
        }

        /// <summary>
        /// The update key.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void UpdateKey(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            // This runs on every edit of the activation code, so Next follows the code's validity.
            this.Next_btn.IsEnabled = this.IsActivationCodeValid();
        }
    }
}
