/*
 * Asks how to handle a password-protected input file: skip it, close, or try again with a typed
 * password. The caller sets FileName, calls Execute, and reads Choice and, after TryAgain,
 * Password. Execute preloads the checkbox from the main window's skipPasswordProtectedFiles flag.
 * Each button writes the checkbox back to that flag and closes with DialogResult true. Closing the
 * window without a button returns false and leaves Choice at Skip, its zero value.
 */
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;

namespace DocuFreezer.Visitors
{
    /// <summary>
    /// Interaction logic for FilePasswordProtectedDialog.xaml
    /// </summary>
    public partial class FilePasswordProtectedDialog : Window
    {
        public enum UserChoice
        {
            Skip,
            Close,
            TryAgain,
        }
        private MainWindow mainWindow;
        private string fileName;
        private UserChoice choice;
        private string password;

        #region Properties
        /// <summary>
        /// The getter is private because only Window_Loaded reads it, to build the message.
        /// </summary>
        public string FileName
        {
            private get { return fileName; }
            set { fileName = value; }
        }
        public UserChoice Choice
        {
            get { return choice; }
            private set { choice = value; }
        }
        /// <summary>
        /// Only TryAgain_btn_Click writes it; after Skip or Close it keeps whatever value the
        /// caller set before.
        /// </summary>
        public string Password
        {
            get { return password; }
            set { password = value; }
        }
        #endregion

        public FilePasswordProtectedDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();          
            this.mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
        }

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_txt.Text = string.Format(T._("Unable to open a password protected file:\n\"{0}\".", "DocuFreezer.Unable_to_open_a_password"), FileName);
        }

        public bool? Execute()
        {
            // Restores the user's earlier skip preference; a null mainWindow makes this throw.
            SkipPasswordProtectedFiles_cbx.IsChecked = mainWindow.skipPasswordProtectedFiles;
            return ShowDialog();
        }

        void Skip_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = UserChoice.Skip;
            mainWindow.skipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }

        void Close_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = UserChoice.Close;
            mainWindow.skipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }

        void TryAgain_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = UserChoice.TryAgain;
            // The typed text is copied only on TryAgain, so the caller reads Password only when
            // Choice is TryAgain.
            Password = SrcPwd_edt.Text;
            mainWindow.skipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }

        void SrcPwd_edt_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Runs on each edit, so TryAgain is enabled only while the box holds text and is
            // disabled again once it is cleared.
            TryAgain_btn.IsEnabled = !SrcPwd_edt.Text.IsNullOrEmpty();
        }
    }
}
