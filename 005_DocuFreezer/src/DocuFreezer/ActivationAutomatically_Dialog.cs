/*
 * Wizard page that fetches an activation key over the Internet and checks it. ShowAsWizardPage
 * blocks in ShowDialog and returns whatever page the last button handler stored in nextDlg; it
 * returns null if the window closed any other way. Window_Loaded disables navigation, shows
 * progress, and queues AfterWindowShown at ContextIdle so the window can paint before the download
 * starts. AfterWindowShown parses the server answer, validates the key, saves it, and moves on to
 * the finish page; on any failure it shows an error in Status_txt instead.
 */
using DocuFreezer.Utils;
using System;
using System.Windows;
using System.Windows.Media;
namespace DocuFreezer
{
   /// <summary>
   /// Interaction logic for ActivationAutomatically_Dialog.xaml
   /// </summary>
   public partial class ActivationAutomatically_Dialog : Window, IWizard_Dialog
   {
      private MainWindow mw;
      private IWizard_Dialog nextDlg;

      /// <summary>
      /// Returns null unless Next, Back, the manual-activation button or a successful fetch set
      /// nextDlg before the dialog closed.
      /// </summary>
      public IWizard_Dialog ShowAsWizardPage()
      {
         ShowDialog();
         return nextDlg;
      }

      public ActivationAutomatically_Dialog(Window owner)
      {
         this.Owner = owner;
         mw = Application.Current.MainWindow as MainWindow;

         (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
         InitializeComponent();
         Text_txt.Text = "Your Serial Number and Authentication Number are being sent to zenbeZo SIA" + 
                        " over the Internet for DocuFreezer activation. Please refer to Privacy Policy for more information.";
      }

      private void Next_btn_Click(object sender, RoutedEventArgs e)
      {
         GotoFinishDialog();
      }

      private void GotoFinishDialog()
      {
         Close();
         nextDlg = new ActivationFinish_Dialog(Owner);
      }

      private void GotoManuallyActivation_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
         nextDlg = new ActivationManually_Dialog(Owner);
      }

      private void Back_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
         nextDlg = new ActivationWizard_StartPage(Owner);
      }
      
      private void Window_Loaded(object sender, RoutedEventArgs e)
      {
         Status_txt.Text = "Receiving activation key...";

         // Back and Next are disabled here and nothing in this class turns them on again. After a
         // failed fetch, the manual-activation button is the only navigation left.
         Back_btn.IsEnabled = false;
         Next_btn.IsEnabled = false;

         Progress_prg.Value = 50;

         // Flushes pending UI work so the status text and the 50% progress value are shown before
         // the deferred fetch runs.
         Utils.Func.DoEvents();

         Dispatcher.BeginInvoke(new Action(() => AfterWindowShown()),
                                System.Windows.Threading.DispatcherPriority.ContextIdle,
                                null);
      }

      private void AfterWindowShown()
      {
         // Collapses the first two rows of the right panel to zero height, clears the status text,
         // and pumps events so the layout change is drawn.
         void HideProgress()
         {
            RightPanel_grd.RowDefinitions[0].Height = new GridLength(0);
            Status_txt.Text = "";
            RightPanel_grd.RowDefinitions[1].Height = new GridLength(0);
            Func.DoEvents();
         }

         void ShowAdvice_ActivateByWebForm()
         {
            Advice_txt.Text = "Please try to activate DocuFreezer again with the help of our web form.";
            ActivateByWebForm_grd.Visibility = Visibility.Visible;
         }

         string sAnswer;

         var wc = new WebClientEx();
         // A failed download hides the progress, offers the web-form advice and shows a connection
         // error, then stops without changing pages.
         if (!wc.GetFile(out sAnswer, mw.activation.GetUrl(), mw.GetUserAgent())) {
            HideProgress();
            ShowAdvice_ActivateByWebForm();
            ShowError("Activation failed. Please check your Internet connection.");
            return;
         }

         HideProgress();
         Activation.RC rc;

         // A successful answer starts with "OK" followed by the key. For example, "OKabc" leaves
         // "abc" for the check below.
         if (sAnswer.StartsWith("OK", StringComparison.Ordinal)) {
            // cut out first "OK";
            sAnswer = sAnswer.Substring(2, sAnswer.Length - 2);
         } 
         else {
            // show advice to activate with the web form
            ShowAdvice_ActivateByWebForm();

            // cut digits  "err1" "err2" ... "err8"
            if (!sAnswer.StartsWith("err", StringComparison.Ordinal)) {  // unknown error, counter answer
               ShowServerError(Activation.ServerRC.idErrUnknownErr);
               return;
            }
            else {
               int iErr;
               // Only the single character after "err" is parsed. "err3" gives 3, which is then
               // cast to ServerRC, while "err" alone or "errX" falls back to idErrUnknownErr.
               if (sAnswer.Length < 4 || !Int32.TryParse(sAnswer.Substring(3, 1), out iErr))
                  iErr = (int)Activation.ServerRC.idErrUnknownErr;
               ShowServerError((Activation.ServerRC)iErr);
               return;
            }
         }
         // The key is accepted only when Check returns ActivationDisabledForThisKey or
         // ActivationAlreadyDone. Every other result is reported as a bad serial.
         rc = mw.activation.Check(sAnswer, 6);

         if ((rc != Activation.RC.ActivationDisabledForThisKey) && (rc != Activation.RC.ActivationAlreadyDone)) {
            ShowError("Bad serial number.\nPlease contact our technical support.");
            return;
         }

         // The key is saved only after it has passed the check. If saving fails, the user stays on
         // this page with an error.
         if (!mw.activation.SaveActivationKey(sAnswer)) {
            ShowError("Error SaveActivationKey().\nPlease contact our technical support.");
            return;
         }

         GotoFinishDialog();
      }

      void ShowError(string err)
      {
         Status_txt.Foreground = Brushes.DarkRed;
         Status_txt.Text = err;
      }

      /// <summary>
      /// Turns the status text red and maps each known server code to a message. The
      /// payment-not-received case also replaces the web-form advice with a retry hint. Unlisted
      /// codes, including idErrUnknownErr, get the generic unknown-error text.
      /// </summary>
      void ShowServerError(Activation.ServerRC errcode)
      {
         Status_txt.Foreground = Brushes.DarkRed;
         switch (errcode)
         {
            case Activation.ServerRC.idErrSerialBlocked:
               Status_txt.Text = "DocuFreezer could not be activated because your serial number is not valid.";
               break;
            case Activation.ServerRC.idErrPaymentNotReceived:
               Status_txt.Text = "DocuFreezer could not be activated because the payment notification" +
                                 " for your serial number has not been received yet.";
               Advice_txt.Text = "Please try again in 30 minutes or try to activate DocuFreezer with" +
                                 " the help of our web form.";
               break;
            case Activation.ServerRC.idErrActLimitExceeded:
               Status_txt.Text = "DocuFreezer could not be activated because the activation limit" +
                                 " for your serial number has been exceeded.";
               break;
            case Activation.ServerRC.idErrUnexpInputDataFmt:
               Status_txt.Text = "DocuFreezer could not be activated because we could not" +
                                 " recognise your serial number.";
               break;
            case Activation.ServerRC.idErrUnexpDBErr:
               Status_txt.Text = "DocuFreezer could not be activated due to an unexpected database error.";
               break;
            default:
               Status_txt.Text = "DocuFreezer could not be activated due to an unknown server error.";
               break;
         }
      }
   }
}
