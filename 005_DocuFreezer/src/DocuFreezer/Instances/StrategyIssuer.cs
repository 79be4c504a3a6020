/*
 * Lists the .log and .csv files found in the folder returned by the file factory's GetDataFolder,
 * and shows the selected file in a large-file viewer, with actions to delete one file or all of
 * them. LoadFileList is the one place that rebuilds m_LogFiles from disk. The ListView shows a
 * projection of that same list, so a selected index in FileList is also an index into m_LogFiles.
 * Each delete that runs goes through the file factory and then calls LoadFileList, which also
 * clears the viewer. InitializeComponent must run before the first LoadFileList, because that
 * method writes to the connected controls.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Factories;

namespace DocuFreezer.Instances {
    
    
    /// <summary>
    /// LogFileViewer_wnd
    /// </summary>
    public class StrategyIssuer : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        
        private readonly global::System.Exporters.Val m_Exporter;
        
        private readonly global::System.Collections.Generic.List<global::System.Factories.VisitorIssuer> m_LogFiles = new global::System.Collections.Generic.List<global::System.Factories.VisitorIssuer>();
        
        internal global::System.Windows.Controls.ListView FileList;
        
        internal global::Utils.Controls.LargeFileViewerControl LogContent_viewer;
        
        internal global::System.Windows.Controls.Button Ok_btn;

        private bool m_Flag = false;

        private bool _contentLoaded = false;

        /// <summary>
        /// The getter always returns true and the setter discards its value, so LoadFileList always
        /// takes the first branch of its folder choice.
        /// </summary>
        public bool ExportSettingsToo {
            get {
                return true;
            }
            set {
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public StrategyIssuer() {
            this.InitializeComponent();
            LoadFileList();
            // With zero or one file nothing is preselected. With three files, for example, index 2
            // is selected: the last .csv entry if any .csv exists, since .log files are listed
            // first.
            if (m_LogFiles.Count < 2)
                return;
            FileList.SelectedIndex = m_LogFiles.Count - 1;
        }

        /// <summary>
        /// Event handler. Called when the OK button is clicked.
        /// </summary>
        private void OnOkClick(object sender, RoutedEventArgs e) {
            Close();
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/instances/loadersaver.xaml", System.UriKind.Relative);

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
                    this.FileList = ((System.Windows.Controls.ListView)(target));
                    return;
                case 2:
                    this.LogContent_viewer = ((global::Utils.Controls.LargeFileViewerControl)(target));
                    return;
                case 3:
                    this.Ok_btn = ((System.Windows.Controls.Button)(target));
                    return;
            }
            this._contentLoaded = true;
        }

        private void CloseWindow() => Close();

        private void OnDeleteClick(object sender, RoutedEventArgs e) {
            // Both bounds are checked because SelectedIndex is -1 when nothing is selected. The
            // index is valid for m_LogFiles because the list and the view hold the same entries in
            // the same order.
            if (FileList.SelectedIndex < 0 || FileList.SelectedIndex >= m_LogFiles.Count)
                return;
            MainModuleProgram.GetFileFactory().Delete(m_LogFiles[FileList.SelectedIndex].LogFilePath);
            m_Exporter?.AddSaveTime();
            LoadFileList();
        }

        private void OnDeleteAllClick(object sender, RoutedEventArgs e) {
            m_Exporter?.AddSaveTime();
            for (int i = m_LogFiles.Count - 1; i >= 0; --i) {
                // Remove from the end to minimize slowness.
                MainModuleProgram.GetFileFactory().Delete(m_LogFiles[i].LogFilePath);
            }
            LoadFileList();
        }

        private void OnFileListSelectionChanged(object sender, SelectionChangedEventArgs e) {
            // Out of range covers the -1 that WPF reports when the selection is cleared, such as
            // after ItemsSource is reassigned; the viewer is then emptied.
            if (FileList.SelectedIndex < 0 || FileList.SelectedIndex >= FileList.Items.Count) {
                LogContent_viewer.FilePath = "";
                return;
            }
            LogContent_viewer.FilePath = m_LogFiles[FileList.SelectedIndex].LogFilePath;
        }

        private void LoadFileList() {
            // Entries are appended in two passes, all .log files first and then all .csv files,
            // which fixes the order that indices refer to. A missing folder yields an empty list
            // rather than an error.
            m_LogFiles.Clear();
            DirectoryInfo info = new(MainModuleProgram.GetFileFactory()
                         .GetDataFolder(ExportSettingsToo ? "" : "Logs"));
            if (info.Exists) {
                foreach (FileInfo file_info in info.GetFiles("*.log")) {
                    m_LogFiles.Add(new VisitorIssuer { LogFilePath = file_info.FullName });
                }
                foreach (FileInfo file_info in info.GetFiles("*.csv")) {
                    m_LogFiles.Add(new VisitorIssuer { LogFilePath = file_info.FullName });
                }
            }
            // A new projection is assigned on every load because List<T> raises no change
            // notifications; reassigning makes the ListView enumerate the refreshed entries.
            FileList.ItemsSource = m_LogFiles.Select(option => option.LogFilePath);
            LogContent_viewer.FilePath = "";
            // OK becomes the default button only when there are no files, so Enter activates it
            // only in that case.
            Ok_btn.IsDefault = m_LogFiles.Count == 0;
        }
    }
}
