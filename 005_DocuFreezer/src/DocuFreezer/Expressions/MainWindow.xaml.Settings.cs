/*
 * Settings, startup checks, file loading and the conversion run of the main window. LoadFiles
 * drives a FileLoader over paths or saved entries while the state is Loading, then rebinds the
 * list and reports the results. AddItem is the single check that decides whether a file enters
 * fileItems. RunStatus checks activation first. RunConversion then prepares the output folder and
 * the combined file, converts each item through ConvertItem (which asks about missing files and
 * passwords), runs the post-convert action and shows a summary. LoadUserSettings reads the user
 * settings, SaveUserSettings writes them, and last.flist keeps the list for the next session.
 * Clicking a column header sorts the list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using DocuFreezer.Connections;
using DocuFreezer.Dictionaries;
using DocuFreezer.Lists;
using DocuFreezer.Pages;
using DocuFreezer.Properties;
using DocuFreezer.Shared;
using DocuFreezer.Structs;
using DocuFreezer.Visitors;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace DocuFreezer.Expressions
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Reloads the INI settings into appSettings and applies the language. Converter settings
        /// are only marked as out of date; they are sent to the worker when a run starts.
        /// </summary>
        internal void ReloadSettings()
        {
            // Destroy currect to force read new binary list
            appSettings.ResetIfOutdated();

            // Read new
            appSettings.Load();

            // Set session language
            WPFLocalization.SetLanguage(app.language, "Localization");
                
            // Lazy initialization: reseed converter settings in work thread, only when / if Start button is pressed
            converter.refreshExecutorSettings = true;
        }

        /// <summary>
        /// Same as ReloadSettings, but the settings come from INI text and ResetIfOutdated is not
        /// called.
        /// </summary>
        internal void LoadSettingsFrom(string iniText)
        {
            // Read new binary list
            appSettings.Load(iniText);

            // Set session language
            WPFLocalization.SetLanguage(app.language, "Localization");

            // Lazy initialization: reseed converter settings in work thread, only when / if Start button is pressed
            converter.refreshExecutorSettings = true;
        }

        #region Update Check

        private DateTime CheckNewVerDate
        {
            get { return checkNewVerDate; }
            set { checkNewVerDate = value; }
        }

        /// <summary>
        /// The installation's user-agent string, sent with the version check.
        /// </summary>
        public string UpdateStatus()
        {
            return app.installation.GetUserAgent();
        }

        /// <summary>
        /// The check is due when checking is on and the stored time of the last check is missing,
        /// cannot be read, is in the future, or is at least 7 days old. For example, a last check 3
        /// days ago gives false, and one 8 days ago gives true.
        /// </summary>
        private bool IsUpdateCheckDue()
        {
            if (!checkForUpdates) return false;

            DateTime checkNewVerDate;
            DateTime now = DateTime.Now;

            try
            {
                checkNewVerDate = Settings.Default.CheckNewVerDate;
            }
            catch
            {
                checkNewVerDate = DateTime.MinValue;
            }
            

            if (checkNewVerDate != DateTime.MinValue && checkNewVerDate < now)
            {
                if ((now - checkNewVerDate).TotalDays < 7.0) return false;
            }

            return true;
        }

        /// <summary>
        /// Runs the web version check while the busy indicator is visible. A download error is
        /// logged and returns false without storing a time, so the next start tries again. A null
        /// answer also returns before the time is stored. A definite answer stores the current
        /// time, whether or not a newer version exists.
        /// </summary>
        private bool CheckForUpdates()
        {
            if (!IsUpdateCheckDue()) return false;

            try
            {
                BusyIndicator_prg.Visibility = Visibility.Visible;
                

                string newVersion, pageUrl, error;
                bool? newer = InstallationHelper.CheckForNewVersion(app.GetVersionInfoLink(""), UpdateStatus(), 4m, out newVersion, out pageUrl, out error);

                if (error != null)
                {
                    // Failed to connect webfile, but ok

                    var pos = log.RedirectOutputTo(log.NewRec_Error("Get webfile Error"));
                    log.Error(error);
                    log.RestoreOutput(pos);
                    return false;
                }

                log.Ok("Check for updates: webfile downloaded");

                if (newer == null)
                {
                    return false;
                }

                if (newer.Value)
                {
                    // The dialog gets a link built from the new version and the page URL.
                    new NewVersionDialog {Owner = this}.ShowNewVersion(app.GetNewVersionLink(newVersion, pageUrl), newVersion);
                }

                // Save last ckeck timestamp
                Settings.Default.CheckNewVerDate = DateTime.Now;
            }
            finally
            {
                BusyIndicator_prg.Visibility = Visibility.Hidden;
            }

            return true;
        }

        #endregion

        #region Expirity

        /// <summary>
        /// An activated copy returns at once; otherwise it runs the activation wizard, each page
        /// returning the next one or null. _Params then
        /// reflects the result, and a failure is shown and logged. DisableService runs before and
        /// after to update the caption.
        /// </summary>
        private void InitStatus()
        {
            if (activation.RevertSystem())
            {
                return;
            }

            //
            // Deny Start button
            //
            DisableService();


            // Shows wizard pages one after another. Each ShowAsWizardPage returns the next page,
            // or null to end the wizard.
            Printer op = new Observer(this);
            do
            {
                op = op.ShowAsWizardPage();
            } while (op != null);



            // Activation is checked again after the wizard, so the flags and demo text follow its
            // outcome.
            if (activation.RevertSystem())
            {
                _Params = false;
                StopService();
                ((IXLogger) log).Ok("Activation successfully completed");
            }

            else // Deny executing
            {
                _Params = true;

                {
                    StopService();


                    string act = String.Format(T._("Your version of {0} has not been activated yet. Please note that the program will add a demo label to each of your converted document if not activated.\n\nPlease activate {0} automatically or manually with the help of our web form."), "DocuFreezer");

                    RichMsgBox.Show(act,
                        T._("Information"),
                        RichMsgBox.ButtonKind.OK,
                        MessageBoxImage.Information);


                    // Get store for satus message
                    var save = ((XmlLogger) log).RedirectOutputTo(((XmlLogger) log).NewRec_Warning("Activation failed"));
                    ((IXLogger) log).Warning(act);
                    ((XmlLogger) log).RestoreOutput(save);
                }
            }
            DisableService();
        }

        #endregion

        #region File Loading

        /// <summary>
        /// The getter returns Visible only while the state is Loading, so the stored flag has no
        /// visible effect in other states. The setter stores the request and raises the change.
        /// </summary>
        public Visibility LoadFilesPanelVisible
        {
            get
            {
                if (GetWorkState() == WorkState.Loading && loadFilesPanelShown)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
            set
            {
                loadFilesPanelShown = value == Visibility.Visible;
                OnPropertyChanged("LoadFilesPanelVisible");
            }
        }
        // cancel loading of files
        private void LoadingFiles_btn_Click(object sender, RoutedEventArgs e)
        {
            // The loader checks for Stopped between items. LoadFiles sets Idle once the loop
            // ends.
            if (GetWorkState() == WorkState.Loading)
            {
                LoadFilesPanelVisible = Visibility.Collapsed;

                //
                // Cancel current file loading
                //
                SetWorkState(WorkState.Stopped);
                Func.DoEvents();
            }
        }

        #endregion

        #region Custom methods

        /// <summary>
        /// Loads either paths (T is string) or saved list entries into fileItems and returns how
        /// many were added. The list is unbound during the load and rebound afterwards. Any
        /// exception ends the load early, and files already added stay. The state goes to Loading
        /// and then to Idle, and a report is queued when attempted and added differ.
        /// </summary>
        private int LoadFiles<T>(LoadSource source, IEnumerable<T> items, List<string> includeMasks = null, int rootLength = 0)
        {
            var service = new FileLoader<T>();
            service.mainWindow = this;
            service.rootLength = rootLength;
            service.includeMasks = includeMasks;
            service.source = source;
            service.counters = new LoadCounters();
            
            SetWorkState(WorkState.Loading);
            // Unbinding keeps the list from redrawing for every item added.
            FileList.DataContext = null;
            service.lastProgressTime = DateTime.Now;
            
            try
            {
                // The type argument chooses the loop. Any type other than string is read as a List
                // of Dictionaries.Authentication.
                if (typeof (T) == typeof (String))
                {
                    foreach (string filePath in ((object) items as IEnumerable<string>))
                    {
                        if (GetWorkState() == WorkState.Stopped)
                        {
                            break;
                        }

                        // Folders are walked through AddFolder. Every other path goes to AddFile.
                        if (Func.FolderExists(filePath))
                        {
                            service.AddFolder(filePath);
                        }

                        else
                        {
                            service.AddFile(filePath, null, false, null);
                        }
                    }
                }

                else
                {
                    foreach (
                        Dictionaries.Authentication fileInfo in ((object) items as List<Dictionaries.Authentication>))
                    {
                        if (GetWorkState() == WorkState.Stopped)
                        {
                            break;
                        }

                        // element in archive / file from list
                        Archive.Entry info = null;
                        // An entry with a helper value is an archive member. Its saved fields
                        // become an Archive.Entry, so the member is listed from the saved data.
                        if (!fileInfo.helper.IsNullOrEmpty())
                        {
                            info = new Archive.Entry
                                {
                                    path = fileInfo.stub,
                                    archive = fileInfo.helper,
                                    duplicateIndex = fileInfo._Dispatcher,
                                    size = fileInfo.m_Server,
                                    lastModifiedTime = fileInfo._Class,
                                    mailDeliveryTime = fileInfo.m_Error ?? DateTime.MinValue
                                };
                        }

                        int index = service.AddFile(fileInfo.stub, info, false, fileInfo);
                        if (index != -1)
                        {
                            fileItems[index].SetRootLength(fileInfo._Indexer);
                            fileItems[index].isTemporary = fileInfo._Message;
                        }
                    }
                }
            }

            catch
            {
            }

            FileList.DataContext = fileItems;
            LoadFilesPanelVisible = Visibility.Collapsed;
            SetWorkState(WorkState.Idle);



            if (service.counters.attempted != service.counters.added)
            {
                // Queued at ContextIdle, so the report opens after the list has been rebound and
                // drawn.
                this.Dispatcher.BeginInvoke(new Action(service.ShowReport), DispatcherPriority.ContextIdle);

                log.Info(
                    String.Format("{0} file(s) attempt to load. Successfully loaded {1} file(s)",
                                  service.counters.attempted, service.counters.added));

                if (service.counters.notFound > 0)
                    log.Warning(
                        String.Format("{0} file(s) are not found",
                                      service.counters.notFound));

                // badCount is every attempt that was neither added nor missing. For example, 10
                // attempted, 6 added and 1 not found give 3.
                int badCount = service.counters.attempted -
                               (service.counters.added + service.counters.notFound);

                if (badCount > 0) log.Warning(String.Format("{0} file(s) not loaded",badCount));
            }

            else
            {
                log.Ok(String.Format("{0} file(s) successfully loaded",
                                                      service.counters.added));
            }

            return service.counters.added;
        }

        #endregion

        #region File List control

        /// <summary>
        /// Order of checks: exclusion masks, include masks (null accepts all), convertibility,
        /// existence for plain files, then add. index receives the new index.
        /// </summary>
        private ERetcode AddItem(string file,
                   out AppId appId,
                   out int index,
                   List<string> includeMasks,
                   int rootLength,
                   Archive.Entry arcEntry,
                   LoadCounters counters,
                   in Dictionaries.Authentication listEntry)
        {
            // appId starts as -1 cast to AppId, and index -1 means nothing was added.
            appId = (AppId)(-1);
            index = -1;


            string fileName = LongPath.GetFileName(file);


            // Skip masks are matched against the file name only and are checked before the include
            // masks. A match returns FileExtensionIsntInList, the same code as a failed include
            // match.
            foreach (var mask in skipFilesMask)
            {
                if (Func.IsMatchFilenameWithWildCards(fileName, mask, false)) return ERetcode.FileExtensionIsntInList;
            }


            if (includeMasks != null)
            {
                bool matched = false;
                foreach (var mask in includeMasks)
                {
                    if (Func.IsMatchFilenameWithWildCards(fileName, mask, false))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched) return ERetcode.FileExtensionIsntInList;
            }


            ERetcode dres;

            FileType c;
            // CanConvertFile also returns the file type and the app id. When it refuses, its own
            // error code is returned.
            if (!converter.CanConvertFile(file, out c, out appId, out dres))
            {
                return dres;
            }
            
            FileListItem cfe;
            try
            {
                if (arcEntry == null)
                {
                    LongFileInfo info;
                    // Only plain files are checked on disk. Archive members are built from their
                    // entry and are not checked here.
                    LongFileInfo.TryGetFileInfo(file, out info);
                    if (!info.Exists)
                    {
                        return ERetcode.FilesNotFound;
                    }

                    cfe = new FileListItem(c, info, rootLength);

                    // Delivery time for .msg and .eml files, fetched only while its column is
                    // shown. It comes from the saved list entry when there is one. Otherwise it is
                    // read from the file, but only when the item does not already have one.
                    if ((cfe.docType == FileType.Msg || cfe.docType == FileType.Eml) && IsMailDeliveryTimeVisible)
                    {
                        // Than we have listEntry instance with read delivery time
                        if (listEntry != null)
                        {
                            if (listEntry.m_Error != null) cfe.mailDeliveryTime = (DateTime) listEntry.m_Error;
                        }

                        // Only when delivery time is not loaded from the file list
                        else if (cfe.mailDeliveryTime == DateTime.MinValue) cfe.mailDeliveryTime = GetMessageDeliveryTime(file);
                    }
                }

                else
                {
                    cfe = new FileListItem(c, arcEntry);
                }
            }
            catch
            {
                return ERetcode.CantCreateFile;
            }


            // With UniqueContent set, an Add that leaves the count unchanged means the comparer
            // found the file already listed.
            int countBefore = fileItems.Count;
            fileItems.Add(cfe);
            if (fileItems.UniqueContent && fileItems.Count == countBefore) return ERetcode.FileAlreadyExists;
            // New items are appended, so the new index is the last one.
            index = fileItems.Count - 1;

            return ERetcode.Ok;
        }

        /// <summary>
        /// Reads the MSG.MessageDeliveryTime metadata tag through the converter. The tag holds a
        /// DateTime.ToBinary value, which is converted to local time. Returns MinValue when the
        /// call fails or the tag is missing or cannot be parsed.
        /// </summary>
        public DateTime GetMessageDeliveryTime(string file)
        {
            Dictionary<string, string> tags = null;

            // Sets loadFilesPanelShown, so the panel shows if the state is Loading. In any other
            // state the getter keeps it hidden.
            LoadFilesPanelVisible = Visibility.Visible;

            List<string> names = null;
            if (converter.GetFileMetadata(file, ref names, "MSG", ref tags, false) == ERetcode.Ok)
            {
                try
                {
                    if (tags?.ContainsKey("MSG.MessageDeliveryTime") == true)
                        if (Int64.TryParse(tags["MSG.MessageDeliveryTime"], out long queryValue))
                        {
                            var deliveryTime = DateTime.FromBinary(queryValue);
                            deliveryTime = deliveryTime.ToLocalTime();
                            return deliveryTime;
                        }
                }
                catch
                {
                }
            }

            return DateTime.MinValue;
        }

        #endregion

        #region Task

        /// <summary>
        /// A path with '*' holds macros expanded per file in ConvertItem, so it is not created here.
        /// A relative path becomes absolute after creation, e.g. "out" under the current directory.
        /// </summary>
        private bool PrepareOutFolder()
        {
            if (OutFolder.Contains("*")) return true;

            if (!LongDirectory.Exists(OutFolder))
            {
                bool created = false;
                try
                {
                    // An exception from CreateFolder is treated the same as a false result.
                    created = Func.CreateFolder(OutFolder);
                }
                catch
                {
                }

                if (!created)
                {
                    RichMsgBox.Show(String.Format(T._("Unable to create \"{0}\"!\nYou might not have sufficient permissions to create folder or entered wrong folder name"), OutFolder),
                                    T._("Alert"),
                                    RichMsgBox.ButtonKind.OK,
                                    MessageBoxImage.Error);
                    return false;
                }
            }


            // Reached only when the folder exists or has just been created. Going through the
            // OutFolder setter removes any trailing slash and raises the change.
            if (!LongPath.IsPathRooted(OutFolder))
            {
                OutFolder = LongPath.GetFullPath(OutFolder);
            }

            return true;
        }

        /// <summary>
        /// For combined multipage output, asks what to do with an existing combined file, or uses
        /// the remembered choice. SPFM_RENAME picks a unique name and sets reloadSettings so settings
        /// are reloaded after the run. SPFM_OVERWRITE deletes the old file. Returns true only when
        /// cancelled.
        /// </summary>
        private bool AskAboutExistingCombinedFile(ref bool reloadSettings)
        {
            if ((outFileType == FileType.Pdf && converter.S_Pdf.MultipageType == MultipageType.Append) ||
                (outFileType == FileType.Tiff && converter.S_Tiff.MultipageType == MultipageType.Append))
            {
                // The combined file sits in the output folder under the PDF or TIFF CombineFile
                // name, depending on the output type.
                string filePath = OutFolder + @"\" + ((outFileType == FileType.Pdf) ? converter.S_Pdf.CombineFile : converter.S_Tiff.CombineFile);

                if (LongFile.Exists(filePath))
                {
                    // Close as the stored result means no choice has been remembered, so the
                    // dialog is shown. A ticked remember box stores the answer in
                    // overwriteCombinedFileDialogResult, and later runs skip the dialog.
                    OverwriteCombinedFileDialog.SPFILEMODE mode = overwriteCombinedFileDialogResult;
                    if (mode == OverwriteCombinedFileDialog.SPFILEMODE.Close)
                    {
                        var fileToCombine = new OverwriteCombinedFileDialog {Owner = this};
                        fileToCombine.FileName = filePath;
                        fileToCombine.Execute();

                        mode = fileToCombine.Mode;

                        if (fileToCombine.RememberChoice_cbx.IsChecked ?? false)
                            overwriteCombinedFileDialogResult = mode;
                    }


                    switch (mode)
                    {
                        case OverwriteCombinedFileDialog.SPFILEMODE.SPFM_RENAME: // RENAME or CREATE
                            // Only the file name of the unique path is kept, because CombineFile
                            // holds a name relative to the output folder.
                            string result = LongPath.GetFileName(Func.MakeFilenameUnique(filePath));
                            if (outFileType == FileType.Pdf)
                            {
                                converter.S_Pdf.CombineFile = result;
                            }
                            else if (outFileType == FileType.Tiff)
                            {
                                converter.S_Tiff.CombineFile = result;
                            }
                            // The new CombineFile changes the live settings. reloadSettings makes
                            // RunConversion call appSettings.Load() after the run.
                            reloadSettings = true;
                            break;

                        case OverwriteCombinedFileDialog.SPFILEMODE.SPFM_OVERWRITE: // BUILD IN CASE OF APPEND
                            Func.DeleteFile(filePath);
                            break;

                        case OverwriteCombinedFileDialog.SPFILEMODE.SPFM_NAME_AS_IS:
                            break;

                        // Any other mode, such as closing the dialog, cancels the run.
                        default: // Cancelled
                            return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Repeats while the output is PDF with InsertTo equal to -1 and the combined file is
        /// locked, asking the user each time. Retry checks again, and any other answer cancels.
        /// Returns true to continue. Non-PDF output passes at once.
        /// </summary>
        private bool WaitForUnlockedCombinedPdf()
        {
            var params0 = converter.S_Pdf;

            string filePath = OutFolder + @"\" + params0.CombineFile;
            while (outFileType == FileType.Pdf)
            {
                if (!(params0.InsertTo == -1 && Func.IsFileLocked(filePath, false)))
                    break;

                // "File is in use", Retry, Ignore
                var msgToCombine = new Messages.MergedFileLockedDialog{Owner = this};
                msgToCombine.FileName = filePath;
                msgToCombine.Execute();
                if (!msgToCombine.Retry)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Shows the free-version notice before a run and returns true to continue. When the state
        /// is not Idle, for example Paused, no notice is shown. From 300 converted files the
        /// PolicyPrototypeConnector dialog is shown with the count, otherwise
        /// MessageMerchantStructBuilder. Closing either dialog without a result cancels the run.
        /// </summary>
        private bool DestroyStatus()
        {
            if (GetWorkState() != WorkState.Idle)
                return true;

            if (GlobalCounterOk >= 300)
            {
                bool? dres3 = new PolicyPrototypeConnector(GlobalCounterOk)
                {
                    Owner = this
                }.ShowDialog();
                if (dres3 == null)
                {
                    return false;
                }
                return dres3.Value;
            }

            bool? dres2 =
                new MessageMerchantStructBuilder
                {
                    Owner = this
                }.ShowDialog();

            if (dres2 == null)
            {
                return false;
            }

            return dres2.Value;
        }

        /// <summary>
        /// Not activated: the demo flag is set and the free-version notice (the commercial-use
        /// notice from 300 converted files on) is shown before the run starts; closing it cancels.
        /// </summary>
        private void RunStatus(bool deletev)
        {
            if (!activation.RevertSystem())
            {
                _Params = true;
                StopService();
                if (!DestroyStatus()) return;
            }

            RunConversion(deletev);
        }

        /// <summary>
        /// Marks every item Waiting, so the next run converts all of them again. A Paused state
        /// becomes Idle, so a later Start does not resume the old run.
        /// </summary>
        internal void ResetItemsToWaiting()
        {
            foreach (FileListItem t in fileItems)
            {
                t.status = FileListItem.Status.Waiting;
            }


            FileList.Items.Refresh();

            RefreshBindings();

            if (GetWorkState() == WorkState.Paused)
            {
                SetWorkState(WorkState.Idle);
            }
        }

        private bool HasConvertedItems()
        {
            foreach (FileListItem t in fileItems)
            {
                if (t.status == FileListItem.Status.Completed)
                    return true;
            }

            return false;
        }

        private bool HasConvertedSelectedItems()
        {
            foreach (FileListItem t in FileList.SelectedItems)
            {
                if (t.status == FileListItem.Status.Completed)
                    return true;
            }

            return false;
        }

        private int CountConvertedItems()
        {
            int num = 0;
            foreach (var t in fileItems)
            {
                if (t.status == FileListItem.Status.Completed)
                {
                    num++;
                }
            }
            return num;
        }

        /// <summary>
        /// The list is cleared only after Yes. Setting Idle afterwards raises the changes that
        /// refresh the status bar and the drop hint.
        /// </summary>
        private void ClearList()
        {
            if (RichMsgBox.Show(T._("Do you really want to clear the list?"),
                                     T._("Confirm"), RichMsgBox.ButtonKind.NoYes,
                                     MessageBoxImage.Question) == RichMsgBox.Result.Yes)
            {
                fileItems.Clear();
                SetWorkState(WorkState.Idle);
            }
        }

        /// <summary>
        /// Runs the conversion on the UI thread and pumps messages between items. A call while
        /// Running only requests a stop. Otherwise it prepares the output folder, the combined file
        /// and the post-convert action, then converts each item not yet completed, from the
        /// selection or the whole list. After the loop it runs the post-convert action and ends
        /// Paused if stopped, or Idle with a summary dialog.
        /// </summary>
        private void RunConversion(bool selectedOnly)
        {
            if (GetWorkState() == WorkState.Running)
            {
                SetWorkState(WorkState.Stopped);
                return;
            }

            bool info = false;
            if (!PrepareOutFolder()) return;
            // info becomes true when the combined file was renamed, so settings are reloaded after
            // the run.
            if (AskAboutExistingCombinedFile(ref info)) return;
            if (!WaitForUnlockedCombinedPdf()) return;


            FindPostConvertAction();

            log.LogSettings(); // Required to init XmlLogger; get details on errors


            skipMissingFiles = false;
            skipPasswordProtectedFiles = false;

            int okFileCount = 0;

            // When completed items exist: in Idle the user decides whether to convert them again;
            // in Paused they are kept and counted, so the run resumes; in any other state all
            // items are reset.
            if (selectedOnly ? HasConvertedSelectedItems() : HasConvertedItems())
            {
                if (GetWorkState() == WorkState.Idle)
                {
                    if (
                        RichMsgBox.Show(T._("Do you want to process already processed files again?"),
                                        T._("Confirm"),
                                        RichMsgBox.ButtonKind.NoYes,
                                        MessageBoxImage.Question) == RichMsgBox.Result.Yes)
                        ResetItemsToWaiting();
                }
                else if (GetWorkState() == WorkState.Paused)
                {
                    okFileCount = CountConvertedItems();
                }
                else
                {
                    ResetItemsToWaiting();
                }
            }

            convertingIndex = 0;
            SetWorkState(WorkState.Running);
            int failedCount = 0;
            // Progress step per item. For example, 8 items give 1/8 = 0.125.
            var progressStep = 1d / (selectedOnly ? FileList.SelectedItems.Count : FileList.Items.Count);
            taskbarItemInfo.ProgressValue = 0;

            DateTime tokenTs = DateTime.Now;

            System.Collections.IEnumerable items = selectedOnly ? (System.Collections.IEnumerable) FileList.SelectedItems : FileList.Items;

            foreach (object obj in items)
            {
                // Progress advances before each item, including completed items that are skipped.
                taskbarItemInfo.ProgressValue += progressStep;

                var item = obj as FileListItem;
                if (item != null)
                {
                    // Completed items are skipped. In a resumed run these are the items converted
                    // before the pause.
                    if (item.status == FileListItem.Status.Completed) continue;


                    FileList.ScrollIntoView(item);
                    // Setting Running again before each item refreshes the status text with the
                    // current convertingIndex.
                    SetWorkState(WorkState.Running);
                    Func.DoEvents();


                    if (ConvertItem(item) == ERetcode.Ok)
                    {
                        okFileCount++;
                    }
                    else
                    {
                        failedCount++;
                    }

                    // Terminated means the window is closing, so the method returns without post
                    // actions or summaries.
                    if (GetWorkState() == WorkState.Terminated)
                    {
                        return;
                    }

                    if (GetWorkState() == WorkState.Stopped)
                    {
                        break;
                    }
                }

                ++convertingIndex;
            }

            //
            // Post convert actions
            //
            if (okFileCount > 0 && !String.IsNullOrEmpty(postConvertAction))
            {
                log.Info("Run post convert action: " + postConvertAction);
                int fileNo = 1;
                foreach (var file in postConvertFiles)
                {
                    Prg_txt.Text = $"Doing {postConvertAction}; {fileNo++} file of {postConvertFiles.Count}";
                    Func.DoEvents();

                    // Each file collected by ConvertItem gets one converter command, built from
                    // the PostConvert_1_CollageFiles settings section renamed to Query, with TIFF
                    // as the output format.
                    IniFile iniFile = appSettings.CloneFiltered("PostConvert_1_CollageFiles");

                    iniFile.RenameSection("PostConvert_1_CollageFiles", "Query");
                    iniFile.SetString("Query", "Verb", "CollageFiles", 0);
                    Func.SetFileType(iniFile, "Query", "OutFormat", converter.fileInfo, FileType.Tiff, 0);
                    iniFile.SetString("Query", "OutFolder", OutFolder, 0);
                    iniFile.SetString("Query", "F_0", file, 0);

                    var rc = this.converter.SendCommand(iniFile);

                    if (rc == ERetcode.Ok)
                    {
                        log.Info(postConvertAction + " " + file);
                        log.Ok(" Ok ");
                    }

                    else
                    {
                        log.Error(postConvertAction + " " + file + " error=" + Func.GetErrorCodeString(rc));
                    }

                    // BuildMode 0, which is also the default when the key is missing, stops after
                    // the first file. Any other value sends every collected file.
                    if (iniFile.GetInt("Query", "BuildMode", 0, 0) == 0)
                        break;
                }

                ShowProgress(false);
            }

            if (info)
            {
                appSettings.Load();
            }

            // A stop during the run ends Paused, so the next Start resumes. Otherwise the state
            // becomes Idle.
            SetWorkState
                (GetWorkState() == WorkState.Stopped ? WorkState.Paused : WorkState.Idle);

            // SetWorkState() resets progress only when leaving Paused state
            if (GetWorkState() != WorkState.Paused)
                taskbarItemInfo.ProgressValue = 0;

            FileList.UnselectAll();

            //
            // Do not show INFO messages if paused
            //
            if (GetWorkState() == WorkState.Paused) return;


            //
            // Show messages OK - successful, ERROR - failed on file
            //

            bool removeConverted = false;
            // Failures show the error dialog. A clean run shows the summary only when showConvertedInfoDialog
            // is set. The answer decides whether converted items are removed.
            if (failedCount > 0)
            {
                removeConverted = new Descriptors.ErrorReportDialog
                {
                    Owner = this,
                    convertedCount = okFileCount,
                    failedCount = failedCount
                }
                    .ShowSummary() ??
                         false;
            }
            else if (showConvertedInfoDialog)
            {
                removeConverted = new Stubs.ConvertedInfoDialog
                {
                    Owner = this,
                    convertedCount = okFileCount,
                    elapsedTime = (DateTime.Now - tokenTs)
                }
                    .ShowSummary() ??
                         false;
            }

            // Copying, moving or deleting the source files runs after the summary, for both
            // completed and failed items.
            ApplyPostProcessActions();
            // Converted items are removed only when the dialog returned true and
            // removeConvertedItemsFromTheList is set.
            if (removeConverted && removeConvertedItemsFromTheList)
            {
                RemoveConvertedItems(); // Delete converted items
            }
        }

        /// <summary>
        /// Takes the first PostConvert_ section, in sorted order, whose text after the second
        /// underscore is CollageFiles. For example, "PostConvert_1_CollageFiles" gives
        /// "CollageFiles". Otherwise postConvertAction stays empty.
        /// </summary>
        private void FindPostConvertAction()
        {
            postConvertFiles.Clear();
            postConvertAction = "";

            var sections = appSettings.GetSectionNames("PostConvert_");
            if (!sections.IsNullOrEmpty())
            {
                sections.Sort();

                foreach (var section in sections)
                {
                    var command = section.Substring(section.IndexOfNth("_", 2) + 1);
                    if (command == "CollageFiles")
                    {
                        postConvertAction = command;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Converts one item and sets its status: Completed on Ok (GlobalCounterOk also grows),
        /// Paused on Cancel, and Error for any other code. rc starts as OutOfMemory, so a path that
        /// never sets it reports failure. An exception shows its message and returns InternalError.
        /// </summary>
        private ERetcode ConvertItem(FileListItem item)
        {
            item.rc = ERetcode.OutOfMemory; // when nothing is done, signal error
            try
            {
                item.status = FileListItem.Status.Running;
                FileList.Items.Refresh();
                Func.DoEvents();


                // Output folder may contain macros
                string outFolder = OutFolder;
                bool replaceMasks = false;
                // An output folder containing '*' is expanded for each item from its source path,
                // and subfolder restore is then skipped.
                if (outFolder.Contains("*"))
                {
                    MacrosWrapper macroWrapper = new MacrosWrapper {srcFilepath = item.GetFullpath()};
                    outFolder = macroWrapper.Expand(outFolder, null);
                    replaceMasks = true;
                }


                // Restore source subfolders in the output folder

                if (
                    converter.restoreSubfolders &&
                    item.GetRootLength() > 0 &&
                    !IsCombinedOutput() &&
                    !replaceMasks &&
                    item.Path.Length > item.GetRootLength())
                {
                    // Subfolders are rebuilt only when restoreSubfolders is on, the item has a
                    // root, the output is not combined, no macros were used, and the path is
                    // longer than the root. For example, a root length of 5 for "C:\In" and an
                    // item path "C:\In\a\b" give "a\b" under the output folder.
                    outFolder = Func.AppendTrailingSlash(outFolder);
                    string subFolder = item.Path.Substring(item.GetRootLength());
                    outFolder += subFolder[0] == '/' || subFolder[0] == '\\' ? subFolder.Substring(1) : subFolder;

                    // If the output subfolder cannot be created, the item fails before conversion.
                    if (!Func.CreateFolder(outFolder))
                    {
                        return ERetcode.CantCreateOutputFolder;
                    }
                }


                bool retry;
                // The loop repeats only when AskForPassword received a new password.
                do
                {
                    // The log positions before and after conversion are stored on the item, so
                    // ErrorDetails_Click can show this item's part of the log.
                    log.GetPos(ref item.pos0, ref item.logFileTime);

                    if (CheckSourceExists(item))
                    {
                        IniFile settings = new IniFile();

                        int itemNo = FileList.Items.IndexOf(item);
                        settings.SetInt("MacrosInfo", "ListItemNo", itemNo + 1, 0);

                        string existingFile;
                        // In Skip mode, a plain file whose output already exists counts as Ok
                        // without being converted. Archive members are always converted.
                        if (converter.existingFileActions == ExistingFileMode.Skip &&
                            String.IsNullOrEmpty(item.Archive) &&
                            converter.TryBuildOutputFilename(item.GetFullpath(), outFileType, outFolder, out existingFile) &&
                            LongFile.Exists(existingFile))
                        {
                            item.rc = ERetcode.Ok;
                        }
                        else
                        {
                            item.rc = converter.ConvertItem(item, outFolder, outFileType, settings);
                            if (!postConvertAction.IsNullOrEmpty()) postConvertFiles.AddRange(converter.outFiles); // handed to the post-convert action
                        }
                    }

                    // the conversion progress
                    log.GetPos(ref item.pos1, ref item.logFileTime);

                    // retry with a password if one was entered
                    AskForPassword(item, out retry);
                } while (retry);

                // Callback errors
                switch (item.rc)
                {
                    case ERetcode.Cancel:
                        item.status = FileListItem.Status.Paused;
                        break;

                    case ERetcode.Ok:
                        item.status = FileListItem.Status.Completed;
                        GlobalCounterOk++;
                        break;

                    default:
                        item.status = FileListItem.Status.Error;
                        break;
                }

                FileList.Items.Refresh();
                Func.DoEvents();
            }
            catch (Exception e)
            {
                RichMsgBox.Show(e.Message, "", RichMsgBox.ButtonKind.OK, MessageBoxImage.Information);
                return ERetcode.InternalError;
            }

            return item.rc;
        }

        /// <summary>
        /// Missing source file: Close stops the run, Browse swaps in the chosen path, anything else
        /// gives FileNotFound. Archive items are not checked, and skipMissingFiles turns the check off.
        /// </summary>
        private bool CheckSourceExists(FileListItem item)
        {
            if (!skipMissingFiles)
            {
                if (item.Archive.IsNullOrEmpty())
                {
                    if (!LongFile.Exists(item.GetFullpath()))
                    {
                        FileNotFoundDialog dialog = new FileNotFoundDialog {Owner = this};
                        dialog.FileName = item.GetFullpath();
                        dialog.Execute();
                        
                        switch (dialog.Choice)
                        {
                            case FileNotFoundDialog.UserChoice.Close:
                                SetWorkState(WorkState.Stopped);
                                item.rc = ERetcode.Cancel;
                                return false;

                            case FileNotFoundDialog.UserChoice.Replace:
                                // ChangeFile points the item at the chosen file, and conversion
                                // goes on with that file.
                                item.ChangeFile(dialog.FileName);
                                return true;

                            default:
                                log.Error("File \"" + item.GetFullpath() + "\" not found");
                                item.rc = ERetcode.FileNotFound;
                                return false;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// On an unreadable PDF or DOC, asks for a password. A new password is added to srcPwd once
        /// and the conversion is retried. Close stops the run, and skipPasswordProtectedFiles turns the prompt
        /// off.
        /// </summary>
        private void AskForPassword(FileListItem item, out bool retry)
        {
            retry = false;
            if (!skipPasswordProtectedFiles && (item.rc == ERetcode.NeedsPassword ||
                                 item.rc == ERetcode.IncorrectPassword))
            {
                var dialog = new FilePasswordProtectedDialog {Owner = this};

                dialog.FileName = item.GetFullpath();
                dialog.Execute();
                switch (dialog.Choice)
                {
                    // TryAgain goes on to the password check. Any other choice leaves retry false
                    // and keeps the error code.
                    case FilePasswordProtectedDialog.UserChoice.TryAgain:
                        break;

                    case FilePasswordProtectedDialog.UserChoice.Close:
                        SetWorkState(WorkState.Stopped);
                        item.rc = ERetcode.Cancel;
                        return;

                    default:
                        return;
                }


                // An empty password ends without a retry, so the item keeps its password error.
                if (!String.IsNullOrEmpty(dialog.Password))
                {
                    if (converter.srcPwd == null)
                        converter.srcPwd = new List<string>();
                    
                    // Each password is stored in srcPwd only once. The same list is passed to
                    // archive extraction and used for later items.
                    if (!converter.srcPwd.Contains(dialog.Password))
                        converter.srcPwd.Add(dialog.Password);

                    retry = true;
                }
            }
        }

        /// <summary>
        /// Source files of completed items get the Succeed action and folder. Source files of
        /// failed items get the Failed ones.
        /// </summary>
        private void ApplyPostProcessActions()
        {
            ApplyFilesAction("Succeed", FileListItem.Status.Completed, converter.succeedFilesAction,
                          converter.processedFolder);
            ApplyFilesAction("Failed", FileListItem.Status.Error, converter.failedFilesAction,
                          converter.unableToProcessFolder);
        }

        private sealed class StatusMatch
        {
            public FileListItem.Status status;

            internal bool Matches(FileListItem item)
            {
                return item.status == status;
            }
        }

        /// <summary>
        /// Applies one action to every item with the given status. Copy and Move create the folder
        /// when it is missing. Move deletes the source only after the copy succeeds. Results are
        /// logged. The return is Ok except when the folder cannot be created.
        /// </summary>
        private ERetcode ApplyFilesAction(string title, FileListItem.Status status, TaskInvoker.PostProcessFilesAction action, string folder)
        {
            StatusMatch context = new StatusMatch();
            context.status = status;

            if (action == TaskInvoker.PostProcessFilesAction.LeaveInPlace)
            {
                return ERetcode.Ok;
            }

            if (action == TaskInvoker.PostProcessFilesAction.Copy ||
                action == TaskInvoker.PostProcessFilesAction.Move)
            {
                if (!Func.FolderExists(folder) && !Func.CreateFolder(folder))
                {
                    log.Error(String.Format("({0}) Can't create output folder: \"{1}\"\n", action, folder));
                    return ERetcode.CantCreateOutputFolder;
                }
            }

            int okCount = 0, errCount = 0;
            foreach (var t in fileItems.Where(context.Matches))
            {
                switch (action)
                {
                    case TaskInvoker.PostProcessFilesAction.Copy:
                        if (!Func.CopyFile(t.GetFullpath(), LongPath.Combine(folder, LongPath.GetFileName(t.GetFullpath())), Func.CopyFileMode.Rename))
                        {
                            log.Error("Error copy \"" + t.GetFullpath() + "\" to \"" + folder + "\"\n");
                            errCount++;
                        }

                        else
                        {
                            okCount++;
                        }
                        break;

                    case TaskInvoker.PostProcessFilesAction.Move:
                        if (
                            !(Func.CopyFile(
                                            t.GetFullpath(),
                                            LongPath.Combine(folder, LongPath.GetFileName(t.GetFullpath())),
                                            Func.CopyFileMode.Rename
                                            )
                              &&
                              Func.DeleteFile(
                                              t.GetFullpath()
                                              )
                             ))
                        {
                            log.Error("Error move \"" + t.GetFullpath() + "\" to \"" + folder + "\"\n");
                            errCount++;
                        }

                        else
                        {
                            okCount++;
                        }
                        break;

                    case TaskInvoker.PostProcessFilesAction.Delete:
                        if (!Func.DeleteFile(t.GetFullpath()))
                        {
                            log.Error("Error delete \"" + t.GetFullpath() + "\"\n");
                            errCount++;
                        }

                        else
                        {
                            okCount++;
                        }
                        break;
                }
            }

            // A pass without errors logs Ok. Any error logs both counts.
            if (okCount > 0 && errCount == 0)
            {
                log.Ok(String.Format("{0} ({1}): {2} files processed\n", title, action, okCount));
            }

            else if (errCount > 0)
            {
                log.Error(String.Format("{0} ({1}): {2} files processed, {3} failed\n", new object[]{title, action, okCount, errCount}));
            }
            return ERetcode.Ok;
        }

        #endregion

        #region Settings

        /// <summary>
        /// Restores user settings. If GlobalCounterOk cannot be read, RepairSettingsStorage ends the process.
        /// The XAML column order is captured before the restore; a restored order missing Index,
        /// Status or Name falls back to it.
        /// </summary>
        public void LoadUserSettings()
        {
            try
            {
                GlobalCounterOk = Settings.Default.GlobalCounterOk;
            }
            catch (Exception e) // Settings is read-only
            {
                RepairSettingsStorage(e.Message);
                return;
            }
            AddDocuments_Folder = Settings.Default.AddDocuments_Folder;
            AddFolders_Folder = Settings.Default.AddFolders_Folder;
            LoadFileList_Folder = Settings.Default.LoadFileList_Folder;
            SaveFileList_Folder = Settings.Default.SaveFileList_Folder;
            checkForUpdates = Settings.Default.CheckForUpdates;
            CustomFileTypesFilter = Settings.Default.CustomFileTypesFilter;
            // Snapshot of the XAML columns, taken before the saved order replaces them.
            // ResetColumns_Click restores it.
            defaultColumnsOrder = ColumnsOrder;
            try
            {
                ColumnsOrder = Settings.Default.ColumnsOrder;
                // Index, Status and Name must all be present. A saved order that lacks any of them
                // falls back to the default.
                if (!ColumnsOrder.Contains("Index=") ||
                    !ColumnsOrder.Contains("Status=") ||
                    !ColumnsOrder.Contains("Name="))
                    ColumnsOrder = defaultColumnsOrder;
            }
            catch
            {
                ColumnsOrder = defaultColumnsOrder;
            }

            WindowExtensions.CenterWindow(this, Settings.Default.WindowWidth, Settings.Default.WindowHeight);


            // initialization of converter settings ( config.ini )
            ReloadSettings();


            // Restore combo box value, because converter settings could be changed in ReloadSettings()
            SelectDocumentType_cbx.SelectedValue = SelectedDocumentType;
        }

        /// <summary>
        /// Loads last.flist from the settings folder when restoreLastSession is set and the file
        /// exists.
        /// </summary>
        public void LoadLastSession()
        {
            if (restoreLastSession)
            {
                string text = appSettings.FolderPath + @"\last.flist";
                if (LongFile.Exists(text))
                {
                    int num;
                    LoadFileList(text, out num);
                }
            }
        }

        /// <summary>
        /// Saves user settings. last.flist is written, or deleted when the list is empty, before
        /// appSettings is saved.
        /// </summary>
        public void SaveUserSettings()
        {
            Settings.Default.GlobalCounterOk = GlobalCounterOk;
            Settings.Default.AddDocuments_Folder = AddDocuments_Folder;
            Settings.Default.AddFolders_Folder = AddFolders_Folder;
            Settings.Default.LoadFileList_Folder = LoadFileList_Folder;
            Settings.Default.SaveFileList_Folder = SaveFileList_Folder;
            Settings.Default.CheckForUpdates = checkForUpdates;
            Settings.Default.CustomFileTypesFilter = CustomFileTypesFilter;
            // Stores the visible columns with their current order and widths.
            Settings.Default.ColumnsOrder = ColumnsOrder;
            Settings.Default.WindowWidth = Width;
            Settings.Default.WindowHeight = Height;
            Settings.Default.Save();


            //
            // Save last document file list ( button Load list )
            //
            if (restoreLastSession)
            {
                string lastListPath = appSettings.FolderPath + @"\last.flist";
                if (fileItems.Count > 0)
                {
                    SaveFileList(lastListPath);
                }
                else
                {
                    Func.DeleteFile(lastListPath);
                }
            }


            // Must be after saving the document list
            appSettings.Save();
        }

        /// <summary>
        /// Deletes the per-user folders matching DocuFreezer*.* under a fixed folder in
        /// LocalApplicationData, and tells the user which folders remain. finally shows the message
        /// and kills the process on every path.
        /// </summary>
        private void RepairSettingsStorage(string message)
        {
            try
            {
                string[] folders = LongDirectory.GetDirectories(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\zenbeZo_SIA", "DocuFreezer*.*");


                List<string> list = new List<string>();
                foreach (string text in folders)
                {
                    // Folders that cannot be deleted are listed in the message for the user to
                    // remove by hand.
                    if (!Func.DeleteFolder(text)) list.Add(text); // add - do not delete
                }
                if (list.Count == 0)
                {
                    message += "\n\nError fixed. Please restart DocuFreezer.";
                }
                else
                {
                    message += "\nUnable to fix the error. Please delete the following folder(s):";
                    foreach (string text2 in list)
                    {
                        message = message + "\n" + text2;
                    }
                    message += "\n\nAnd then restart DocuFreezer.";
                }

                return;
            }
            catch
            {
                return;
            }

            finally
            {
                // Runs on every path, including after an exception. The process ends here, so
                // Window_Closing does not run and no settings are saved.
                RichMsgBox.Show(message, "Alert", RichMsgBox.ButtonKind.OK, MessageBoxImage.Error);
                System.Diagnostics.Process.GetCurrentProcess().Kill();
            }
        }

        #endregion

        #region Drag_N_Drop Column header

        /// <summary>
        /// Header click sorts. Index and the padding header are ignored. The arrow moves to the
        /// clicked header, and sortedColumnHeader remembers it for ApplySortOrder.
        /// </summary>
        private void FileList_ColumnHeaderClick(object sender, RoutedEventArgs e)
        {
            var columnHeader = e.OriginalSource as GridViewColumnHeader;
            if (columnHeader != null && columnHeader.Role != GridViewColumnHeaderRole.Padding)
            {
                string field = columnHeader.Tag as string;
                if (!string.IsNullOrEmpty(field) && field!="Index")
                {
                    // SortBy returns the new direction, which picks the arrow. Status headers use
                    // templates without text.
                    if (SortBy(FileList.Items, field) == ListSortDirection.Ascending)
                    {
                        columnHeader.Column.HeaderTemplate = FileList.Resources[field == "Status" ? "HeaderTemplateArrowUp_WO_Text" : "HeaderTemplateArrowUp"] as DataTemplate;
                    }
                    else
                    {
                        columnHeader.Column.HeaderTemplate = FileList.Resources[field == "Status" ? "HeaderTemplateArrowDown_WO_Text" : "HeaderTemplateArrowDown"] as DataTemplate;
                    }

                    // The previous sorted header goes back to the default template, so only one
                    // arrow shows.
                    if (sortedColumnHeader != null && sortedColumnHeader != columnHeader)
                        sortedColumnHeader.Column.HeaderTemplate = this.Resources["HeaderTemplateDefault"] as DataTemplate;

                    sortedColumnHeader = columnHeader;
                }
            }
        }

        #endregion
    }
}
