/*
 * Lists, finds and extracts files in archives opened through SharpCompress, including archives
 * nested inside other archives, and can try a list of passwords. Every open builds the same
 * ReaderOptions: it scans for a header and, for .zip files, forces code page 866 for entry names.
 * Every exception is turned into an RC code by Exception2Retcode. Listing nested archives extracts
 * each inner archive to a unique temp folder, lists it recursively and then deletes that folder.
 * Extraction by mask instead writes a nested archive next to its entry, unpacks it in place and
 * deletes the archive file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using SharpCompress.Archives;

namespace Utils
{
    public static class Archive
    {
        /// <summary>
        /// One file found in an archive. When listing, path is the key inside the archive; after
        /// extraction by mask, it is the full path of the written file.
        /// </summary>
        public class Entry
        {
            public string path;
            public string archive; // zip varchive file path, if an entry is located inside an archive (also it maybe a pass to nested zip archive)
            /// <summary>
            /// Size that SharpCompress reports for the entry.
            /// </summary>
            public long size;
            /// <summary>
            /// DateTime.MinValue when the archive stores no modification time for the entry.
            /// </summary>
            public DateTime lastModifiedTime;
            public DateTime mailDeliveryTime; // of a mail attachment (GetAttachments)
            public int duplicateIndex = -1; // which of several same-named entries of one archive
            public List<Entry> extra;
        }

        /// <summary>
        /// Lists the file entries of one archive level without extracting anything; nested archives
        /// show up as ordinary entries here. The archive is disposed in finally on every path,
        /// including the early error return.
        /// </summary>
        public static RC GetFiles(string arcFilepath, out List<Entry> result)
        {
            result = new List<Entry>();

            SharpCompress.Archives.IArchive arc = null;
            try
            {
                // LookForHeader lets the library search for the archive signature instead of
                // requiring it at offset zero.
                var options = new SharpCompress.Readers.ReaderOptions { LookForHeader = true };
                if (arcFilepath.ToLowerInvariant().EndsWith(".zip"))
                {
                    // Only file names ending in .zip (any case) get the forced encoding for entry
                    // names; other formats keep the library default.
                    options.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding { Forced = Encoding.GetEncoding(866) };
                }
                arc = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, options);
                // Directory entries are skipped, so an archive holding only folders ends up as
                // FileNotFound below.
                foreach (var e in arc.Entries.Where(e => !e.IsDirectory))
                {
                    result.Add(new Entry { path = e.Key, size = e.Size, lastModifiedTime = e.LastModifiedTime ?? DateTime.MinValue });
                }
            }
            catch (Exception e)
            {
                return Exception2Retcode(e);
            }
            finally
            {
                if (arc != null)
                {
                    arc.Dispose();
                }
            }
            // A readable archive that has no files is reported as FileNotFound, not Ok.
            if (result.IsNullOrEmpty())
            {
                return RC.FileNotFound;
            }

            return RC.Ok;
        }

        /// <summary>
        /// Lists an archive together with the contents of every nested archive, then prefixes each
        /// archive field with the outer path. Example: outer.zip holds a.zip, which holds b.zip,
        /// which holds c.txt. The recursion gives c.txt the archive "a.zip\b.zip", and this method
        /// makes it "outer.zip*a.zip\b.zip"; top-level entries, including a.zip itself, get just
        /// "outer.zip".
        /// </summary>
        public static RC GetFiles(string p_arcFilepath, out List<Entry> p_result, string p_tempFolderPath, List<string> p_srcPwd = null)
        {
            var i_retcode = GetFiles_Recursive_(p_arcFilepath, out p_result, p_tempFolderPath, p_srcPwd);
            if (i_retcode == RC.Ok)
            {
                p_result.ForEach(e => e.archive = string.IsNullOrEmpty(e.archive) ? p_arcFilepath : (p_arcFilepath + "*" + e.archive));
            }

            return i_retcode;
        }

        /// <summary>
        /// Extracts a single entry into a fresh folder under tempFolderPath. The caller owns that
        /// folder and must delete it, as GetFiles_Recursive_ does through the directory of
        /// resultFilepath.
        /// </summary>
        public static RC ExtractFileToTemp(string arcFilepath, string file, string tempFolderPath, out string resultFilepath, List<string> srcPwd = null)
        {
            // Only a leading "%temp%" is expanded; Path.GetTempPath already ends with a separator.
            if (tempFolderPath.StartsWith("%temp%"))
            {
                tempFolderPath = tempFolderPath.Replace("%temp%", Path.GetTempPath());
            }
            string tmpFolder = FSExtensions.GetUniqueFolderName(tempFolderPath, "a2f", true);
            return ExtractFileTo(arcFilepath, file, tmpFolder, out resultFilepath, srcPwd);
        }

        /// <summary>
        /// Tries each password in order and stops at the first Ok. With no passwords it makes one
        /// attempt with an empty password. If every attempt fails, the RC and resultFilepath of the
        /// last attempt are returned.
        /// </summary>
        public static RC ExtractFileTo(string arcFilepath, string file, string outFolder, out string resultFilepath, List<string> srcPwd = null)
        {
            resultFilepath = "";
            RC res = RC.UndefinedError;
            if (srcPwd.IsNullOrEmpty())
            {
                res = ExtractFileTo(arcFilepath, file, outFolder, out resultFilepath, "");
            }
            else
            {
                foreach (var pwd in srcPwd)
                {
                    res = ExtractFileTo(arcFilepath, file, outFolder, out resultFilepath, pwd);
                    if (res == RC.Ok)
                    {
                        break;
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Opens the archive with one password and writes the matching entry flat into outFolder. A
        /// wrong password surfaces as CryptographicException, which becomes IncorrectPassword, so
        /// the caller's loop can go on to the next password.
        /// </summary>
        private static RC ExtractFileTo(string arcFilepath, string file, string outFolder, out string resultFilepath, string password)
        {
            resultFilepath = "";
            SharpCompress.Archives.IArchive arc = null;
            try
            {
                var options = new SharpCompress.Readers.ReaderOptions { Password = password, LookForHeader = true };
                if (arcFilepath.ToLowerInvariant().EndsWith(".zip"))
                {
                    options.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding { Forced = Encoding.GetEncoding(866) };
                }
                arc = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, options);
                // Both sides are upper-cased so that the full key, including any inner folders,
                // matches regardless of case.
                file = file.ToUpperInvariant();
                var entry = arc.Entries.FirstOrDefault(e => !e.IsDirectory && file == e.Key.ToUpperInvariant());
                if (entry != null)
                {
                    // Only the file name of the key is kept, so "docs\a.pdf" lands as
                    // outFolder\a.pdf.
                    resultFilepath = FSExtensions.AddTrailingSeparator(outFolder) + Path.GetFileName(entry.Key);
                    // Overwrite lets repeated attempts with different passwords write to the same
                    // path.
                    entry.WriteToFile(resultFilepath, new SharpCompress.Common.ExtractionOptions
                    {
                        ExtractFullPath = false,
                        Overwrite = true
                    });
                }
            }
            catch (Exception e)
            {
                return Exception2Retcode(e);
            }
            finally
            {
                if (arc != null)
                {
                    arc.Dispose();
                }
            }
            // An empty resultFilepath means no entry matched, because it is set only after a
            // match.
            if (resultFilepath.IsNullOrEmpty())
            {
                return RC.FileNotFound;
            }

            return RC.Ok;
        }

        /// <summary>
        /// Options shared by the whole recursive extraction by mask; the same instance is passed
        /// down to nested archives.
        /// </summary>
        public class ExtractFilesParam
        {
            public bool ignoreAnyError;
            /// <summary>
            /// Wildcard matched against the entry's file name only, not its folder. A nested
            /// archive whose name does not match is neither written nor opened.
            /// </summary>
            public string filesMask = "*.*";
            public List<string> srcPwd;
            /// <summary>
            /// When true, matching archive entries are unpacked recursively and removed instead of
            /// being reported.
            /// </summary>
            public bool extractNestedArchives = true;
            /// <summary>
            /// Optional callback for each extracted non-archive file; a non-Ok result aborts the
            /// whole extraction.
            /// </summary>
            public OnExtractFile OnExtractFile;
            /// <summary>
            /// Opaque value carried along for the callback's own use.
            /// </summary>
            public object extraParam;
        }

        /// <summary>
        /// Called after a file is written. addToResultList decides whether the entry goes into the
        /// result list.
        /// </summary>
        public delegate RC OnExtractFile(Archive.Entry file, ExtractFilesParam param, out bool addToResultList);

        /// <summary>
        /// Extracts every file matching param.filesMask into outFolder and returns the entries
        /// reported. An Ok run that produced no entries becomes FilesNotFound.
        /// </summary>
        public static RC ExtractFilesByMaskTo(string arcFilepath, string outFolder, out List<Entry> resultFiles, ExtractFilesParam param)
        {
            resultFiles = new List<Entry>();
            RC i_retcode = _ExtractFilesByMaskTryingPasswords(arcFilepath, outFolder, resultFiles, param);
            if (i_retcode == RC.Ok)
            {
                if (resultFiles.IsNullOrEmpty())
                {
                    return RC.FilesNotFound;
                }
            }
            return i_retcode;
        }

        /// <summary>
        /// Same password loop as ExtractFileTo, but all attempts append to the single resultFiles
        /// list.
        /// </summary>
        private static RC _ExtractFilesByMaskTryingPasswords(string arcFilepath, string outFolder,
                                                    List<Entry> resultFiles, ExtractFilesParam param)
        {
            RC res = RC.UndefinedError;
            // если нет пароля, то сразу извлекаем
            if (param.srcPwd.IsNullOrEmpty())
            {
                res = _ExtractFilesByMaskWithPassword(arcFilepath, outFolder, resultFiles, param, "");
            }
            else // подбираем пароль для извлечения
            {
                foreach (var pwd in param.srcPwd)
                {
                    res = _ExtractFilesByMaskWithPassword(arcFilepath, outFolder, resultFiles, param, pwd);
                    if (res == RC.Ok)
                    {
                        break;
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// Streams all entries in archive order through a forward-only reader and keeps inner
        /// folders under outFolder. A failing directory creation, nested extraction or callback
        /// returns at once. Files already written stay on disk.
        /// </summary>
        private static RC _ExtractFilesByMaskWithPassword(string arcFilepath, string outFolder,
                            List<Entry> resultFiles, ExtractFilesParam param, string password)
        {
            SharpCompress.Archives.IArchive arc = null;
            SharpCompress.Readers.IReader entries = null;
            RC res = RC.Ok;

            try
            {
                var options = new SharpCompress.Readers.ReaderOptions { Password = password, LookForHeader = true };
                if (arcFilepath.ToLowerInvariant().EndsWith(".zip"))
                {
                    options.ArchiveEncoding = new SharpCompress.Common.ArchiveEncoding { Forced = Encoding.GetEncoding(866) };
                }
                arc = SharpCompress.Archives.ArchiveFactory.Open(arcFilepath, options);
                // ExtractAllEntries yields a reader whose entries must be written while the reader
                // is positioned on them.
                entries = arc.ExtractAllEntries();
                while (entries.MoveToNextEntry())
                {
                    if (!entries.Entry.IsDirectory
                        && FSExtensions.IsWildcardMatch(Path.GetFileName(entries.Entry.Key), param.filesMask, false))
                    {
                        // The full key is kept here, unlike ExtractFileTo, so the folder structure
                        // of the archive is recreated.
                        string resultFilepath = FSExtensions.AddTrailingSeparator(outFolder) + entries.Entry.Key;
                        // Entries whose key resolves outside outFolder are skipped silently, for
                        // example a key of "..\x.txt".
                        if (!IsPathInsideFolder(FSExtensions.AddTrailingSeparator(outFolder), resultFilepath))
                        {
                            continue;
                        }
                        // Creates any inner folders the key implies before the file is created.
                        if (!FSExtensions.TryCreateDirectory(Path.GetDirectoryName(resultFilepath)))
                        {
                            return RC.CantCreateOutputFolder;
                        }

                        using (var fs = File.Create(resultFilepath))
                        {
                            entries.WriteEntryTo(fs);
                        }

                        // recursively extract from an extracted nested archive file, if this is an archive
                        if (param.extractNestedArchives && IsArchivePath(resultFilepath)) 
                        {
                            // The nested archive is unpacked into its own folder with the same
                            // param, so its files join the same resultFiles list.
                            res = _ExtractFilesByMaskTryingPasswords(resultFilepath, Path.GetDirectoryName(resultFilepath), resultFiles, param);
                            if (res != RC.Ok)
                            {
                                return res;
                            }

                            FSExtensions.TryDeleteFile(resultFilepath); // we can delete this nested archive file
                        }
                        else
                        {
                            // Only non-archive files, or archives when nesting is off, become
                            // result entries, with path set to the written file.
                            var entry = new Entry { path = resultFilepath, size = entries.Entry.Size, lastModifiedTime = entries.Entry.LastModifiedTime ?? DateTime.MinValue };
                            if (param.OnExtractFile != null)
                            {
                                bool addToResultList;
                                res = param.OnExtractFile(entry, param, out addToResultList);
                                if (res != RC.Ok)
                                {
                                    return res;
                                }

                                if (addToResultList)
                                {
                                    resultFiles.Add(entry);
                                }
                            }
                            else
                            {
                                resultFiles.Add(entry);
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                return Exception2Retcode(e);
            }
            finally
            {
                // Both the archive and the reader are disposed on every exit path, including early
                // returns inside the loop.
                if (arc != null)
                {
                    arc.Dispose();
                }

                if (entries != null)
                {
                    entries.Dispose();
                }
            }

            return res;
        }

        /// <summary>
        /// Checks whether path, once fully resolved, lies under folder; an empty folder means the
        /// current directory.
        /// </summary>
        private static bool IsPathInsideFolder(string folder, string path)
        {
            // Trailing separators are trimmed and exactly one is appended, so "C:\out" does not
            // accept "C:\outside\x" as being inside it.
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder)
                                  .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(path);
            // Compared ordinally without regard to case.
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Maps an exception to an RC by the first type that matches, in this order; any other
        /// exception becomes BadDocumentFile.
        /// </summary>
        private static RC Exception2Retcode(Exception e)
        {
            if (e is SharpCompress.Common.CryptographicException)
            {
                return RC.IncorrectPassword;
            }
            if (e is FileNotFoundException)
            {
                return RC.FileNotFound;
            }
            if (e is InvalidOperationException)
            {
                return RC.InvalidOperation;
            }
            // Also covers derived types such as ArgumentNullException.
            if (e is System.ArgumentException)
            {
                return RC.InvalidParameter;
            }
            if (e is SharpCompress.Common.InvalidFormatException)
            {
                return RC.FileFormatNotSupported;
            }
            if (e is OutOfMemoryException)
            {
                return RC.OutOfMemory;
            }

            return RC.BadDocumentFile;
        }

        /// <summary>
        /// Decides by extension alone; the file contents are never read.
        /// </summary>
        public static bool IsArchivePath(string path)
        {
            string ext = Path.GetExtension(path);
            if (ext.IsNullOrEmpty()) // file has no extension?
            {
                return false;
            }

            return Archive.IsArchiveExt(ext);
        }

        /// <summary>
        /// Accepts an extension with or without a leading dot, in any case: ".ZIP" and "zip" both
        /// give true.
        /// </summary>
        public static bool IsArchiveExt(string ext)
        {
            if (ext.IsNullOrEmpty())
            {
                return false;
            }

            if (ext[0] == '.')
            {
                ext = ext.Substring(1);
            }

            switch (ext.ToLowerInvariant())
            {
                case "zip": return true;
                case "rar": return true;
                case "7z": return true;
                case "tar": return true;
                // Only the literal "gzip" is listed, so ".gz" gives false.
                case "gzip": return true;

                default: return false;
            }
        }

        /// <summary>
        /// Lists arcFilepath, then, for each entry that looks like an archive, extracts it to temp,
        /// lists it recursively and appends the inner entries with archive set relative to this
        /// level. A nested archive that cannot be extracted or listed adds nothing, and the method
        /// still returns Ok once the top level has been listed.
        /// </summary>
        internal static RC GetFiles_Recursive_(string arcFilepath, out List<Entry> result, string tempFolderPath, List<string> srcPwd)
        {
            RC retcode = GetFiles(arcFilepath, out result);
            if (retcode != RC.Ok)
            {
                return retcode;
            }

            var results = new List<Entry>();
            foreach (var e in result)
            {
                if (IsArchivePath(e.path))
                {
                    // Falls back to the system temp folder when none is given; the value then
                    // carries into deeper levels.
                    if (tempFolderPath.IsNullOrEmpty())
                    {
                        tempFolderPath = "%temp%";
                    }

                    string extracted;
                    retcode = ExtractFileToTemp(arcFilepath, e.path, tempFolderPath, out extracted, srcPwd);
                    if (retcode == RC.Ok)
                    {
                        List<Entry> innerResults;
                        retcode = GetFiles_Recursive_(extracted, out innerResults, tempFolderPath, srcPwd);
                        if (retcode == RC.Ok)
                        {
                            foreach (var ir in innerResults)
                            {
                                // Inner paths are joined with "\", building chains such as
                                // "a.zip\b.zip" from the outermost level inward.
                                ir.archive = e.path + (string.IsNullOrEmpty(ir.archive) ? "" : ("\\" + ir.archive));
                                results.Add(ir);
                            }
                        }
                    }
                    // Deletes the unique folder ExtractFileToTemp created, once this nested level
                    // has been fully listed.
                    if (!extracted.IsNullOrEmpty())
                    {
                        FSExtensions.TryDeleteDirectory(Path.GetDirectoryName(extracted));
                    }
                }
            } 
            // Inner entries are appended after all entries of this level, so the outer archive
            // entries come first.
            result.AddRange(results);
            return RC.Ok;
        }
    }
}
