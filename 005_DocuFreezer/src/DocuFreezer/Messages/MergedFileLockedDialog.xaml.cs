/*
 * Tells the user that the combined output file cannot be written and offers to retry or cancel.
 * The caller sets FileName, calls Execute, and then reads Retry. Both buttons close with
 * DialogResult true, so Retry is the only result that separates them.
 */
using System.Windows;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;
using Utils;
using Utils.Localization;
using Utils.Styles;

namespace DocuFreezer.Messages
{
	public partial class MergedFileLockedDialog : Window
	{
        private MainWindow mainWindow;
        private string fileName;
        private bool retry;

		#region Properties
        public string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }
        /// <summary>
        /// False unless the Retry button was pressed, which covers Cancel and closing the window.
        /// </summary>
        public bool Retry
        {
            get { return this.retry; }
            private set { this.retry = value; }
        }
		#endregion

        public MergedFileLockedDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();			
            this.mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
		}

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_txt.Text = string.Format(T._("Unable to write to file:\n\"{0}\".", "DocuFreezer.Unable_to_write_to_file"), FileName);
		}

        public bool? Execute()
        {
            return ShowDialog();
		}

        void Retry_btn_Click(object sender, RoutedEventArgs e)
        {
            Retry = true;
			DialogResult = true;
			Close();
		}

        /// <summary>
        /// Returns the same DialogResult as Retry; only the unchanged Retry value marks this as a
        /// cancel.
        /// </summary>
        void Cancel_btn_Click(object sender, RoutedEventArgs e)
        {
			DialogResult = true;
			Close();
		}
	}
}
