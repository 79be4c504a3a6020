using System;
using System.IO;

namespace Logging
{
    /// <summary>
    /// Size of a file, read through FileInfo for ordinary paths and from the directory entry
    /// (FindFirstFile on the extended path) for paths of 260 characters or more.
    /// </summary>
    public class FileStatus
    {
        public long Size;

        public FileStatus(string path)
        {
            if (path.Length < 260)
            {
                Size = new FileInfo(path).Length;
                return;
            }
            NativeMethods.Win32FindData findData;
            IntPtr handle = NativeMethods.FindFirstFile(LongPaths.ToExtendedPath(path), out findData);
            if (handle == (IntPtr)(-1))
                throw new System.ComponentModel.Win32Exception();
            NativeMethods.FindClose(handle);
            Size = ((long)findData.nFileSizeHigh << 32) | findData.nFileSizeLow;
        }
    }
}
