/*
 * First page of the activation wizard. Next closes it and stores either the automatic or the
 * manual activation page in nextDlg, and ShowAsWizardPage returns that page once ShowDialog ends.
 * If the window is closed without Next, it returns null.
 */
using System.Windows;

namespace DocuFreezer
{
   /// <summary>
   /// Interaction logic for ActivationWizard_StartPage.xaml
   /// </summary>
   public partial class ActivationWizard_StartPage : Window, IWizard_Dialog
   {
      private IWizard_Dialog nextDlg;

      public IWizard_Dialog ShowAsWizardPage()
      {
         ShowDialog();
         return nextDlg;
      }

      public ActivationWizard_StartPage(Window owner)
      {
         Owner = owner;
         (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
         InitializeComponent();
      }

      private void Next_btn_Click(object sender, RoutedEventArgs e)
      {
         Close();
         // next dialog remember, for later use 
         if (GetActivationCodeAutomatically_rbt.IsChecked != false)
            nextDlg = new ActivationAutomatically_Dialog(Owner);
         else
            nextDlg = new ActivationManually_Dialog(Owner);
      }
   }
}
