using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Threading;
using DocuFreezer.Annotations;
using DocuFreezer.Attributes;
using DocuFreezer.Configurations;
using DocuFreezer.Database;
using DocuFreezer.Dictionaries;
using DocuFreezer.Lists;
using DocuFreezer.Mocks;
using DocuFreezer.Pages;
using DocuFreezer.Shared;
using DocuFreezer.Structs;
using DocuFreezer.Visitors;
using DocuFreezer.Wrappers;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using WindowsHelper = Utils.Win32;

namespace DocuFreezer.Expressions
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Every column with the width it had in XAML, keyed by header Tag. The ColumnsOrder getter
        /// fills it once, so a column that is hidden later can still be found and re-added.
        /// </summary>
        private Dictionary<string, Tuple<GridViewColumn, double>> allColumns = new Dictionary<string, Tuple<GridViewColumn, double>>();
        /// <summary>
        /// Drag gesture state. FileList_PreviewMouseLeftButtonDown sets Leading on a press over a list item. FileList_PreviewMouseLeftButtonUp and
        /// the end of StartDrag set it back to Start.
        /// </summary>
        private DragState dragState = DragState.Start;
        internal InstanceExceptionWrapper activation = new InstanceExceptionWrapper("DocuFreezer",
                                                                                    4,
                                                                                    0,
                                                                                    (Application.Current as App).installation.PopModel());

        internal App app = Application.Current as App;
        /// <summary>
        /// The list bound to FileList. AddItem treats an Add that leaves the count unchanged as a
        /// duplicate, so the comparer passed here decides what counts as the same file.
        /// </summary>
        internal ObservableUniqueCollection<FileListItem> fileItems = new ObservableUniqueCollection<FileListItem>(new FileListItemComparer());
        
        #region data

        /// <summary>
        /// Gates the success summary after a run with no failed files.
        /// </summary>
        internal bool showConvertedInfoDialog = true;

        /// <summary>
        /// Must be true for a "remove converted" answer from the summary dialog to take effect.
        /// </summary>
        public bool removeConvertedItemsFromTheList = true;

        /// <summary>
        /// Update-check switch, saved as CheckForUpdates.
        /// </summary>
        internal bool checkForUpdates = true;


        /// <summary>
        /// Whether closing asks to save the list. It is cleared when the user ticks "remember my
        /// choice".
        /// </summary>
        internal bool showRestoreLastSessionDialog = true;

        /// <summary>
        /// Remembered answer when a combined output file already exists. Close means ask every
        /// time.
        /// </summary>
        internal OverwriteCombinedFileDialog.SPFILEMODE overwriteCombinedFileDialogResult = OverwriteCombinedFileDialog.SPFILEMODE.Close;

        /// <summary>
        /// Files handed to the post-convert action. postConvertAction names that action and is empty when
        /// there is none.
        /// </summary>
        internal List<string> postConvertFiles = new List<string>();
        internal string postConvertAction = "";

        /// <summary>
        /// Folder for files dropped from mail clients. ExpandFolderMacros expands the macros in it.
        /// </summary>
        internal string downloadsFolder = "%USERPROFILE%\\Downloads\\%APPNAME%";

        /// <summary>
        /// Filename masks that make AddItem refuse a file whatever else matches.
        /// </summary>
        public List<string> skipFilesMask = new List<string>();

        internal FileType outFileType = FileType.Pdf;
        /// <summary>
        /// ';'-separated masks for "Add folder". "*.*" accepts every file.
        /// </summary>
        private string customFileTypesFilter = "*.*";


        internal DocuFreezerConverter converter = new DocuFreezerConverter
        {
            useABC = false,
            useOCR = true
        };

        internal DocuFreezerLogger log = new DocuFreezerLogger("DocuFreezer");
        internal DocuFreezerSettings appSettings = new DocuFreezerSettings((Application.Current as App).installation.SettingsForAllUsers());

        /// <summary>
        /// Layout code from GetLayoutCode: -1 unknown, 0 normal, 1 compact. It starts at -1, so the
        /// first SizeChanged always applies a layout.
        /// </summary>
        private int layoutCode = -1;

        #endregion

        /// <summary>
        /// Cached filter of the "Add files" dialog
        /// </summary>

        private string addFilesFilter = "";

        public MainWindow()
        {
            app.SetWindowStyle(this, WindowChrome_Style.WindowKind.MainWindow);

            // The chrome help button and system-menu item 1027 both open the About dialog through
            // ShowAbout.
            WindowChrome_Style.Instance.OnHelpClick += ShowAbout;

            InitializeComponent();
        }

        /// <summary>
        /// Loaded handler. The converter link and the logger are set up before settings are
        /// restored, because LoadUserSettings reloads converter settings. Licence, last list and update
        /// check are deferred to RunDeferredStartup at ContextIdle.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            appSettings.LoadGeneralSettings(converter);

            // Initialize logger
            converter.Setup("DocuFreezer", log, false);
            converter.EditOperSettings = appSettings;

            StopService();


            // Add hook for the system menu commands
            nint windowHandle = this.GetWindowHandle();
            // The HwndSource exists only once the window has a handle, so the hook is added here
            // and not in the constructor.
            HwndSource hWindowSource = HwndSource.FromHwnd(windowHandle);
            hWindowSource.AddHook(WndProc);

            // Restore program settings
            LoadUserSettings();


            // Create log file
            string filepath;
            // Without a log file the path is shown and FatalExit ends the process. Nothing after
            // this line runs in that case.
            if (!log.OpenLog(out filepath))
            {
                RichMsgBox.Show(T._("Can't create log file\n\n") + filepath,
                                T._("Alert"),
                                RichMsgBox.ButtonKind.OK,
                                MessageBoxImage.Error);
                FatalExit("dummy");
            }


            app.log = log;


            SelectDocumentType_cbx.Setup();

            // Extra system-menu entries. IDs 1024 to 1027 must match the cases in WndProc.
            // 0x0800 adds a separator line.
            nint hSysMenu = NativeMethods.GetSystemMenu(windowHandle, false);
            NativeMethods.AppendMenu(hSysMenu, 0x0800 /* MF_SEPARATOR */, 0, String.Empty);
            NativeMethods.AppendMenu(hSysMenu, 0 /* MF_ENABLED */, 1024,
                                     T._("Edit ini settings…\tCtrl+Alt+i"));
            NativeMethods.AppendMenu(hSysMenu, 0 /* MF_ENABLED */, 1025,
                                     T._("Edit low-level settings…\tCtrl+Alt+s"));
            NativeMethods.AppendMenu(hSysMenu, 0 /* MF_ENABLED */, 1026,
                                     T._("View log…\tCtrl+Alt+L"));
            NativeMethods.AppendMenu(hSysMenu, 0 /* MF_ENABLED */, 1027,
                                     T._("About…"));


            HideFeaturedProduct();


            // ContextIdle lets layout and first rendering finish before DeferredStartup opens any
            // dialog.
            Dispatcher.BeginInvoke(new Action(RunDeferredStartup), DispatcherPriority.ContextIdle);

        }

        /// <summary>
        /// Deferred start-up. The licence is checked before the last list is restored, and
        /// DisableService runs after InitStatus so the caption shows the result.
        /// </summary>
        private void DeferredStartup()
        {
            // Status bar text and button enable states are computed from the state, so it is
            // brought to Idle first.
            if (GetWorkState() != WorkState.Idle) SetWorkState(WorkState.Idle);

            RefreshBindings();


            // Check license
            InitStatus();
            // Check license later too, after DLL upadte
            DisableService();


            // Restore last session - if set in INI
            LoadLastSession();


            // Check for updates
            if (IsUpdateCheckDue()) Application.Current.Dispatcher.BeginInvoke(new Action(RunUpdateCheck), DispatcherPriority.ContextIdle);


            // Mark application as Ready to work
            log.LogUserAction("Waiting for work");
        }

        /// <summary>
        /// Window procedure hook. It always returns zero. Setting handled is what keeps a command
        /// from reaching default processing.
        /// </summary>
        private nint WndProc(nint hwnd, int msg, nint wParam, nint lParam, ref bool handled)
        {
            if (msg == 0x0112) // WM_SYSCOMMAND
            {
                switch ((int) wParam)
                {
                    // The usual keyboard move is replaced by putting the cursor at the caption
                    // centre. Example: Width 900 gives window point (450, 16), which is converted
                    // to screen coordinates.
                    case 0xF010: // SC_MOVE
                        // Put mouse cursor in the middle of the window caption
                        Point titleLocation = PointToScreen(new Point(Width / 2, 16));
                        NativeMethods.SetCursorPos((int) titleLocation.X, (int) titleLocation.Y);
                        // Marked handled so the default move loop does not start.
                        handled = true;
                        break;

                    // Commands appended to the system menu in Window_Loaded.
                    case 1024:
                        WindowCommands.EditIniFile_Command.Execute(null, null);
                        handled = true;
                        break;

                    case 1025:
                        WindowCommands.EditLowLevelSettings_Command.Execute(null, null);
                        handled = true;
                        break;

                    case 1026:
                        WindowCommands.ViewLog_Command.Execute(null, null);
                        handled = true;
                        break;

                    case 1027:
                        ShowAbout(null, null);
                        handled = true;
                        break;
                }
            }

            return IntPtr.Zero;
        }

        #region ThreadJob

        /// <summary>
        /// Used when the window is closed during a conversion. A timer waits until the converter is
        /// no longer busy, then closes the window.
        /// </summary>
        private void CloseWhenConverterIdle()
        {
            // 50 ticks is 5 microseconds. The ApplicationIdle priority is what spaces the
            // callbacks.
            closeTimer = new DispatcherTimer(TimeSpan.FromTicks(50), DispatcherPriority.ApplicationIdle,
                                         CloseTimer_Tick, Application.Current.Dispatcher);
            closeTimer.Start();
        }

        private void CloseTimer_Tick(object sender, EventArgs e)
        {
            if (converter.Busy)
            {
                closeTimer.Start();
                return;
            }

            closeTimer.Stop();
            // Close re-enters Window_Closing. The state is now Terminated, not Running, so the
            // settings save and cleanup steps run.
            Close();
        }

        /// <summary>
        /// Closing handler. Steps run in this order: save-list prompt, running check, temp-file
        /// cleanup, settings save, converter cleanup, and closing the log last so every earlier
        /// step can still log.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Asked only while prompting is on and the list has items.
            if (showRestoreLastSessionDialog &&
                !((IEnumerable<FileListItem>) fileItems).IsEmpty())
            {
                bool rememberChoice = false;

                switch (RichMsgBox.Show(T._("Remember my choice and do not show this dialog again"),
                                        ref rememberChoice,
                                        String.Format(T._("Save current list of documents to be loaded again in the next session of {0}?"), "DocuFreezer"),
                                        T._("Confirm"),
                                        RichMsgBox.ButtonKind.NoYesCancel,
                                        MessageBoxImage.Question))
                {
                        //
                        // If user decides not to save list, then deactivate saving of list
                        //
                    case RichMsgBox.Result.No:
                        restoreLastSession = false;
                        // rememberChoice is the "remember" checkbox. Ticking it turns the prompt off;
                        // restoreLastSession keeps the answer.
                        showRestoreLastSessionDialog = !rememberChoice; // inverse logic
                        break;

                        //
                        // If user decides to save list, then activate saving of list
                        //
                    case RichMsgBox.Result.Yes:
                        restoreLastSession = true;
                        showRestoreLastSessionDialog = !rememberChoice;
                        break;

                        //
                        // Do nothing, only cancel terminaion
                        //
                    case RichMsgBox.Result.Cancel:
                        // Cancel aborts the close and changes nothing.
                        e.Cancel = true;
                        return;
                }
            }


            //
            // When converting is in progress, terminaion can kill orphan soffice.exe,
            // so, let it finish.
            //
            if (GetWorkState() == WorkState.Running)
            {
                // A running conversion is never cut short. After a Yes the state becomes
                // Terminated, this close is cancelled, and CloseWhenConverterIdle closes the window once
                // the converter is idle.
                if (RichMsgBox.Show(T._("Converting is in progress.\nAre you sure you want to close?"),
                                    T._("Confirm"),
                                    RichMsgBox.ButtonKind.NoYes,
                                    MessageBoxImage.Question) != RichMsgBox.Result.Yes)
                {
                    e.Cancel = true;
                    return;
                }
                // From here on SetWorkState ignores every state change.
                SetWorkState(WorkState.Terminated);
                e.Cancel = true;
                return;
            }

            // Delete temporary files if list is not saved
            if (!restoreLastSession && !((IEnumerable<FileListItem>) fileItems).IsEmpty()) DeleteTemporaryFiles();


            // Save program settings
            SaveUserSettings();


            // Close converter process
            converter.Cleanup();


            // Close log file.
            log.CloseLog();
        }

        /// <summary>
        /// Fatal exit. It logs the key, cleans up, and kills the process in finally even when
        /// logging throws, so it never returns to the caller.
        /// </summary>
        internal void FatalExit(string message)
        {
            try
            {
                log.RestoreOutput(null, "e");
                log.Warning("\nAbnormal exit\n");
                log.Fatal(message);
                converter.Cleanup();
                log.CloseLog();
            }
            catch
            {
            }
            finally
            {
                // Kill skips the Closing event, so Window_Closing does not run and settings are not
                // saved.
                Process.GetCurrentProcess().Kill();
            }
        }

        #endregion

        #region License

        private void ReflectService(object sender, RoutedEventArgs e)
        {
            InitStatus();
        }

        /// <summary>
        /// Updates the title-bar captions. They are looked up by name; when Caption3_txt is not in
        /// the tree, nothing changes.
        /// </summary>
        internal void DisableService()
        {
            TextBlock caption3_txt = (TextBlock) Func.FindChild(this, x => x is TextBlock && ((TextBlock) x).Name == "Caption3_txt");
            if (caption3_txt == null) return;

            TextBlock caption1_txt = (TextBlock) Func.FindChild(this, x => x is TextBlock && ((TextBlock) x).Name == "Caption1_txt");
            System.Windows.Shapes.Path caption1_path = (System.Windows.Shapes.Path) Func.FindChild(this, x => x is System.Windows.Shapes.Path && ((System.Windows.Shapes.Path) x).Name == "Caption1_path");
            TextBlock caption2_txt = (TextBlock) Func.FindChild(this, x => x is TextBlock && ((TextBlock) x).Name == "Caption2_txt");

            // _Params true means not activated. The caption then becomes a clickable "Please
            // Activate!" link.
            if (_Params)
            {
                if (caption1_txt != null) caption1_txt.Visibility = Visibility.Visible;
                if (caption1_path != null) caption1_path.Visibility = Visibility.Collapsed;
                if (caption2_txt != null) caption2_txt.Visibility = Visibility.Visible;

                // Display message "Please Activate!" with link on License wizard
                caption3_txt.Visibility = Visibility.Visible;
                caption3_txt.Text = T._("Please Activate!");

                caption3_txt.Cursor = Cursors.Hand;
                caption3_txt.TextDecorations = TextDecorations.Underline;
                // Without this, clicks on the caption text would go to the window chrome instead
                // of the TextBlock.
                System.Windows.Shell.WindowChrome.SetIsHitTestVisibleInChrome(caption3_txt, true);

                // Removing before adding keeps exactly one handler, because this method runs at
                // start-up and after every activation attempt.
                caption3_txt.MouseDown -= ReflectService;
                caption3_txt.MouseDown += ReflectService;
            }

            else
            {
                if (caption1_txt != null) caption1_txt.Visibility = Visibility.Collapsed;
                if (caption1_path != null) caption1_path.Visibility = Visibility.Visible;
                if (caption2_txt != null) caption2_txt.Visibility = Visibility.Collapsed;
                caption3_txt.Visibility = Visibility.Collapsed;
            }
        }

        #endregion

        #region Progress

        /// <summary>
        /// Shows or hides the status-bar progress bar and its text together.
        /// </summary>
        internal void ShowProgress(bool show)
        {
            if (show)
            {
                Prg_prg.Visibility = Prg_txt.Visibility = Visibility.Visible;
            }
            else
            {
                Prg_prg.Visibility = Prg_txt.Visibility = Visibility.Collapsed;
            }
        }

        #endregion

        #region Composite actions

        /// <summary>
        /// Re-entrancy guard for toolbar actions. While one action's dialog is open, further clicks
        /// are ignored. The flag is cleared in finally even if the action throws, and a null action
        /// does nothing.
        /// </summary>
        private void RunGuarded(Action<object, RoutedEventArgs> action, object sender, RoutedEventArgs e)
        {
            if (actionRunning)
                return;

            try
            {
                actionRunning = true;
                if (action == null) return;
                action(sender, e);
            }
            finally
            {
                actionRunning = false;
            }
        }

        #endregion

        #region File list control panel

        /// <summary>
        /// Paste accepts only a file drop list. Any other clipboard content is ignored.
        /// </summary>
        private void Paste_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            if (Clipboard.ContainsFileDropList())
            {
                StringCollection fileList = Clipboard.GetFileDropList();

                int added = LoadFiles(LoadSource.FilesFromClipboard, fileList.Cast<string>().ToList());

                if (added > 0)
                {
                    ScrollToLastItem();

                    log.Info(String.Format("FilesFromClipboard:Loaded {0} file(s) to the list\n", added));
                }
            }
        }

        private void AddFiles_btn_Click(object sender, RoutedEventArgs e)
        {
            RunGuarded(AddFiles, sender, e);
        }

        /// <summary>
        /// "Add files" dialog. With CheckFileExists off, typed names that do not exist are passed
        /// on; the loader counts them in its report.
        /// </summary>
        private void AddFiles(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.OpenFileDialog
            {
                Multiselect = true,
                Title = T._("Add files", "OpenFileDialog title"),
                Filter = GetAddFilesFilter(),
                CheckFileExists = false
            };


            if (Func.FolderExists(AddDocuments_Folder))
                dlg.InitialDirectory = AddDocuments_Folder;


            if (dlg.ShowDialog() == false)
                return;


            log.LogUserAction("\"Add Files\" button clicked\n");


            var list = new List<string>();
            foreach (string t in dlg.FileNames)
            {
                // Long path names keep list entries and log lines the same between runs, whatever
                // name form the dialog returned.
                list.Add(WindowsHelper.GetLongPathName(t));
            }


            // The folder of the first chosen file becomes the dialog's start folder next time.
            if (!list.IsNullOrEmpty())
                AddDocuments_Folder = LongPath.GetDirectoryName(list[0]);

            int added = LoadFiles(LoadSource.FileNames, list);
            if (added > 0)
            {
                FileList.DataContext = fileItems;
                // AddItem appends, so the last item is the newest one.
                FileList.ScrollIntoView(FileList.Items[FileList.Items.Count - 1]);
                SetWorkState(WorkState.Idle);

                log.Info(String.Format("AddFiles:Loaded {0} file(s) to the list", added));
            }
        }

        /// <summary>
        /// Called with a sender from the button, it re-enters itself through RunGuarded with
        /// null. The body therefore runs once, inside the guard.
        /// </summary>
        private void AddFolder_btn_Click(object sender, RoutedEventArgs e)
        {
            if (sender != null)
            {
                RunGuarded(AddFolder_btn_Click, null, e);
                return;
            }

            string filter = CustomFileTypesFilter;

            string folder;

            if (WindowsHelper.BrowseForFolderDialog(this.GetWindowHandle(),
                                                    out folder,
                                                    GetAddFilesFilter(),
                                                    ref filter,
                                                    T._("File types to add:"),
                                                    AddFolders_Folder,
                                                    T._("Add folder"),
                                                    T._("All files")))
            {
                log.LogUserAction("\"Add Folder\" button clicked\n");

                AddFolders_Folder = folder;
                CustomFileTypesFilter = filter;

                // Example: "*.doc; *.pdf" becomes ["*.doc", "*.pdf"]. AddItem refuses names that
                // match none of them.
                var masks = CustomFileTypesFilter.Split(';').Select(s => s.Trim()).ToList();

                // The chosen folder's length is stored with each item as its root offset.
                // ConvertItem cuts that many characters from the item path to rebuild subfolders.
                int added = LoadFiles(LoadSource.Folder, new[] {folder}, masks, folder.Length);
                if (added > 0)
                {
                    ScrollToLastItem();

                    log.Info(String.Format("AddFolder:Loaded {0} file(s) to the list", added));
                }
            }
        }

        /// <summary>
        /// LoadFiles unbinds the list while loading, so it is rebound here before scrolling.
        /// Callers call this only when added &gt; 0, so Items is not empty.
        /// </summary>
        private void ScrollToLastItem()
        {
            FileList.DataContext = fileItems;
            FileList.ScrollIntoView(FileList.Items[FileList.Items.Count - 1]);
            SetWorkState(WorkState.Idle);
        }

        /// <summary>
        /// Start/Stop button. A click while Running becomes a stop request inside RunConversion.
        /// </summary>
        private void StartButton_btn_Click(object sender, RoutedEventArgs e)
        {
            // Empty list, beep and exit
            if (FileList.Items.Count == 0)
            {
                RichMsgBox.Show("<Bold>" + T._("List of files is empty.") + "</Bold>\n\n" +
                                T._("Please drag and drop your files to the list.\nOr, use the \"Add files\" or \"Add folder\" menu option."),
                                "Information",
                                RichMsgBox.ButtonKind.OK,
                                MessageBoxImage.Information);
                return;
            }


            log.LogUserAction("\"Start\" button clicked\n");


            // And, off we go
            RunStatus(false);
        }


        private void ShowAbout(object sender, RoutedEventArgs e)
        {
            // About is not shown during a run or while loading.
            if (!IsUserActivityEnabled) return;
            (new AboutDialog {Owner = this}).ShowDialog();
        }

        #endregion

        #region Settings control panel

        /// <summary>
        /// Same guard pattern as AddFolder_btn_Click. After OK the featured-product panel is collapsed
        /// again.
        /// </summary>
        private void Settings_btn_Click(object sender, RoutedEventArgs e)
        {
            // Shoot context menu event to prevent command hanging
            if (sender != null)
            {
                RunGuarded(Settings_btn_Click, null, e);
                return;
            }

            bool? dres = (new SettingsDialog {Owner = this}).ShowDialog();
            if (dres ?? false)
            {
                log.LogUserAction("\"Settings\" button clicked. dialog OK\n");
                HideFeaturedProduct();
            }
        }

        #endregion

        #region TaskBar

        /// <summary>
        /// INI editor. appSettings is saved first so the editor reads the current settings from
        /// appSettings.FilePath. After OK, settings are reloaded from the file, saved, and every item
        /// goes back to Waiting.
        /// </summary>
        private void EditIniFile_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            var db = new EditIniFileDialog(appSettings.FilePath) {Owner = this};
            app.SetWindowStyle(db, WindowChrome_Style.WindowKind.Dialog);

            // Windows opened from the editor get child-dialog chrome through SetChildDialogStyle.
            db._FindReplace.SetupWindow = new FindReplaceMgr.WindowSetup(SetChildDialogStyle);

            appSettings.Save();


            bool? dres = db.ShowDialog();
            if (dres ?? false)
            {
                log.LogUserAction("Edit INI file dialog OK\n");

                ReloadSettings();

                appSettings.Save();

                ResetItemsToWaiting();
            }
        }

        /// <summary>
        /// Low-level settings editor. It receives one parameter set built from the current settings
        /// and one from the copy taken before CollectFromMainWindow.
        /// </summary>
        private void EditLowLevelSettings_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            var defaults = appSettings.CreateDefaults(null);

            appSettings.CollectFromMainWindow();


            //
            // Load settings
            //

            var currentItems = appSettings.BuildPropertyItems(appSettings);

            var defaultItems = appSettings.BuildPropertyItems(defaults);

            //
            // Show the dialog
            //
            EditIniSetting dlg = new EditIniSetting(currentItems, defaultItems) {Owner = this};

            dlg.SetSupportLink(app.GetContactSupportLink("setting-editor", "df-ini-file-edit"));

            app.SetWindowStyle(dlg, WindowChrome_Style.WindowKind.Dialog);
            dlg.BorderBrush = new SolidColorBrush(Func.ToColor(4291766312u));
            dlg.Background = new SolidColorBrush(Func.ToColor(4294967295u));
            dlg.Resources["WC_BorderBrushActive"] = new SolidColorBrush(Func.ToColor(4291525121u));
            dlg.Resources["WC_BorderBrushInactive"] = new SolidColorBrush(Func.ToColor(4284824832u));
            dlg.Resources["WC_CaptionBrush"] = new SolidColorBrush(Func.ToColor(4291766312u));


            bool? dres = dlg.ShowDialog();
            if (dres ?? false)
            {
                log.LogUserAction("Edit low-level settings dialog OK\n");

                // The converter is restarted before the edited settings are loaded into appSettings.
                converter.Restart();

                LoadSettingsFrom(dlg.ToIniFile().ToString());

                appSettings.Save();

                ResetItemsToWaiting();
            }

            else if (dlg.Failed) // Restore settings from INI file
            {
                // When the editor reports failure, the plain INI editor is opened so the settings
                // can be repaired from the file.
                var res = new EditIniFileDialog(appSettings.FilePath) {Owner = this};
                app.SetWindowStyle(res, WindowChrome_Style.WindowKind.Dialog);

                res._FindReplace.SetupWindow = new FindReplaceMgr.WindowSetup(SetRepairEditorChildDialogStyle);

                appSettings.Save();


                dres = res.ShowDialog();
                if (dres ?? false)
                {
                    converter.Restart();

                    ReloadSettings();

                    appSettings.Save();

                    ResetItemsToWaiting();
                }
            }
        }

        /// <summary>
        /// Sends SwitchVisibility to the converter. Its settings are refreshed at the next start.
        /// </summary>
        private void SwitchVisibility_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            IniFile task = new IniFile();
            task.SetBool("Interface", "SwitchVisibility", true);
            converter.SendCommand(task);
            converter.refreshExecutorSettings = true;
        }

        private void Delete_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            RemoveSelectedItems();
        }

        private void ClearList_btn_Click(object sender, RoutedEventArgs e)
        {
            ClearList();
        }

        /// <summary>
        /// Exports the list in the F_n format written by SaveFileList.
        /// </summary>
        private void SaveList_btn_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.SaveFileDialog
                {
                    Title = T._("Export file list"),
                    Filter = T._("File list (*.flist)|*.flist|All Files (*.*)|*.*")
                };


            if (!SaveFileList_Folder.IsNullOrEmpty()) dlg.InitialDirectory = SaveFileList_Folder;


            if (dlg.ShowDialog() == false)
                return;

            log.LogUserAction("\"Save List\" dialog OK\n");


            SaveFileList_Folder = LongPath.GetDirectoryName(dlg.FileName);
            SaveFileList(dlg.FileName);
        }
         
        /// <summary>
        /// Imports .flist, .txt or Excel files. LoadFileList first turns Excel files into an INI
        /// list.
        /// </summary>
        private void LoadList_btn_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.OpenFileDialog
                {
                    Title = T._("Import file list"),
                    Filter = T._("File list (*.flist;*.txt;*.xlsx;*.xls)|*.flist;*.txt;*.xlsx;*.xls|All Files (*.*)|*.*")
                };

            if (Func.FolderExists(LoadFileList_Folder))
                dlg.InitialDirectory = LoadFileList_Folder;

            if (dlg.ShowDialog() == false)
                return;

            log.LogUserAction("\"Load List\" dialog OK\n");
            LoadFileList_Folder = LongPath.GetDirectoryName(dlg.FileName);

            int loaded;
            if (LoadFileList(dlg.FileName, out loaded) == ERetcode.Ok)
            {
                RefreshBindings();
            }
        }

        #endregion

        #region StatusBar

        /// <summary>
        /// An empty list wins over every state. Running shows a 1-based number: convertingIndex 0 with
        /// 12 items gives "Converting 1 file of 12".
        /// </summary>
        public string SBInfo_Status
        {
            get
            {
                if (!FileList.HasItems)
                {
                    return T._("Please add files or folders to the list");
                }

                // ReSharper disable SwitchStatementMissingSomeCases
                switch (GetWorkState())
                {
                    case WorkState.Idle:
                        return T._("Ready to convert");


                    case WorkState.Running:
                        return String.Format(T._("Converting {0} file of {1}"), convertingIndex + 1, FileList.Items.Count);


                    case WorkState.Loading:
                        return T._("Loading files...");


                    case WorkState.Stopped:
                        return T._("Cancelling...");


                    case WorkState.Paused:
                        return T._("Converting is paused");
                }
                // ReSharper restore SwitchStatementMissingSomeCases 
                return T._("Ready to convert");
            }
        }

        public string SBInfo_List
        {
            get
            {
                if (!FileList.HasItems)
                {
                    return T._("List of files is empty");
                }

                string txt;

                // The count is hidden while loading because the list is unbound then.
                switch (GetWorkState())
                {
                    case WorkState.Loading:
                        txt = "";
                        break;

                    default:
                        txt = String.Format(T._("{0} files in list"), FileList.Items.Count);
                        break;
                }

                return txt;
            }
        }

        #endregion

        #region File List context menu


        /// <summary>
        /// Error button. It copies this item's log part into a unique temp file, shows it, and
        /// deletes the file in finally even if the viewer throws. path stays "" when no file was
        /// made.
        /// </summary>
        private void ErrorDetails_Click(object sender, RoutedEventArgs e)
        {
            string path = "";

            try
            {
                var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
                // -1 when the click is not inside a list item container.
                int index = FileList.ItemContainerGenerator.IndexFromContainer(listBoxItem);
                if (index != -1)
                {
                    var task = FileList.Items[index] as FileListItem;
                    path = Func.GetUniqueFilepath(converter.TempFolderPath, "log-part", "xml");
                    // pos0 and pos1 are the log positions that ConvertItem records before
                    // and after converting this item.
                    if ((ERetcode)log.GetPart(task.pos0, task.pos1, task.logFileTime, path) == ERetcode.Ok)
                    {
                        new LogViewerDialog("View error details") {Owner = this}.ShowLogPart(path);
                    }
                }
            }
            finally
            {
                if (path != "")
                    Func.DeleteFile(path);
            }
        }

        private void ViewLog_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            new LogViewerDialog("View log") {Owner = this}.ShowLog(log.FilePath);
        }

        #endregion

        #region SizeChanged

        /// <summary>
        /// True only in compact layout.
        /// </summary>
        public bool IsCompactLayout()
        {
            return layoutCode == 1;
        }

        /// <summary>
        /// -1 while Width is NaN, 0 when the size is at least 822 x 548, otherwise 1. When
        /// maximized, the primary screen size is tested instead. Examples: 900 x 600 gives 0; 800 x
        /// 600 gives 1.
        /// </summary>
        int GetLayoutCode()
        {
            if (double.IsNaN(Width))
                return -1;

            if (WindowState == WindowState.Maximized)
            {
                if (SystemParameters.FullPrimaryScreenWidth >= 822 &&
                    SystemParameters.FullPrimaryScreenHeight >= 548)
                    return 0;
                return 1;
            }
            if (Width >= 822 &&
                Height >= 548)
                return 0;

            return 1;
        }

        /// <summary>
        /// The layout is rebuilt only when the code changes, not on every resize.
        /// </summary>
        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            int newCode = GetLayoutCode();
            if (layoutCode != newCode)
            {
                layoutCode = newCode;
                ApplyLayout();
            }
        }


        /// <summary>
        /// Compact buttons show only their icon.
        /// </summary>
        public string AddFilesBtnText
        {
            get { return IsCompactLayout() ? "" : T._("Add files", "ButtonText no longer than 9-10 letters"); }
        }

        public string AddFolderBtnText
        {
            get { return IsCompactLayout() ? "" : T._("Add folder", "ButtonText no longer than 9-10 letters"); }
        }


        /// <summary>
        /// Applies compact or normal sizes. Buttons are 80 or 112 px square, and the top panel is
        /// 15 + size + 15: 142 normal (the XAML value) or 110 compact.
        /// </summary>
        private void ApplyLayout()
        {
            ButtonLayout context;
            context.window = this;
            context.iconMargin = IsCompactLayout() ? new Thickness(0, 0, 0, 0) : new Thickness(0, 15, 0, 0);
            context.size = IsCompactLayout() ? 80 : 112;
            context.iconAlignment = IsCompactLayout() ? VerticalAlignment.Center : VerticalAlignment.Top;

            ApplyButtonLayout(AddFiles_btn, "AddFileIcon", "AddFileIconDisabled", ref context);
            AddFiles_txt.SetCurrentValue(TextBlock.TextProperty,
                                         AddFilesBtnText);

            ApplyButtonLayout(AddFolder_btn, "AddFolderIcon", "AddFolderIconDisabled", ref context);
            AddFolder_txt.SetCurrentValue(TextBlock.TextProperty,
                                          AddFolderBtnText);

            ApplyButtonLayout(StartButton_btn, null, null, ref context);

            // The "Convert to:" label column disappears in compact mode.
            Settings_pnl.ColumnDefinitions[0].Width = IsCompactLayout() ? new GridLength(0) : new GridLength(1, GridUnitType.Auto);
            Settings_pnl.ColumnDefinitions[0].MinWidth = IsCompactLayout() ? 0 : 124;
            Settings_pnl.RowDefinitions[0].Height = Settings_pnl.RowDefinitions[3].Height = IsCompactLayout() ? new GridLength(5) : new GridLength(10);
            Settings_pnl.Height = context.size;

            SelectDocumentType_cbx.Padding = new Thickness(5, 0.8, 0, 0);

            Top_pnl.Height = 15 + context.size + 15;

            FileListTitle_pnl.Visibility = IsCompactLayout() ? Visibility.Collapsed : Visibility.Visible;

            // An empty property name refreshes every binding, so button texts and enable states
            // are recomputed.
            OnPropertyChanged("");
        }

        /// <summary>
        /// Compact mode uses the "_small" icon templates. Null icon names, as for the Start button,
        /// leave the icons unchanged.
        /// </summary>
        private void ApplyButtonLayout(IconButton button, string icon, string iconDisabled, ref ButtonLayout layout)
        {
            button.IconLocation = IsCompactLayout() ? IconButton.Location.Center : IconButton.Location.Top;
            button.VerticalIconAlignment = layout.iconAlignment;
            button.IconMargin = layout.iconMargin;
            button.Width = layout.size;
            button.Height = layout.size;

            if (!icon.IsNullOrEmpty() && !iconDisabled.IsNullOrEmpty())
            {
                button.IconTemplate = (IsCompactLayout() ? Resources[icon + "_small"] : Resources[icon]) as DataTemplate;
                // The hot and pressed looks reuse the normal icon.
                button.IconTemplateHot = button.IconTemplatePressed = button.IconTemplate;
                button.IconTemplateDisabled = (IsCompactLayout() ? Resources[iconDisabled + "_small"] : Resources[iconDisabled]) as DataTemplate;
            }
        }

        /// <summary>
        /// Layout values shared by all buttons of one pass.
        /// </summary>
        private struct ButtonLayout
        {
            public MainWindow window;
            public VerticalAlignment iconAlignment;
            public Thickness iconMargin;
            public int size;
        }

        #endregion

        #region Implements custom methods

        /// <summary>
        /// Builds the "Add files" filter once and caches it in addFilesFilter. The first entry lists
        /// every supported pattern. Then comes one "Name (*.a;*.b)|*.a;*.b" entry per convertible
        /// type plus an archives entry, sorted. It falls back to "All files|*.*".
        /// </summary>
        private string GetAddFilesFilter()
        {
            if (!String.IsNullOrEmpty(addFilesFilter))
            {
                return addFilesFilter;
            }


            try
            {
                List<string> groups = new List<string>();
                List<string> patterns = new List<string>();

                foreach (FileType id in (FileType[]) Enum.GetValues(typeof(FileType)))
                {
                    // Exclude "-1"=Unknown and archives
                    if (id != FileType.Unknown && !FilesInfo.IsArchive(id))
                    {
                        // Types without a descriptor are left out.
                        var docByDocType = converter.fileInfo.GetFileDescrByType(id);
                        if (docByDocType == null) continue;

                        // skip file types that can't be converted to any output format
                        if (!CanConvertToAnyFormat(id)) continue;

                        var list = new { group = "" };

                        for (int i = 0; i < docByDocType.exts.Count; i++)
                        {
                            list = new { group = list.group + ("*." + docByDocType.exts[i] + ";") };

                            // Extra extensions tied to an extension follow right after it.
                            // Example: doc and docx with extra dotx for docx gives
                            // "*.doc;*.docx;*.dotx;".
                            if (converter.additionalExts.ContainsKey(docByDocType.exts[i]))
                                converter.additionalExts[docByDocType.exts[i]].ForEach(x => list = new {group = list.group + ("*." + x + ";")});
                        }

                        list = new { group = list.group.RemoveLast() };

                        groups.Add(docByDocType.name + " (" + list.group + ")|" + list.group + "|");

                        // ';' is appended again so the groups stay separated once they are
                        // concatenated.
                        patterns.Add(list.group + ";");
                    }
                }

                // Archives are not taken from the type loop, so their patterns are added by hand.
                patterns.Add("*.zip;*.rar;*.7z;*.tar;*.gzip;*.pst;*.ost;*.p7m;");
                groups.Add(T._("All Supported Archives") +" (*.zip;*.rar;*.7z;*.tar;*.gzip*.pst;*.ost;*.p7m)|*.zip;*.rar;*.7z;*.tar;*.gzip*.pst;*.ost;*.p7m|");

                patterns.Sort();
                string text = String.Concat(patterns.ToArray());
                // The last separator is dropped so the filter does not end in an empty pattern.
                if (text.EndsWith(";"))
                    text = text.Remove(text.Length - 1, 1);

                groups.Sort();
                string text2 = String.Concat(groups.ToArray());
                if (text2.EndsWith("|"))
                    text2 = text2.Remove(text2.Length - 1, 1);

                // An empty text leaves addFilesFilter empty, which selects the fallback below.
                if (!text.IsNullOrEmpty())
                    addFilesFilter = T._("All Supported File Formats") +" (" + text + ")|" + text + "|" + text2;
            }
            catch (Exception e)
            {
                // Any error is shown, and the dialog still opens with the fallback filter.
                RichMsgBox.Show(e.Message, "", RichMsgBox.ButtonKind.OK, MessageBoxImage.Information);
            }

            if (addFilesFilter.IsNullOrEmpty())
            {
                addFilesFilter = T._("All files") +"|*.*";
            }
            return addFilesFilter;
        }

        /// <summary>
        /// True when the input type converts to at least one output format. An empty outFormats
        /// always gives false.
        /// </summary>
        private bool CanConvertToAnyFormat(FileType inputType)
        {
            foreach (FileType outType in converter.outFormats)
            {
                if (converter.CanConvertFile(inputType, outType))
                    return true;
            }

            return false;
        }

        #endregion

        /// <summary>
        /// Selection changes only affect whether Remove is enabled.
        /// </summary>
        private void FileList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            OnPropertyChanged("CanUpdateSelectedItems");
        }

        internal void StopService()
        {
            // Not activated: the engine adds the demo label, linked to the product page, to each
            // converted document.
            converter.DemoVersionText = _Params ? "Created by free version of DocuFreezer" : null;
            converter.DemoVersionLink = _Params ? app.ChangeSingleton() : null;
        }

        /// <summary>
        /// The item's position in the displayed, possibly sorted, list. Dragged items are ordered
        /// by it.
        /// </summary>
        private int GetDisplayIndex<T>(FileListItem item)
        {
            return FileList.Items.IndexOf(item);
        }

        private void RemoveItem(FileListItem item)
        {
            fileItems.Remove(item);
        }

        private void RunDeferredStartup()
        {
            DeferredStartup();
        }

        private void RunUpdateCheck()
        {
            CheckForUpdates();
        }

        /// <summary>
        /// Both setter callbacks give windows the child-dialog chrome.
        /// </summary>
        private void SetChildDialogStyle(Window window)
        {
            app.SetWindowStyle(window, WindowChrome_Style.WindowKind.ChildDialog);
        }

        private void SetRepairEditorChildDialogStyle(Window window)
        {
            app.SetWindowStyle(window, WindowChrome_Style.WindowKind.ChildDialog);
        }
    }
}
