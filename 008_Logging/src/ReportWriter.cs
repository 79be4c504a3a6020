/*
 * Provides logging and file-system support: an abstract report writer that subclasses implement,
 * collection helpers, path and directory helpers, and a builder that patches a size into a fixed
 * byte template. Path and directory helpers use managed System.IO calls for short paths and switch
 * to native calls on extended-length paths once a path reaches MaxPath characters. Most directory
 * listings follow one pattern: a FindFirstFile/FindNextFile loop per directory, with the handle
 * closed after the loop or when an exception escapes, and each result converted back with
 * LongPaths.ToStandardPath. Recursive listings either descend inside CollectDirectories or first
 * gather a flat directory list and then scan each entry for files. Wildcard expansion walks path
 * parts left to right, carrying the split parts and the accumulated results in a WildcardState
 * passed by reference.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace Logging
{
    #region className: ReportWriter
    /// <summary>
    /// Base for report outputs. Concrete writers supply the open state, closing, byte output and
    /// the per-severity message methods, while this class holds the verbosity level and routes
    /// string output through the byte overload.
    /// </summary>
    public abstract class ReportWriter
    {
        /// <summary>
        /// Values start at 1, so default(Verbosity), which is 0, matches no named member.
        /// </summary>
        public enum Verbosity
        {
            Minimal = 1,
            Normal,
            Verbose,
            Debug2
        }

        /// <summary>
        /// New writers start at Verbose until Level is set; no member shown here reads the level to
        /// filter output.
        /// </summary>
        private ReportWriter.Verbosity level = ReportWriter.Verbosity.Verbose;

        protected ReportWriter() { }

        public Verbosity Level
        {
            get { return level; }
            set { level = value; }
        }

        /// <summary>
        /// The finalizer calls the derived Close, so a Close implementation may run on the
        /// finalizer thread and after an explicit Close has already run.
        /// </summary>
        ~ReportWriter()
        {
            Close();
        }
        /// <summary>
        /// Prints header that is inserted before other prints
        /// </summary>
        public virtual void PrintHeader(string destination = null, string length = null)
        { }

        /// <summary>
        /// Empty by default, so writers without closing output need not override it.
        /// </summary>
        public virtual void PrintFooter()
        { }

        public abstract bool IsOpened
        {
            get;
        }

        public abstract void Close();

        /// <summary>
        /// Text is dropped silently while the writer is not open; otherwise it is converted with
        /// StringExtensions.ToUtf8Bytes and passed to the abstract byte overload, so subclasses
        /// only implement byte output.
        /// </summary>
        protected virtual void RawPrint(string text)
        {
            if (IsOpened)
            {
                RawPrint(StringExtensions.ToUtf8Bytes(text));
            }
        }

        protected abstract void RawPrint(byte[] data);
        protected abstract void RawPrintAction(Action action);

        public abstract void Info(string message);
        public abstract void Ok(string message);
        public abstract void Details(string message);
        public abstract void Trace(string message);
        public abstract void Warning(string message);
        public abstract void Error(string message);
        public abstract void Fatal(string message);
        public abstract void Debug(string message);

        public abstract bool AppendFrom(string path);

        /// <summary>
        /// Both arguments are ref rather than out, so callers must assign them before the call and
        /// the implementation may read or overwrite them.
        /// </summary>
        public abstract bool GetPos(ref long position, ref long size);

        public abstract ErrorCode GetPart(long start, long end, long position, string target);
    }
    #endregion
    #region className: CollectionExtensions
    public static class CollectionExtensions
    {
        #region IsNullOrEmpty(): Enumerable IsNullOrEmpty(this T)
        /// <summary>
        /// Null and empty both give true; Any stops at the first element, so a lazy sequence is not
        /// fully enumerated.
        /// </summary>
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> items)
        {
            return items == null || !items.Any();
        }
        #endregion
        #region IsEmpty(): Enumerable IsEmpty(this T)
        /// <summary>
        /// Unlike IsNullOrEmpty, a null sequence makes Any throw ArgumentNullException.
        /// </summary>
        public static bool IsEmpty<T>(this IEnumerable<T> items)
        {
            return !items.Any();
        }
        #endregion
        #region ToHashSet(): Enumerable(this T) ToSet(this T)
        /// <summary>
        /// A null source gives null rather than an empty set; duplicates collapse under the default
        /// equality comparer.
        /// </summary>
        public static HashSet<T> ToHashSet<T>(this IEnumerable<T> items)
        {
            return items == null ? null : new HashSet<T>(items);
        }
        #endregion
        #region AddAll(): bool add(this HashSet<T>, IEnumerable<T>)
        /// <summary>
        /// Returns false for null or empty input. Otherwise the non-short-circuit &amp;= still
        /// calls Add for every item, so all new items are added and the result is true only if none
        /// was already present: set {1} plus [1, 2] ends as {1, 2} and returns false. A null set
        /// throws once there is an item to add.
        /// </summary>
        public static bool AddAll<T>(this HashSet<T> set, IEnumerable<T> items)
        {
            if (IsNullOrEmpty(items)) return false;
            bool allAdded = true;
            foreach (T item in items) allAdded &= set.Add(item);
            return allAdded;
        }
        #endregion
        #region CloneAll(): Returns List copy with new instances
        /// <summary>
        /// Each element's Clone result is cast back to T, so the copy is as deep as that type's
        /// Clone makes it; a null list or a null element throws.
        /// </summary>
        public static List<T> CloneAll<T>(this IList<T> items) where T : ICloneable
        {
            return items.Select(item => (T)item.Clone()).ToList();
        }
        #endregion
        #region DistinctBy(): Returns systematically unique elements
        /// <summary>
        /// The argument checks sit outside the iterator, so null arguments throw at the call itself
        /// rather than at the first enumeration.
        /// </summary>
        public static IEnumerable<TSource> DistinctBy<TSource, TKey>(this IEnumerable<TSource> source, Func<TSource, TKey> keySelector, IEqualityComparer<TKey> comparer = null)
        {
            if (source == null)
            {
                throw new ArgumentNullException("source");
            }
            if (keySelector == null)
            {
                throw new ArgumentNullException("keySelector");
            }

            return DistinctByCore(source, keySelector, comparer);
        }

        /// <summary>
        /// The first element per key is yielded and later elements with an equal key are skipped:
        /// keyed by length, ["a", "bb", "c"] yields "a", "bb". A null comparer makes the HashSet
        /// use the default one. Enumeration is lazy and each enumeration starts with a fresh
        /// seen-key set.
        /// </summary>
        private static IEnumerable<TSource> DistinctByCore<TSource, TKey>(IEnumerable<TSource> source, Func<TSource, TKey> keySelector, IEqualityComparer<TKey> comparer)
        {
            var seenKeys = new HashSet<TKey>(comparer);
            foreach (TSource element in source)
            {
                if (seenKeys.Add(keySelector(element)))
                {
                    yield return element;
                }
            }
        }
        #endregion
        #region bool EqualsInOrder(List<T>, List<T>)
        /// <summary>
        /// Compares two lists element by element using IEquatable
        /// </summary>
        public static bool EqualsInOrder<T>(List<T> first, List<T> second) where T : IEquatable<T>
        {
            // The reference check covers the same list and two nulls; one null or differing counts
            // then give false before any element is compared, and the loop stops at the first
            // unequal pair. A null element in first throws.
            if (first == second) return true;
            if (first == null || second == null || first.Count != second.Count) return false;
            for (int index = 0; index < first.Count; index++)
            {
                if (!first[index].Equals(second[index])) return false;
            }
            return true;
        }
        #endregion
        #region EqualsStructural(List<T>, List<T>)
        /// <summary>
        /// Compares two lists element by element
        /// </summary>
        public static bool EqualsStructural<T>(List<T> first, List<T> second) where T : IStructuralEquatable
        {
            // Same checks and order as EqualsInOrder; elements are compared through their
            // Equals(object) method.
            if (first == second) return true;
            if (first == null || second == null || first.Count != second.Count) return false;
            for (int index = 0; index < first.Count; index++)
            {
                if (!first[index].Equals(second[index])) return false;
            }
            return true;
        }
        #endregion
        #region GetDescription(this Enum)
        /// <summary>
        /// Returns the DescriptionAttribute text of the enum member, or null when the value is not
        /// a named member (for example an undefined number), when the member has no
        /// DescriptionAttribute, or when anything throws, including for a null value.
        /// </summary>
        public static string GetDescription(this Enum value)
        {
            try
            {
                Type type = value.GetType();
                String name;
                if ((name = Enum.GetName(type, value)) != null)
                {
                    FieldInfo field;
                    if ((field = type.GetField(name)) != null)
                    {
                        DescriptionAttribute attribute;
                        if ((attribute = Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute)) as DescriptionAttribute) != null)
                        {
                            return attribute.Description;
                        }
                    }
                }
            }
            catch (Exception) { }
            return null;
        }
        #endregion
    }
    #endregion
    #region className: PathHelper
    /// <summary>
    /// Mostly thin wrappers over System.IO.Path; only GetParentDirectory, GetLongFullPath,
    /// ToExtendedPath and SplitPathParts add their own logic.
    /// </summary>
    public static class PathHelper
    {
        /// <summary>
        /// Paths of this length or longer take the LongPaths or native branch in this class.
        /// </summary>
        private const int MaxPath = 260;

        #region GetParentDirectory(): top directory
        public static string GetParentDirectory(string path)
        {
            // A null or empty path gives an empty string, not null.
            if (StringExtensions.IsNullOrEmpty(path)) return "";

            // Short paths use Path.GetDirectoryName. If it throws, or the path is long, the manual
            // split below runs instead.
            try { if (path.Length < MaxPath) return Path.GetDirectoryName(path); }
            catch (Exception) { }
            // Forward slashes become backslashes so there is one separator to split on. A trailing
            // backslash returns the input unchanged; otherwise the last part is dropped, so
            // "a/b/c.txt" gives "a\b".
            path = path.Replace("/", @"\");
            if (path.EndsWith(@"\")) return path;// It is already folder
            string[] parts = path.Split(new[] { '\\' });
            string parent = "";
            for (int index = 0; index < parts.Length - 1; index++) parent += parts[index] + @"\";
            return parent.TrimEnd('\\');
        }
        #endregion
        #region GetLongFullPath(): path
        public static string GetLongFullPath(string path)
        {
            // Short paths resolve with Path.GetFullPath. Long ones are converted to extended form
            // and resolved by native GetFullPathName into a buffer of the path length plus 256
            // characters; a nonzero return is converted back to standard form, and a zero return
            // yields the extended path unchanged.
            if (path.Length < MaxPath) return Path.GetFullPath(path);
            path = LongPaths.ToExtendedPath(path);
            StringBuilder buffer = new StringBuilder(path.Length + 256);
            if (NativeMethods.GetFullPathName(path, (UInt32)buffer.Capacity, buffer, IntPtr.Zero) != 0) return LongPaths.ToStandardPath(buffer.ToString());
            return path;
        }
        #endregion
        #region ToExtendedPath(): path
        public static string ToExtendedPath(string path)
        {
            // Short paths come back as given, so only long ones get the extended form.
            if (path.Length < MaxPath) return path;
            return LongPaths.ToExtendedPath(path);
        }
        #endregion
        #region GetFileExtension(): extension
        public static string GetFileExtension(string path)
        {
            return Path.GetExtension(path);
        }
        #endregion
        #region GetFileNameOnly(): filename.ext
        public static string GetFileNameOnly(string path)
        {
            return Path.GetFileName(path);
        }
        #endregion
        #region GetFileStem(): filename
        public static string GetFileStem(string path)
        {
            return Path.GetFileNameWithoutExtension(path);
        }
        #endregion
        #region GetTempDirectory(): Temp folder
        public static string GetTempDirectory()
        {
            return Path.GetTempPath();
        }
        #endregion
        #region CombineThree(): combine path
        public static string CombineThree(string first, string second, string third)
        {
            return Path.Combine(first, second, third);
        }
        #endregion
        #region CombineTwo(): combine path
        public static string CombineTwo(string first, string second)
        {
            return Path.Combine(first, second);
        }
        #endregion
        #region CombineFour(): combine path
        public static string CombineFour(string first, string second, string third, string fourth)
        {
            return Path.Combine(first, second, third, fourth);
        }
        #endregion
        #region CombineMany(): combine path
        /// <summary>
        /// Path.Combine restarts at any rooted part, so a later absolute part discards the parts
        /// before it.
        /// </summary>
        public static string CombineMany(params string[] parts)
        {
            return Path.Combine(parts);
        }
        #endregion
        #region IsRooted(): Drive or server exists
        public static bool IsRooted(string path)
        {
            return Path.IsPathRooted(path);
        }
        #endregion
        #region HasExtension(): Has extension e.g. filename.ext
        public static bool HasExtension(string path)
        {
            return Path.HasExtension(path);
        }
        #endregion
        #region SplitPathParts(): Split to parts
        /// <summary>
        /// Splits for example "\\Srv\Folder1\Folder2" -> { "Srv" "Folder1" "Folder2" }
        /// ... and "C:\Folder1\Folder2" -> { "Folder1" "Folder2" }
        /// </summary>
        public static string[] SplitPathParts(string path)
        {
            // The extended prefix is removed first, trailing separators are trimmed and '/'
            // becomes '\', so "C:/a/b/" splits the same way as "C:\a\b".
            path = LongPaths.ToStandardPath(path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                   .Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);

            // Ignore leading "\\"
            if (path.StartsWith(@"\\")) path = path.Substring(2);

            string[] parts = path.Split(new[] { '\\' });

            // Only the first part is tested for ':'. The server name left after removing a leading
            // "\\" has none, so it is kept.
            if (!CollectionExtensions.IsNullOrEmpty(parts) && parts[0].Contains(':')) // Ignore if e.g. "c:\" is first part
            {
                return parts.Skip(1).ToArray();
            }
            return parts;
        }
        #endregion
    }
    #endregion
    #region className: DirectoryHelper
    /// <summary>
    /// Directory operations use System.IO below MaxPath and native calls on extended paths above
    /// it. The listing methods use FindFirstFile at any length, except IsEmptyDirectory on short
    /// paths.
    /// </summary>
    public class DirectoryHelper
    {
        private const int MaxPath = 260;
        /// <summary>
        /// The directory bit tested in GetFileAttributes results to tell a directory from a file.
        /// </summary>
        private const uint DirectoryAttribute = 16;

        #region CreateDirectories(path): Create folder
        /// <summary>
        /// Long paths create each level in turn. The prefixes of "\\?\C:\a\b" are "\\?\C:\a" and
        /// "\\?\C:\a\b"; only missing ones are created, and a native failure is thrown as a Win32
        /// error.
        /// </summary>
        public static void CreateDirectories(string path)
        {
            if (path.Length < MaxPath) Directory.CreateDirectory(path);
            else
            {
                foreach (string part in GetPathPrefixes(LongPaths.ToExtendedPath(path)))
                {
                    if (!LongDirectoryExists(part)) if (!NativeMethods.CreateDirectory(part, IntPtr.Zero)) LongPaths.ThrowIfWin32Error();
                }
            }
        }
        #endregion
        #region DeleteEmptyDirectory(path): Delete empty folder
        public static void DeleteEmptyDirectory(string path) { DeleteDirectory(path, false); }
        #endregion
        #region DeleteDirectory(path): Delete folder
        /// <summary>
        /// Delete folder
        /// </summary>
        /// <param name="path">Path</param>
        /// <param name="recursive">Including subdirs and their contents</param>
        public static void DeleteDirectory(string path, bool recursive)
        {
            // Only a short, non-recursive delete uses Directory.Delete. A recursive delete always
            // takes the native DeleteTree route, even for short paths.
            if (path.Length < MaxPath && !recursive) Directory.Delete(path, false);
            else
            {
                if (!recursive)
                {
                    // RemoveDirectory fails on a directory that is not empty, and that failure
                    // surfaces as a thrown Win32 error.
                    if (!NativeMethods.RemoveDirectory(LongPaths.ToExtendedPath(path))) LongPaths.ThrowIfWin32Error();
                }
                else
                {
                    DeleteTree(new[] { LongPaths.ToExtendedPath(path) });
                }
            }
        }
        /// <summary>
        /// Depth first: in each directory the files are deleted with failures ignored, then its
        /// subdirectories are deleted recursively, then the directory itself. A file that could not
        /// be deleted leaves its directory non-empty, so RemoveDirectory then throws and ends the
        /// walk.
        /// </summary>
        private static void DeleteTree(string[] directories)
        {
            foreach (string directory in directories)
            {
                foreach (string file in ListFiles(directory, null, SearchOption.TopDirectoryOnly))
                {
                    try
                    {
                        FileHelper.DeleteFile(file);
                    }
                    catch (Exception) { }
                }
                directories = ListDirectories(directory, null, SearchOption.TopDirectoryOnly);
                DeleteTree(directories);
                if (!NativeMethods.RemoveDirectory(LongPaths.ToExtendedPath(directory))) LongPaths.ThrowIfWin32Error();
            }
        }
        #endregion
        #region DirectoryExists(path): bool Exists
        public static bool DirectoryExists(string path)
        {
            if (path.Length < MaxPath) return Directory.Exists(path);
            return LongDirectoryExists(LongPaths.ToExtendedPath(path));
        }
        #endregion
        #region LongDirectoryExists(path): bool ExistsLong
        /// <summary>
        /// GetFileAttributes returns UInt32.MaxValue when the path cannot be read, which counts as
        /// not existing. Otherwise the directory bit decides, so a file at the path gives false.
        /// </summary>
        private static bool LongDirectoryExists(string path)
        {
            uint attributes = NativeMethods.GetFileAttributes(path);
            return (attributes != UInt32.MaxValue && (attributes & DirectoryAttribute) == DirectoryAttribute);
        }
        #endregion
        #region GetDirectories(path): List subdirectories
        public static string[] GetDirectories(string path)
        {
            return ListDirectories(path, null, SearchOption.TopDirectoryOnly);
        }
        #endregion
        #region GetDirectories(path,filter): List subdirectories
        /// <summary>
        /// List subdirectories
        /// </summary>
        /// <param name="path">Root path</param>
        /// <param name="filter">Filter with begin, contains or end *-characters, e.g. "Root*", "*Root" or "*Ro*"</param>
        public static string[] GetDirectories(string path, string filter)
        {
            return ListDirectories(path, filter, SearchOption.TopDirectoryOnly);
        }
        #endregion
        /// <summary>
        /// A result ending in ':' gets a backslash, so combining it with a filter searches the
        /// drive root ("X:\*") rather than "X:*".
        /// </summary>
        private static string ToSearchRoot(string path)
        {
            string root = LongPaths.ToExtendedPath(path);
            if (root.EndsWith(":")) root = root + @"\";
            return root;
        }
        #region ListDirectories(path,filter,option): List subdirectories
        /// <summary>
        /// List subdirectories
        /// </summary>
        /// <param name="path">Root path</param>
        /// <param name="filter">Filter with begin, contains or end *-characters, e.g. "Root*", "*Root" or "*Ro*"</param>
        public static string[] ListDirectories(string path, string filter, SearchOption option)
        {
            filter = filter ?? "*";
            List<string> directories = new List<string>();
            CollectDirectories(path, filter, option, ref directories);
            return directories.ToArray();
        }
        #endregion
        #region ListDirectoriesTracked(path,filter,option,errors): List subdirectories
        /// <summary>
        /// Same as ListDirectories, but a directory whose search cannot start is passed to errors,
        /// which either throws or only counts it, depending on ThrowOnError.
        /// </summary>
        public static string[] ListDirectoriesTracked(string path, string filter, SearchOption option, ErrorCollector errors)
        {
            filter = filter ?? "*";
            List<string> directories = new List<string>();
            CollectDirectories(path, filter, option, ref directories, errors);
            return directories.ToArray();
        }
        #endregion
        #region CollectDirectories(path,filter): List subdirectories
        /// <summary>
        /// Each entry is Path.Combine(path, name), so results keep the caller's path prefix, and
        /// they are then converted to standard form. With AllDirectories the method recurses into
        /// each match using the same filter, so only matching directories are descended into and
        /// each level is filtered again: with "A*", A1\A2 is found but A1\B\A3 is not.
        /// </summary>
        private static void CollectDirectories(string path, string filter, SearchOption option, ref List<string> results, ErrorCollector errors = null)
        {
            IntPtr handle;
            NativeMethods.Win32FindData findData;
            handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(path), filter), out findData);
            try
            {
                // A -1 handle, meaning no match or a failed search, goes to errors.Report when a
                // collector is given and to LongPaths.ThrowIfWin32Error otherwise.
                if (handle != new IntPtr(-1))
                {
                    do
                    {
                        // "." and ".." are skipped so the recursion does not revisit the same or
                        // the parent directory.
                        if ((findData.dwFileAttributes & FileAttributes.Directory) != 0 && findData.cFileName != "." && findData.cFileName != "..")
                        {
                            string directory = Path.Combine(path, findData.cFileName);
                            results.Add(LongPaths.ToStandardPath(directory));
                            if (option == SearchOption.AllDirectories) CollectDirectories(directory, filter, option, ref results, errors);
                        }
                    } while (NativeMethods.FindNextFile(handle, out findData));
                    NativeMethods.FindClose(handle);
                }
                else
                {
                    if (errors != null) errors.Report();
                    else LongPaths.ThrowIfWin32Error();
                }
            }
            catch (Exception exception)
            {
                NativeMethods.FindClose(handle);
                throw exception;
            }
        }
        #endregion
        #region GetFiles(path): List
        public static string[] GetFiles(string path)
        {
            return ListFiles(path, null, SearchOption.TopDirectoryOnly);
        }
        #endregion
        #region GetFiles(path,filter): List
        public static string[] GetFiles(string path, string filter)
        {
            return ListFiles(path, filter, SearchOption.TopDirectoryOnly);
        }
        #endregion
        #region ListFiles(path,filter): List
        public static string[] ListFiles(string path, string filter, SearchOption option)
        {
            List<string> files = new List<string>();
            CollectFiles(path, filter, option, files);
            return files.ToArray();
        }
        #endregion
        #region CollectFiles(path,filter,option,results): List
        /// <summary>
        /// The filter applies only to file names. With AllDirectories every subdirectory is listed
        /// first with no filter, then each directory, path included, is scanned. A directory whose
        /// search returns -1 is skipped without error, unlike in CollectDirectories. Results are
        /// appended to the caller's list, so repeated calls accumulate.
        /// </summary>
        public static void CollectFiles(string path, string filter, SearchOption option, List<string> results)
        {
            filter = filter ?? "*";
            List<string> directories = new List<string> { path };
            if (option == SearchOption.AllDirectories) directories.AddRange(ListDirectories(path, null, SearchOption.AllDirectories));
            foreach (string directory in directories)
            {
                IntPtr handle;
                NativeMethods.Win32FindData findData;
                handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(directory), filter), out findData);
                try
                {
                    if (handle != new IntPtr(-1))
                    {
                        do
                        {
                            if ((findData.dwFileAttributes & FileAttributes.Directory) == 0)
                            {
                                string file = Path.Combine(directory, findData.cFileName);
                                results.Add(LongPaths.ToStandardPath(file));
                            }
                        } while (NativeMethods.FindNextFile(handle, out findData));
                        NativeMethods.FindClose(handle);
                    }
                }
                catch (Exception)
                {
                    NativeMethods.FindClose(handle);
                    throw;
                }
            }
        }
        #endregion
        #region FindFiles(path,filter,option,directoryFilter,fileFilter,errors): List
        /// <summary>
        /// Works like CollectFiles with two predicates added. directoryFilter judges each
        /// subdirectory of the flat list on its own, so rejecting a directory does not skip its
        /// descendants. fileFilter sees the combined path before its conversion to standard form.
        /// errors reaches only the directory listing; file searches that fail are skipped.
        /// </summary>
        public static List<string> FindFiles(string path, string filter, SearchOption option, Func<string, bool> directoryFilter, Func<string, bool> fileFilter, ErrorCollector errors = null)
        {
            filter = filter ?? "*";
            List<string> files = new List<string>();

            List<string> directories = new List<string> { path };
            if (option == SearchOption.AllDirectories)
                foreach (string subdirectory in ListDirectoriesTracked(path, null, SearchOption.AllDirectories, errors))
                    if (directoryFilter == null || directoryFilter(subdirectory)) directories.Add(subdirectory);


            foreach (string directory in directories)
            {
                IntPtr handle;
                NativeMethods.Win32FindData findData;
                handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(directory), filter), out findData);
                try
                {
                    if (handle != new IntPtr(-1))
                    {
                        do
                        {
                            if ((findData.dwFileAttributes & FileAttributes.Directory) == 0)
                            {
                                string file = Path.Combine(directory, findData.cFileName);
                                if (fileFilter == null || fileFilter(file))
                                {
                                    files.Add(LongPaths.ToStandardPath(file));
                                }
                            }
                        } while (NativeMethods.FindNextFile(handle, out findData));
                        NativeMethods.FindClose(handle);
                    }
                }
                catch (Exception)
                {
                    NativeMethods.FindClose(handle);
                    throw;
                }
            }
            return files;
        }
        #endregion
        #region GetFilesWithWildcards(path,filter,option): List
        /// <summary>
        /// The results are directory paths. The path is split on '\', and the first part holding
        /// '*' or '?' marks where expansion starts, with the parts before it as the base:
        /// "C:\data\*\logs" gives base "C:\data" and starts expansion at index 2. With no wildcard,
        /// the subdirectories of path that match filter, recursed according to option, are returned
        /// and hasWildcards stays false.
        /// </summary>
        public static List<string> GetFilesWithWildcards(string path, string filter, SearchOption option, out bool hasWildcards)
        {
            hasWildcards = false; // Wildcards in middle of path?

            path = LongPaths.ToStandardPath(path).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                       .Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);

            // Default path split
            var state = new WildcardState() { Parts = path.Split(new[] { '\\' }) };
            #region Split
            string basePath = null;

            char[] wildcards = new[] { '*', '?' };
            int partIndex = 0;
            for (; partIndex < state.Parts.Length; partIndex++)
                if (state.Parts[partIndex].IndexOfAny(wildcards) != -1)
                {
                    // A wildcard in the first part, such as the drive, leaves no base directory to
                    // search from.
                    if (partIndex == 0) throw new ArgumentException("Wildcard in first part of path");
                    basePath = string.Join(@"\", state.Parts, 0, partIndex); break;
                }
            #endregion

            state.Results = new List<string>();
            if (basePath == null)
                CollectDirectories(path, filter, option, ref state.Results);
            else
            {
                hasWildcards = true;
                // Each remaining part, wildcard or literal, is used as a FindFirstFile filter one
                // directory level at a time.
                ExpandWildcards(basePath, partIndex, ref state);
            }

            return state.Results;
        }
        #endregion
        #region CollectFilesFromPatterns(path,filter,option): List
        /// <summary>
        /// Directories are looked up with filter "*" at the top level only; filter and option apply
        /// only when files are collected. Without wildcards path itself is scanned; otherwise every
        /// directory the wildcards match is scanned into the same list.
        /// </summary>
        public static List<string> CollectFilesFromPatterns(string path, string filter, SearchOption option)
        {
            List<string> files = new List<string>();
            List<string> directories; bool hasWildcards;
            directories = GetFilesWithWildcards(path, "*", SearchOption.TopDirectoryOnly, out hasWildcards);
            if (!hasWildcards)
            {
                CollectFiles(path, filter, option, files);
                return files;
            }
            foreach (string directory in directories)
            {
                CollectFiles(directory, filter, option, files);
            }
            return files;
        }
        #endregion
        #region GetEntries(path): List directory and subdirectory files in one list
        public static string[] GetEntries(string path)
        {
            return ListEntries(path, null, SearchOption.TopDirectoryOnly);
        }
        #endregion
        #region GetEntries(path,filter): List directory and subdirectory files in one list
        /// <summary>
        /// List directory and subdirectory files in one list
        /// </summary>
        /// <param name="path">Root path</param>
        /// <param name="filter">Filter with begin, contains or end *-characters, e.g. "Root*", "*Root" or "*Ro*"</param>
        public static string[] GetEntries(string path, string filter)
        {
            return ListEntries(path, filter, SearchOption.TopDirectoryOnly);
        }
        #endregion
        #region ListEntries(path,filter,option): List directory and subdirectory files in one list
        /// <summary>
        /// List directory and subdirectory files in one list
        /// </summary>
        /// <param name="path">Root path</param>
        /// <param name="filter">Filter with begin, contains or end *-characters, e.g. "Root*", "*Root" or "*Ro*"</param>
        public static string[] ListEntries(string path, string filter, SearchOption option)
        {
            List<string> entries = new List<string>();
            CollectEntries(path, filter, option, entries);
            return entries.ToArray();
        }
        #endregion
        #region CollectEntries(path,filter,option,results): List directory and subdirectory files in one list
        /// <summary>
        /// List directory and subdirectory files in one list
        /// </summary>
        /// <param name="path">Root path</param>
        /// <param name="filter">Filter with begin, contains or end *-characters, e.g. "Root*", "*Root" or "*Ro*"</param>
        /// <param name="option">Search option</param>
        /// <param name="results">List that receives the entries</param>
        public static void CollectEntries(string path, string filter, SearchOption option, List<string> results)
        {
            // Subdirectories come from ListDirectories with no filter, recursed according to
            // option; the filter applies only to the file search in each directory.
            filter = filter ?? "*";
            List<string> directories = new List<string> { path };

            directories.AddRange(ListDirectories(path, null, option));
            foreach (string directory in directories)
            {
                IntPtr handle;
                NativeMethods.Win32FindData findData;
                handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(directory), filter), out findData);
                try
                {
                    if (handle != new IntPtr(-1))
                    {
                        // The root is never added. Each subdirectory is listed just before its
                        // files, but only when its search returns a handle, so a subdirectory with
                        // no file name matching the filter is left out.
                        if (directory != directories.First()) results.Add(directory);
                        do
                        {
                            if ((findData.dwFileAttributes & FileAttributes.Directory) == 0)
                            {
                                string file = Path.Combine(directory, findData.cFileName);
                                results.Add(LongPaths.ToStandardPath(file));
                            }
                        } while (NativeMethods.FindNextFile(handle, out findData));
                        NativeMethods.FindClose(handle);
                    }
                }
                catch (Exception exception)
                {
                    NativeMethods.FindClose(handle);
                    throw exception;
                }
            }
        }
        #endregion
        #region MoveDirectory(source,target): Move folder
        public static void MoveDirectory(string source, string target)
        {
            // Directory.Move is used only when both paths are short; if either reaches MaxPath,
            // MoveFile runs on the extended forms and a failure throws.
            if (source.Length < MaxPath && target.Length < MaxPath) Directory.Move(source, target);
            else
            {
                if (!NativeMethods.MoveFile(LongPaths.ToExtendedPath(source), LongPaths.ToExtendedPath(target)))
                {
                    LongPaths.ThrowIfWin32Error();
                }
            }
        }
        #endregion
        #region IsEmptyDirectory(path): bool IsEmpty
        public static bool IsEmptyDirectory(string path)
        {
            // Short paths use EnumerateFileSystemEntries; long ones are scanned with
            // FindFirstFile.
            if (path.Length < MaxPath) return Directory.EnumerateFileSystemEntries(path).IsEmpty();
            IntPtr handle;
            NativeMethods.Win32FindData findData;
            handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(path), "*"), out findData);
            try
            {
                if (handle != new IntPtr(-1))
                {
                    do
                    {
                        // Any entry that is a file, or a directory other than "." and "..", means
                        // the directory is not empty. A -1 handle or an exception reports it as
                        // empty, and FindClose runs in finally on every path.
                        if ((findData.dwFileAttributes & FileAttributes.Directory) == 0 || !(findData.cFileName == "." || findData.cFileName == ".."))
                        {
                            return false;
                        }
                    } while (NativeMethods.FindNextFile(handle, out findData));
                }
                return true;
            }
            catch (Exception) { return true; }
            finally { NativeMethods.FindClose(handle); }
        }
        #endregion
        #region HasFilesRecursive(path): bool HasAnyFiles
        public static bool HasFilesRecursive(string path)
        {
            // Checks path itself first, then each subdirectory from a recursive listing, stopping
            // at the first that holds a file; a failed listing throws from ListDirectories.
            if (HasFiles(path)) return true;
            foreach (string directory in ListDirectories(path, null, SearchOption.AllDirectories))
                if (HasFiles(directory)) return true;
            return false;
        }
        #endregion
        #region GetPathPrefixes(path): Path to list of each subdirectory tree
        /// <summary>
        /// Expects an extended path. Splitting "\\?\C:\a\b" on '\' makes its first four parts ("",
        /// "", "?", "C:") the root "\\?\C:"; a "\\?\UNC\" path uses six parts so that server and
        /// share stay in the root. Each later part is appended with LongPaths.CombinePath and every
        /// step is kept, giving "\\?\C:\a" then "\\?\C:\a\b". The root alone is never in the list.
        /// </summary>
        internal static List<string> GetPathPrefixes(string path)
        {
            bool isUnc = false;
            if (path.StartsWith(@"\\?\UNC\")) isUnc = true;

            string[] parts = path.Split('\\');
            int index = isUnc ? 6 : 4;
            List<string> prefixes = new List<string>();

            string prefix = "";
            for (int rootIndex = 0; rootIndex < index; rootIndex++)
            {
                if (rootIndex > 0) prefix += @"\";
                prefix += parts[rootIndex];
            }
            for (; index < parts.Length; index++)
            {
                prefix = LongPaths.CombinePath(prefix, parts[index]);
                prefixes.Add(prefix);
            }

            return prefixes;
        }
        #endregion

        /// <summary>
        /// Given to tracked listings. Report throws the current Win32 error while ThrowOnError is
        /// true, which is the default; otherwise it only counts the failure so the scan goes on.
        /// </summary>
        public class ErrorCollector
        {
            public int Count;

            public void Report()
            {
                if (ThrowOnError) LongPaths.ThrowIfWin32Error(); else Count++;
            }

            public bool ThrowOnError = true;
        }

        /// <summary>
        /// Parts stays fixed, and Results holds one list reference, so every recursive
        /// ExpandWildcards call adds into the same list.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        private struct WildcardState
        {
            public string[] Parts;

            public List<string> Results;
        }
        /// <summary>
        /// Matches state.Parts[partIndex] as a filter among the direct subdirectories of path.
        /// Listing errors are swallowed and give no matches, which ends that branch. At the last
        /// part the matches become results; otherwise each match is expanded with the next part, so
        /// for "C:\data\*\logs" each subdirectory of C:\data is searched for "logs".
        /// </summary>
        private static void ExpandWildcards(string path, int partIndex, ref WildcardState state)
        {
            List<string> matches = new List<string>();
            try
            {
                CollectDirectories(path, state.Parts[partIndex], SearchOption.TopDirectoryOnly, ref matches);
            }
            catch (Exception) { }
            if (!matches.Any()) return;

            if (partIndex == state.Parts.Length - 1)
            {
                state.Results.AddRange(matches);
                return;
            }
            partIndex += 1;
            foreach (string match in matches)
            {
                ExpandWildcards(match, partIndex, ref state);
            }
        }
        /// <summary>
        /// Returns true at the first entry that is not a directory; a -1 handle or any exception
        /// gives false, and the handle is closed in finally.
        /// </summary>
        internal static bool HasFiles(string path)
        {
            IntPtr handle;
            NativeMethods.Win32FindData findData;
            handle = NativeMethods.FindFirstFile(Path.Combine(ToSearchRoot(path), "*"), out findData);
            try
            {
                if (handle != new IntPtr(-1))
                {
                    do
                    {
                        if ((findData.dwFileAttributes & FileAttributes.Directory) == 0)
                        {
                            return true;
                        }
                    } while (NativeMethods.FindNextFile(handle, out findData));
                }
                return false;
            }
            catch (Exception) { return false; }
            finally { NativeMethods.FindClose(handle); }
        }
    }
    #endregion

    #region className: PageBuilder
    public static class PageBuilder
    {
        #region Constants
        public const int SmallBufferSize = 512;
        public const int LargeBufferSize = 4096;
        public const int AbortCode = -3;

        public const string AllPagesToken = "all";
        public const string DefaultToken = "*default*";
        public const string AllToken = "*all*";
        public const string SourcePasswordToken = "{*SrcPwd}";
        public const string OutputNameTemplate = "{*SrcFilename}" + "{*WorksheetName}" + "{*SrcFileMPageNo}" + ".{*DstFileExt}";

        public const int NoneValue = 0;
        public const int InvalidValue = -1;
        #endregion
        #region BuildPageWithSize(width,height): byte[] ChangePaperSize
        /// <summary>
        /// Replaces the first two occurrences of the seven-byte text "595 842" in PageTemplate with
        /// "width height". Each value comes from UnitConverter.ConvertValue and is rounded half up
        /// by adding 0.5 before truncation to int.
        /// </summary>
        public static byte[] BuildPageWithSize(decimal width, decimal height)
        {
            try
            {
                byte[] sizeBytes = StringExtensions.ToUtf8Bytes("595 842");
                int first = ByteArrayHelper.IndexOf(PageTemplate, sizeBytes);
                // The second search starts seven bytes past the first match, the length of "595
                // 842", so it cannot find the same occurrence; the +7 offsets below skip that same
                // text when copying.
                int second = ByteArrayHelper.IndexOf(PageTemplate, first + 7, sizeBytes);
                if (first != -1 && second != -1)
                {
                    int pageWidth = (int)(UnitConverter.ConvertValue(72M, UnitConverter.LengthUnit.Inch, width, UnitConverter.LengthUnit.Pixel) + 0.5M);
                    int pageHeight = (int)(UnitConverter.ConvertValue(72M, UnitConverter.LengthUnit.Inch, height, UnitConverter.LengthUnit.Pixel) + 0.5M);
                    byte[] replacement = StringExtensions.ToUtf8Bytes(string.Format("{0} {1}", pageWidth, pageHeight).Replace(',', '.'));
                    // Both replacements change the length by the same amount: "1000 1500" is nine
                    // bytes, so the result is four bytes longer than the template.
                    byte[] result = new byte[PageTemplate.Length + (replacement.Length - sizeBytes.Length) * 2];
                    // Five segments are copied in order: the prefix, the first replacement, the
                    // bytes between the matches, the second replacement and the tail.
                    int offset = first;
                    Array.Copy(PageTemplate, result, offset);
                    Array.Copy(replacement, 0, result, offset, replacement.Length); offset += replacement.Length;
                    Array.Copy(PageTemplate, first + 7, result, offset, second - first - 7); offset += second - first - 7;
                    Array.Copy(replacement, 0, result, offset, replacement.Length); offset += replacement.Length;
                    Array.Copy(PageTemplate, second + 7, result, offset, PageTemplate.Length - (second + 7));
                    return result;
                }
            }
            catch { }
            // When either occurrence is missing or anything throws, the shared static array itself
            // is returned, so writing into the result changes it for all later calls.
            return PageTemplate;
        }
        #endregion
        #region PageTemplate: readonly byte[] Default
        /// <summary>
        /// BuildPageWithSize searches these bytes for the text "595 842" and applies a size only
        /// when it finds two occurrences.
        /// </summary>
        public static readonly byte[] PageTemplate = new byte[] {
      37,80,68,70,45,49,46,49,10,37,226,227,207,211,10,49,32,48,32,111,98,106,32,
      10,60,60,10,47,80,97,103,101,115,32,50,32,48,32,82,10,47,84,121,112,101,32,
      47,67,97,116,97,108,111,103,10,62,62,10,101,110,100,111,98,106,32,10,50,32,
      48,32,111,98,106,32,10,60,60,10,47,77,101,100,105,97,66,111,120,32,91,48,32,
      48,32,53,57,53,32,56,52,50,93,10,47,75,105,100,115,32,91,51,32,48,32,82,93,
      10,47,67,111,117,110,116,32,49,10,47,84,121,112,101,32,47,80,97,103,101,115,
      10,62,62,10,101,110,100,111,98,106,32,10,51,32,48,32,111,98,106,32,10,60,60,
      10,47,80,97,114,101,110,116,32,50,32,48,32,82,10,47,77,101,100,105,97,66,
      111,120,32,91,48,32,48,32,53,57,53,32,56,52,50,93,10,47,84,121,112,101,32,47,
      80,97,103,101,10,62,62,10,101,110,100,111,98,106,32,120,114,101,102,10,48,
      32,52,10,48,48,48,48,48,48,48,48,48,48,32,54,53,53,51,53,32,102,32,10,48,48,
      48,48,48,48,48,48,49,53,32,48,48,48,48,48,32,110,32,10,48,48,48,48,48,48,48,
      48,54,54,32,48,48,48,48,48,32,110,32,10,48,48,48,48,48,48,48,49,52,57,32,48,
      48,48,48,48,32,110,32,10,116,114,97,105,108,101,114,10,10,60,60,10,47,82,111,
      111,116,32,49,32,48,32,82,10,47,83,105,122,101,32,52,10,62,62,10,115,116,97,
      114,116,120,114,101,102,10,50,50,49,10,37,37,69,79,70,10};
        #endregion
    }
    #endregion
}
