/*
 * Asks the user what to do about a file that cannot be found: skip it, close, or pick a
 * replacement with an open-file dialog. The caller sets FileName and then calls Execute. Execute
 * preloads the checkbox from the main window's skipMissingFiles flag and shows the dialog modally.
 * Each button records Choice, writes the checkbox back to that flag and closes with DialogResult
 * true. After Replace, FileName holds the newly picked path instead of the missing one.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Utils;
using Utils.Localization;
using Utils.Styles;
using DocuFreezer.Expressions;
using DocuFreezer.Mocks;

namespace DocuFreezer.Dictionaries
{
    /// <summary>
    /// Interaction logic for FileNotFoundDialog.xaml
    /// </summary>
    public partial class FileNotFoundDialog : Window
    {
        private MainWindow mainWindow;
        private string fileName;
        private UserChoice choice;

        public enum UserChoice
        {
            Skip,
            Close,
            Replace,
        }

        #region Properties
        /// <summary>
        /// Set before Execute, because Window_Loaded formats it into the message;
        /// FindFile_btn_Click overwrites it with the picked replacement.
        /// </summary>
        public string FileName
        {
            get { return fileName; }
            set { fileName = value; }
        }
        /// <summary>
        /// Starts as Skip, the enum's zero value, so closing the window without a button leaves
        /// Skip here while Execute returns false.
        /// </summary>
        public UserChoice Choice
        {
            get { return choice; }
            private set { choice = value; }
        }
        #endregion

        /// <summary>
        /// The main window is read as MainWindow; every button handler writes back through it, so a
        /// main window of another type makes them throw.
        /// </summary>
        public FileNotFoundDialog()
        {
            (Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();          
            this.mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
        }

        /// <summary>
        /// Loaded fires only once ShowDialog runs, so FileName is read at display time, not at
        /// construction.
        /// </summary>
        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_txt.Text = string.Format(T._("Unable to find the file:\n\"{0}\".", "DocuFreezer.File_Not_Found"), FileName);
        }

        /// <summary>
        /// Seeds the checkbox from the shared flag so the user's earlier answer shows again; a null
        /// mainWindow makes this throw.
        /// </summary>
        public bool? Execute()
        {
            SkipMissingFiles_cbx.IsChecked = mainWindow.skipMissingFiles;
            return ShowDialog();
        }

        void Skip_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = UserChoice.Skip;
            // IsChecked is a bool?, so an indeterminate box counts as not skipping.
            mainWindow.skipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }

        void Close_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = UserChoice.Close;
            mainWindow.skipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }

        void FindFile_btn_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.OpenFileDialog {Title = T._("Add file", "DocuFreezer.Add_File")};
            // Opens the picker in the missing file's folder only if that folder still exists;
            // otherwise the picker keeps its own default start folder.
            var dir = LongPath.GetDirectoryName(FileName);
            if (Func.FolderExists(dir))
            {
                dlg.InitialDirectory = dir;
            }
            var result = dlg.ShowDialog();
            // Cancelling the picker returns here, leaving this dialog open with Choice, FileName
            // and the flag unchanged, so the user can still choose Skip or Close.
            if (result == false)
                return;
            
            Choice = UserChoice.Replace;
            FileName = dlg.FileName;
            mainWindow.skipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;
            DialogResult = true;
            Close();
        }
    }
}
