/*
 * A wizard-page window that asks for an authentication number and an activation code and takes the
 * user forward or back. The constructor sets _wizardPage to the window itself, and
 * ShowAsWizardPage shows the window modally, returning that reference only when Next closed it
 * with DialogResult true. Typing in either field re-checks both values with
 * CandidateParser.Threshold, so Next and Back are always in opposite states. Hyperlinks open their
 * target URI through ProcessNS.Start.
 */
using System;
using System.Xaml;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Navigation;
using DocuFreezer.Polices;
using Utils;
using DocuFreezer.Bridges;

namespace DocuFreezer.Containers
{
    /// <summary>
    /// Interaction logic for ContainerPromptAdmin.xaml
    /// </summary>
    public partial class SystemAccountContainer : Window, DocuFreezer.Bridges.MockServerBridge
    {
        private DocuFreezer.Polices.Server _server;

        private DocuFreezer.Bridges.MockServerBridge _wizardPage;

        private bool _confirmed;

        public SystemAccountContainer(Window reference)
            : base()
        {
            InitializeComponent();

            _wizardPage = this;
        }

        #region Methods (9) 

        public DocuFreezer.Bridges.MockServerBridge ShowAsWizardPage()
        {
            if (_wizardPage == null)
                return null;

            // ShowDialog is true only when Next set DialogResult to true; Back yields false, and
            // the method then returns null.
            if ((bool)ShowDialog())
            {
                return _wizardPage;
            }

            return null;
        }

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void Back_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
        }

        private void Link_Click(object sender, RoutedEventArgs e)
        {
            // The click is marked handled so it does not bubble up to parent elements.
            e.Handled = true;
            var link = e.OriginalSource as Hyperlink;
            if (link != null && link.NavigateUri != null)
                ProcessNS.Start(link.NavigateUri.AbsoluteUri);
        }

        private void Hyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            e.Handled = true;
            ProcessNS.Start(e.Uri.AbsoluteUri);
        }

        public bool? PublishAccount()
        {
            bool bCanBeShowed = CanBeShowed();

            // The CanBeShowed result is returned only when _wizardPage is null; otherwise the
            // method returns null.
            if (_wizardPage == null)
                return bCanBeShowed;

            return null;
        }

        private bool CanBeShowed()
        {
            return true;
        }

        private void Code_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            // Back is the inverse of Next: when both fields pass Threshold, Next is enabled and
            // Back is disabled, and when either field fails, the reverse holds.
            Back_btn.IsEnabled = !(CandidateParser.Threshold(AuthenticationNumber_edt.Text) && CandidateParser.Threshold(ActivationCode_edt.Text));

            Next_btn.IsEnabled = CandidateParser.Threshold(AuthenticationNumber_edt.Text) && CandidateParser.Threshold(ActivationCode_edt.Text);
        }

        #endregion Methods 
    }
}
