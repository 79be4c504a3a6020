/*
 * Asks for the password of a protected file and reports how the user chose to continue. The caller
 * sets the file path with CompareRecord and the password with ConnectRecord, then opens the window
 * with InvokeRecord. Afterwards it reads the mode from CalcRecord and the file name from
 * DeleteRecord. ShowDialog returns true from OK or Skip and false from Try Again. The mode becomes
 * Close only through ConnectRecord with the checkbox ticked; Skip and Try Again both set Skip, and
 * OK leaves the mode as it was.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Exporters;
using Utils;

namespace System.Shared {
    
    
    /// <summary>
    /// PdfFilePasswordQuery_wnd
    /// </summary>
    public class ExporterIssuer : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        private Val m_Exporter;
        internal global::System.Windows.Controls.TextBlock Text_txt;
        internal global::Utils.Controls.PasswordEdit SrcPwd_edt;
        internal global::System.Windows.Controls.CheckBox SkipPasswordProtectedFiles_cbx;
        internal global::System.Windows.Controls.Button TryAgain_btn;
        private bool _contentLoaded = false;
        /// <summary>
        /// Defaults to Skip, the enum's zero value, until a setter runs.
        /// </summary>
        private ExporterIssuer.OrderPropertyComp m_SkipPasswordProtectedFiles;
        private string m_FilePath;
        private string m_SourcePath;

        /// <summary>
        /// Gets Password
        /// </summary>
        private string GetPassword() {
            return SrcPwd_edt.Password;
        }

        /// <summary>
        /// Sets Password
        /// </summary>
        public void ConnectRecord(string task) {
            SrcPwd_edt.Password = task;
            // The mode is taken from the checkbox when the password is set, not when the dialog
            // closes: ticked gives Close, unticked gives Skip.
            SetSkipPasswordProtectedFiles(SkipPasswordProtectedFiles_cbx.IsChecked.Value ? ExporterIssuer.OrderPropertyComp.Close : ExporterIssuer.OrderPropertyComp.Skip);
        }

        /// <summary>
        /// Gets SkipPasswordProtectedFiles
        /// </summary>
        public ExporterIssuer.OrderPropertyComp CalcRecord() {
            return m_SkipPasswordProtectedFiles;
        }

        /// <summary>
        /// Sets SkipPasswordProtectedFiles
        /// </summary>
        private void SetSkipPasswordProtectedFiles(ExporterIssuer.OrderPropertyComp setup) {
            m_SkipPasswordProtectedFiles = setup;
        }

        /// <summary>
        /// Gets FilePath
        /// </summary>
        public string DeleteRecord() {
            // Returns just the file-name part
            // of the source path.
            return m_FilePath == "" ? "" : Path.GetFileName(m_FilePath);
        }

        /// <summary>
        /// Sets FilePath
        /// </summary>
        public void CompareRecord(string file_path) {
            m_SourcePath = file_path;
            // The file path is kept as given.
            m_FilePath = m_SourcePath;
            // Try Again is disabled only when the path equals the simple name of this class's
            // assembly; any other path, an empty one included, enables it.
            TryAgain_btn.IsEnabled = m_SourcePath != GetType().Assembly.GetName().Name;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public ExporterIssuer() {
            this.InitializeComponent();
            // Layout is updated and focus moved to the password field right after the XAML loads,
            // so typing goes straight into the password box.
            Text_txt.UpdateLayout();
            SrcPwd_edt.Focus();
        }

        /// <summary>
        /// Event handler. Called when the Close button is clicked.
        /// </summary>
        private void OnOkClick(object sender, RoutedEventArgs e) {
            // OK returns true and keeps whatever mode was last set.
            DialogResult = true;
            Close();
        }

        public bool? InvokeRecord() {
            return ShowDialog();
        }

        /// <summary>
        /// Event handler. Called when the Close button is clicked.
        /// </summary>
        private void OnSkipClick(object sender, RoutedEventArgs e) {
            // Skip checks the box, sets the mode to Skip and returns true.
            SkipPasswordProtectedFiles_cbx.IsChecked = true;
            SetSkipPasswordProtectedFiles(ExporterIssuer.OrderPropertyComp.Skip);
            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Event handler. Called when the Try Again button is clicked.
        /// </summary>
        private void OnTryAgainClick(object sender, RoutedEventArgs e) {
            // Try Again resets the mode to Skip and returns false.
            SetSkipPasswordProtectedFiles(ExporterIssuer.OrderPropertyComp.Skip);
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// Event handler. Opens the file.
        /// </summary>
        private void OnFileLinkClick(object sender, RoutedEventArgs e) {
            // The stored full path is passed as given, not just the file name that DeleteRecord
            // returns.
            FileUtils.RunProgram(m_FilePath);
        }

        /// <summary>
        /// Enables or disables password save controls.
        /// </summary>
        private void OnPasswordChanged(object sender, TextChangedEventArgs e) {
            // An empty password unticks and locks the checkbox, so a checked state cannot outlive
            // the password. Otherwise the checkbox follows the password field's own enabled state.
            if (SrcPwd_edt.Password == "") {
                SkipPasswordProtectedFiles_cbx.IsChecked = false;
                SkipPasswordProtectedFiles_cbx.IsEnabled = false;
                return;
            }

            bool is_enabled = SrcPwd_edt.IsEnabled;
            SkipPasswordProtectedFiles_cbx.IsEnabled = is_enabled;
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/shared/wordpasswordquery.xaml", System.UriKind.Relative);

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
                    this.SrcPwd_edt = ((global::Utils.Controls.PasswordEdit)(target));
                    return;
                case 3:
                    this.SkipPasswordProtectedFiles_cbx = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 4:
                    this.TryAgain_btn = ((System.Windows.Controls.Button)(target));
                    break;
                default:
                    this._contentLoaded = true;
                    break;
            }
        }

        public enum OrderPropertyComp {
            Skip,
            Close,
        }
    }
}
