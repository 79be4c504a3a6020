/*
 * Asks what to do when the combined output file already exists: keep the name as is, write under a
 * unique new name, overwrite, or cancel. The caller sets FileName to the full target path and then
 * calls Execute. On load, the dialog shows the file name and its folder and previews the unique
 * name on the rename button. Each button stores its answer in Mode and closes with DialogResult
 * true, so callers decide by Mode and not by the return value.
 */
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;

namespace DocuFreezer.Shared
{
	/// <summary>
    /// Interaction logic for OverwriteCombinedFileDialog.xaml
	/// </summary>
    public partial class OverwriteCombinedFileDialog : Window
    {
        #region Internal types
        /// <summary>
        /// Values run 0 to 3 in order; Ask shares Close's value 3, so a stored "ask each time"
        /// setting and a cancelled dialog compare equal.
        /// </summary>
        public enum SPFILEMODE
        {
            SPFM_NAME_AS_IS,
            SPFM_RENAME,
            SPFM_OVERWRITE,
            Close,
            // The setting's value for asking each time.
            Ask = Close,
        }
        #endregion

        private MainWindow mainWindow;
        private string fileName;
        private SPFILEMODE mode;

		#region Properties
        public string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }
        /// <summary>
        /// Stays SPFM_NAME_AS_IS, the zero value, if the window is closed without a button while
        /// Execute returns false.
        /// </summary>
        public SPFILEMODE Mode
        {
            get { return mode; }
            private set { mode = value; }
        }
		#endregion

        public OverwriteCombinedFileDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);

			InitializeComponent();
			this.mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
		}

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_txt.Text = string.Format(T._("Combined file \"{0}\" already exists in the output folder\n\"{1}\".", "DocuFreezer.File_already_exists_in"), LongPath.GetFileName(FileName), LongPath.GetDirectoryName(FileName));
            // The preview is computed from the full path, then cut to its name, so it matches the
            // name that Func.MakeFilenameUnique returns for that path.
            string newFileName = LongPath.GetFileName(Func.MakeFilenameUnique(FileName));
            Rename_btn.Content = string.Format(T._("Create new file \"{0}\"", "DocuFreezer.Create_new_file"), newFileName);
		}

        public bool? Execute()
        {
			// Cleared on every show so a tick from a previous use of this instance does not carry
			// over.
			RememberChoice_cbx.IsChecked = false;
            return ShowDialog();
		}

        void NameAsIs_btn_Click(object sender, RoutedEventArgs e)
        {
            Mode = SPFILEMODE.SPFM_NAME_AS_IS;
			DialogResult = true;
			Close();
		}

        void Rename_btn_Click(object sender, RoutedEventArgs e)
        {
            Mode = SPFILEMODE.SPFM_RENAME;
			DialogResult = true;
			Close();
		}

        void Overwrite_btn_Click(object sender, RoutedEventArgs e)
        {
            Mode = SPFILEMODE.SPFM_OVERWRITE;
			DialogResult = true;
			Close();
		}

        /// <summary>
        /// Cancel reports Mode Close, which equals Ask, yet still returns DialogResult true.
        /// </summary>
        void Cancel_btn_Click(object sender, RoutedEventArgs e)
        {
            Mode = SPFILEMODE.Close;
			DialogResult = true;
			Close();
		}
	}
}
