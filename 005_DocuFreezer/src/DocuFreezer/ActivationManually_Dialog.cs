/*
 * Wizard page for manual activation. It shows the serial and authentication numbers, and its link
 * opens a web page with both numbers added as query parameters. The user then types the returned
 * activation code. Next stays enabled only while KeyIsValid accepts the typed code: the hiding
 * ShowDialog sets this before the window opens, and TextChanged updates it on every edit. Next
 * saves the code and moves on to the finish page, and Back returns to the start page.
 */
using System;
using System.Windows;

namespace DocuFreezer
{
   /// <summary>
   /// Interaction logic for ActivationManually_Dialog.xaml
   /// </summary>
   public partial class ActivationManually_Dialog : Window, IWizard_Dialog
   {
      private MainWindow mw;
      private IWizard_Dialog nextDlg;

      public IWizard_Dialog ShowAsWizardPage()
      {
         ShowDialog();
         return nextDlg;
      }

      public ActivationManually_Dialog(Window owner)
      {
         Owner = owner;
         mw = Application.Current.MainWindow as MainWindow;

         (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
         InitializeComponent();
         Text_txt.Text = string.Format("Please take following steps in order to activate {0} {1}.{2} installed on this computer for user \"{3}\":",
               "DocuFreezer", 3, 0, Environment.UserName);
      }

      private void Window_Loaded(object sender, RoutedEventArgs e)
      {
         // Fills the fields that the link handler later reads, so the URL carries whatever is in
         // these boxes when the link is clicked.
         SerialNumber_edt.Text = mw.activation.GetSerial(6);
         AuthenticationNumber_edt.Text = mw.activation.GetAuthID();
      }

      private void Next_btn_Click(object sender, RoutedEventArgs e)
      {
         // The code is checked again here even though Next is only enabled for a valid code.
         if (!KeyIsValid()) {
            StyledMessageBox.Show("Activation Code is not correct.\nPlease try again or contact support service.",
               "", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            return;
         }
         if (!mw.activation.SaveActivationKey(ActivationCode_edt.Text)) {
            StyledMessageBox.Show("Activation error: SaveActivationKey().", "",
               MessageBoxButton.OK, MessageBoxImage.Asterisk);
            return;
         }
         Close();
         nextDlg = new ActivationFinish_Dialog(Owner);
      }

      private void Back_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
         nextDlg = new ActivationWizard_StartPage(Owner);
      }

      private void OnActivationLinkClick(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
      {
         // For a link URI U, the browser opens "U?RegKey=<serial>&AuthID=<auth>" using the current
         // text of both boxes.
         System.Diagnostics.Process.Start(e.Uri.ToString() +
            "?RegKey=" + SerialNumber_edt.Text + "&AuthID=" + AuthenticationNumber_edt.Text);
      }

      new public bool? ShowDialog()
      {
         Next_btn.IsEnabled = KeyIsValid();
         return base.ShowDialog();
      }

      /// <summary>
      /// Uses the same acceptance rule as the automatic page: only ActivationDisabledForThisKey or
      /// ActivationAlreadyDone from Check count as valid.
      /// </summary>
      private bool KeyIsValid()
      {
         var rc = mw.activation.Check(ActivationCode_edt.Text, 6);
         return ((rc == Utils.Activation.RC.ActivationDisabledForThisKey) || (rc == Utils.Activation.RC.ActivationAlreadyDone));
      }

      private void ActivationCode_edt_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
      {
         Next_btn.IsEnabled = KeyIsValid();
      }

   }
}
