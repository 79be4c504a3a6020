/*
 * A file-picking dialog window that shows the text and raw bytes of the file selected in its list,
 * and reports OK or Cancel to its caller through DialogResult. AddFilesAsync runs AddFiles on a
 * new STA thread. AddFiles opens a multi-select file dialog, collects the chosen paths in a local
 * FilesInfo, and appends them to the global DocuFreezerGlobal.LogFilesContainerSingleton only when
 * at least one path was chosen. Changing the selection enables OK and loads the chosen FileContent
 * into the text and hex views.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using DocuFreezer.Polices;
using DocuFreezer.Dictionaries;
using Utils;

namespace DocuFreezer.Containers
{
    /// <summary>
    /// Interaction logic for ContainerNotation.xaml
    /// </summary>
    public partial class Prototype : Window
    {
        private DocuFreezer.Polices.Server _Reponse;

        private List<WrapperPublisherDic> _Queue;

        private bool expression;

        private bool strategy;

        #region Constructors (1) 

        public Prototype()
        {
            InitializeComponent();
        }

        #endregion Constructors 

        #region Properties (1) 

        public bool ExportSettingsToo { get; set; }

        #endregion Properties 

        #region Methods (6) 

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the modal window, and ShowDialog returns false to the
            // caller.
            DialogResult = false;
        }

        private void AddFilesAsync()
        {
            var thread = new Thread(new ThreadStart(AddFiles));
            // The file dialog is a COM-based UI component and needs a single-threaded apartment,
            // so the thread must be set to STA before Start.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void Clear_Click(object sender, RoutedEventArgs e)
        {
            // Only the list's items are removed; paths already added to the global container stay
            // there.
            FileList.Items.Clear();
        }

        private void FileList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // OK is enabled only when the event comes from a ListView that has a selection;
            // SelectedIndex is -1 when nothing is selected.
            Ok_btn.IsEnabled = e.Source is ListView ? ((ListView)sender).SelectedIndex > -1 : false;

            // Only the first newly selected item is shown; an item that is not a FileContent
            // yields null and leaves both views unchanged.
            FileContent selfile = e.AddedItems.Count > 0 ? e.AddedItems[0] as FileContent : null;
            if (selfile != null)
            {
                LogContent_txt.Text = selfile.FileFlatText;
                // The hex view reads the selected file's bytes through a provider built from its
                // path.
                LogContent_hex.ByteProvider = new FileByteProvider(selfile.FilePath);
            }
        }

        private void AddFiles()
        {
            // Create OpenFileDialog
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();

            // Set filter for file extension and default file extension
            dlg.DefaultExt = ".txt";
            dlg.Filter = "";
            dlg.Multiselect = true;

            // Paths are gathered locally so the global container gets them in a single AddRange
            // call.
            FilesInfo logFilesContainer = new FilesInfo();

            // Display OpenFileDialog by calling ShowDialog method
            Nullable<bool> result = dlg.ShowDialog();

            // Get the selected file name and display in a TextBox
            if (result == true)
            {
                // Open document
                foreach (string logFilePath in dlg.FileNames)
                {
                    logFilesContainer.Add(logFilePath);
                }
            }

            // A cancelled dialog or an empty selection leaves the container empty, so the global
            // list is not touched.
            if (logFilesContainer.Count > 0)
                DocuFreezerGlobal.LogFilesContainerSingleton.AddRange(logFilesContainer);
        }
        #endregion Methods 
    }
}
