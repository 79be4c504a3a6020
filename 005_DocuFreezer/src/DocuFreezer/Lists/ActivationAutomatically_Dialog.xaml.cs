/*
 * Shows the automatic step of the activation wizard. Each navigation button closes the modal
 * dialog and stores the page to show next, and ShowAsWizardPage returns that page once ShowDialog
 * ends. CheckInternet updates the status text and progress bar, disables Back and Next, and then
 * queues RunActivation on the dispatcher so the screen can repaint first. The server response goes
 * one of two ways. A reply starting with "OK" carries a key, which is checked with MapModel and
 * saved with PopAdapter before the finish page follows. A reply starting with "err" carries a
 * one-digit code that becomes a FallbackState message, and on that path the dialog stays open.
 */
namespace DocuFreezer.Lists
{
    using System.Windows;

    using DocuFreezer.Connections;
    using DocuFreezer.Expressions;
    using DocuFreezer.Mocks;
    using Utils;
    using Utils.Localization;
    using static Utils.Styles.WindowChrome_Style;

    /// <summary>
    /// Represents Activation Automatically window.
    /// </summary>
    public partial class ActivationAutomatically_Dialog : Printer
    {
        /// <summary>
        /// The main window must be a MainWindow. The activation calls below go through it.
        /// </summary>
        private readonly MainWindow mainWindow = Application.Current.MainWindow as MainWindow;

        /// <summary>
        /// Stays null if the window is closed other than through one of the handlers below, so
        /// ShowAsWizardPage then returns null.
        /// </summary>
        private Printer nextPage;

        /// <summary>
        /// The show as wizard page.
        /// </summary>
        /// <returns>
        /// The <see cref="Printer"/>.
        /// </returns>
        public Printer ShowAsWizardPage()
        {
           // Close called inside a handler ends the modal loop only after that handler returns, so
           // the nextPage set after each Close is already in place here.
           this.ShowDialog();
            return this.nextPage;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ActivationAutomatically_Dialog"/> class.
        /// </summary>
        /// <param name="owner">
        /// The owner.
        /// </param>
        public ActivationAutomatically_Dialog(Window owner)
        {
           base.Owner = owner;
            (Application.Current as Mocks.App).SetWindowStyle(this, WindowKind.Dialog);
            this.InitializeComponent();
            base.Title = string.Format(T._("{0} Activation"), "DocuFreezer");
           this.Text_txt.Text = string.Format(T._("Your Serial Number and Authentication Number are being sent to {0} over the Internet for {1} activation. Please refer to Privacy Policy for more information."), "zenbeZo SIA", "DocuFreezer");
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
            this.Finish();
        }

        /// <summary>
        /// Shared by the Finish button and by a successful automatic activation.
        /// </summary>
        private void Finish()
        {
            this.Close();
            this.nextPage = new ActivationFinish_Dialog(base.Owner);
        }

        /// <summary>
        /// The manually.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void Manually_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
            this.nextPage = new ActivationManually_Dialog(base.Owner);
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
            this.nextPage = new Shared.ActivationWizard_StartPage(base.Owner);
        }

        /// <summary>
        /// The check internet.
        /// </summary>
        /// <param name="sender">
        /// The sender.
        /// </param>
        /// <param name="e">
        /// The e.
        /// </param>
        private void CheckInternet(object sender, RoutedEventArgs e)
        {
            this.Status_txt.Text = T._("Receiving activation key...");
            this.Back_btn.IsEnabled = false;
            this.Next_btn.IsEnabled = false;
            this.Progress_prg.Value = 50;
            // Pumps pending messages so the new status text and the half-full progress bar appear
            // before the network call blocks the UI thread.
            Func.DoEvents();
            // ContextIdle ranks below rendering and input, so the request starts only once the
            // updated dialog has been drawn.
            this.Dispatcher.BeginInvoke(
                new System.Action(this.RunActivation), 
                System.Windows.Threading.DispatcherPriority.ContextIdle, 
                null);
        }

