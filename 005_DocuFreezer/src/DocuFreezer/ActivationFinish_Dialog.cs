/*
 * Last wizard page: it shows a thank-you message and closes when Finish is clicked. Nothing here
 * assigns nextDlg, so ShowAsWizardPage always returns null. The hiding ShowDialog sets the message
 * text and then shows the base dialog. ShowAsWizardPage calls that version, because `new` members
 * bind to the static type.
 */
using System.Windows;

namespace DocuFreezer
{
   /// <summary>
   /// Interaction logic for ActivationFinish_Dialog.xaml
   /// </summary>
   public partial class ActivationFinish_Dialog : Window, IWizard_Dialog
   {
      private IWizard_Dialog nextDlg;

      public IWizard_Dialog ShowAsWizardPage()
      {
         ShowDialog();
         return nextDlg;
      }

      public ActivationFinish_Dialog(Window owner)
      {
         Owner = owner;
         (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
         InitializeComponent();
      }

      private void Finish_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
      }

      new public bool? ShowDialog()
      {
         Text_txt.Text = "Thank You! We appreciate you taking the time to activate DocuFreezer software.";
         return base.ShowDialog();
      }
   }
}
