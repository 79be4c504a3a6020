/*
 * Performs file and folder work: path normalization and comparison, creating, deleting, renaming,
 * copying and moving, lock checks that can kill local locking processes, wildcard matching,
 * natural-order comparison and unique name generation. Many operations come in layers: a Core
 * method catches exceptions and returns them through an out parameter, a Try wrapper drops the
 * error, and a Logged wrapper writes it to the given log. The tree delete, empty-subfolder cleanup
 * and logged copy pass a private context struct by ref, create a detail log on the first detail,
 * and in their finally block load it under one summary entry into the caller's log. Path equality
 * and parent checks compare upper-cased NormalizePath keys.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;

namespace Logging {
    public static class FileHelpers {
        //================================================================================================
        // IsSamePath()
        //------------------------------------------------------------------------------------------------
        public static bool IsSamePath(this string path1, string path2) {
            // Both sides go through NormalizePathKey, so case, slash direction and trailing
            // separators do not matter. In the fallback branch of NormalizePath, "c:/temp/" is
            // trimmed to "c:/temp", has its slash replaced to give "c:\temp", and is upper-cased
            // to "C:\TEMP", which equals the key of "C:\Temp".
            return NormalizePathKey(path1) == NormalizePathKey(path2);
        }

        //================================================================================================
        // GetPathWithoutLeadingChar()
        //------------------------------------------------------------------------------------------------
        public static string GetPathWithoutLeadingChar(string path) {
            // Returns what PathHelper.GetFileExtension gives with its first character removed, so
            // a dot-led value such as ".log" comes back as "log". Null or empty values are
            // returned unchanged, and any exception from the helper or from Remove yields null.
            try {
                string result = PathHelper.GetFileExtension(path);
                if (!StringExtensions.IsNullOrEmpty(result)) {
                    result = result.Remove(0, 1);
                }
                return result;
            } catch { }
            return null;
        }

        //================================================================================================
        // GetLowerPathWithoutLeadingChar(): same as GetPathWithoutLeadingChar(), but all chars to lower case
        //------------------------------------------------------------------------------------------------
        public static string GetLowerPathWithoutLeadingChar(string path) {
            try {
                string result = PathHelper.GetFileExtension(path);
                if (!StringExtensions.IsNullOrEmpty(result)) {
                    result = result.Remove(0, 1);
                }

                // A null value from the helper makes this call throw, and the catch below turns
                // that into a null return, matching GetPathWithoutLeadingChar. An empty value
                // lowercases to empty.
                return result.ToLowerInvariant();
            } catch { }
            return null;
        }

        //================================================================================================
        // IsChildPathOf()
        //------------------------------------------------------------------------------------------------
        public static bool IsChildPathOf(this string childPath, string path) {
            try {
                // Both paths are reduced to upper-cased normalized keys and split on backslash,
                // which is the only separator left after NormalizePath replaces forward slashes.
                string[] childParts = NormalizePathKey(childPath).Split(new[] { '\\' });
                string[] parentParts = NormalizePathKey(path).Split(new[] { '\\' });

                // A child must have strictly more segments than its parent, so a path is never its
                // own child. Equal paths fail here before any segment is compared.
                if (CollectionExtensions.IsEmpty(childParts) || CollectionExtensions.IsEmpty(parentParts) || childParts.Length <= parentParts.Length)
                    return false;
                //
                int index = 0;
                // Every parent segment must equal the child segment at the same index. Whole
                // segments are compared, not string prefixes: "C:\A\B" against "C:\A" gives [C:,
                // A, B] and [C:, A], both segments match and the result is true, while "C:\AB"
                // fails at index 1 because "AB" differs from "A". The do-while body runs at least
                // once, which holds because String.Split always returns at least one element.
                do {
                    if (childParts[index] != parentParts[index])
                        return false;
                    //
                } while (++index < parentParts.Length);
                return true;
            }
            catch { }
            // Any exception thrown while normalizing or comparing reports false rather than
            // reaching the caller.
            return false;
        }

        //================================================================================================
        // ReplaceInvalidFileNameChars()
        //------------------------------------------------------------------------------------------------
        public static string ReplaceInvalidFileNameChars(this string fileName, char replaceChar = '_') {
            // Each character that the platform lists as invalid in a file name is replaced one for
            // one, so the length is kept: "a:b?.txt" becomes "a_b_.txt" with the default '_'. On
            // Windows the list includes both slash characters, so a whole path passed here loses
            // its separators. A null fileName throws from Select.
            char[] invalidChars = Path.GetInvalidFileNameChars();
            return new string(fileName.Select(ch => invalidChars.Contains(ch) ? replaceChar : ch).ToArray());
        }

        //================================================================================================
        // ToTempVariablePath()
        //------------------------------------------------------------------------------------------------
        public static string ToTempVariablePath(this string path) {
            // Turns a path under the temp directory into a shorter form for the log messages in
            // this class. With a temp directory of "C:\Tmp\", the path "C:\Tmp\run\a.log" becomes
            // "%TEMP%\run\a.log". Paths that do not start with the temp directory come back
            // unchanged, and ExpandTempVariablePath reverses the change.
            return path.ReplacePathPrefix(PathHelper.GetTempDirectory(), "%TEMP%");
        }

        //================================================================================================
        // ReplacePathPrefix()
        //------------------------------------------------------------------------------------------------
        public static string ReplacePathPrefix(this string path, string prefix, string winVar) {
            // Trailing separators are cut from the prefix so the separator that follows it stays
            // in the remainder. The prefix test ignores case, and on a match the variable text
            // replaces exactly the trimmed prefix length.
            string trimmedPrefix = TrimTrailingSeparators(prefix);
            return path.StartsWith(trimmedPrefix, StringComparison.InvariantCultureIgnoreCase) ? winVar + path.Substring(trimmedPrefix.Length) : path;
        }

        //================================================================================================
        // ExpandTempVariablePath()
        //------------------------------------------------------------------------------------------------
        public static string ExpandTempVariablePath(this string path) {
            // The literal "%TEMP%" is replaced first, ignoring case, with the directory PathHelper
            // reports, so it maps to the same value ToTempVariablePath used and not to the
            // environment's TEMP. Any other %NAME% tokens are then expanded by
            // Environment.ExpandEnvironmentVariables.
            return Environment.ExpandEnvironmentVariables(StringExtensions.ReplaceAll(path, "%TEMP%", PathHelper.GetTempDirectory(), StringComparison.InvariantCultureIgnoreCase));
        }


        //================================================================================================
        // TrimTrailingSeparators()
        //------------------------------------------------------------------------------------------------
        public static string TrimTrailingSeparators(string path) {
            // Both separator kinds are removed from the end, however many there are: "C:\Logs\/"
            // becomes "C:\Logs", a drive root "C:\" becomes "C:", and a string of only separators
            // becomes empty.
            return path.TrimEnd(new[] { '/', '\\' });
        }


        //================================================================================================
        // AddTrailingSeparator()
        //------------------------------------------------------------------------------------------------
        public static string AddTrailingSeparator(string path) {
            // Ends the path in exactly one backslash: "C:\Logs//" and "C:\Logs" both become
            // "C:\Logs\". An empty input gives just "\".
            return TrimTrailingSeparators(path) + "\\";
        }

        //================================================================================================
        // NormalizePathKey()
        //------------------------------------------------------------------------------------------------
        public static string NormalizePathKey(string originalPathName) {
            // The key is NormalizePath upper-cased with the invariant culture. IsSamePath and
            // IsChildPathOf compare these keys with plain equality, which makes those comparisons
            // case-insensitive.
            return NormalizePath(originalPathName).ToUpperInvariant();
        }

        //================================================================================================
        // NormalizePath()
        //------------------------------------------------------------------------------------------------
        public static string NormalizePath(string path) {
            try {
                // Resolves the path through PathHelper.GetLongFullPath, then trims trailing
                // separators of either kind and turns forward slashes into the platform separator.
                // The trim runs before the replace, so the result never ends in a separator.
                return PathHelper.GetLongFullPath(path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                               .Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
                //
            } catch { }
            // Runs when the helper throws: the same trimming and slash replacement are applied to
            // the raw text, so a relative path stays relative. This calls TrimEnd on the argument
            // itself, so a null path that made the helper throw ends in a NullReferenceException
            // from here.
            return path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                     .Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
        }

        //================================================================================================
        // IsValidPath()
        //------------------------------------------------------------------------------------------------
        public static bool IsValidPath(string fileName) {
            try {
                // This returns true only when the helper finds a parent folder, so a bare name
                // with no folder part does not count as valid.
                return !StringExtensions.IsNullOrEmpty(PathHelper.GetParentDirectory(fileName));
            }
            catch { }

            // Any exception from the helper counts as an invalid path.
            return false;
        }

        //================================================================================================
        // GetAbsolutePath()
        //------------------------------------------------------------------------------------------------
        public static string GetAbsolutePath(string path) {
            // Resolves the path against the process's current directory, because a null base makes
            // CombineAbsolutePath use Path.GetFullPath(".").
            return CombineAbsolutePath(null, path);
        }

        //================================================================================================
        // CombineAbsolutePath()
        //------------------------------------------------------------------------------------------------
        public static string CombineAbsolutePath(string currentDir, string path) {
            // A null path gives null. An empty path is treated as relative, so Path.Combine
            // returns the base unchanged and the result is the base directory itself.
            if (path == null) {
                return null;
            }

            // The base directory is made absolute by a recursive call with a null base, so a
            // relative currentDir is taken relative to the process's current directory.
            if (currentDir == null) {
                currentDir = Path.GetFullPath(".");
            } else {
                currentDir = CombineAbsolutePath(null, currentDir);
            }

            // The branches below treat two cases as relative: a path with no root at all, and a
            // path whose root is a lone backslash, which has a root but names no drive.
            string combined;

            // For "\\NETWORK_RESOURCE" Path.GetPathRoot() returns "\" [not a drive]
            if ((!Path.IsPathRooted(path)) || "\\".Equals(Path.GetPathRoot(path))) {
                // A path that starts with a backslash keeps only the root of the base: with base
                // "D:\Work", "\Logs\a.txt" has its leading backslashes trimmed and becomes
                // "D:\Logs\a.txt". The trim is needed because Path.Combine returns the second
                // argument unchanged when that argument is rooted, which would discard the base.
                if (path.StartsWith(Path.DirectorySeparatorChar.ToString())) {
                    combined = Path.Combine(Path.GetPathRoot(currentDir), path.TrimStart(Path.DirectorySeparatorChar));
                }
                else {
                    // A plain relative path goes under the base: "sub\a.txt" with base "D:\Work"
                    // gives "D:\Work\sub\a.txt".
                    combined = Path.Combine(currentDir, path);
                }
            }
            else {
                // Paths that carry a drive or any other root than a lone backslash are used as
                // given.
                combined = path;
            }

            // For example, base "D:\Work" with "..\x" combines to "D:\Work\..\x", which this call
            // resolves to "D:\x".
            return Path.GetFullPath(combined); // Avoid ".." and other odd things
        }


        //================================================================================================
        // CreateFolder() variant 1
        //------------------------------------------------------------------------------------------------
        private static bool TryCreateDirectoryCore(string folderPath, out Exception exception) {
            // Failure is reported only through exceptions. The method returns false exactly when
            // DirectoryHelper.CreateDirectories throws, and the out value then holds that error,
            // so callers can rely on a non-null exception whenever the result is false.
            exception = null;

            try {
                DirectoryHelper.CreateDirectories(folderPath);
                return true;
            }
            catch (Exception ex) {
                exception = ex;
            }

            return false;
        }

        //================================================================================================
        // CreateFolder() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool TryCreateDirectory(string folderPath) {
            // Gives the same result as the core method but discards the error. Use
            // CreateDirectoryLogged when the reason matters.
            Exception exception;
            return TryCreateDirectoryCore(folderPath, out exception);
        }

        //================================================================================================
        // CreateFolder() variant 3
        //------------------------------------------------------------------------------------------------
        public static bool CreateDirectoryLogged(string folderPath, ReportWriter log, string message = null) {
            Exception exception;

            // The core sets the exception whenever it returns false, so every failure is written
            // when a log is supplied. The line reads "Create folder failed", or the given message,
            // followed by the quoted path and the exception text.
            if (!TryCreateDirectoryCore(folderPath, out exception)) {
                if (exception != null && log != null) {
                    log.Error((message ?? "Create folder failed") + ": \"" + folderPath + "\", (" + exception.Message + ")");
                }
                return false;
            }
            //
            return true;
        }

        //================================================================================================
        // DeleteFolder() with all its content
        //------------------------------------------------------------------------------------------------
        private static bool TryDeleteDirectoryCore(string folderPath, out Exception exception) {
            // Only an exception sets the out value. A null or empty path, or a folder that does
            // not exist, returns false with the exception still null, so false with a null
            // exception means there was nothing to delete.
            exception = null;

            try {
                if ((!StringExtensions.IsNullOrEmpty(folderPath)) && DirectoryExists(folderPath)) {
                    TrySetFileAttributes(folderPath, FileAttributes.Normal); // Must be cleared for directory

                    // Every file in the whole tree is set to Normal first, which drops read-only
                    // and similar flags that would make the recursive delete fail partway. A
                    // failure here is ignored and left for the delete call to report.
                    foreach (string file in DirectoryHelper.ListFiles(folderPath, "*.*", SearchOption.AllDirectories)) {
                        TrySetFileAttributes(file, FileAttributes.Normal);
                    }
                    //
                    DirectoryHelper.DeleteDirectory(folderPath, true);
                    //
                    return true;
                }
            }
            catch (Exception ex) {
                // Any exception from listing the files, resetting attributes or deleting is handed
                // back to the caller.
                exception = ex;
            }
            return false;
        }

        //================================================================================================
        // TryDeleteDirectory()
        //------------------------------------------------------------------------------------------------
        public static bool TryDeleteDirectory(string folderPath) {
            // Discards the error, so false covers both a failed delete and a folder that was not
            // there.
            Exception exception;
            return TryDeleteDirectoryCore(folderPath, out exception);
        }

        //================================================================================================
        // DeleteFolder() variant 1
        //------------------------------------------------------------------------------------------------
        public static bool DeleteDirectoryLogged(string folderPath, bool useHandleDelete, XmlLogWriter log,
                             string message = null) {
            // The context struct is filled field by field because C# requires every field of a
            // local struct to be assigned before the struct is passed by ref. KillLocks comes from
            // useHandleDelete, Log is the caller's log, and LazyLog stays null until GetDeleteLog
            // writes the first detail.
            DeleteContext context;
            context.KillLocks = useHandleDelete;
            context.Log = log;
            context.LazyLog = null;
            context.FailureCount = 0;
            try {
                // A null, empty or missing folder skips everything and falls through to the false
                // return, with nothing logged.
                if ((!StringExtensions.IsNullOrEmpty(folderPath)) && DirectoryExists(folderPath)) {
                    TrySetFileAttributes(folderPath, FileAttributes.Normal);

                    foreach (string file in DirectoryHelper.ListFiles(folderPath, "*.*", SearchOption.AllDirectories)) {
                        TrySetFileAttributes(file, FileAttributes.Normal); // Must be cleared, to avoid "Access Denied"
                    }

                    /* Delete all subfolders */
                    DeleteFolderTree(new[] { LongPaths.ToExtendedPath(folderPath) }, ref context);

                    // Only failed folder removals are counted. A file that cannot be deleted is
                    // not counted itself, but it keeps its folder and every ancestor non-empty, so
                    // their removals fail and are counted, and the result becomes false.
                    return context.FailureCount == 0;
                }
            } catch (Exception ex) {
                // An exception, for example from listing the files, is written to the detail log,
                // which is created here if the caller gave a log.
                GetDeleteLog(ref context)?.Error("Delete folder failed: \"" + folderPath + "\", (" + ex.Message + ")");
            } finally {
                // The summary is written only when at least one removal failed and a detail log
                // exists. An error entry is built from the message (by default "Delete folder
                // failed") and the temp-shortened path, the detail stream is loaded under it into
                // the caller's log, and the detail log is then closed.
                if (context.FailureCount > 0 && context.Log != null && context.LazyLog != null) {
                    LoggingExtensions.TryLoadStream(context.LazyLog, context.Log, context.Log.CreateError((message ?? "Delete folder failed") + ": \"" + ToTempVariablePath(folderPath) + "\""));
                    context.LazyLog.Close();
                }
            }
            // Reached for a null, empty or missing folder and after an exception.
            return false;
        }

        //================================================================================================
        // DeleteFolder() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool TryDeleteEmptyDirectoryCore(string folderPath, out Exception exception) {
            // Deletes a folder only when IsNonEmptyDirectory finds no file anywhere below it. A
            // folder that holds only empty subfolders therefore counts as empty and is removed
            // with its whole subtree by the recursive delete. A null, empty, missing or non-empty
            // folder returns false with the exception left null.
            exception = null;

            try {
                if ((!StringExtensions.IsNullOrEmpty(folderPath)) && DirectoryExists(folderPath)) {
                    if (IsNonEmptyDirectory(folderPath))
                    {
                        return false;
                    }
                    //
                    TrySetFileAttributes(folderPath, FileAttributes.Normal); // Must be cleared for directory
                    //
                    DirectoryHelper.DeleteDirectory(folderPath, true);
                    //
                    return true;
                }
            }
            catch (Exception ex) {
                // Only thrown errors set the out value, so a non-empty folder gives false with
                // null, while a failed delete gives false with the error.
                exception = ex;
            }
            return false;
        }

        //================================================================================================
        // DeleteFolder() variant 3
        //------------------------------------------------------------------------------------------------
        public static bool TryDeleteEmptyDirectory(string folderPath) {
            Exception exception;
            // Gives the same result as the core method but discards the error.
            return TryDeleteEmptyDirectoryCore(folderPath, out exception);
        }

        //================================================================================================
        // DeleteAllEmptySubfolders() variant 1.
        // returns true if one or more empty subfolders were deleted and none failed
        //------------------------------------------------------------------------------------------------
        public static bool TryDeleteEmptySubfolders(string folderPath) {
            // A null log means GetSubfolderLog never creates a detail log, so nothing is written
            // and only the counts decide the result.
            return DeleteEmptySubfoldersLogged(folderPath, null, null);
        }

        //================================================================================================
        // DeleteAllEmptySubfolders() variant 2.
        // returns true if one or more empty subfolders were deleted and none failed
        //------------------------------------------------------------------------------------------------
        public static bool DeleteEmptySubfoldersLogged(string folderPath, XmlLogWriter log, string message = null) {
            // Counts and logs start empty. DeleteEmptySubfoldersRecursive raises both counts
            // through the ref context, which is why the struct is passed by reference and not
            // copied.
            SubfolderContext context;
            context.Log = log;
            context.LazyLog = null;
            context.DeletedCount = 0;
            context.FailedCount = 0;
            try {
                if ((!StringExtensions.IsNullOrEmpty(folderPath)) && DirectoryExists(folderPath)) {
                    // The attributes of the given folder are reset, but the folder itself is never
                    // removed: only its direct subfolders are handed to the recursive pass. The
                    // result is true only when at least one folder was removed and none failed, so
                    // a tree with nothing to remove returns false.
                    TrySetFileAttributes(folderPath, FileAttributes.Normal);

                    /* Delete all subfolders */
                    DeleteEmptySubfoldersRecursive(DirectoryHelper.ListDirectories(folderPath, null, SearchOption.TopDirectoryOnly), ref context);
                    //
                    return context.DeletedCount > 0 && context.FailedCount == 0;
                }
            }
            catch (Exception ex) {
                // An exception outside the per-folder handling, such as one from listing the top
                // folder, becomes a warning and leaves the counts unchanged.
                GetSubfolderLog(ref context)?.Warning("Delete all empty subfolders failed: \"" + folderPath + "\", (" + ex.Message + ")");
            }
            finally {
                // A summary is written whenever the detail log was created. The recursive pass
                // raises one of the counts with every detail it writes, so zero counts here mean
                // the only detail is the warning from the catch above, and that warning is paired
                // with "No empty subfolders found".
                if (context.Log != null && context.LazyLog != null) {
                    XmlLogWriter.LogEntry entry;
                    //
                    if (context.DeletedCount + context.FailedCount == 0) {
                        entry = context.Log.CreateInfo("No empty subfolders found");
                    }
                    else if (context.FailedCount == 0) {
                        // With no failures the entry is informational and gives the deleted count,
                        // for example "... deleted: 3".
                        entry = context.Log.CreateInfo((message ?? "Delete all empty subfolders in folder") + " \"" + ToTempVariablePath(folderPath) + "\": deleted: " + context.DeletedCount);
                    }
                    else {
                        // Any failure turns the summary into a warning that reports both counts.
                        entry = context.Log.CreateWarning((message ?? "Delete all empty subfolders in folder") + " \"" + ToTempVariablePath(folderPath) + "\": deleted: " + context.DeletedCount + ", failed: " + context.FailedCount);
                    }

                    // The detail stream is loaded under the summary entry into the caller's log,
                    // and the detail log is then closed.
                    LoggingExtensions.TryLoadStream(context.LazyLog, context.Log, entry);
                    context.LazyLog.Close();
                }
            }
            // The remaining outcomes all return false: a null, empty or missing folder, or an
            // exception.
            return false;
        }

        //================================================================================================
        // DeleteFile()
        //------------------------------------------------------------------------------------------------
        private static bool TryDeleteFileCore(string filePath, out Exception exception) {
            // The path is wrapped in a PathHolder so it can be passed by ref to
            // ClearAttributesAndDelete. A null or empty path returns false with the exception
            // null.
            PathHolder holder;
            holder.Path = filePath;
            exception = null;

            try {
                if (!StringExtensions.IsNullOrEmpty(holder.Path)) {
                    FileHelper.DeleteFile(holder.Path);
                    return true;
                }
            } catch (UnauthorizedAccessException) {
                // An access error gets one more try after the file's attributes are cleared, which
                // removes a read-only flag that blocks deletion. If the retry fails, its own error
                // becomes the reported exception.
                return ClearAttributesAndDelete(ref exception, ref holder);
            } catch (System.ComponentModel.Win32Exception win32Exception) {
                // The same retry is used for a Win32Exception whose native error code is 5. Any
                // other Win32Exception leaves this catch and returns false with the exception
                // still null, so the logged wrapper writes nothing for it.
                if (win32Exception.NativeErrorCode == 5) {
                    return ClearAttributesAndDelete(ref exception, ref holder);
                }
            } catch (Exception ex) {
                // Every other exception is passed back unchanged.
                exception = ex;
            }

            return false;
        }

        //================================================================================================
        // DeleteFile() variant 1
        //------------------------------------------------------------------------------------------------
        public static bool TryDeleteFile(string file) {
            Exception exception;
            // Discards the error and returns true only when the file was deleted.
            return TryDeleteFileCore(file, out exception);
        }

        //================================================================================================
        // DeleteFile() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool DeleteFileLogged(string filePath, ReportWriter log, string message = null) {
            Exception exception;

            // An error line is written only when the core produced an exception and a log was
            // given. The text defaults to "Delete file failed" and shows the path in its %TEMP%
            // form.
            if (!TryDeleteFileCore(filePath, out exception)) {
                if (exception != null && log != null) {
                    log.Error((message ?? "Delete file failed") + ": \"" + ToTempVariablePath(filePath) + "\", (" + exception.Message + ")");
                }
                return false;
            }
            //
            return true;
        }

        //================================================================================================
        // DeleteAllFilesInFolder() variant 1
        //------------------------------------------------------------------------------------------------
        public static bool DeleteFilesMatching(string folderPath, string searchPattern,
                             System.IO.SearchOption searchOption) {
            // Tries every matching file and ignores each delete's result, so true means the
            // listing completed, not that every file is gone. Only an exception from listing or
            // enumerating gives false.
            try {
                foreach (string file in DirectoryHelper.ListFiles(folderPath, searchPattern, searchOption)) {
                    TryDeleteFile(file);
                }
                //
                return true;
            }
            catch { }
            return false;
        }

        //================================================================================================
        // DeleteAllFilesInFolder() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool DeleteFilesMatchingFiltered(string folderPath, string searchPattern,
                             System.IO.SearchOption searchOption, System.Func<string, bool> filter) {
            try {
                foreach (string file in DirectoryHelper.ListFiles(folderPath, searchPattern, searchOption)) {
                    // A null filter deletes every matching file. Otherwise only files for which
                    // the filter returns true are deleted, and single results are still ignored.
                    if (filter == null ? true : filter(file)) {
                        TryDeleteFile(file);
                    }
                }
                //
                return true;
            }
            catch { }
            return false;
        }

        //================================================================================================
        // DeleteFileForce()
        //------------------------------------------------------------------------------------------------
        public static bool KillLocksAndDeleteFile(string path) {
            // Looks up the processes holding the file, kills those on the local machine (whose
            // Process.MachineName is "."), then tries the delete once. Lookup and kill errors are
            // swallowed, so the delete always runs and its result alone is returned.
            try {
                List<Process> lockers;
                string error;

                /* Kill the processes locking the path */
                if (WindowsHelper.FindFileLockers(path, out lockers, out error)) {
                    foreach (Process process in lockers) {
                        if (process.MachineName == ".") {
                            WindowsHelper.TryKillProcess(process, true);
                        }
                    }
                }
            } catch { }

            /* Second attempt to delete */
            return TryDeleteFile(path);
        }

        //================================================================================================
        // DeleteFileForce() with report of the locking processes
        //------------------------------------------------------------------------------------------------
        public static bool KillLocksAndDeleteFileReport(string path, out List<Tuple<string, bool, string>> lockingProcesses) {
            // The list is created first so the caller always gets a non-null list, even when the
            // lookup fails or finds nothing.
            lockingProcesses = new List<Tuple<string, bool, string>>();

            try {
                List<Process> lockers;
                string error;

                /* Kill the processes locking the path */
                if (WindowsHelper.FindFileLockers(path, out lockers, out error)) {
                    foreach (Process process in lockers) {
                        // Each entry holds the process name, whether it was killed, and the
                        // message from TryKillProcess. If reading the name or killing throws, the
                        // catch drops that process and it gets no entry at all.
                        string processName = "Unknown";
                        try {
                            processName = process.ProcessName;

                            if (process.MachineName == ".") {
                                string killMessage;
                                bool killed = WindowsHelper.TryKillProcess(process, out killMessage, true);
                                lockingProcesses.Add(new Tuple<string, bool, string>(processName, killed, killMessage));
                            }
                            else {
                                // A process on another machine is not killed and is recorded as
                                // not killed with the text "Remote process".
                                lockingProcesses.Add(new Tuple<string, bool, string>(processName, false, "Remote process"));
                            }
                        }
                        catch { }
                    }
                }
            }
            catch { }

            // The delete runs whatever happened to the lockers, and its result is the method's
            // result.
            return TryDeleteFile(path);
        }

        //================================================================================================
        // DeleteFileForce() with retries
        //------------------------------------------------------------------------------------------------
        public static bool KillLocksAndDeleteFileRetry(string filePath, ReportWriter log) {
            // Records whether any locking process was killed. It only decides whether the final
            // success line is logged.
            bool killedAny = false;

            try {
                List<Process> lockers;
                string error;

                // Trying to kill locking process(es), when exists
                if (WindowsHelper.FindFileLockers(filePath, out lockers, out error)) {
                    // Each step goes to the optional log: the number of lockers found, each kill
                    // or failed kill, and any error from a single process.
                    log?.Info("Found " + lockers.Count + " locking process(es)");

                    // Kill locking process(es) ------------------------------------------------------------------------
                    foreach (Process process in lockers) {
                        if (process.MachineName == ".") /* Remote processes are not handled */
                        {
                            string processName = "?";
                            try {
                                processName = process.ProcessName;
                                //
                                string killMessage;
                                if (WindowsHelper.TryKillProcess(process, out killMessage, true)) {
                                    killedAny = true;

                                    log?.Warning("\"" + processName + "\" process was killed for delete \"" + ToTempVariablePath(filePath) +
                                                "\" file");
                                }
                                else {
                                    log?.Warning("kill the process \"" + processName + "\" failed: " + killMessage);
                                }
                            } catch (Exception ex) {
                                // An exception from reading the name or from the kill call skips
                                // that process only, and the loop goes on.
                                log?.Error("Can't get process name: " + ex);
                            }
                        }
                    }
                }
                else {
                    log?.Info("Locking process not found");
                }
            }
            catch (Exception ex) {
                // A failure of the lookup itself is logged in full but does not stop the delete
                // attempts below.
                log?.Error(ex.ToString());
            }

            // Retry
            bool deleted = false;
            // Makes up to three delete attempts through DeleteFileLogged, so each failed attempt
            // that carries an exception writes its own error line. A 100 ms pause follows every
            // failure, including the last, so a file that never goes away costs about 300 ms of
            // sleep.
            for (int attempt = 0; attempt < 3; ++attempt) {
                deleted = DeleteFileLogged(filePath, log, null);
                if (deleted) {
                    break;
                }
                Thread.Sleep(100);
            }

            // The non-short-circuit & gives the same result as && for these bools. The success
            // line appears only when a kill was needed and the delete then worked.
            if (deleted & killedAny && log != null) {
                log.Ok("Successfully deleted: \"" + ToTempVariablePath(filePath) + "\"");
            }

            return deleted;
        }

        //================================================================================================
        // DeleteAllFilesAndFoldersIn()
        //------------------------------------------------------------------------------------------------
        public static bool DeleteFolderContents(string folderPath) {
            // Deletes the files that DirectoryHelper.GetFiles lists first, then passes each listed
            // subfolder to TryDeleteDirectory; the given folder itself stays. Single results are
            // ignored, so true only means both listings completed.
            try {
                /* firstly all files in folder */
                foreach (string file in DirectoryHelper.GetFiles(folderPath)) {
                    TryDeleteFile(file);
                }

                /* then all subfolders... */
                foreach (string directory in DirectoryHelper.GetDirectories(folderPath)) {
                    TryDeleteDirectory(directory);
                }
                return true;
            }
            catch { }

            // False only when a listing throws. Failures of single deletes are not reflected.
            return false;
        }

        //================================================================================================
        // DeleteAllFilesAndFoldersIn() with logging
        //------------------------------------------------------------------------------------------------
        public static bool DeleteFolderContentsLogged(string folderPath, bool useHandleDelete, XmlLogWriter log,
                             System.Func<string, bool> filter = null) {
            // The filter applies to files only. Every listed subfolder is passed whole to
            // DeleteDirectoryLogged, where useHandleDelete decides whether locked files inside it
            // have their locking processes killed. Failures of single items are logged by those
            // calls and do not change the result.
            try {
                foreach (string file in DirectoryHelper.GetFiles(folderPath)) {
                    if (filter == null ? true : filter(file)) {
                        DeleteFileLogged(file, log, null);
                    }
                }

                foreach (string directory in DirectoryHelper.GetDirectories(folderPath)) {
                    DeleteDirectoryLogged(directory, useHandleDelete, log, null);
                }
                return true;
            }
            catch (Exception ex) {
                // An exception from a listing is logged with its stack trace and ends the method
                // with false.
                log?.Error(ex.ToString());
            }
            return false;
        }

        //================================================================================================
        // IsFileLocked()
        //------------------------------------------------------------------------------------------------
        public static bool IsFileLocked(string filePath, bool needWriteAccess = false) {
            // A missing file, including a null or empty path, is reported as not locked.
            if (!FileExists(filePath)) {
                return false;
            }

            // Declared outside the try so the finally can close it whatever happens.
            System.IO.FileStream stream = null;
            try {
                // Opening with FileShare.None succeeds only if no other open handle conflicts, so
                // success means not locked. needWriteAccess asks for read-write instead of read.
                // Any exception counts as locked, so an access error, for example a read-only file
                // opened for writing, also reports true.
                stream = FileHelper.OpenFileStream(filePath, FileMode.Open, needWriteAccess ? FileAccess.ReadWrite : FileAccess.Read, FileShare.None);
                //
                /* If we can get exclusive access, then the file is not locked... */
                return false;
            }
            catch { } finally {
                /* Closes the file and removes the lock */
                stream?.Close();
            }
            //
            /* File is already locked */
            return true;
        }

        //================================================================================================
        // TryGrantEveryoneFullControl()
        //------------------------------------------------------------------------------------------------
        public static bool TryGrantEveryoneFullControl(string folderPath) {
            // Creates the folder first, so this can be called for a folder that does not exist
            // yet. If creation throws, no permissions are changed.
            if (!TryCreateDirectory(folderPath)) {
                return false;
            }
            //
            return GrantEveryoneFullControl(folderPath);
        }

        //================================================================================================
        // GrantEveryoneFullControl()
        //------------------------------------------------------------------------------------------------
        public static bool GrantEveryoneFullControl(string folderPath) {
            try {
                // Adds an Allow rule for the world SID (the Everyone group) with full control.
                // ContainerInherit and ObjectInherit pass the rule down to subfolders and files,
                // and PropagationFlags.None applies it to the folder itself as well. The existing
                // rules are kept, since the new rule is added to the current access list before it
                // is written back. Any exception gives false.
                DirectoryInfo directoryInfo = new DirectoryInfo(folderPath);

                DirectorySecurity security = directoryInfo.GetAccessControl();
                security.AddAccessRule(new FileSystemAccessRule(
                                     new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                                     FileSystemRights.FullControl,
                                     InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                                     PropagationFlags.None, AccessControlType.Allow));
                directoryInfo.SetAccessControl(security);
                return true;
            }
            catch { }
            return false;
        }

        //================================================================================================
        // IsFolderWritable()
        //------------------------------------------------------------------------------------------------
        public static bool CanWriteToFolder(string folderPath) {
            try {
                // Creates a randomly named file with a one-byte buffer and DeleteOnClose, so
                // leaving the using block removes it again. Success means a file could be created
                // in the folder. A missing folder and denied access both end in the catch and
                // report false.
                using (File.Create(Path.Combine(folderPath, Path.GetRandomFileName()), 1, FileOptions.DeleteOnClose)) {
                    // Check if folder is writeable by creating a temporary DeleteOnClose file.
                }
                return true;
            }
            catch { }
            return false;
        }

        //================================================================================================
        // IsDirectoryEmpty()
        //------------------------------------------------------------------------------------------------
        public static bool IsDirectoryEmpty(string folderPath) {
            // Any exception from the helper makes this report the folder as empty.
            try {
                return DirectoryHelper.IsEmptyDirectory(folderPath);
            }
            catch { }
            return true;
        }

        //================================================================================================
        // IsNonEmptyDirectory()
        //------------------------------------------------------------------------------------------------
        public static bool IsNonEmptyDirectory(string folderPath) {
            // True only when the folder exists and the helper finds files somewhere below it. A
            // folder holding nothing but empty subfolders gives false, and so does an exception.
            try {
                return DirectoryExists(folderPath) && DirectoryHelper.HasFilesRecursive(folderPath);
            }
            catch { }
            return false;
        }

        //================================================================================================
        // GetParentFolder()
        //------------------------------------------------------------------------------------------------
        public static string GetParentFolder(string folderPath) {
            try {
                // Trailing separators are cut first so "C:\Logs\App\" is handled like
                // "C:\Logs\App". Any error from the helper gives null.
                return PathHelper.GetParentDirectory(TrimTrailingSeparators(folderPath));
            }
            catch { }
            return null;
        }

        //================================================================================================
        // RenameFile() variant 1
        //------------------------------------------------------------------------------------------------
        public static bool RenameFileCore(string fileOriginalName, string newFileName,
                             RenameCollisionMode overwriteDestination, out Exception exception) {
            // Returns true when the file was moved or, in Skip mode, when the destination already
            // existed. Any thrown error comes back in the out value.
            exception = null;
            try {
                // A rename onto the same path, compared case-insensitively after normalization, is
                // refused with an IOException so that the logged wrapper has a reason to report.
                if (IsSamePath(fileOriginalName, newFileName)) {
                    exception = new IOException("File already has the desired name");
                    return false;
                }
                //
                if (FileExists(newFileName)) {
                    // These rules apply only when a file already exists at the destination. Rename
                    // picks a free name through IncrementNameSuffix, for example "b (1).txt" for
                    // "b.txt" when that name is free. Overwrite deletes the destination first and
                    // stops with that error if the delete fails. Skip leaves both files alone and
                    // reports success, and any other enum value falls through to the move.
                    switch (overwriteDestination) {
                        case RenameCollisionMode.Rename:
                            newFileName = IncrementNameSuffix(newFileName);
                            break;
                        case RenameCollisionMode.Overwrite:
                            if (!TryDeleteFileCore(newFileName, out exception)) {
                                return false;
                            }
                            break;
                        case RenameCollisionMode.Skip:
                            return true;
                    }
                }
                //
                FileHelper.MoveFile(fileOriginalName, newFileName);
                return true;
            } catch (Exception ex) {
                exception = ex;
            }
            return false;
        }

        //================================================================================================
        // RenameFile() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool TryRenameFile(string fileOriginalName, string newFileName,
                             RenameCollisionMode overwriteDestination = RenameCollisionMode.Overwrite) {
            Exception exception;
            // The default mode is Overwrite, and the error is discarded.
            return RenameFileCore(fileOriginalName, newFileName, overwriteDestination, out exception);
        }

        //================================================================================================
        // RenameFile() variant 3
        //------------------------------------------------------------------------------------------------
        public static bool RenameFileLogged(string fileOriginalName,
                             string newFileName,
                             RenameCollisionMode overwriteDestination, ReportWriter log, string message = null) {
            Exception exception;

            // Logs only failures that carry an exception. The paths appear as given, not in %TEMP%
            // form.
            if (!RenameFileCore(fileOriginalName, newFileName, overwriteDestination, out exception)) {
                if (exception != null && log != null) {
                    log.Error((message ?? "Rename file failed") + ": \"" + fileOriginalName + "\" -> \"" + newFileName + "\", (" + exception.Message +
                             ")");
                }
                return false;
            }
            //
            return true;
        }

        //================================================================================================
        // RenameFolder() variant 1
        //------------------------------------------------------------------------------------------------
        public static bool TryRenameFolderCore(string directoryOriginalName, string newDirectoryName,
                             out Exception exception) {
            // An existing destination folder counts as success and nothing is moved, so the source
            // folder stays where it is. Otherwise DirectoryHelper.MoveDirectory does the work, and
            // any exception comes back through the out value.
            exception = null;

            try {
                if (DirectoryExists(newDirectoryName)) {
                    return true;
                }
                //
                DirectoryHelper.MoveDirectory(directoryOriginalName, newDirectoryName);
                return true;
            } catch (Exception ex) {
                exception = ex;
            }
            return false;
        }

        //================================================================================================
        // RenameFolder() variant 2
        //------------------------------------------------------------------------------------------------
        public static bool TryRenameFolder(string directoryOriginalName, string newDirectoryName) {
            Exception exception;
            // Gives the same result as the core method but discards the error.
            return TryRenameFolderCore(directoryOriginalName, newDirectoryName, out exception);
        }

        //================================================================================================
        // RenameFolder() variant 3
        //------------------------------------------------------------------------------------------------
        public static bool RenameFolderLogged(string directoryOriginalName, string newDirectoryName,
                             ReportWriter log, string message = null) {
            Exception exception;

            // Writes "Rename folder failed", or the given message, with both paths as given and
            // the exception text. Only thrown failures are logged.
            if (!TryRenameFolderCore(directoryOriginalName, newDirectoryName, out exception)) {
                if (exception != null && log != null) {
                    log.Error((message ?? "Rename folder failed") + ": \"" + directoryOriginalName + "\" -> \"" + newDirectoryName + "\", (" + exception.Message +
                             ")");
                }
                return false;
            }
            //
            return true;
        }

        //================================================================================================
        // File and folder existence checks
        //------------------------------------------------------------------------------------------------
        public static bool FileExists(string filePath) {
            // A null or empty path is answered false without calling the helper.
            if (StringExtensions.IsNullOrEmpty(filePath)) {
                return false;
            }
            //
            return FileHelper.FileExists(filePath);
        }

        /// <summary>
        /// Uses the same null-or-empty guard as FileExists; the folder delete, rename and
        /// unique-name helpers in this class rely on it.
        /// </summary>
        public static bool DirectoryExists(string folderPath) {
            if (StringExtensions.IsNullOrEmpty(folderPath)) {
                return false;
            }

            return DirectoryHelper.DirectoryExists(folderPath);
        }

        //================================================================================================
        // File attributes handlers
        //------------------------------------------------------------------------------------------------
        public static FileAttributes GetFileAttributesSafe(string path) {
            // On failure this returns (FileAttributes)(-1), a value with every bit set, so a
            // caller must compare against that value. A flag test such as HasFlag(ReadOnly) would
            // be true for it.
            try {
                return FileHelper.GetFileAttributes(path);
            } catch { }
            return (FileAttributes)(-1);
        }

        /// <summary>
        /// Errors are swallowed. The delete helpers call this as a best effort and go on even when
        /// it returns false.
        /// </summary>
        public static bool TrySetFileAttributes(string path, FileAttributes fileAttributes) {
            try {
                FileHelper.SetFileAttributes(path, fileAttributes);
                return true;
            } catch { }
            return false;
        }

        //================================================================================================
        // GetFileSize()
        //------------------------------------------------------------------------------------------------
        public static long GetFileSize(string path) {
            try {
                // Zero is returned both for an empty file and for any error, so the result alone
                // cannot tell them apart.
                return new FileStatus(path).Size;
            } catch { }
            return 0;
        }

        //================================================================================================
        // ToCollisionMode()
        //------------------------------------------------------------------------------------------------
        public static CopyCollisionMode ToCollisionMode(RenameCollisionMode overwriteDestination) {
            // Maps by case name, not by numeric value: Overwrite maps to Overwrite, Skip to Skip,
            // and every other value, Rename included, to Rename.
            return overwriteDestination == RenameCollisionMode.Overwrite ? CopyCollisionMode.Overwrite : (overwriteDestination == RenameCollisionMode.Skip ? CopyCollisionMode.Skip : CopyCollisionMode.Rename);
        }

        //================================================================================================
        // CopyFile()
        //------------------------------------------------------------------------------------------------
        public static bool TryCopyFile(string filePath,
                             string fileDestinationPath, CopyCollisionMode collisionMode = CopyCollisionMode.Overwrite) {
            // An existing destination is handled by mode: Skip returns true without copying,
            // Rename switches to a free "name (n)" path, and Overwrite keeps the path. The copy
            // itself is always made with overwrite set. The renamed path is not passed back;
            // TryCopyFileRenamed does that.
            try {
                if (FileExists(fileDestinationPath))
                {
                    if (collisionMode == CopyCollisionMode.Skip)
                    {
                        return true;
                    }

                    if (collisionMode == CopyCollisionMode.Rename)
                    {
                        fileDestinationPath = IncrementNameSuffix(fileDestinationPath);
                    }
                }
                //
                FileHelper.CopyFileOverwrite(filePath, fileDestinationPath, true);
                //
                return true;
            } catch { }
            // Any exception from the existence check, the renaming or the copy gives false.
            return false;
        }

        //================================================================================================
        // CopyFile() with variable destination path
        //------------------------------------------------------------------------------------------------
        public static bool TryCopyFileRenamed(string filePath,
                             ref string fileDestinationPath, CopyCollisionMode collisionMode = CopyCollisionMode.Overwrite) {
            // Follows the same rules as TryCopyFile, but the destination is passed by ref so the
            // caller sees the suffixed name chosen in Rename mode. In Skip and Overwrite modes the
            // value is left as given.
            try {
                if (FileExists(fileDestinationPath)) {
                    if (collisionMode == CopyCollisionMode.Skip)
                    {
                        return true;
                    }

                    if (collisionMode == CopyCollisionMode.Rename)
                    {
                        fileDestinationPath = IncrementNameSuffix(fileDestinationPath); /* Generates "name (1)", "name (2)", ... "name (n)" */
                    }
                }
                //
                FileHelper.CopyFileOverwrite(filePath, fileDestinationPath,
                       true);
                //
                return true;
            } catch { }
            return false;
        }

        //================================================================================================
        // CopyFile() variant 3
        //------------------------------------------------------------------------------------------------
        public static bool CopyFileLogged(string filePath, string fileDestinationPath,
                             CopyCollisionMode collisionMode, XmlLogWriter log, string message = null) {
            // Passes a local copy of the destination to the ref parameter, so a name chosen in
            // Rename mode is not seen by the caller.
            return CopyFileLoggedCore(filePath, ref fileDestinationPath, collisionMode, log, message);
        }

        //================================================================================================
        // CopyFileLoggedCore(): the destination path can be changed when the file is renamed
        //------------------------------------------------------------------------------------------------
        public static bool CopyFileLoggedCore(string filePath, ref string fileDestinationPath,
                             CopyCollisionMode collisionMode, XmlLogWriter log, string message = null) {
            // The context keeps the source path and both logs for GetCopyLog and RetryCopy. The
            // detail log is created on the first error.
            CopyContext context;
            context.Log = log;
            context.SourcePath = filePath;
            context.LazyLog = null;

            try {
                // Collision handling matches TryCopyFile.
                if (FileExists(fileDestinationPath)) {
                    if (collisionMode == CopyCollisionMode.Skip)
                    {
                        return true;
                    }

                    if (collisionMode == CopyCollisionMode.Rename)
                    {
                        fileDestinationPath = IncrementNameSuffix(fileDestinationPath);
                    }
                }
                //
                FileHelper.CopyFileOverwrite(context.SourcePath, fileDestinationPath, true);
                return true;
            } catch (Exception ex) {
                // Every copy error is first written to the detail log, which is created here when
                // the caller gave a log.
                GetCopyLog(ref context)?.Error(ex.Message ?? "");
                //
                System.IO.IOException ioException = ex as IOException;
                // Only an IOException whose HResult has 32 in its low 16 bits, the case named by
                // the comment below, gets locker reporting and retries. Every other error goes
                // straight to the finally and the false return.
                if (ioException != null && ((IoExceptionExtensions.GetHResult(ioException) & 0xFFFF) == 32)) {
                    /* The process cannot access the file because it is being used by another process. */
                    try {
                        List<Process> lockers;
                        string error;

                        // Here local lockers are only named in the log, not killed, and then the
                        // copy is retried to the same destination. When no lockers are found, the
                        // retry still runs with a different note.
                        if (WindowsHelper.FindFileLockers(fileDestinationPath, out lockers, out error)) {
                            foreach (Process process in lockers) {
                                if (process.MachineName == ".") {
                                    string processName = "?";
                                    try {
                                        processName = process.ProcessName;
                                        GetCopyLog(ref context)?.Warning("Process \"" + processName + "\" is locking the file \"" + ToTempVariablePath(fileDestinationPath) + "\"");
                                    } catch (Exception nameException) {
                                        GetCopyLog(ref context)?.Error("Can't get process name: " + nameException.ToString());
                                    }
                                }
                            }
                            //
                            return RetryCopy("Try again…", fileDestinationPath, ref context);
                        }

                        return RetryCopy("Locking process not found, try again…", fileDestinationPath, ref context);
                    } catch (Exception retryException) {
                        // An error during the lookup or the retry is logged, and the method
                        // returns false.
                        GetCopyLog(ref context)?.Error(retryException.ToString());
                    }
                }
            } finally {
                // The failure summary is added whenever the detail log exists, which is whenever
                // an error was logged above, and it shows the destination after any rename. The
                // detail stream is then loaded under that entry into the caller's log and closed.
                if (context.Log != null && context.LazyLog != null) {
                    LoggingExtensions.TryLoadStream(context.LazyLog, context.Log, context.Log.CreateError((message ?? "Copy file failed") + ": \"" + ToTempVariablePath(context.SourcePath) + "\" -> \"" + ToTempVariablePath(fileDestinationPath) + "\""));
                    context.LazyLog.Close();
                }
            }
            return false;
        }


        //================================================================================================
        // CopyFolder()
        //------------------------------------------------------------------------------------------------
        public static int CopyFilesMatching(string sourceDirectoryName, string searchPattern, string destDirectoryName,
                            SearchOption searchOption = SearchOption.TopDirectoryOnly,
                            CopyCollisionMode collisionMode = CopyCollisionMode.Overwrite) {
            /* Trying to copy all files with specified extensions and names in the folder */
            int copiedCount = 0;
            // Returns how many files were copied. An exception stops the loop and returns the
            // count reached so far, while a single failed copy is just not counted.
            try {
                // The source is normalized so its length can be cut from each listed path to get
                // the relative part, provided the listed paths start with that normalized text.
                // Source "C:\Src\" becomes "C:\Src", a listed "C:\Src\sub\a.log" leaves
                // "\sub\a.log", the trim turns that into "sub\a.log", and the copy goes to the
                // destination folder joined with it.
                sourceDirectoryName = NormalizePath(sourceDirectoryName);
                foreach (string file in DirectoryHelper.ListFiles(sourceDirectoryName, searchPattern, searchOption)) {
                    string relativePath = file.Substring(sourceDirectoryName.Length)
                        .TrimStart(new[] { '/', '\\' });
                    if (TryCopyFile(file, PathHelper.CombineTwo(destDirectoryName, relativePath), collisionMode)) {
                        ++copiedCount;
                    }
                }
            } catch { }
            return copiedCount;
        }

        //================================================================================================
        // MoveFile()
        //------------------------------------------------------------------------------------------------
        public static bool MoveFile(string fileSourcePath, string fileDestinationPath) {
            // Tries a rename first, replacing any existing destination. If that fails, it copies
            // with overwrite and deletes the source. Because of the &&, the source is deleted only
            // after a successful copy; if that delete fails, the result is false while the copy
            // stays in place.
            if (TryRenameFile(fileSourcePath, fileDestinationPath,
                  RenameCollisionMode.Overwrite)) {
                //
                return true;
            }

            return TryCopyFile(fileSourcePath, fileDestinationPath, CopyCollisionMode.Overwrite) && TryDeleteFile(fileSourcePath); // Copy and remove a source
        }

        //================================================================================================
        // MoveFile() with logging
        //------------------------------------------------------------------------------------------------
        public static bool MoveFileLogged(string fileSourcePath, string fileDestinationPath, XmlLogWriter log, string message = null) {
            // Follows the same order as MoveFile with every step logged. A failed rename is logged
            // as an error even when the copy-and-delete fallback then succeeds, and the same
            // message is used for all three steps.
            if (RenameFileLogged(fileSourcePath, fileDestinationPath, RenameCollisionMode.Overwrite, log,
                  message)) {
                //
                return true;
            }

            return CopyFileLogged(fileSourcePath, fileDestinationPath, CopyCollisionMode.Overwrite, log, message) && DeleteFileLogged(fileSourcePath, log, message); // Copy and remove a source
        }

        //================================================================================================
        // PruneOldFiles(): keeps only the last copies
        //------------------------------------------------------------------------------------------------
        public static ErrorCode PruneOldFiles(string folderPath, string reserved,
                            string filesExtension, int greaterThan = 8) {
            // Lists files with the given extension in the top folder only. Errors from
            // Directory.GetFiles are not caught here and reach the caller.
            List<string> files = Directory.GetFiles(folderPath, "*." + filesExtension, SearchOption.TopDirectoryOnly).ToList();
            // Fewer files than greaterThan means there is nothing to prune. With exactly
            // greaterThan files the method goes on, but the loop below runs zero times and returns
            // Ok.
            if (files.Count < greaterThan) {
                return ErrorCode.InfoNothingToDo; // Too few source files
            }

            // Sorting with the default string comparer puts the paths in name order. The first
            // Count - greaterThan entries are deleted and the last greaterThan are kept: 10 files
            // with greaterThan 8 delete indices 0 and 1 and keep 8.
            files.Sort();

            int failedCount = 0;
            for (int index = 0; index < files.Count - greaterThan; ++index) {
                if (!TryDeleteFile(files[index])) {
                    ++failedCount;
                }
            }

            // Any failed delete makes the whole call a WriteError, although the other deletes
            // still happened.
            return failedCount > 0 ? ErrorCode.WriteError : ErrorCode.Ok;
        }

        //================================================================================================
        // WildcardToRegex()
        //------------------------------------------------------------------------------------------------
        private static string WildcardToRegex(string originalString) {

            /* Convert Windows-style ?* patterns to .NET regular expression style */
            string escaped = originalString.Replace("\\", "\\\\").Replace("^", "\\^")
                          .Replace(".",
                                   "\\.")
                          .Replace("$", "\\$").Replace("|", "\\|").Replace("(", "\\(").Replace(")", "\\)")
                          .Replace("[", "\\[").Replace("]", "\\]").Replace("*", "\\*").Replace("+", "\\+")
                          .Replace("?", "\\?").Replace("/", "\\/");

            // Every regex metacharacter, * and ? included, is escaped first, and backslash is
            // escaped before the others so the backslashes added later are not doubled. Then the
            // escaped "\?" becomes "." and "\*" becomes ".*", and anchors make the pattern cover
            // the whole string. Example: "app?.*" escapes to "app\?\.\*" and ends as "^app.\..*$".
            return "^" + escaped.Replace("\\?", ".").Replace("\\*", ".*") + "$";
        }

        //================================================================================================
        // IsWildcardMatch()
        //------------------------------------------------------------------------------------------------
        public static bool IsWildcardMatch(string subjectString, string pattern, bool caseSensitive = false) {
            // Because of the anchors, the whole subject must match. Case is ignored unless
            // caseSensitive is true.
            return Regex.IsMatch(subjectString, WildcardToRegex(pattern), caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase);
        }

        //================================================================================================
        // IsAnyWildcardMatch()
        //------------------------------------------------------------------------------------------------
        public static bool IsAnyWildcardMatch(string subjectString, List<string> patternList, bool caseSensitive = false) {
            // Returns on the first matching pattern. An empty list gives false.
            foreach (string pattern in patternList) {
                if (IsWildcardMatch(subjectString, pattern, caseSensitive)) {
                    return true;
                }
            }
            return false;
        }

        //================================================================================================
        // IsRegexMatch()
        //------------------------------------------------------------------------------------------------
        public static bool IsRegexMatch(string subjectString, string regexString, bool caseSensitive = false) {
            return Regex.IsMatch(subjectString, regexString, caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase);
        }

        //================================================================================================
        public static bool IsExtensionWildcardMatch(string subjectString, string pattern, bool caseSensitive = false) {
            // A name with no dot gets one appended so extension patterns can match it: "README"
            // becomes "README.", which "*.*" (regex "^.*\..*$") matches. The same step lets a
            // pattern such as "*." select dotless names.
            if (!subjectString.Contains(".")) {
                subjectString += ".";
            }
            return Regex.IsMatch(subjectString, WildcardToRegex(pattern), caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase);
        }

        //================================================================================================
        public static bool IsPathWildcardMatch(string path, string pattern, bool caseSensitive = false) {
            // A null or empty path or pattern never matches.
            if (StringExtensions.IsNullOrEmpty(path) || StringExtensions.IsNullOrEmpty(pattern)) {
                return false;
            }

            string[] pathParts = PathHelper.SplitPathParts(path);
            string[] patternParts = PathHelper.SplitPathParts(pattern);

            // Both sides are split into parts and must have the same number of parts, so a "*"
            // stands for one part and never spans several.
            if (pathParts.Length != patternParts.Length || pathParts.Length < 1) {
                return false;
            }

            // All parts but the last use plain wildcard matching, and the last uses the extension
            // rule. With parts [a, b.txt] and pattern parts [*, *.txt], "a" is tested against "*"
            // and "b.txt" against "*.txt".
            if (pathParts.Length > 1) {
                for (int index = 0; index < pathParts.Length - 1; ++index) {
                    if (!IsWildcardMatch(pathParts[index], patternParts[index], caseSensitive)) {
                        return false;
                    }
                }
            }
            return IsExtensionWildcardMatch(pathParts[pathParts.Length - 1], patternParts[patternParts.Length - 1], caseSensitive);
        }

        //================================================================================================
        // CompareNaturalOrder()
        //------------------------------------------------------------------------------------------------
        public static int CompareNaturalOrder(string path1, string path2) {
            // Compares two strings case-insensitively and treats digit runs as numbers, so "A2"
            // sorts before "A10". If either argument is null, the result is -1. The state struct
            // goes by ref to the two reader methods, which move an index forward and set
            // EndReached once either side runs out.
            CompareState state = default(CompareState);
            state.Left = path1;
            state.Right = path2;
            if (state.Left == null || state.Right == null) {
                return -1;
            }

            // Upper-casing both strings with the invariant culture makes the later character
            // differences case-insensitive.
            state.Left = state.Left.ToUpperInvariant();
            state.Right = state.Right.ToUpperInvariant();
            state.LeftIndex = 0;
            state.RightIndex = 0;
            // Holds the index where the current run of equal digits began, or -1 outside such a
            // run. The strings are identical up to the first difference, so that index is valid in
            // both.
            int digitStart = -1;
            state.EndReached = false;
            long leftNumber, rightNumber;
            bool leftIsDigit;

            while (true) {
                ReadLeftChar(ref state);
                ReadRightChar(ref state);

                // When either side is exhausted, its char is '\0'. Equal strings therefore give 0,
                // and a string that is a prefix of the other sorts first: "AB" against "ABC" ends
                // with 0 - 'C', a negative value.
                if (state.EndReached) {
                    return state.LeftChar - state.RightChar;
                }

                // On the left only the digits 1 to 9 count here. A matching '0' is not treated as
                // a digit, so it resets digitStart below.
                leftIsDigit = Char.IsDigit(state.LeftChar) && state.LeftChar != '0';

                // The loop stops at the first pair of different characters, with both indices just
                // past them.
                if (state.LeftChar != state.RightChar) {
                    break;
                }

                /* Remember the start of the digits */
                if (leftIsDigit) {
                    // Stores the index of the first digit of the run. ReadLeftChar has already
                    // moved past that digit, hence the minus one.
                    if (digitStart == -1) {
                        digitStart = state.LeftIndex - 1;
                    }
                }
                else {
                    digitStart = -1;
                }
            }

            // Unlike the left test, any digit, '0' included, counts on the right.
            bool rightIsDigit = Char.IsDigit(state.RightChar);

            if (leftIsDigit & rightIsDigit) /* Compare both digit runs as numbers */
            {
                // When both differing chars are digits, each run is read to its end. Both numbers
                // start at 10, which puts a leading 1 in front of each run, so a longer run,
                // leading zeros included, gives the larger value. "A2" against "A10" compares 12
                // with 110 and returns -1; "A7" against "A05" compares 17 with 105 and also
                // returns -1.
                leftNumber = rightNumber = 10;

                leftNumber += state.LeftChar - '0';
                while (true) {
                    ReadLeftChar(ref state);
                    if (!Char.IsDigit(state.LeftChar)) {
                        break;
                    }
                    leftNumber = leftNumber * 10 + state.LeftChar - '0';
                }

                rightNumber += state.RightChar - '0';
                while (true) {
                    ReadRightChar(ref state);
                    if (!Char.IsDigit(state.RightChar)) {
                        break;
                    }
                    rightNumber = rightNumber * 10 + state.RightChar - '0';
                }

                // The first digits differ, so for runs that fit in a long these values differ and
                // the method returns here.
                if (leftNumber != rightNumber) {
                    return leftNumber > rightNumber ? 1 : -1;
                }
            }
            else if ((leftIsDigit | rightIsDigit) && digitStart != -1) {
                /* Both strings differ inside a number that started earlier: compare the whole numbers */
                state.LeftIndex = digitStart;
                // This branch runs when only one of the differing chars is a digit but a matching
                // digit run was already under way; both sides restart at digitStart and the
                // numbers start at 0. For "A12" against "A1B", digitStart points at the '1', the
                // left run reads as 12 and the right as 1, so the result is 1 instead of comparing
                // '2' with 'B'. "A10" against "A15" likewise compares 10 with 15 and returns -1.
                leftNumber = 0;
                while (true) {
                    ReadLeftChar(ref state);
                    if (!Char.IsDigit(state.LeftChar)) {
                        break;
                    }
                    leftNumber = leftNumber * 10 + state.LeftChar - '0';
                }

                state.RightIndex = digitStart;
                rightNumber = 0;
                while (true) {
                    ReadRightChar(ref state);
                    if (!Char.IsDigit(state.RightChar)) {
                        break;
                    }
                    rightNumber = rightNumber * 10 + state.RightChar - '0';
                }

                if (leftNumber != rightNumber) {
                    return leftNumber > rightNumber ? 1 : -1;
                }
            }
            // Otherwise the plain difference of the first differing pair of upper-cased chars
            // decides the order.
            return state.LeftChar - state.RightChar;
        }

        //================================================================================================
        // GetUniqueFileName()
        //------------------------------------------------------------------------------------------------
        public static string GetUniqueFileName(string folderPath, string filenamePrefix,
                                string filenameSuffix) {
            // Starts from a random counter and counts upward until no file with the candidate name
            // exists. Each candidate is the folder with one trailing backslash, then the prefix
            // and a dash when a prefix is given, then the counter encoded by BinaryTimeEncoder,
            // then the suffix. The method only checks that the name is free; it creates no file.
            ulong counter = RandomUtil.NextRandomUlong();
            while (true) {
                string candidate = AddTrailingSeparator(folderPath) + (StringExtensions.IsNullOrEmpty(filenamePrefix) ? BinaryTimeEncoder.EncodeUlong(counter) : filenamePrefix + "-" + BinaryTimeEncoder.EncodeUlong(counter));
                if (!StringExtensions.IsNullOrEmpty(filenameSuffix)) {
                    // A suffix without a leading dot gets one, so "log" and ".log" both end the
                    // name in ".log".
                    if (filenameSuffix[0] != '.') {
                        candidate += ".";
                    }
                    candidate += filenameSuffix;
                }
                /* Return the value only if it does not exist, otherwise continue the search. */
                if (!FileExists(candidate)) {
                    return candidate;
                }
                //
                ++counter;
            }
        }

        //================================================================================================
        // GetUniqueFolderName()
        //------------------------------------------------------------------------------------------------
        public static string GetUniqueFolderName(string folderPath, string filenamePrefix,
                                bool verifyDiskAccess = true) {
            // Runs the same search for folders. With verifyDiskAccess the free name is created at
            // once, and an empty string is returned if that fails; without it nothing is created
            // and only non-existence is checked.
            ulong counter = RandomUtil.NextRandomUlong();
            while (true) {
                string candidate = AddTrailingSeparator(folderPath) + (StringExtensions.IsNullOrEmpty(filenamePrefix) ? BinaryTimeEncoder.EncodeUlong(counter) : filenamePrefix + "-" + BinaryTimeEncoder.EncodeUlong(counter));
                if (!DirectoryExists(candidate)) {
                    if (verifyDiskAccess && !TryCreateDirectory(candidate)) {
                        return ""; /* Destination disk is not accessible */
                    }
                    return candidate;
                }
                ++counter;
            }
        }

        //================================================================================================
        // GetUniqueFolderNameShort()
        //------------------------------------------------------------------------------------------------
        public static string GetUniqueFolderNameShort(string folderPath, string filenamePrefix,
                                bool verifyDiskAccess = true) {
            // Works like GetUniqueFolderName but with a 32-bit random counter and
            // BinaryTimeEncoder.EncodeUint for the name part.
            uint counter = RandomUtil.NextRandomUint();
            while (true) {
                string candidate = AddTrailingSeparator(folderPath) + (StringExtensions.IsNullOrEmpty(filenamePrefix) ? BinaryTimeEncoder.EncodeUint(counter) : filenamePrefix + "-" + BinaryTimeEncoder.EncodeUint(counter));
                if (!DirectoryExists(candidate)) {
                    if (verifyDiskAccess && !TryCreateDirectory(candidate)) {
                        return ""; /* Destination disk is not accessible */
                    }
                    return candidate;
                }
                ++counter;
            }
        }

        //================================================================================================
        // IncrementNameSuffix()
        //------------------------------------------------------------------------------------------------
        public static string IncrementNameSuffix(string path) {
            // Changes the name until no file with it exists, and returns the input unchanged when
            // it is already free. The name part ends at the last dot in the whole string, or at
            // the end when there is no dot.
            int number;
            int suffix = 0;
            while (FileExists(path)) {
                int dotIndex = path.LastIndexOf(".");
                if (dotIndex == -1) {
                    dotIndex = path.Length;
                }

                // Increment the counter when the file exists in form filename(2).ext
                if (dotIndex > 2 && path[dotIndex - 1] == ')') {
                    // If the name already ends in "(digits)" just before that point, the digits
                    // are read backward up to an opening parenthesis and the number is raised by
                    // one, so "report (1).txt" becomes "report (2).txt". Otherwise " (1)" is
                    // inserted, so "report.txt" becomes "report (1).txt". After one insertion the
                    // name always ends in such a counter, so the insert step runs at most once per
                    // call.
                    number = -1;
                    int openIndex = -1;

                    int digitCount = 0;
                    for (int index = dotIndex - 2; index >= 0; index--) {
                        if (!Char.IsDigit(path[index])) {
                            // A non-digit other than '(' or an empty digit run, as in "a().txt",
                            // leaves number at -1, so the name gets a new " (1)" after the
                            // existing parentheses: "a() (1).txt".
                            if (path[index] != '(' || !int.TryParse(path.Substring(index + 1, digitCount), out number)) {
                                break;
                            }
                            //
                            openIndex = index;
                            break;
                        }

                        digitCount++;
                    }

                    if (number != -1 && openIndex != -1) {
                        /* A counter already exists */
                        path = path.Remove(openIndex, dotIndex - openIndex);
                        // The old "(n)" was just removed together with both parentheses. "(n+1)"
                        // goes in its place, and any space before it is kept.
                        path = path.Insert(openIndex, string.Format("({0})", number + 1));
                        continue;
                    }
                }

                /* Make first suffix */
                path = path.Insert(dotIndex, string.Format(" ({0})", suffix += 1));
            }
            return path;
        }

        //================================================================================================
        // Deletes all files and sub-folders in the folders recursively
        //------------------------------------------------------------------------------------------------
        private static void DeleteFolderTree(string[] directories, ref DeleteContext context) {
            // Walks the tree depth first: the files of each folder are deleted, its subfolders are
            // handled by the recursive call, and only then is the folder itself removed through
            // its extended path.
            foreach (string directory in directories) {
                foreach (string file in DirectoryHelper.ListFiles(directory, null, SearchOption.TopDirectoryOnly)) {
                    // A file that cannot be deleted is retried through KillLocksAndDeleteFileRetry
                    // only when the caller allowed killing locks. The outcome is not counted,
                    // because the folder removal below fails if the file is still there.
                    if (!DeleteFileLogged(file, GetDeleteLog(ref context), null)) {
                        if (context.KillLocks) {
                            /* File is locked and can't be deleted */
                            KillLocksAndDeleteFileRetry(file, GetDeleteLog(ref context));
                        }
                    }
                }

                DeleteFolderTree(DirectoryHelper.ListDirectories(directory, null, SearchOption.TopDirectoryOnly), ref context); /* Process folder recursively */

                /* Must be the last statement, because the folder has to be empty */
                if (!NativeMethods.RemoveDirectory(LongPaths.ToExtendedPath(directory))) {
                    // Each failed removal is logged with the system error text and counted. A
                    // single stuck file in root\a makes both a and root fail, giving a count of 2.
                    GetDeleteLog(ref context)?.Error("Delete folder failed: \"" + ToTempVariablePath(directory) + "\", (" + WindowsHelper.GetLastErrorMessage() + ")");
                    ++context.FailureCount;
                }
            }
        }

        /// <summary>
        /// Hands out the detail log and creates it on first use. It returns null when the caller
        /// gave no log, so every ?. call on it does nothing. The context is taken by ref so the new
        /// log is stored in the caller's struct; with a copy, each call would create another log
        /// and the finally block could not find it.
        /// </summary>
        private static XmlLogWriter GetDeleteLog(ref DeleteContext context) {
            if (context.Log != null && context.LazyLog == null) {
                context.LazyLog = LoggingExtensions.CreateOpenedLog();
            }
            return context.LazyLog;
        }

        //================================================================================================
        // Deletes all empty sub-folders recursively
        //------------------------------------------------------------------------------------------------
        private static void DeleteEmptySubfoldersRecursive(string[] directories, ref SubfolderContext context) {
            // Handles children before their parent, so chains of empty folders collapse from the
            // bottom up. For A\B\C with no files, C is removed first, then B has no subfolders
            // left and is removed, then A, giving a deleted count of 3.
            foreach (string directory in directories) {
                try {
                    DeleteEmptySubfoldersRecursive(DirectoryHelper.ListDirectories(directory, null, SearchOption.TopDirectoryOnly), ref context);

                    // A folder qualifies only when no subfolder survived the recursive pass and
                    // the helper finds no files below it. Otherwise it is left alone and not
                    // counted.
                    if (DirectoryHelper.ListDirectories(directory, null, SearchOption.TopDirectoryOnly).Length == 0 && (!DirectoryHelper.HasFilesRecursive(directory)))
                    {
                        if (NativeMethods.RemoveDirectory(LongPaths.ToExtendedPath(directory))) {
                            GetSubfolderLog(ref context)?.Info("Empty subfolder \"" + ToTempVariablePath(directory) + "\" was deleted");
                            ++context.DeletedCount;
                        } else {
                            GetSubfolderLog(ref context)?.Warning("Delete subfolder failed: \"" + ToTempVariablePath(directory) + "\", (" + WindowsHelper.GetLastErrorMessage() + ")");
                            ++context.FailedCount;
                        }
                    }
                }
                catch (Exception ex) {
                    // An exception for one folder is logged and counted as a failure, and the loop
                    // goes on with that folder's siblings.
                    GetSubfolderLog(ref context)?.Warning("Delete subfolder \"" + ToTempVariablePath(directory) + "\" throws exception, (" + ex.Message + ")");
                    ++context.FailedCount;
                }
            }
        }

        /// <summary>
        /// Creates the detail log lazily in the same way as GetDeleteLog, for the empty-subfolder
        /// context.
        /// </summary>
        private static XmlLogWriter GetSubfolderLog(ref SubfolderContext context) {
            if (context.Log != null && context.LazyLog == null) {
                context.LazyLog = LoggingExtensions.CreateOpenedLog();
            }
            return context.LazyLog;
        }

        //================================================================================================
        // Sets FileAttributes.Normal (read-only files can't be deleted) and deletes the file
        //------------------------------------------------------------------------------------------------
        private static bool ClearAttributesAndDelete(ref Exception exception, ref PathHolder holder) {
            // Sets the attributes to Normal and deletes again. A failure in either step replaces
            // the caller's exception with this one and gives false.
            try {
                FileHelper.SetFileAttributes(holder.Path, FileAttributes.Normal);
                FileHelper.DeleteFile(holder.Path);
                return true;
            } catch (Exception ex) {
                exception = ex;
            }
            return false;
        }

        //================================================================================================
        // Creates the copy log on first use
        //------------------------------------------------------------------------------------------------
        private static XmlLogWriter GetCopyLog(ref CopyContext context) {
            // Creates the detail log lazily in the same way as GetDeleteLog, for the copy context.
            if (context.Log != null && context.LazyLog == null) {
                context.LazyLog = LoggingExtensions.CreateOpenedLog();
            }
            return context.LazyLog;
        }

        // Retries the copy operation
        private static bool RetryCopy(string infoString, string path, ref CopyContext context) {
            // Logs the given note, then makes three attempts, each after a 100 ms pause, to copy
            // the source from the context over the destination. The first success logs a note and
            // returns true. When all three throw, a final note is logged and false is returned.
            GetCopyLog(ref context)?.Warning(infoString);

            for (int attempt = 0; attempt < 3; ++attempt) {
                Thread.Sleep(100);
                try {
                    /* File can be recreated by other process, so overwrite the destination silently */
                    FileHelper.CopyFileOverwrite(context.SourcePath, path, true);

                    GetCopyLog(ref context)?.Warning("2-nd attempt succesfully");
                    //
                    return true;
                }
                catch { }
            }

            GetCopyLog(ref context)?.Warning("2-nd attempt failed");
            return false;
        }

        //================================================================================================
        // Reads the next char of each string; sets EndReached at the end
        //------------------------------------------------------------------------------------------------
        private static void ReadLeftChar(ref CompareState state) {
            // Returns the next char and advances the index. Past the end it yields '\0' and sets
            // the shared EndReached flag, which is never cleared, so the outer loop stops as soon
            // as either side runs out.
            if (state.LeftIndex < state.Left.Length) {
                state.LeftChar = state.Left[state.LeftIndex++];
                return;
            }
            state.LeftChar = '\0';
            state.EndReached = true;
        }

        /// <summary>
        /// Does the same as ReadLeftChar for the right string; both readers write the same
        /// EndReached flag.
        /// </summary>
        private static void ReadRightChar(ref CompareState state) {
            if (state.RightIndex < state.Right.Length) {
                state.RightChar = state.Right[state.RightIndex++];
                return;
            }
            state.RightChar = '\0';
            state.EndReached = true;
        }

        //================================================================================================
        [StructLayout(LayoutKind.Auto)]
        private struct PathHolder {
            /// <summary>
            /// Holds the path so TryDeleteFileCore can pass it by ref to ClearAttributesAndDelete.
            /// </summary>
            public string Path;
        }

        [StructLayout(LayoutKind.Auto)]
        private struct DeleteContext {
            /// <summary>
            /// Set from useHandleDelete. It lets DeleteFolderTree kill locking processes for files
            /// it cannot delete.
            /// </summary>
            public bool KillLocks;
            /// <summary>
            /// Counts folders that could not be removed. Any value above zero makes
            /// DeleteDirectoryLogged return false and, when a log was given, write its summary.
            /// </summary>
            public int FailureCount;
            /// <summary>
            /// The caller's log. A null value turns off all detail logging.
            /// </summary>
            public XmlLogWriter Log;
            /// <summary>
            /// The detail log that GetDeleteLog creates on first use. DeleteDirectoryLogged closes
            /// it after loading it into Log.
            /// </summary>
            public XmlLogWriter LazyLog;
        }

        [StructLayout(LayoutKind.Auto)]
        private struct CopyContext {
            /// <summary>
            /// The caller's log. The detail log beside it is created by GetCopyLog and is flushed
            /// and closed in the finally block of CopyFileLoggedCore.
            /// </summary>
            public XmlLogWriter Log;
            public XmlLogWriter LazyLog;
            /// <summary>
            /// The source of the copy, read again by RetryCopy.
            /// </summary>
            public string SourcePath;
        }

        [StructLayout(LayoutKind.Auto)]
        private struct SubfolderContext {
            /// <summary>
            /// Counts folders removed by DeleteEmptySubfoldersRecursive.
            /// </summary>
            public int DeletedCount;
            /// <summary>
            /// Counts folders whose removal failed or threw. Any value above zero turns the summary
            /// into a warning and the result into false.
            /// </summary>
            public int FailedCount;
            /// <summary>
            /// The caller's log. The detail log below it is created only when this is set.
            /// </summary>
            public XmlLogWriter Log;
            public XmlLogWriter LazyLog;
        }

        [StructLayout(LayoutKind.Auto)]
        private struct CompareState {
            /// <summary>
            /// The read position in Left. After each read it points just past the char stored in
            /// LeftChar.
            /// </summary>
            public int LeftIndex;
            /// <summary>
            /// The first argument after ToUpperInvariant.
            /// </summary>
            public string Left;
            public char LeftChar;
            /// <summary>
            /// Set by either reader when its string runs out, and never reset.
            /// </summary>
            public bool EndReached;
            public int RightIndex;
            public string Right;
            public char RightChar;
        }
        /// <summary>
        /// Each value has a matching RenameCollisionMode case; ToCollisionMode maps between them.
        /// </summary>
        public enum CopyCollisionMode : int {
            /// <summary>
            /// The copy replaces an existing destination.
            /// </summary>
            Overwrite,
            /// <summary>
            /// The copy goes to a free "name (n)" path chosen by IncrementNameSuffix.
            /// </summary>
            Rename,
            /// <summary>
            /// An existing destination is left alone and the call reports success without copying.
            /// </summary>
            Skip,
        }
    }
}
