/*
 * Handles how the file list looks and how the user interacts with it. Columns can be shown, hidden
 * and reordered, and their layout is saved as a Tag=Width string. The context menu runs commands
 * on the list. A drag either reorders rows or brings in files and mail items dropped from outside.
 * Clicking a column header sorts the list through a custom comparer. Rows can only be reordered by
 * dragging while the view is unsorted, so ApplySortOrder writes the shown order into fileItems
 * before such a drag starts. Many members read WorkState: SetWorkState updates the taskbar
 * progress and raises property changes for the status bindings, and once the state is Terminated
 * it refuses every later change. LoadCounters and FeaturedProduct are small data holders used by
 * file loading and by the featured-product panel.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shell;
using System.Windows.Threading;
using DocuFreezer.Database;
using DocuFreezer.Lists;
using TaskProcessor.Communicator;
using Utils;
using Utils.Styles;

namespace DocuFreezer.Expressions
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Default order and width of the file list columns
        /// </summary>
        private string defaultColumnsOrder;

        /// <summary>
        /// Pointer position taken relative to the window's root at the button press.
        /// PreviewMouseMove compares against it to detect the start of a drag, and PreviewDragOver
        /// uses its Y to place the adorners.
        /// </summary>
        private Point dragStartPoint;
        /// <summary>
        /// One adorner per dragged row that has a container. AddDragAdorners creates the list on
        /// the first drag, and StartDrag removes and clears the adorners after DoDragDrop returns.
        /// </summary>
        private List<DragAdorner> dragAdorners;
        /// <summary>
        /// Adorner layer of FileList. It is looked up on the first drag and reused for later ones.
        /// </summary>
        private AdornerLayer adornerLayer;
        /// <summary>
        /// Set by FileList_DragLeave when the pointer leaves the list's content bounds.
        /// FileList_QueryContinueDrag then cancels the drag.
        /// </summary>
        private bool dragLeftList;

        /// <summary>
        /// Featured-product entries. featuredProductIndex indexes the one shown.
        /// </summary>
        private List<FeaturedProduct> featuredProducts;
        /// <summary>
        /// Position in featuredProducts of the entry whose link FeaturedProductPanel_MouseUp opens.
        /// It is compared with Count before use.
        /// </summary>
        private int featuredProductIndex;

        /// <summary>
        /// Backing field of CheckNewVerDate. IsUpdateCheckDue reads the persisted Settings value
        /// into a local of the same name instead of this field.
        /// </summary>
        private DateTime checkNewVerDate;
        /// <summary>
        /// Set through the LoadFilesPanelVisible setter. While it is true, FileLoader writes
        /// progress text. The panel itself is visible only while this is true and the state is
        /// Loading.
        /// </summary>
        private bool loadFilesPanelShown;
        /// <summary>
        /// Header of the column the view is currently sorted by, or null when the view is unsorted.
        /// FileList_ColumnHeaderClick sets it, IsSorted tests it and ApplySortOrder clears it.
        /// </summary>
        private GridViewColumnHeader sortedColumnHeader;

        /// <summary>
        /// Created by CloseWhenConverterIdle. It polls converter.Busy until the window can close
        /// after a Terminated request.
        /// </summary>
        private DispatcherTimer closeTimer;

        /// <summary>
        /// Zero-based position in the items iterated by RunConversion. It advances for every item,
        /// including completed ones that are skipped, and SBInfo_Status shows it plus one.
        /// </summary>
        private int convertingIndex;

        /// <summary>
        /// restoreLastSession keeps the list across sessions (last.flist). skipMissingFiles turns off the missing-file
        /// check, and skipPasswordProtectedFiles turns off the password prompt. Both are reset at every run.
        /// </summary>
        internal bool restoreLastSession;
        internal bool skipMissingFiles;
        internal bool skipPasswordProtectedFiles;

        /// <summary>
        /// Read through GetWorkState and written only through SetWorkState, which refuses any
        /// change once the value is Terminated. Volatile, so each read gets the latest written
        /// value.
        /// </summary>
        private volatile WorkState workState;

        /// <summary>
        /// Backing fields of the properties below. The four *Folder values are the start folders of
        /// the file dialogs, and SaveUserSettings persists them.
        /// </summary>
        private string outFolderPath, startStopBtnText, addDocumentsFolder, addFoldersFolder, loadFileListFolder, saveFileListFolder;

        /// <summary>
        /// Backing field of GlobalCounterOk. ConvertItem increments it after each successful item,
        /// and DestroyStatus compares it with 300.
        /// </summary>
        private int _Pool;

        /// <summary>
        /// Set to true by RunStatus and InitStatus when activation.RevertSystem() returns false,
        /// and to false by InitStatus when it returns true. StopService reads it to set the demo
        /// text and link, and DisableService reads it to choose the caption.
        /// </summary>
        internal bool _Params;
        /// <summary>
        /// Used by RunGuarded: while one guarded action runs, any other guarded call returns at
        /// once without running.
        /// </summary>
        private volatile bool actionRunning;

        /// <summary>
        /// Persisted by SaveUserSettings. If LoadUserSettings cannot read it back,
        /// RepairSettingsStorage handles the failure and the process ends.
        /// </summary>
        public int GlobalCounterOk
        {
            get { return _Pool; }
            set { _Pool = value; }
        }

        public string AddDocuments_Folder
        {
            get { return addDocumentsFolder; }
            set { addDocumentsFolder = value; }
        }

        public string AddFolders_Folder
        {
            get { return addFoldersFolder; }
            set { addFoldersFolder = value; }
        }

        public string LoadFileList_Folder
        {
            get { return loadFileListFolder; }
            set { loadFileListFolder = value; }
        }

        public string SaveFileList_Folder
        {
            get { return saveFileListFolder; }
            set { saveFileListFolder = value; }
        }

        /// <summary>
        /// Semicolon-separated name masks, "*.*" by default. AddFolder_btn_Click splits it into the
        /// include masks it passes to LoadFiles.
        /// </summary>
        public string CustomFileTypesFilter
        {
            get { return customFileTypesFilter; }
            set { customFileTypesFilter = value; }
        }

        public string StartStopBtnProperty
        {
            get { return startStopBtnText; }
            set { startStopBtnText = value; }
        }

        /// <summary>
        /// Output folder of the conversion. The setter raises a change only when the new value
        /// differs from the stored one, and it stores the value after RemoveTrailingSlash.
        /// AskAboutExistingCombinedFile and WaitForUnlockedCombinedPdf therefore add "\"
        /// themselves.
        /// </summary>
        public string OutFolder
        {
            get { return outFolderPath; }
            set
            {
                if (outFolderPath != value)
                {
                    outFolderPath = Func.RemoveTrailingSlash(value);
                    OnPropertyChanged("OutFolder");
                }
            }
        }


        #region ViewMenu submenu

        /// <summary>
        /// Comma-separated string of Header.Tag=Width pairs
        /// </summary>
        string ColumnsOrder
        {
            // Returns "Tag=Width" pairs for shown columns in display order, e.g.
            // "Status=80,Index=50,Name=200". LoadUserSettings reads it before any restore, so the first
            // call snapshots the XAML columns.
            get
            {
                // Requires FileList.View to be a GridView. Both accessors use the cast result
                // directly.
                var view = FileList.View as GridView;

                // remember all columns before any of them is hidden
                if (allColumns.IsEmpty())
                {
                    // allColumns maps each header Tag to its column and the width it had in XAML.
                    // ToggleColumn restores that width when it shows a column again, and the
                    // setter can only add columns found in this map.
                    foreach (GridViewColumn column in view.Columns)
                    {
                        allColumns[(string) ((GridViewColumnHeader) column.Header).Tag] =
                            new Tuple<GridViewColumn, double>(column, column.Width);
                    }
                }


                // Widths are formatted with InvariantCulture, so the decimal separator is always
                // '.', which matches the parse in the setter. For example, a width of 120.5 is
                // written as "Name=120.5".
                string columnString = "";
                foreach (GridViewColumn column in view.Columns)
                {
                    columnString += string.Format(CultureInfo.InvariantCulture, "{0}={1}", (string) ((GridViewColumnHeader) column.Header).Tag, column.Width);
                    // The test compares by reference with the last column, so no comma follows the
                    // final pair.
                    if (column != view.Columns.Last()) columnString += ",";
                }
                return columnString;
            }

            // Rebuilds the shown columns from the string. Pairs that are malformed, have an
            // unknown tag, or have a width that does not parse as a number are skipped. Columns
            // missing from the string stay hidden. Null or empty leaves the columns as they are.
            set
            {
                if (value.IsNullOrEmpty())
                    return;

                var view = FileList.View as GridView;
                // All columns are removed first, and only the listed ones come back, in string
                // order. For example, "Name=200,Status=80" shows Name before Status and hides
                // every other column.
                view.Columns.Clear();

                foreach (var item in value.Split(new[] { ',' }))
                {
                    var list = item.Split(new[] {'='});
                    double width;
                    // A pair needs exactly one '=' and a numeric width, so "Size=abc" and "Size"
                    // are both skipped. The width given replaces the column's current width.
                    if (list.Length == 2 && Double.TryParse(list[1], NumberStyles.Float, CultureInfo.InvariantCulture, out width) && allColumns.ContainsKey(list[0]))
                    {
                        allColumns[list[0]].Item1.Width = width;
                        view.Columns.Add(allColumns[list[0]].Item1);
                    }
                }
            }
        }

        /// <summary>
        /// Carries the tag for a column predicate. Matches compares a column's header Tag with it
        /// by string equality.
        /// </summary>
        private sealed class ShownColumnMatch
        {
            public string tag;
            
            internal bool Matches(GridViewColumn x)
            {
                return (string) ((GridViewColumnHeader)x.Header).Tag == tag;
            }
        }

        /// <summary>
        /// True when a column whose header Tag equals tag is currently in the GridView. False when
        /// View is not a GridView.
        /// </summary>
        private bool IsColumnShown(string tag)
        {
            ShownColumnMatch context = new ShownColumnMatch();
            context.tag = tag;
            
            GridView view = FileList.View as GridView;

            if (view == null) return false;

            return view.Columns.Any(context.Matches);
        }

        /// <summary>
        /// Same predicate as ShownColumnMatch, used by ToggleColumn to find the column it removes.
        /// </summary>
        private sealed class ToggledColumnMatch
        {
            public string tag;
            
            internal bool Matches(GridViewColumn x)
            {
                return (string) ((GridViewColumnHeader)x.Header).Tag == tag;
            }
        }

        /// <summary>
        /// Flips one column between shown and hidden. Tags not captured in allColumns are ignored.
        /// A column shown again is appended at the right end with its original XAML width, not the
        /// width it had when it was hidden.
        /// </summary>
        private void ToggleColumn(string tag)
        {
            ToggledColumnMatch context = new ToggledColumnMatch();
            context.tag = tag;

            if (!allColumns.ContainsKey(context.tag)) return;
            var view = FileList.View as GridView;
            if (IsColumnShown(context.tag))
            {
                // IsColumnShown has just reported a match, so First finds the column.
                var c = view.Columns.First(context.Matches);
                view.Columns.Remove(c);
            }

            else
            {
                allColumns[context.tag].Item1.Width = allColumns[context.tag].Item2;
                view.Columns.Add(allColumns[context.tag].Item1);
            }

            // Raises "Is" + tag + "ColumnVisible", for example "IsDateColumnVisible", so the bound
            // menu check mark updates.
            OnPropertyChanged("Is" + context.tag + "ColumnVisible");
        }
        /// <summary>
        /// Binded to submenu item IsChecked propery
        /// </summary>
        public bool IsDateColumnVisible
        {
            // The setters act only on a real change, because ToggleColumn flips the column rather
            // than setting it.
            get { return IsColumnShown("Date"); }
            set { if (value != IsColumnShown("Date")) ToggleColumn("Date"); }
        }

        public bool IsTypeColumnVisible
        {
            get { return IsColumnShown("Type"); }
            set { if (value != IsColumnShown("Type")) ToggleColumn("Type"); }
        }

        public bool IsSizeColumnVisible
        {
            get { return IsColumnShown("Size"); }
            set { if (value != IsColumnShown("Size")) ToggleColumn("Size"); }
        }

        public bool IsPathColumnVisible
        {
            get { return IsColumnShown("Path"); }
            set { if (value != IsColumnShown("Path")) ToggleColumn("Path"); }
        }

        /// <summary>
        /// Main_grid_Drop and AddItem also read this property: they fetch delivery times for .msg
        /// and .eml files only while this column is shown.
        /// </summary>
        public bool IsMailDeliveryTimeVisible
        {
            get { return IsColumnShown("MailDeliveryTime"); }
            set { if (value != IsColumnShown("MailDeliveryTime")) ToggleColumn("MailDeliveryTime"); }
        }

        #endregion

        #region File List context menu

        private void ResetColumns_Click(object sender, RoutedEventArgs e)
        {
            // Restores the captured XAML layout through the ColumnsOrder setter. The menu check
            // marks are bound to the properties below, so each one gets a change notification.
            ColumnsOrder = defaultColumnsOrder;    // default values

            OnPropertyChanged("IsDateColumnVisible");
            OnPropertyChanged("IsTypeColumnVisible");
            OnPropertyChanged("IsSizeColumnVisible");
            OnPropertyChanged("IsPathColumnVisible");
            
            // The captured default may include the MailDeliveryTime column. Setting false hides it
            // only when the restore showed it, because the setter acts only on a real change.
            IsMailDeliveryTimeVisible = false;
            OnPropertyChanged("IsMailDeliveryTimeVisible");
        }

        private void Print_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            
        }

        /// <summary>
        /// Enables entries from the current selection. Open, Convert and Remove need at least one
        /// selected item. Removing converted items and clearing need a non-empty list. Open
        /// Containing Folder needs exactly one selected item.
        /// </summary>
        private void FileList_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            bool oneItemSelected = FileList.SelectedItems.Count == 1;

            Open_mnu.IsEnabled = FileList.SelectedItems.Count > 0;
            Convert_mnu.IsEnabled = FileList.SelectedItems.Count > 0;
            RemoveSelectedItems_mnu.IsEnabled = FileList.SelectedItems.Count > 0;
            RemoveConvertedItems_mnu.IsEnabled = FileList.HasItems;
            ClearList_mnu.IsEnabled = FileList.HasItems;
            OpenContainingFolder_mnu.IsEnabled = oneItemSelected;
        }

        /// <summary>
        /// Opens an item with its associated program. A plain file starts directly. An archive
        /// member is first extracted to the converter's temp folder using the known passwords in
        /// srcPwd, and nothing opens if the extraction does not return Ok.
        /// </summary>
        private void OpenItem(FileListItem item)
        {
            if (String.IsNullOrEmpty(item.Archive))
            {
                Process.Start(new ProcessStartInfo(item.GetFullpath()));
            }

            else
            {
                string tempPath;
                if (global::Utils.Archive.ExtractFileToTemp(item.Archive,
                                                      item.GetFullpath(),
                                                      converter.TempFolderPath,
                                                      out tempPath,
                                                      converter.srcPwd)
                    == ERetcode.Ok)
                {
                    Process.Start(new ProcessStartInfo(tempPath));
                }
            }
        }

        private void Open_mnu_Click(object sender, RoutedEventArgs e)
        {
            FileListItem item = FileList.SelectedItem as FileListItem;
            if (item != null)
            {
                OpenItem(item);
            }
        }

        private void Convert_mnu_Click(object sender, RoutedEventArgs e)
        {
            RunStatus(true);
        }
         
        private void RemoveSelectedItems_mnu_Click(object sender, RoutedEventArgs e)
        {
            RemoveSelectedItems();
        }

        private void RemoveConvertedItems_mnu_Click(object sender, RoutedEventArgs e)
        {
            RemoveConvertedItems();
        }

        private void ClearList_mnu_Click(object sender, RoutedEventArgs e)
        {
            ClearList();
        }

        /// <summary>
        /// An archive member has no folder of its own on disk, so the archive file is shown
        /// instead.
        /// </summary>
        private void OpenContainingFolder_mnu_Click(object sender, RoutedEventArgs e)
        {
            FileListItem item = FileList.SelectedItem as FileListItem;
            if (item != null)
            {
                if (String.IsNullOrEmpty(item.Archive))
                    Win32.ExploreFile(this.GetWindowHandle(), item.GetFullpath());
                else
                    Win32.ExploreFile(this.GetWindowHandle(), item.Archive);
            }
        }

        /// <summary>
        /// Opens the double-clicked row. A click outside any row finds no ListViewItem ancestor and
        /// does nothing. Any exception is caught and ignored.
        /// </summary>
        private void FileList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
                if (listBoxItem != null)
                {
                    var task = FileList.ItemContainerGenerator.ItemFromContainer(listBoxItem) as FileListItem;
                    if (task != null)
                    {
                        OpenItem(task);
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// An empty property name tells WPF that every property of this window changed, so all
        /// bindings re-read.
        /// </summary>
        private void RefreshBindings()
        {
            OnPropertyChanged("");
        }

        /// <summary>
        /// The selection is copied first, because removing items changes SelectedItems while it is
        /// being read. The list is unbound during the removal, then rebound and refreshed.
        /// </summary>
        private void RemoveSelectedItems()
        {
            List<FileListItem> selected = FileList.SelectedItems.Cast<FileListItem>().ToList();

            FileList.DataContext = null;
            selected.ForEach(RemoveItem);
            FileList.DataContext = fileItems;

            FileList.Items.Refresh();
            RefreshBindings();
        }

        /// <summary>
        /// Completed items are gathered into a separate list before removal, so fileItems does not
        /// change while Where enumerates it. When no item is completed, nothing is refreshed.
        /// </summary>
        private void RemoveConvertedItems()
        {
            var converted = new List<FileListItem>();
            converted.AddRange(fileItems.Where(item => item.status == FileListItem.Status.Completed));

            if (converted.Count > 0)
            {
                foreach (var item in converted)
                {
                    fileItems.Remove(item);
                }

                FileList.Items.Refresh();
                RefreshBindings();
            }
        }

        /// <summary>
        /// Deletes files flagged isTemporary, which are temp copies such as mail drops. It runs on
        /// close when the list is not kept.
        /// </summary>
        private void DeleteTemporaryFiles()
        {
            // Delete temporary files (e.g. dropped from mail client)
            foreach (FileListItem item in fileItems)
            {
                if (item.isTemporary)
                    Func.DeleteFile(item.GetFullpath());
            }
        }

        #endregion

        #region Drag-n-Drop list items

        /// <summary>
        /// Prepares a possible drag. Extended selection is restored on every press, because a
        /// multi-row drag switches the list to Multiple.
        /// </summary>
        private void FileList_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (FileList.SelectionMode != SelectionMode.Extended)
                FileList.SelectionMode = SelectionMode.Extended;

            var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
            if (listBoxItem != null)
            {
                // Leading tells FileList_PreviewMouseMove to start the drag once the pointer moves
                // past the system threshold.
                dragState = DragState.Leading;
                dragStartPoint = e.GetPosition(null);
                // A press on a row that is already part of a multi-row selection switches to
                // Multiple mode and returns. In Extended mode the same press would shrink the
                // selection to that one row before the drag takes it.
                if (listBoxItem.IsSelected && FileList.SelectedItems.Count > 1)
                {
                    // add next selected items to drag object
                    FileList.SelectionMode = SelectionMode.Multiple;
                    return;
                }
            }

            else
            {
                // A press on a column header keeps the selection, so a header click sorts without
                // clearing it.
                var columnHeader = Func.FindVisualAncestor<GridViewColumnHeader>((DependencyObject) e.OriginalSource);
                if (columnHeader != null) return;
                FileList.UnselectAll(); // clear selection if clicked on empty space
            }
        }

        private void FileList_PreviewMouseLeftButtonUp(object sender, MouseEventArgs e)
        {
            // Releasing the button before the pointer passes the threshold cancels the pending
            // drag.
            dragState = DragState.Start;
        }

        private void FileList_PreviewMouseMove(object sender, MouseEventArgs e)
        {
            if (dragState != DragState.Leading)
                return;

            if (e.LeftButton == MouseButtonState.Pressed)
            {
                Point point = e.GetPosition(null);

                // Either axis alone is enough. For example, with thresholds of 4 pixels, a move of
                // 3 px right and 5 px down starts a drag, because the vertical distance is over
                // its limit.
                if (Math.Abs(point.X - dragStartPoint.X) > SystemParameters.MinimumHorizontalDragDistance ||
                    Math.Abs(point.Y - dragStartPoint.Y) > SystemParameters.MinimumVerticalDragDistance)
                {
                    this.StartDrag<FileListItem>(e);
                }
            }
        }

        /// <summary>
        /// Starts dragging the selected rows. If the view is sorted, no drag happens:
        /// ApplySortOrder writes the sorted order into fileItems and the selection is restored, so
        /// the next drag works on that order.
        /// </summary>
        private void StartDrag<T>(MouseEventArgs e)
        {
            var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
            if (listBoxItem == null)
                return;
            // Adds the row under the pointer to the selection before the selection is captured.
            listBoxItem.IsSelected = true;

            // Orders the rows by their display index, so dropped items keep their visible order.
            List<FileListItem> list = FileList.SelectedItems.Cast<FileListItem>().OrderBy(GetDisplayIndex<T>).ToList();

            if (IsSorted())
            {
                ApplySortOrder();

                FileList.SelectedItems.Clear();
                foreach (var item in list)
                {
                    FileList.SelectedItems.Add(item);
                }
                return;
            }

            else
            {
                AddDragAdorners(list);

                // These handlers exist only during this drag. DoDragDrop blocks until the drop or
                // cancel, and they are detached right after it returns.
                FileList.PreviewDragOver += FileList_PreviewDragOver;
                FileList.DragLeave += new DragEventHandler(FileList_DragLeave);
                FileList.DragEnter += new DragEventHandler(FileList_DragEnter);

                // Main_grid_Drop recognises the custom "dndFormat" as a reorder within the list.
                var data = new DataObject("dndFormat", list);
                // Runs the modal drag loop. Main_grid_Drop can run inside it and reorder
                // fileItems.
                DragDrop.DoDragDrop(FileList, data, DragDropEffects.Move);

                FileList.PreviewDragOver -= FileList_PreviewDragOver;
                FileList.DragLeave -= new DragEventHandler(FileList_DragLeave);
                FileList.DragEnter -= new DragEventHandler(FileList_DragEnter);

                // Every adorner is removed from the layer and the list is emptied, so the next
                // drag starts with none.
                for (int i = 0; i < dragAdorners.Count; i++)
                {
                    adornerLayer.Remove(dragAdorners[i]);
                    dragAdorners[i] = null;
                }
                dragAdorners.Clear();
            }

            dragState = DragState.Start;
        }

        /// <summary>
        /// Accepts three kinds of dropped data, checked in this order: virtual files described by
        /// FileGroupDescriptor (such as messages dragged from a mail client), ordinary file paths,
        /// and the internal "dndFormat" reorder data. Only the first kind present is handled.
        /// </summary>
        private void Main_grid_Drop(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent("FileGroupDescriptor"))
            {
                try
                {
                    OutlookDataObject dataObject = new OutlookDataObject(e.Data);
                    // Names and contents are parallel arrays: entry i of the names belongs to
                    // entry i of the contents.
                    string[] filegroupDescriptor = (string[]) dataObject.GetData("FileGroupDescriptorW");
                    MemoryStream[] fileContents = (MemoryStream[]) dataObject.GetData("FileContents");

                    // Virtual files have no path on disk, so each one is written under the
                    // expanded downloads folder. If that folder cannot be created, the whole drop
                    // is ignored.
                    string temp_folder_for_temp_file = ExpandFolderMacros(downloadsFolder);
                    if (!Func.CreateFolder(temp_folder_for_temp_file))
                    {
                        return;
                    }

                    var list = new List<Dictionaries.Authentication>();

                    for (int i = 0; i < filegroupDescriptor.Length; i++)
                    {
                        string filegroupDescriptor1 = filegroupDescriptor[i];
                        MemoryStream fileContents1 = fileContents[i];

                        // File.Create would overwrite a file with the same name, so the name is
                        // passed through MakeFilenameUnique first.
                        string filename = Func.MakeFilenameUnique(LongPath.Combine(temp_folder_for_temp_file, filegroupDescriptor1));
                        using (var fs = File.Create(filename))
                        {
                            fileContents1.WriteTo(fs);
                            fs.Close();
                        }

                        // _Message marks the copy as temporary, so DeleteTemporaryFiles deletes it on close
                        // when the list is not kept.
                        var entry = new Dictionaries.Authentication
                                      {
                                          stub = filename, _Message = true
                                      };

                        // Delivery time is fetched only while its column is shown.
                        if (IsMailDeliveryTimeVisible)
                        {
                            FileType mailFileType;
                            if (converter.fileInfo.GetFileType(filename, out mailFileType) == ERetcode.Ok && mailFileType == FileType.Msg || mailFileType == FileType.Eml)
                            {
                                entry.m_Error = GetMessageDeliveryTime(filename);
                            }
                        }

                        list.Add(entry);
                    }

                    if (list.IsEmpty())
                    {
                        return;
                    }

                    // The entries go through the list-entry path of LoadFiles, which copies
                    // _Message to each new item's isTemporary.
                    int added = LoadFiles(LoadSource.DraggableList, list);
                    if (added > 0)
                    {
                        ScrollToLastItem();
                        log.Info(String.Format("DnD-Outlook:Loaded {0} file(s) to the list", added));
                    }
                }

                catch
                {
                }
                return;
            }


            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                string[] dragdropFilenames = (string[]) e.Data.GetData(DataFormats.FileDrop);

                // required to build file list (eliminating logging paths length changes between runs)
                var lst = new List<string>();
                foreach (var t in dragdropFilenames)
                {
                    // Each path is turned into its long form. For example, an 8.3 short name
                    // becomes the full name, so the same file always gets the same path in the
                    // list and in the log.
                    lst.Add(Win32.GetLongPathName(t));
                }

                if (lst.IsEmpty()) return;

                log.LogUserAction("Drag-n-Drop files recieved\n");

                // offs is the length of the first path's folder. It becomes the root length of
                // every new item, so ConvertItem can rebuild subfolders relative to that folder.
                // If GetDirectoryName throws, offs stays 0 and no subfolders are restored for
                // these items.
                int offs = 0;
                try
                {
                    offs = LongPath.GetDirectoryName(dragdropFilenames[0]).Length;
                }
                catch
                {
                }
                int added = LoadFiles(LoadSource.DraggableList, lst, null, offs);
                if (added > 0)
                {
                    // LoadFiles unbinds the list while it loads, so the list is rebound here
                    // before scrolling to the newest item.
                    FileList.DataContext = fileItems;
                    FileList.ScrollIntoView(FileList.Items[FileList.Items.Count - 1]);
                    SetWorkState(WorkState.Idle);
                }
            }


            else if (e.Data.GetDataPresent("dndFormat"))
            {
                // Internal reorder. Each dragged item moves to the index of the row under the drop
                // point, or to the end of the list when the drop lands below the rows.
                var cfes = e.Data.GetData("dndFormat") as List<FileListItem>;

                var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);

                foreach (var search in cfes)
                {
                    if (listBoxItem != null)
                    {
                        var dest = FileList.ItemContainerGenerator.ItemFromContainer(listBoxItem);

                        // The target index is looked up again for each dragged item, because every
                        // earlier move shifts the position of the target row.
                        int destinationIndex = FileList.Items.IndexOf(dest);
                        if (destinationIndex < 0) continue;
                        fileItems.Remove(search);
                        fileItems.Insert(destinationIndex, search);
                    }

                    else
                    {
                        fileItems.Remove(search);
                        fileItems.Add(search);
                    }
                }

                // Reselects the moved items so they stay highlighted after the reorder.
                FileList.SelectedItems.Clear();
                foreach (var item1 in cfes)
                {
                    FileList.SelectedItems.Add(item1);
                }

                // WPF 3.0 does not refresh list grid values
                FileList.Items.Refresh();
            }
        }

        /// <summary>
        /// Highlights the row under the pointer unless it is one of the dragged rows. The old
        /// background is kept in Tag for FileList_DragLeave.
        /// </summary>
        private void FileList_DragEnter(object sender, DragEventArgs e)
        {
            // Data that is not "dndFormat", or a drop onto the drag source itself, gets no-drop
            // feedback. The highlighting below still runs.
            if (!e.Data.GetDataPresent("dndFormat") || sender == e.Source)
            {
                e.Effects = DragDropEffects.None;
            }

            var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
            if (listBoxItem != null)
            {
                var item = listBoxItem.Content as FileListItem;
                if (item != null)
                {
                    var cfes = e.Data.GetData("dndFormat") as List<FileListItem>;
                    // Rows that are being dragged are never highlighted.
                    if (cfes != null && !cfes.Contains(item))
                    {
                        // The current background goes into Tag, so FileList_DragLeave can restore
                        // it.
                        listBoxItem.Tag = listBoxItem.Background;
                        listBoxItem.Background = new SolidColorBrush(Func.ToColor(4288208379u));
                    }
                }
            }
        }

        /// <summary>
        /// Creates one adorner per dragged row whose container exists. A row that is virtualized
        /// out of view has no container and gets no adorner.
        /// </summary>
        private void AddDragAdorners(List<FileListItem> items)
        {
            if (adornerLayer == null)
            {
                adornerLayer = AdornerLayer.GetAdornerLayer(FileList);
            }

            if (dragAdorners == null)
            {
                dragAdorners = new List<DragAdorner>();
            }

            foreach (FileListItem item in items)
            {
                var itemContainer = FileList.ItemContainerGenerator.ContainerFromItem(item) as ListViewItem;
                if (itemContainer != null)
                {
                    // A VisualBrush of the row draws a live image of it at 65% opacity.
                    DragAdorner simpleDragAdorner = new DragAdorner(itemContainer, itemContainer.RenderSize, new VisualBrush(itemContainer))
                        {
                            Opacity = 0.65
                        };

                    adornerLayer.Add(simpleDragAdorner);
                    dragAdorners.Add(simpleDragAdorner);
                }
            }
        }

        /// <summary>
        /// Once FileList_DragLeave has set dragLeftList, the drag is cancelled, so the rows cannot
        /// be dropped outside the list.
        /// </summary>
        private void FileList_QueryContinueDrag(object sender, QueryContinueDragEventArgs e)
        {
            if (dragLeftList)
            {
                e.Action = DragAction.Cancel;
                e.Handled = true;
            }
        }

        /// <summary>
        /// Leaving the list's content bounds sets dragLeftList. The row highlight is undone using the
        /// brush saved in Tag.
        /// </summary>
        private void FileList_DragLeave(object sender, DragEventArgs e)
        {
            // Only a leave reported by the list itself is tested against its content bounds.
            // Moving from one row to another inside the list does not set dragLeftList.
            if (e.OriginalSource == FileList)
            {
                Point point = e.GetPosition(FileList);

                var test = VisualTreeHelper.GetContentBounds(FileList);
                if (!test.Contains(point))
                {
                    dragLeftList = true;
                    e.Handled = true;
                }
            }

            // Unhighlight item
            var listBoxItem = Func.FindVisualAncestor<ListViewItem>((DependencyObject) e.OriginalSource);
            if (listBoxItem != null)
            {
                var item = listBoxItem.Content as FileListItem;
                if (item != null)
                {
                    var cfes = e.Data.GetData("dndFormat") as List<FileListItem>;
                    if (cfes != null && !cfes.Contains(item))
                    {
                        // Restores the saved background. A row that was never highlighted has no
                        // Tag and keeps its own background.
                        if (listBoxItem.Tag != null) listBoxItem.Background = listBoxItem.Tag as Brush;
                    }
                }
            }
        }

        /// <summary>
        /// Moves every adorner with the pointer. The left edge follows the pointer's X inside the
        /// list. The top is the vertical travel since the press plus 1.3 row heights. For example,
        /// a press at Y 100, a pointer at Y 150 and a 20 px row give OffsetTop 50 + 26 = 76.
        /// </summary>
        private void FileList_PreviewDragOver(object sender, DragEventArgs e)
        {
            foreach (DragAdorner adorner in dragAdorners)
            {
                adorner.OffsetLeft = e.GetPosition(FileList).X;
                adorner.OffsetTop = e.GetPosition(this).Y - dragStartPoint.Y + adorner.AdornedElement.RenderSize.Height*1.3;
            }
        }

        #endregion

        #region Version check

        /// <summary>
        /// Collapses the featured-product panel. It is called during Window_Loaded and after the
        /// Settings dialog returns OK.
        /// </summary>
        private void HideFeaturedProduct()
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Opens the link of the shown entry through app.GetFeaturedProductLink. Does nothing when
        /// there is no list or the index is out of range.
        /// </summary>
        private void FeaturedProductPanel_MouseUp(object sender, MouseButtonEventArgs e)
        {
            if (featuredProducts != null && (featuredProductIndex < featuredProducts.Count))
            {
                Process.Start(app.GetFeaturedProductLink(featuredProducts[featuredProductIndex].link));
            }
        }

        private void FeaturedProductClose_btn_Click(object sender, RoutedEventArgs e)
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        #endregion

        /// <summary>
        /// Entry with a registry check. isInstalled is true when the value exists under
        /// CurrentUser, else under LocalMachine. Any registry error gives false.
        /// </summary>
        private class FeaturedProduct
        {
            public string name;
            public string text;

            public string link;
            public bool isInstalled;

            /// <summary>
            /// Checks the CurrentUser hive first and looks in LocalMachine only when the value is
            /// missing there. name is stored, but text and link are left unset by this constructor.
            /// </summary>
            public FeaturedProduct(string name, string registryKey, string valueName)
            {
                RegistryValue context;
                context.key = registryKey;
                context.valueName = valueName;

                this.name = name;
                try
                {
                    isInstalled = RegistryValueExists(Microsoft.Win32.RegistryHive.CurrentUser, ref context);
                    if (!isInstalled)
                        isInstalled = RegistryValueExists(Microsoft.Win32.RegistryHive.LocalMachine, ref context);
                }

                catch
                {
                    isInstalled = false;
                }
            }
            
            /// <summary>
            /// The value counts as present when RegGetValue_32_64 returns anything other than null.
            /// ref passes the struct without copying it.
            /// </summary>
            private static bool RegistryValueExists(Microsoft.Win32.RegistryHive hive, ref RegistryValue value)
            {
                return Win32.RegGetValue_32_64(hive, value.key, value.valueName, null) != null;
            }

            private struct RegistryValue
            {
                public string key;

                public string valueName;
            }
        }

        /// <summary>
        /// Counters for one load. attempted counts attempts and added counts
        /// added files. The others count errors, duplicates, mask refusals, non-documents,
        /// unsupported or missing apps, unsupported archive items and files not found.
        /// </summary>
        public class LoadCounters
        {
            /// <summary>
            /// Incremented for each file tried and decremented for containers that expand into
            /// their contents, mask refusals and duplicates. attempted equal to added therefore
            /// means every real file asked for was loaded, and no report is shown.
            /// </summary>
            public int attempted = 0;
            public int added = 0;
            public int failed = 0;
            public int duplicates = 0;
            public int maskRefused = 0;
            public int notDocuments = 0;
            public int unsupported = 0;
            public int unsupportedArchiveItems = 0;
            public int notFound = 0;
            /// <summary>
            /// Set by PrepareReport.
            /// </summary>
            public bool ocrUpdateNeeded = false;
            /// <summary>
            /// FileLoader stops adding to these lists at about 1024 entries, but the matching
            /// counters keep growing.
            /// </summary>
            public List<string> notFoundFiles = new List<string>();
            public List<Tuple<string, string>> failedFiles = new List<Tuple<string, string>>();
            public List<string> notDocumentExts = new List<string>();
            public List<string> notDocumentFiles = new List<string>();
            public List<string> unsupportedArchiveExts = new List<string>();
            public List<Tuple<string, AppId>> unsupportedExts = new List<Tuple<string, AppId>>();
            /// <summary>
            /// The sets collect distinct extensions while loading runs. PrepareReport copies them
            /// into the lists above.
            /// </summary>
            public HashSet<string> notDocumentExtSet = new HashSet<string>();
            public HashSet<string> unsupportedArchiveExtSet = new HashSet<string>();
            public HashSet<Tuple<string, AppId>> unsupportedExtSet = new HashSet<Tuple<string, AppId>>();
            
            /// <summary>
            /// Must run before the report reads the lists, because those lists are filled only
            /// here. ocrUpdateNeeded becomes true when app info for AppId.Local_XIP exists and its
            /// servicePack is below 2. The main window is taken from
            /// Application.Current.MainWindow.
            /// </summary>
            public void PrepareReport()
            {
                notDocumentExts = notDocumentExtSet.ToList();
                unsupportedArchiveExts = unsupportedArchiveExtSet.ToList();
                unsupportedExts = unsupportedExtSet.ToList();
                // Build ABBYY OCR notification
                var abbyy_info = (Application.Current.MainWindow as MainWindow).converter.appInfo.GetAppInfo(AppId.Local_XIP);
                ocrUpdateNeeded = abbyy_info != null && (abbyy_info.servicePack < 2);
            }

        }

        /// <summary>
        /// Custom sort for four columns. Status sorts by enum order. Name uses StrCmpLogicalW, so
        /// "file2" comes before "file10". Size sorts by the sign of the difference.
        /// MailDeliveryTime sorts by date. Any other column, or values that are not FileListItem,
        /// compare as equal.
        /// </summary>
        private class ItemComparer : System.Collections.IComparer
        {
            private string column;
            public ListSortDirection direction;
            public ItemComparer(string column, ListSortDirection direction)
            {
                this.column = column;
                this.direction = direction;
            }

            int System.Collections.IComparer.Compare(object x, object y)
            {
                int num = 0;

                FileListItem item1;
                if ((item1 = x as FileListItem) != null)
                {
                    FileListItem item2;
                    if ((item2 = y as FileListItem) != null)
                    {
                        if (column == "Status")
                        {
                            num = item1.status - item2.status;
                        }
                        else if (column == "Name")
                        {
                            // LogicalComparer
                            num = NativeMethods.StrCmpLogicalW(item1.Name, item2.Name);
                        }
                        else if (column == "Size")
                        {
                            // The difference is reduced to -1, 0 or 1 instead of being returned
                            // directly. For example, 5 GB against 1 KB gives 1.
                            var retval = item1.fileSize - item2.fileSize;
                            num = (retval < 0) ? -1 : (retval == 0) ? 0 : 1;
                        }
                        else if (column == "MailDeliveryTime")
                        {
                            num = DateTime.Compare(item1.mailDeliveryTime, item2.mailDeliveryTime);
                        }
                        // Descending order only flips the sign, so 1 becomes -1.
                        if (direction == ListSortDirection.Descending)
                        {
                            num = -num;
                        }
                    }
                }

                return num;
            }
        }

        /// <summary>
        /// Flips the sort of a column and returns the new direction. The old direction is taken
        /// from the first SortDescription when it belongs to this column, and then from the view's
        /// custom comparer when one is set, whatever column that comparer sorts. The first click on
        /// an unsorted column therefore gives Ascending.
        /// </summary>
        private ListSortDirection SortBy(ICollectionView view, string column)
        {
            ListSortDirection sortOrder = ListSortDirection.Descending;
            if (view.SortDescriptions.Count > 0)
            {
                SortDescription sortDescription = view.SortDescriptions[0];
                if (sortDescription.PropertyName == column)
                    sortOrder = sortDescription.Direction;
                // Clears the existing descriptions, so only one column sorts at a time.
                view.SortDescriptions.Clear();
            }


            var lastView = (ListCollectionView) CollectionViewSource.GetDefaultView(FileList.ItemsSource);
            if (lastView != null && lastView.CustomSort != null)
                sortOrder = (lastView.CustomSort as ItemComparer).direction;


            // The flip: a column last sorted Ascending now sorts Descending, and the reverse.
            sortOrder = ((sortOrder == ListSortDirection.Ascending) ? (ListSortDirection.Descending) : (ListSortDirection.Ascending));

            // 
            // Fix WPF 3.0 .NET BUG ( names case-sensetive comparison )
            // 
            if (column != "Name" && column != "Size" && column != "Status" && column != "MailDeliveryTime")
                view.SortDescriptions.Add(new SortDescription(column, sortOrder));

            else if (lastView != null)
                lastView.CustomSort = new ItemComparer(column, sortOrder);

            return sortOrder;
        }
        #region Drag-n-Drop Column header

        /// <summary>
        /// True while some column header shows a sort arrow.
        /// </summary>
        private bool IsSorted()
        {
            return sortedColumnHeader != null;
        }

        /// <summary>
        /// Writes the visible sort into the data. The items are copied in displayed order into a
        /// new collection, every sort is dropped, the header arrow is reset, and the new collection
        /// replaces fileItems. After this, the order of fileItems is the order the user saw.
        /// </summary>
        private void ApplySortOrder()
        {
            if (sortedColumnHeader == null) return;

            // The new collection gets the same comparer type and UniqueContent flag, so the
            // duplicate check in AddItem behaves as before.
            ObservableUniqueCollection<FileListItem> newDnDList = new ObservableUniqueCollection<FileListItem>(new FileListItemComparer())
                {UniqueContent = fileItems.UniqueContent};

            foreach (var item in FileList.Items)
            {
                newDnDList.Add(item as FileListItem);
            }

            FileList.DataContext = null;
            fileItems.Clear();
            FileList.Items.SortDescriptions.Clear();
            // Any custom comparer left on the default view is removed, so the new collection shows
            // in insertion order.
            var lastView = (ListCollectionView) CollectionViewSource.GetDefaultView(FileList.ItemsSource);
            if (lastView != null && lastView.CustomSort != null)
                lastView.CustomSort = null;

            sortedColumnHeader.Column.HeaderTemplate = this.Resources["HeaderTemplateDefault"] as DataTemplate;

            fileItems = newDnDList;
            FileList.DataContext = fileItems;

            sortedColumnHeader = null;
        }

        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// SetWorkState and ApplyLayout raise this with many names, or with an empty name to
        /// refresh every binding.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        /// <summary>
        /// Expands environment variables and the %APPNAME% macro in the folder path
        /// </summary>
        /// <param name="folder">Folder path with macros</param>
        /// <returns>Expanded folder path</returns>
        internal string ExpandFolderMacros(string folder)
        {
            // Expands %VAR% environment variables first, then the %APPNAME% macro without regard
            // to case. For example, the default downloads folder becomes the user's Downloads
            // folder followed by "\DocuFreezer".
            return Environment.ExpandEnvironmentVariables(folder).Replace("%APPNAME%", "DocuFreezer", StringComparison.InvariantCultureIgnoreCase);
        }

        #region User input events

        /// <summary>
        /// The drop hint shows only when the list is empty and the state is not None. For example,
        /// Idle with no files shows it, and a single file hides it.
        /// </summary>
        public Visibility DnDVisible
        {
            get
            {
                if (GetWorkState() != WorkState.None && fileItems.Count <= 0)
                {
                    return Visibility.Visible;
                }

                return Visibility.Collapsed;
            }
        }

        public WorkState GetWorkState()
        {
            return workState;
        }

        public void SetWorkState(WorkState newState)
        {
            // Once Terminated, every later change is refused. A Stopped or Idle set by the
            // conversion loop therefore cannot undo the pending close.
            if (workState == WorkState.Terminated)
                return;

            // Reset progress bar when leaving Paused state
            if (workState == WorkState.Paused && newState != WorkState.Paused)
                taskbarItemInfo.ProgressValue = 0;


            workState = newState;

            //
            // Close program after background thread finishes
            //
            if (workState == WorkState.Terminated)
            {
                // Closing waits until the converter is idle. No property changes are raised on
                // this path.
                CloseWhenConverterIdle();
                return;
            }

            // Yellow progress bar for Paused mode
            taskbarItemInfo.ProgressState = workState == WorkState.Paused
                                              ? TaskbarItemProgressState.Paused
                                              : TaskbarItemProgressState.Normal;

            // Both OnPropertyChanged are requred for refresh without Execute command from background thread
            OnPropertyChanged("IsUserActivityEnabled");
            OnPropertyChanged("IsStartStopButtonEnabled");
            OnPropertyChanged("CanUpdateNonEmptyList");
            OnPropertyChanged("SBInfo_Status");
            OnPropertyChanged("SBInfo_List");
            OnPropertyChanged("DnDVisible");
            OnPropertyChanged("StartStopBtnProperty");
        }

        /// <summary>
        /// True when the output is one combined multipage PDF or TIFF. ConvertItem then does not
        /// restore subfolders.
        /// </summary>
        private bool IsCombinedOutput()
        {
            // Append mode of the chosen output type means one combined file. For example, PDF
            // output with PDF Append gives true, while TIFF output with only PDF set to Append
            // gives false.
            bool hasMerge = (outFileType == FileType.Pdf && converter.S_Pdf.MultipageType == MultipageType.Append) ||
                            (outFileType == FileType.Tiff && converter.S_Tiff.MultipageType == MultipageType.Append);

            return hasMerge;
        }

        #endregion

        #region Status Bar

        /// <summary>
        /// Adding files, editing settings and opening About are allowed only while Idle or Paused.
        /// </summary>
        public bool IsUserActivityEnabled
        {
            get
            {
                return GetWorkState() == WorkState.Idle ||
                       GetWorkState() == WorkState.Paused;
            }
        }

        /// <summary>
        /// Start/Stop stays enabled while Running so it can act as Stop. It is disabled while
        /// Loading, Stopped or Terminated.
        /// </summary>
        public bool IsStartStopButtonEnabled
        {
            get
            {
                return GetWorkState() == WorkState.Idle ||
                    GetWorkState() == WorkState.Running ||
                    GetWorkState() == WorkState.Paused;

            }
        }

        public bool CanUpdateNonEmptyList
        {
            get
            {
                return IsUserActivityEnabled && FileList.Items.Count > 0;
            }
        }

        public bool CanUpdateSelectedItems
        {
            get
            {
                return IsUserActivityEnabled && FileList.SelectedItems.Count > 0;
            }
        }

        #endregion

        /// <summary>
        /// Func.DoEvents runs before the state is read, so a Stop handled during that call is
        /// already seen by this check. True when the state is Stopped or Terminated.
        /// </summary>
        public bool IsCancelling()
        {
            Func.DoEvents();

            return (GetWorkState() == WorkState.Stopped || GetWorkState() == WorkState.Terminated);
        }

        #region Implements

        /// <summary>
        /// Output type as text for the combo box. Choosing a different type resets every item to
        /// Waiting. Setting the same type does nothing.
        /// </summary>
        public string SelectedDocumentType
        {
            get
            {
                return Func.FileType2String(outFileType);
            }
            set
            {
                FileType newType = Func.String2DocumentType(value);
                if (outFileType != newType)
                {
                    outFileType = newType;
                    OnPropertyChanged("SelectedDocumentType");

                    ResetItemsToWaiting();
                }
            }
        }

        #endregion
    }
 }
