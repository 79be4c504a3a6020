/*
 * Asks the user what to do about a file: pick a replacement through an open-file dialog, tick a
 * box to skip it, or cancel. The caller sets the current path with StartRecord and opens the
 * window with CheckRecord. Afterwards it reads PrintRecord for the chosen mode and FillRecord for
 * the path. CheckRecord derives the mode from the checkbox after the dialog closes, so each
 * closing handler first settles the checkbox. Finding a file or cancelling unchecks it, giving
 * Skip; the skip checkbox leaves it checked, giving Close and an empty path from FillRecord.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System.IO;
using System.Windows;
using Microsoft.Win32;
using System.Exporters;

namespace DocuFreezer.Listeners {
    
    
    /// <summary>
    /// EmbeddedWordPasswordHandler_wnd
    /// </summary>
    public class ObserverProcessListener : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        private Val m_Exporter;
        internal global::System.Windows.Controls.TextBlock Text_txt;
        internal global::System.Windows.Controls.Button FindFile_btn;
        internal global::System.Windows.Controls.CheckBox SkipMissingFiles_cbx;
        private bool _contentLoaded = false;
        private string m_FilePath;
        /// <summary>
        /// Starts as Skip, the enum's zero value, until StartRecord or CheckRecord sets it.
        /// </summary>
        private ListStructAttribute m_SkipMissingFiles;

        /// <summary>
        /// Gets FilePath
        /// </summary>
        public string FillRecord() {
            // In Close mode an empty string is returned, even though m_FilePath still holds the
            // path.
            return m_SkipMissingFiles == ListStructAttribute.Close ? "" : m_FilePath;
        }

        /// <summary>
        /// Sets FilePath
        /// </summary>
        public void StartRecord(string file_path) {
            m_FilePath = file_path;
            // Setting a new path always resets the mode to Skip.
            m_SkipMissingFiles = ListStructAttribute.Skip;
        }

        /// <summary>
        /// Gets SkipMissingFiles
        /// </summary>
        public ListStructAttribute PrintRecord() {
            return m_SkipMissingFiles;
        }

        /// <summary>
        /// Sets SkipMissingFiles
        /// </summary>
        private void SetSkipMissingFiles(ListStructAttribute value) {
            m_SkipMissingFiles = value;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ObserverProcessListener() {
            this.InitializeComponent();
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/listeners/wordpasswordhandler.xaml", System.UriKind.Relative);

            global::System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Connect
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target) {
            switch (connectionId) {
                case 1:
                    this.Text_txt = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 2:
                    this.FindFile_btn = ((System.Windows.Controls.Button)(target));
                    break;
                case 3:
                    this.SkipMissingFiles_cbx = ((System.Windows.Controls.CheckBox)(target));
                    break;
                default:
                    this._contentLoaded = true;
                    break;
            }
        }

        private void OnFindFileClick(object sender, RoutedEventArgs e) {
            // The dialog opens in the folder of the current path with its file name prefilled.
            FileInfo info = new(FillRecord());
            OpenFileDialog file_dialog = new() {
                InitialDirectory = info.DirectoryName,
                FileName = info.Name,
                Title = MainModuleProgram.Message_ts.Select_file_title,
                AddExtension = true,
                Filter = MainModuleProgram.Message_ts.Pdf_file_filter,
            };
            // The window stays open if the dialog is cancelled or the chosen file does not exist.
            // On success the checkbox is cleared first, so CheckRecord later reads Skip; then the
            // new path is stored and the dialog returns true.
            if (file_dialog.ShowDialog() == true &&
                File.Exists(file_dialog.FileName)) {
                SkipMissingFiles_cbx.IsChecked = false;
                StartRecord(file_dialog.FileName);
                DialogResult = true;
                Close();
            }
        }

        public bool? CheckRecord() {
            bool? temp = ShowDialog();
            // The checkbox is read only after ShowDialog returns, so the state left by the closing
            // handler decides the mode: checked gives Close, unchecked gives Skip.
            SetSkipMissingFiles(SkipMissingFiles_cbx.IsChecked.Value ? ListStructAttribute.Close : ListStructAttribute.Skip);
            return temp;
        }

        private void OnCancelClick(object sender, RoutedEventArgs e) {
            SkipMissingFiles_cbx.IsChecked = false;
            DialogResult = false;
            Close();
        }

        private void OnSkipMissingFilesClick(object sender, RoutedEventArgs e) {
            // Unticking the box does nothing. Ticking it closes at once with false and leaves the
            // box checked, so the mode becomes Close.
            if (SkipMissingFiles_cbx.IsChecked != true)
                return;
            DialogResult = false;
            Close();
        }

        private void OnCloseClick(object sender, RoutedEventArgs e) {
            SkipMissingFiles_cbx.IsChecked = false;
            DialogResult = false;
            Close();
        }

        public enum ListStructAttribute {
            Skip,
            Close,
        }
    }
}
