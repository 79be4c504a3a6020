/*
 * Brings user input into the file list and reads and writes saved lists. FileLoader holds
 * everything for one load: counters, root length, include masks and the source of the load.
 * AddFolder walks folders and calls AddFile for each file. AddFile expands shortcuts, saved lists,
 * archives and mailboxes into their members, passes each real file to MainWindow.AddItem, and
 * records the outcome in LoadCounters. Each step checks for the Stopped state, so a cancel ends
 * the walk between files. The second part handles the INI list format: SaveFileList writes F_n
 * sections, and ReadFileList reads them or hands the older I<n> layout to ReadOldFileList.
 * LoadFileList first turns Excel input into such a list and then loads its entries.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using TaskProcessor.Communicator;
using Utils;

namespace DocuFreezer.Expressions
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        #region File Loading

        /// <summary>
        /// A new instance is created for each LoadFiles call. Its type parameter only matches the
        /// item type of LoadFiles.
        /// </summary>
        private sealed class FileLoader<T>
        {
            public LoadCounters counters;
            public MainWindow mainWindow;
            /// <summary>
            /// Folder prefix length stored on each item as its root length. 0 means ConvertItem
            /// does not restore subfolders for that item.
            /// </summary>
            public int rootLength;
            /// <summary>
            /// Time of the last progress text update. AddFile refreshes the panel at most once
            /// every 0.3 seconds.
            /// </summary>
            public DateTime lastProgressTime;

            /// <summary>
            /// Name masks from the Add Folder filter, or null to accept any name.
            /// </summary>
            public List<string> includeMasks;
            /// <summary>
            /// Where the load came from. AddFile uses it to decide whether a mask refusal counts as
            /// a non-document.
            /// </summary>
            public LoadSource source;

            /// <summary>
            /// Shows the load report modally over the main window. LoadFiles queues this call
            /// whenever attempted and added differ.
            /// </summary>
            internal void ShowReport()
            {
                new Stubs.LoadReportDialog(counters) {Owner = mainWindow}.ShowDialog();
            }
            
            /// <summary>
            /// Adds the folder's own files first. Then, if recurseSubfolders is set, it walks each
            /// subfolder that is not excluded, depth first. Any exception, such as an unreadable
            /// folder, silently ends the walk of that folder, and files already added stay in the
            /// list.
            /// </summary>
            internal void AddFolder(string folderPath)
            {
                try
                {
                    foreach (var file in LongDirectory.GetFiles(folderPath))
                    {
                        if (mainWindow.GetWorkState() == WorkState.Stopped)
                        {
                            return; // loading is cancelled
                        }

                        // fileInFolder is true for files found by walking a folder, so a mask
                        // refusal of such a file is not reported as a non-document.
                        AddFile(file, null, true, null);
                    }

                    if (mainWindow.converter.recurseSubfolders)
                    {
                        foreach (var folder in LongDirectory.GetDirectories(folderPath))
                        {
                            if (mainWindow.GetWorkState() == WorkState.Stopped)
                            {
                                return; // loading is cancelled
                            }

                            //
                            // Continue to build sub-folders list ONLY if user-defined partial PathMask is not matched to current folder
                            //

                            bool excluded = false;
                            if (!mainWindow.converter.subfolderExcludeMasks.IsNullOrEmpty())
                            {
                                // Each partial path from GetAllSubPaths is tested against the
                                // exclusion masks. The first match excludes the whole subfolder
                                // and everything below it.
                                foreach (string partialPath in LongPath.GetAllSubPaths(folder))
                                {
                                    if (Func.IsMatchTextWithWildCardsList(partialPath, mainWindow.converter.subfolderExcludeMasks, false))
                                    {
                                        excluded = true;
                                        break;
                                    }
                                }
                            }

                            if (!excluded) AddFolder(folder);
                        }
                    }
                }

                catch
                {
                }
            }

            /// <summary>
            /// Returns the index of the added item in fileItems, or -1. Shortcuts, lists and
            /// archives expand into their contents, return -1, and undo their own attempt count so
            /// only the contents are counted.
            /// </summary>
            internal int AddFile(string @file, Archive.Entry arcEntry, bool fileInFolder, in Dictionaries.Authentication listEntry)
            {
                // Stopped means the user cancelled loading, so nothing is counted.
                if (mainWindow.GetWorkState() == WorkState.Stopped)
                {
                    return -1;
                }


                // Counted at the start. Container branches, mask refusals and duplicates undo
                // this, so attempted ends up as the number of real files tried.
                counters.attempted++;


                // Add only files that have specified extension/identities
                string ext;
                try
                {
                    // A path that GetExtension cannot handle counts as failed, without an entry in
                    // failedFiles.
                    ext = LongPath.GetExtension(file).ToLowerInvariant();
                }
                catch
                {
                    counters.failed++;
                    return -1;
                }


                // Local copy, so a shortcut can set it to 0 without changing rootLength for other
                // files.
                int root = rootLength;


                switch (ext)
                {
                    //
                    // Shortcut
                    //

                    case ".lnk":
                        string target;
                        ERetcode lnkRes = ShortcutReader.GetTarget(file, out target);
                        if (lnkRes != ERetcode.Ok)
                        {
                            // failedFiles stops growing at about 1024 entries, but the failed
                            // counter keeps rising.
                            if (counters.failedFiles.Count <= 1024)
                                counters.failedFiles.Add(new Tuple<string, string>(file, Func.GetErrorCodeString(lnkRes)));
                            counters.failed++;
                            return -1;
                        }

                        // A shortcut to a folder adds only that folder's top-level files, without
                        // recursion. The shortcut itself is not counted.
                        if (Func.FolderExists(target))
                        {
                            foreach (var linkedFile in LongDirectory.GetFiles(target))
                            {
                                if (mainWindow.GetWorkState() == WorkState.Stopped)
                                {
                                    return -1;
                                }

                                AddFile(linkedFile, null, false, null);
                            }

                            counters.attempted--;
                            return -1;
                        }

                        // A shortcut to a file continues with the target path and root 0, so that
                        // item's output goes directly into the output folder without subfolders.
                        file = target;
                        root = 0;
                        break;

                    //
                    // File list
                    //
                    
                    case ".lst":
                    case ".flist":
                        List<Dictionaries.Authentication> entries;
                        // A nested .lst or .flist is read with the same reader as Load List.
                        // Entries with a helper value become archive members, and the others are
                        // treated as plain paths.
                        if (mainWindow.ReadFileList(@file, out entries) > 0 && !entries.IsNullOrEmpty())
                        {
                            foreach (Dictionaries.Authentication dictFileItem in entries)
                            {
                                if (mainWindow.GetWorkState() == WorkState.Stopped)
                                {
                                    return -1;
                                }

                                int entryIndex;
                                if (dictFileItem.helper.IsNullOrEmpty())
                                {
                                    entryIndex = AddFile(dictFileItem.stub, null, false, dictFileItem);
                                }
                                else
                                {
                                    // The archive entry is rebuilt from the saved fields, so the
                                    // member is listed without opening the archive again.
                                    entryIndex = AddFile(dictFileItem.stub, 
                                        new Archive.Entry
                                        {
                                            path = dictFileItem.stub,
                                            archive = dictFileItem.helper,
                                            duplicateIndex = dictFileItem._Dispatcher,
                                            size = dictFileItem.m_Server,
                                            lastModifiedTime = dictFileItem._Class,
                                            mailDeliveryTime = dictFileItem.m_Error ?? DateTime.MinValue
                                            
                                        }, 
                                            
                                        false, dictFileItem);
                                }

                                if (entryIndex != -1)
                                {
                                    // The entry's own root length and _Message flag replace what
                                    // AddItem set on the new item.
                                    mainWindow.fileItems[entryIndex].SetRootLength(dictFileItem._Indexer);
                                    mainWindow.fileItems[entryIndex].isTemporary = dictFileItem._Message;
                                }
                            }
                        }

                        counters.attempted--;
                        return -1;
                        
                    //
                    // Archives
                    //
                    
                    case ".zip":
                    case ".rar":
                    case ".7z":
                    case ".tar":
                    case ".gzip":
                    case ".pst":
                    case ".ost":
                    case ".p7m":
                        List<Archive.Entry> list = null;

                        // Extensions that Archive.IsArchiveExt accepts are listed by
                        // Archive.GetFiles. Every other extension in this case goes to the
                        // converter's GetAttachments, which receives srcPwd by ref.
                        ERetcode dres = Archive.IsArchiveExt(ext)
                            ? Archive.GetFiles(file, out list, mainWindow.converter.TempFolderPath,
                                mainWindow.converter.srcPwd)
                            : mainWindow.converter.GetAttachments(file, ref list, ref mainWindow.converter.srcPwd);
 
                        if (dres == ERetcode.Ok)
                        {
                            foreach (var dir in list)
                            {
                                if (mainWindow.GetWorkState() == WorkState.Stopped)
                                {
                                    return -1;
                                }

                                // Exclude folders
                                if (!Archive.IsArchivePath(dir.path))
                                {
                                    AddFile(dir.path, dir, false, null);
                                }
                            }

                            counters.attempted--;
                            return -1;
                        }

                        // A container that cannot be opened counts once as failed and keeps its
                        // attempt.
                        counters.failed++;
                        return -1;
                }

                // The loading panel appears once more than 256 real files have been attempted in
                // the Loading state, so small loads never show it.
                if (counters.attempted > 256 && !mainWindow.loadFilesPanelShown &&
                    mainWindow.GetWorkState() ==
                    WorkState.Loading)
                {
                    mainWindow.LoadFilesPanelVisible = Visibility.Visible;
                }


                if (mainWindow.loadFilesPanelShown)
                {
                    // The text updates at most once every 0.3 seconds. Func.DoEvents between
                    // updates lets the panel repaint and the Cancel button respond.
                    if ((DateTime.Now - lastProgressTime).TotalSeconds > 0.3)
                    {
                        mainWindow.LoadingFiles_txt.Text = String.Format(global::Utils.Localization.T._("Loading files... ({0})"),
                                                          counters.added);
                        mainWindow.LoadingFile_txt.Text = file;
                        Func.DoEvents();

                        lastProgressTime = DateTime.Now;
                    }
                }

                AppId id;
                int index;
                // AddItem applies the skip and include masks, the convertibility check, the
                // existence check and the duplicate check. index receives the new position, or -1.
                ERetcode res = mainWindow.AddItem(file, out id, out index, includeMasks, root, arcEntry, counters, listEntry);

                // ReSharper disable SwitchStatementMissingSomeCases
                switch (res)
                {
                    case ERetcode.UnsupportedFileType:
                    case ERetcode.ApplicationIsNotInstalled:
                        counters.unsupported++;
                        if (counters.unsupportedExtSet.Count<=1024)
                        counters.unsupportedExtSet.Add(new Tuple<string, AppId>(ext, id));

                        break;

                    case ERetcode.FilesNotFound:
                    case ERetcode.FileNotFound:
                        counters.notFound++;
                        if (counters.notFoundFiles.Count < 1024)
                            counters.notFoundFiles.Add(file);

                        break;

                    case ERetcode.Ok:
                        counters.added++;
                        break;

                    case ERetcode.FileExtensionIsntInList:
                        // A file the user chose directly (dropped, picked in Add Files, or pasted)
                        // that the masks refuse is reported as a non-document. Mask refusals
                        // during a folder walk are not reported and are removed from attempted.
                        if (!fileInFolder && (source == LoadSource.DraggableList || source == LoadSource.FileNames || source == LoadSource.FilesFromClipboard))
                        {
                            goto case ERetcode.UnsupportedDocumentType;
                        }

                        counters.maskRefused++;
                        counters.attempted--;
                        break;

                    case ERetcode.FileAlreadyExists:
                        counters.duplicates++;
                        // A duplicate counts neither as an attempt nor as a failure, so adding a
                        // file that is already listed does not bring up the report.
                        counters.attempted--;
                        break;

                    case ERetcode.UnsupportedDocumentType:
                        counters.notDocuments++;
                        if (counters.notDocumentExtSet.Count < 1024)
                            counters.notDocumentExtSet.Add(ext);
                        if (counters.notDocumentFiles.Count <= 1024)
                            counters.notDocumentFiles.Add(LongPath.GetFileName(file));
                        break;

                    case ERetcode.ArchiveFileFormatNotSupported:
                        counters.unsupportedArchiveItems++;
                        if (counters.unsupportedArchiveExtSet.Count <= 1024) counters.unsupportedArchiveExtSet.Add(ext);
                        if (counters.notDocumentFiles.Count <= 1024)
                            counters.notDocumentFiles.Add(LongPath.GetFileName(file));
                        break;

                        //
                        // Include unsupported files 
                        //
                    case ERetcode.FailedToLoadProductDll:
                    // These two codes are reported the same way as non-documents.
                    case ERetcode.BadOrMissingSettingsFile:
                        goto case ERetcode.UnsupportedDocumentType;

                    default:
                        if(counters.failedFiles.Count<=1024)
                        counters.failedFiles.Add(new Tuple<string, string>(file, Func.GetErrorCodeString(res)));
                        counters.failed++;
                        break;
                }

                // -1 unless AddItem added the file.
                return index;
            }
        }

        #endregion

        #region Save & Load list

        /// <summary>
        /// Imports a list. Excel goes to INI through the converter, and ConvertOldFileList rewrites that
        /// INI in place. A shown sort is baked in before adding. Returns OK only if something was
        /// added, BadFileFormat if entries exist but none were added, TagNotFound if nothing was
        /// read. The log record gets the final code in finally.
        /// </summary>
        private ERetcode LoadFileList(string path, out int loaded)
        {
            loaded = 0;

            // dres stays ItemNotFound when no entries can be read.
            ERetcode dres = ERetcode.ItemNotFound;

            // Log output goes to a new record until finally restores it with the final code.
            var logRecord =
                log.RedirectOutputTo(log?.NewRec("Try load file-list \"" + path + "\"", "?"));

            try
            {
                FileType fileType;
                if (converter.fileInfo.GetFileType(path, out fileType) == ERetcode.Ok)
                {
                    // Convert to *.flist
                    if (fileType == FileType.XlsX || fileType == FileType.Xls)
                    {
                        // Unique name for the temporary INI in the converter's temp folder.
                        string iniPath = Func.GetUniqueFilepath(converter.TempFolderPath, "import", "ini");

                        // Create INI file with document fields
                        dres = converter.ConvertExcelToIniFile(path, iniPath, new List<string>());
                        if (dres != ERetcode.Ok)
                        {
                            return dres;
                        }

                        // ConvertOldFileList reads the Excel-derived INI as a "FileList" section
                        // with I<n> items and rewrites it in place as F_n sections.
                        dres = ConvertOldFileList(iniPath);
                        if (dres != ERetcode.Ok)
                        {
                            return dres;
                        }

                        // Load fields from INI file
                        path = iniPath;
                    }
                }

                List<Dictionaries.Authentication> entries;
                if (ReadFileList(path, out entries) > 0 && !entries.IsNullOrEmpty())
                {
                    // Writes any shown sort into fileItems first, so new items are appended after
                    // the order the user sees.
                    ApplySortOrder();
                    loaded = LoadFiles(LoadSource.List, entries); // update ListBox

                    dres = loaded > 0 ? ERetcode.Ok : ERetcode.BadFileList;
                }

                else
                {
                    log.Warning("No files found in the file-list. May be invalid file-list format");
                }
            }
            catch (Exception e)
            {
                log.Error(e.ToString());
            }
            finally
            {
                log.RestoreOutput(logRecord.Set(dres));
            }

            return dres;
        }

        /// <summary>
        /// Returns the number of entries, or 0. The section name is the first one starting with
        /// "FileList-", or "FileList-DF" when there is none. An I1 section selects the old layout.
        /// Missing keys give defaults: Root 0, Path "", Archive "" with duplicate index -1, Size 0.
        /// </summary>
        private int ReadFileList(string path, out List<Dictionaries.Authentication> entries)
        {
            entries = null;

            IniFile second = new IniFile();
            if (!second.LoadFromFile(path))
            {
                return 0;
            }

            string text;
            var list = second.GetSectionNames("FileList-");
            if (!list.IsNullOrEmpty()) text = list[0];
            else
            {
                text = "FileList-DF";
            }

            int num = second.GetInt(text, "Items", 0, 0);
            if (num==0) return 0;
            
            if (second.HasSection("I1")) return ReadOldFileList(num, second, out entries);

            entries = new List<Dictionaries.Authentication>(num);
            for (var i = 0; i < num; i++)
            {
                // Items are read from F_0 to F_(Items-1). A missing section gives an entry with an
                // empty path.
                text = $"F_{i}";
                

                // _Dispatcher comes from the second value of the Archive key (index 1), where
                // SaveFileList writes the duplicate index.
                var item = new Dictionaries.Authentication
                               {
                                   _Indexer = second.GetInt(text, "Root", 0, 0),
                                   stub = second.GetString(text, "Path", "", 0),
                                   
                                   helper = second.GetString(text, "Archive", "", 0),
                                   _Dispatcher = second.GetInt(text, "Archive", -1, 1),
                                   m_Server = second.GetLong(text, "Size", 0, 0),
                               };

                try
                {
                    // Times are stored as DateTime.ToBinary values, and a value that cannot be
                    // converted gives MinValue. Variables in the path, such as %USERPROFILE%, are
                    // expanded after the date is read.
                    item._Class = DateTime.FromBinary(second.GetLong(text, "LastModifiedTime", DateTime.MinValue.ToBinary(), 0));
                    item.stub = Environment.ExpandEnvironmentVariables(item.stub);
                }

                catch
                {
                    item._Class = DateTime.MinValue;
                }

                try
                {
                    // Set only when the key exists. Otherwise m_Error stays null, which tells
                    // AddItem that no delivery time was saved.
                    if (second.HasValue(text, "MSG.MessageDeliveryTime"))
                        item.m_Error = DateTime.FromBinary(second.GetLong(text, "MSG.MessageDeliveryTime", DateTime.MinValue.ToBinary(), 0));
                }
                catch
                {
                }
                entries.Add(item);
            }

            return entries.Count;
        }

        /// <summary>
        /// Reads the older layout, sections I1 to In. Only Root, Path and LastModifiedTime are
        /// read, so these entries never describe archive members.
        /// </summary>
        private int ReadOldFileList(int count, IniFile ini, out List<Dictionaries.Authentication> entries)
        {
            entries = new List<Dictionaries.Authentication>(count);
            for (var i = 0; i < count; i++)
            {
                string text = $"I{i+1}";
                
                var item = new Dictionaries.Authentication
                               {
                                   _Indexer = ini.GetInt(text, "Root", 0, 0),
                                   stub = ini.GetString(text, "Path", "", 0)
                               };

                try
                {
                    item.stub = Environment.ExpandEnvironmentVariables(item.stub);
                }

                catch
                {
                }

                try
                {
                    item._Class = DateTime.FromBinary(ini.GetLong(text, "LastModifiedTime", DateTime.MinValue.ToBinary(), 0));
                }
                catch
                {
                    item._Class = DateTime.MinValue;
                }

                entries.Add(item);
            }

            return entries.Count;
        }

        /// <summary>
        /// Writes fileItems in their current order as F_0 to F_(n-1), plus the Items count and
        /// FLVersion 0.7. Root is written only when it is positive, archive fields only for archive
        /// members, and the delivery time only when it is set. ReadFileList supplies defaults for
        /// anything left out.
        /// </summary>
        public ERetcode SaveFileList(string path)
        {
            IniFile iniFile = new IniFile();

            iniFile.SetInt("FileList-DF", "Items", fileItems.Count, 0);
            iniFile.SetDecimal("FileList-DF", "FLVersion", 0.7m, 0);

            for (int i = 0; i < fileItems.Count; i++)
            {
                string text = $"F_{i}";
                iniFile.SetString(text, "Path", fileItems[i].GetFullpath(), 0);
                iniFile.SetString(text, "Type", "File", 0);
                if (fileItems[i].GetRootLength() > 0)
                    iniFile.SetInt(text, "Root", fileItems[i].GetRootLength(), 0);

                if (!fileItems[i].Archive.IsNullOrEmpty())
                {
                    iniFile.SetString(text, "Archive", fileItems[i].Archive, 0);
                    // The second value under the Archive key holds the duplicate index.
                    iniFile.SetInt(text, "Archive", fileItems[i].GetDuplicateIndex(), 1);
                    iniFile.SetLong(text, "Size", fileItems[i].fileSize, 0);
                    // The format string {0:X16} writes the value as 16 hexadecimal digits.
                    iniFile.SetLong(text, "LastModifiedTime", fileItems[i].Date.ToBinary(), 0, "{0:X16}");
                }
                if (fileItems[i].mailDeliveryTime != DateTime.MinValue)
                {
                    iniFile.SetLong(text, "MSG.MessageDeliveryTime", fileItems[i].mailDeliveryTime.ToBinary(), 0);
                }
            }
            if (!iniFile.SaveToFile(path)) return ERetcode.CantCreateFile;

            return ERetcode.Ok;
        }

        /// <summary>
        /// Converts an old-style file list ("FileList" section with "I&lt;n&gt;" items) to the current format in place
        /// </summary>
        private ERetcode ConvertOldFileList(string fileListPath)
        {
            // Rewrites an I<n> list in place. Only the trimmed file paths are carried over, each
            // as a "File" entry.
            IniFile iniFile = new IniFile();
            if (!iniFile.LoadFromFile(fileListPath)) return ERetcode.ItemNotFound;

            int num = iniFile.GetInt("FileList", "Items", 0, 0);

            // A missing or zero item count returns BadFileList and leaves the file unchanged.
            if (num == 0)
            {
                return ERetcode.BadFileList;
            }


            IniFile iniFile2 = new IniFile();

            iniFile2.SetInt("FileList-DF", "Items", num, 0);

            for (int i = 0; i < num; i++)
            {
                string text = $"I{(i + 1)}";
                string text2 = $"F_{i}";

                iniFile2.SetString(text2, "Type", "File", 0);

                iniFile2.SetString(text2, "Path", iniFile.GetString(text, "file", "", 0).Trim(), 0);
            }

            if (!iniFile2.SaveToFile(fileListPath)) return ERetcode.WriteError;

            return ERetcode.Ok;
        }

        #endregion
    }
}
