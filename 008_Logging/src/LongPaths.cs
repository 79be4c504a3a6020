using System;
using System.Runtime.InteropServices;

namespace Logging
{
    /// <summary>
    /// Converts between ordinary paths and the extended-length form ("\\?\C:\..." and
    /// "\\?\UNC\server\share\...") that the Win32 file calls accept beyond 260 characters.
    /// </summary>
    public static class LongPaths
    {
        private const string ExtendedPrefix = @"\\?\";
        private const string ExtendedUncPrefix = @"\\?\UNC\";

        public static string ToExtendedPath(string path)
        {
            if (path.StartsWith(ExtendedPrefix)) return path;
            path = path.Replace('/', '\\');
            // "\\server\share" becomes "\\?\UNC\server\share".
            if (path.StartsWith(@"\\")) return ExtendedUncPrefix + path.Substring(2);
            return ExtendedPrefix + path;
        }

        public static string ToStandardPath(string path)
        {
            if (path.StartsWith(ExtendedUncPrefix)) return @"\\" + path.Substring(ExtendedUncPrefix.Length);
            if (path.StartsWith(ExtendedPrefix)) return path.Substring(ExtendedPrefix.Length);
            return path;
        }

        /// <summary>
        /// Joins with one backslash; Path.Combine is not used because the prefixed root
        /// ("\\?\C:") is not a form it knows.
        /// </summary>
        public static string CombinePath(string first, string second)
        {
            return first.TrimEnd('\\') + @"\" + second.TrimStart('\\');
        }

        /// <summary>
        /// Throws the exception that matches the last Win32 error (for example an IOException whose
        /// HResult carries ERROR_SHARING_VIOLATION, or FileNotFoundException); does nothing when
        /// the last error is 0.
        /// </summary>
        public static void ThrowIfWin32Error()
        {
            int error = Marshal.GetLastWin32Error();
            if (error != 0)
                Marshal.ThrowExceptionForHR(unchecked((int)0x80070000) | (error & 0xFFFF));
        }
    }
}
