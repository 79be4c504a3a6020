/*
 * An activation wizard page. Loading the window starts a background thread, and that thread posts
 * FinishActivation back to the UI thread through Dispatcher.BeginInvoke, where it clears
 * _activationPending. ShowActivationResult maps _server.status to status text and button states.
 * The other handlers open the licence order page, reveal the manual web-form grid, or hide the
 * page and close it with DialogResult true. The provider field is shared with the ShowAsWizardPage
 * half of this partial class.
 */
using System;
using System.Windows;
using System.Threading;
using DocuFreezer.Bridges;
using DocuFreezer.Configurations;
using DocuFreezer.Defaults;
using Utils;

namespace DocuFreezer.Listeners
{
    public partial class Helper
    {
        #region Fields (3) 

        private DocuFreezer.Polices.Server _server;

        private MockServerBridge provider;

        /// <summary>
        /// The constructor sets this flag to false, and only FinishActivation clears it.
        /// </summary>
        private bool _activationPending;

        #endregion Fields 

        #region Constructors (1) 

        public Helper(Window owner)
            : base()
        {
            InitializeComponent();

            provider = this;
            _server = null;
            _activationPending = false;
        }

        #endregion Constructors 

        #region Methods (12) 

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            StartActivation();
        }

        private void StartActivation()
        {
            // The worker thread does no UI work itself; any window changes must run on the
            // dispatcher thread.
            var activationProcess = new Thread(new ThreadStart(InitActivationProcess));

            try
            {
                // A background thread does not keep the process alive after the main window exits.
                activationProcess.IsBackground = true;
                activationProcess.Start();
            }
            catch (Exception e)
            {
                // A failure to start the thread is shown to the user and also written to the log.
                MessageBox.Show("(StartActivation) " + e.Message, AppResources.Error, MessageBoxButton.OK, MessageBoxImage.Error);
                e.LogToFile().ParseException();
            }
        }

        private void OrderLicence_Click(object sender, RoutedEventArgs e)
        {
            string strLicenceContact = "http://order.example/full.htm?licence=true";

            ProcessNS.Start(strLicenceContact);
            e.Handled = true;
        }

        private void GotoManuallyActivation_Click(object sender, RoutedEventArgs e)
        {
            // Only the manual activation grid is revealed; no other state changes.
            ActivateByWebForm_grd.Visibility = Visibility.Visible;
        }

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            // The window is hidden before DialogResult closes it, so it disappears at once.
            Visibility = Visibility.Hidden;
            DialogResult = true;
        }

        private void CloseWizardPage()
        {
            FillActivationData();

            Visibility = Visibility.Hidden;
            DialogResult = true;
        }

        private void OpenUrl(string url)
        {
            ProcessNS.Start(url);
        }

        private void ShowActivationResult(GlobalWrapper.GenerationScope reason)
        {
            // Without a server result there is nothing to show, and the UI stays as it is.
            if (_server == null)
                return;
            // Statuses not listed below leave the UI unchanged.
            switch (_server.status)
            {
                // A timeout and a bad response are handled alike: the user is told to use the web
                // form, and Next stays disabled.
                case ActivateStatus.ServerTimeout:
                case ActivateStatus.ErrServerResponse:
                    Status_txt.Text = AppResources.ConnectingHasFailed;
                    Advice_txt.Text = AppResources.YouHaveToActivateWebForm;
                    GotoManuallyActivation_btn.Visibility = Visibility.Visible;
                    Next_btn.IsEnabled = false;
                    break;
                // ErrLicenseDataSend shows the same completed state as Success.
                case ActivateStatus.ErrLicenseDataSend:
                case ActivateStatus.Success:
                    Status_txt.Text = AppResources.ActivateHasBeenDone;

                    Advice_txt.Text = AppResources.AppHasBeenActivated;

                    Progress_prg.Visibility = Visibility.Hidden;
                    Next_btn.Visibility = Visibility.Visible;
                    Next_btn.IsEnabled = true;
                    GotoManuallyActivation_btn.Visibility = Visibility.Hidden;
                    // The window closes by itself only for AppGoesInService; in every other case
                    // the user must press the now-enabled Next.
                    if (reason.Equals(GlobalWrapper.GenerationScope.AppGoesInService))
                        DialogResult = true;
                    break;
            }
        }

        private void FillActivationData()
        {
        }

        private void InitActivationProcess()
        {
            // BeginInvoke queues the call without waiting, so the worker thread ends right after
            // posting it.
            Dispatcher.BeginInvoke(new Action(delegate
            {
                FinishActivation();
            }));
        }

        private void FinishActivation()
        {
            if (_activationPending)
            {
                _activationPending = false;
            }
        }
        #endregion Methods 
    }

}
