using System;
using System.Collections.Generic;
using Logging;

/// <summary>
/// DocuFreezer's names for the long-path file helpers, which the Logging library (008) holds as
/// PathHelper, FileHelper and DirectoryHelper under other member names. In the global namespace,
/// so they come before mscorlib's internal System.IO.LongPath wherever System.IO is imported.
/// </summary>
internal static class LongPath
{
    public static string GetDirectoryName(string path) { return PathHelper.GetParentDirectory(path); }
    public static string GetFileName(string path) { return PathHelper.GetFileNameOnly(path); }
    public static string GetExtension(string path) { return PathHelper.GetFileExtension(path); }
    public static string GetFileNameWithoutExtension(string path) { return PathHelper.GetFileStem(path); }
    public static string Combine(string first, string second) { return PathHelper.CombineTwo(first, second); }
    public static string GetFullPath(string path) { return PathHelper.GetLongFullPath(path); }
    public static bool IsPathRooted(string path) { return PathHelper.IsRooted(path); }
    public static string GetTempPath() { return PathHelper.GetTempDirectory(); }

    /// <summary>
    /// The folder's partial paths that the subfolder exclude masks are matched with, from its
    /// own name up to the whole path: "C:\Docs\A\Temp" gives "Temp", "A\Temp", "Docs\A\Temp"
    /// and "C:\Docs\A\Temp".
    /// </summary>
    public static IEnumerable<string> GetAllSubPaths(string path)
    {
        string[] parts = PathHelper.SplitPathParts(path);
        string sub = "";
        for (int i = parts.Length - 1; i >= 0; i--)
        {
            sub = sub.Length == 0 ? parts[i] : parts[i] + "\\" + sub;
            yield return sub;
        }
        string whole = path.TrimEnd('\\', '/');
        if (whole != sub)
            yield return whole;
    }
}

/// <summary>DocuFreezer's names for Logging.FileHelper (see LongPath).</summary>
internal static class LongFile
{
    public static bool Exists(string path) { return FileHelper.FileExists(path); }
    public static bool TryGetLastWriteTime(string path, out DateTime time) { return FileHelper.TryGetLastWriteTime(path, out time); }
}

/// <summary>DocuFreezer's names for Logging.DirectoryHelper (see LongPath).</summary>
internal static class LongDirectory
{
    public static bool Exists(string path) { return DirectoryHelper.DirectoryExists(path); }
    public static string[] GetFiles(string path) { return DirectoryHelper.GetFiles(path); }
    public static string[] GetDirectories(string path) { return DirectoryHelper.GetDirectories(path); }
    public static string[] GetDirectories(string path, string filter) { return DirectoryHelper.GetDirectories(path, filter); }
}

namespace Utils
{
    /// <summary>
    /// What the file list reads of a file on disk (name, folder, size, last write time), through
    /// the long-path helpers; Exists is false when the file cannot be found.
    /// </summary>
    public sealed class LongFileInfo
    {
        public string FullName { get; private set; }
        public string Name { get { return PathHelper.GetFileNameOnly(FullName); } }
        public string Extension { get { return PathHelper.GetFileExtension(FullName); } }
        public bool Exists { get; private set; }
        public long Length { get; private set; }
        public DateTime LastWriteTime { get; private set; }

        /// <summary>False (and info.Exists false) when the file is missing or unreadable.</summary>
        public static bool TryGetFileInfo(string path, out LongFileInfo info)
        {
            info = new LongFileInfo { FullName = path };
            try
            {
                if (!FileHelper.FileExists(path))
                    return false;
                using (var stream = FileHelper.OpenFileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite | System.IO.FileShare.Delete))
                    info.Length = stream.Length;
                DateTime time;
                if (FileHelper.TryGetLastWriteTime(path, out time))
                    info.LastWriteTime = time;
                info.Exists = true;
            }
            catch
            {
            }
            return info.Exists;
        }
    }
}