        /// <summary>
        /// The check internet activation.
        /// </summary>
        private void CheckInternetActivation()
        {
            string response;
            // The request address comes from the activation object's VisitModel. When GetFile
            // reports failure, the response is never read.
            if (!new WebClientEx().GetFile(out response, this.mainWindow.activation.VisitModel(), this.mainWindow.UpdateStatus()))
            {
                this.HideProgress();
                this.ShowWebFormAdvice();
                this.ShowError(T._("Activation failed. Please check your Internet connection."));
                return;
            }

            // Collapses the progress rows and clears Status_txt before any result is written
            // there.
            this.HideProgress();

            // The comparison is ordinal and case-sensitive, so a reply such as "ok..." takes the
            // error branch below.
            if (response.StartsWith("OK", System.StringComparison.Ordinal))
            {
                // Removes the two-character prefix, so "OKABC" becomes "ABC", and the rest of the
                // reply is used as the key.
                response = response.Substring(2, response.Length - 2);

                // Accepts the same two ServerProcessing results that the manual page accepts for a
                // typed code.
                var res = this.mainWindow.activation.MapModel(response, 6);

                if (res != VisitorExceptionMock.ServerProcessing.Comparator
                    && res != VisitorExceptionMock.ServerProcessing.Activation)
                {
                    this.ShowError(
                        T._("Bad serial number.\nPlease contact our technical support."));
                    return;
                }

                // False here means the key was accepted but could not be saved.
                if (!this.mainWindow.activation.PopAdapter(response))
                {
                    this.ShowError(
                        T._("Error saving activation key.\nPlease contact our technical support."));
                    return;
                }

                this.Finish();
            }
            else
            {
                this.ShowWebFormAdvice();

                // Any reply that starts with neither "OK" nor "err" is reported as a connection
                // error.
                if (!response.StartsWith("err", System.StringComparison.Ordinal))
                {
                    this.ShowErrorInfo(VisitorExceptionMock.FallbackState.Connection);
                    return;
                }

                // Only the single character after "err" is read. "err3" gives 3, "err12" gives 1,
                // and both "err" and "errX" fall back to Connection.
                if (response.Length < 4 || !int.TryParse(response.Substring(3, 1), out var error))
                {
                    error = (int)VisitorExceptionMock.FallbackState.Connection;
                }

                // The cast does not check the range, so a digit with no named FallbackState
                // reaches the default message.
                this.ShowErrorInfo((VisitorExceptionMock.FallbackState)error);
            }
        }

        /// <summary>
        /// The typing error on the form.
        /// </summary>
        /// <param name="s">
        /// Error string.
        /// </param>
        private void ShowError(string s)
        {
            this.Status_txt.Foreground = System.Windows.Media.Brushes.DarkRed;
            this.Status_txt.Text = s;
        }

        /// <summary>
        /// Display error info.
        /// </summary>
        /// <param name="error">
        /// The error.
        /// </param>
        private void ShowErrorInfo(VisitorExceptionMock.FallbackState error)
        {
            this.Status_txt.Foreground = System.Windows.Media.Brushes.DarkRed;

            // Only the Table case replaces Advice_txt. In the other cases the web-form advice
            // written just before stays in place.
            switch (error)
            {
                case VisitorExceptionMock.FallbackState.Identity:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated because your serial number is not valid."),
                        "DocuFreezer");
                    break;

                case VisitorExceptionMock.FallbackState.Table:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated because the payment notification for your serial number has not been received yet."),
                        "DocuFreezer");
                    this.Advice_txt.Text = string.Format(T._(
                        "Please try again in 30 minutes or try to activate {0} with the help of our web form."),
                        "DocuFreezer");
                    break;

                case VisitorExceptionMock.FallbackState.Property:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated because the activation limit for your serial number has been exceeded."),
                        "DocuFreezer");
                    break;

                case VisitorExceptionMock.FallbackState.Value:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated because we could not recognize your serial number."),
                        "DocuFreezer");
                    break;

                case VisitorExceptionMock.FallbackState.Parameter:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated due to an unexpected database error."),
                        "DocuFreezer");
                    break;

                default:
                    this.Status_txt.Text = string.Format(T._(
                        "{0} could not be activated due to an unknown server error."),
                        "DocuFreezer");
                    break;
            }
        }

        private void RunActivation()
        {
            this.CheckInternetActivation();
        }

        /// <summary>
        /// Collapses the first two rows of the right panel and pumps messages so the layout updates
        /// before the result is shown.
        /// </summary>
        private void HideProgress()
        {
            this.RightPanel_grd.RowDefinitions[0].Height = new GridLength(0);
            this.Status_txt.Text = "";
            this.RightPanel_grd.RowDefinitions[1].Height = new GridLength(0);
            Func.DoEvents();
        }

        /// <summary>
        /// Runs before ShowError or ShowErrorInfo on every failure path, so the web-form area is
        /// already visible when the error text appears.
        /// </summary>
        private void ShowWebFormAdvice()
        {
            this.Advice_txt.Text = string.Format(
                T._("Please try to activate {0} again with the help of our web form."),
                "DocuFreezer");
            this.ActivateByWebForm_grd.Visibility = Visibility.Visible;
        }
    }
}
