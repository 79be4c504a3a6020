/*
 * Wraps file reading, writing, copying, moving, attribute access and timestamp access so that
 * paths of 260 characters or more still work. Many methods send shorter paths to System.IO.File
 * and longer ones, after LongPaths.ToExtendedPath, to NativeMethods Win32 calls. A failed native
 * call is usually turned into an exception by LongPaths.ThrowIfWin32Error. The handle helpers open
 * SafeFileHandles with CreateFile using the constants below, and callers wrap those handles in
 * FileStreams that close them. Timestamp setters all funnel into SetFileTimes and getters into
 * GetFileTimes, while the Try variants turn any exception into false.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.IO;
using Microsoft.Win32.SafeHandles;
using System.Runtime.InteropServices.ComTypes;

namespace Logging
{
    public static class FileHelper
    {
        /// <summary>
        /// Desired-access masks passed to CreateFile; the read-write mask is the bitwise OR of the
        /// read and write masks.
        /// </summary>
        private const uint FileGenericRead = 0x00120089;
        private const uint FileGenericWrite = 0x00120116;
        private const uint FileGenericReadWrite = FileGenericRead | FileGenericWrite;

        /// <summary>
        /// Share-mode values passed to CreateFile; 0 keeps any other open of the file out while the
        /// handle is held.
        /// </summary>
        private const uint FileShareNone = 0;
        private const uint FileShareRead = 1;
        private const uint FileShareWrite = 2;
        private const uint FileShareReadWrite = 3;
        private const uint FileShareDelete = 4;

        /// <summary>
        /// Creation-disposition values passed to CreateFile, chosen by the handle helpers and by
        /// OpenFileStream from a FileMode.
        /// </summary>
        private const uint CreateNew = 1;
        private const uint CreateAlways = 2;
        private const uint OpenExisting = 3;
        private const uint OpenAlways = 4;
        private const uint TruncateExisting = 5;

        #region Basic IO

        #region Read and Write

        public static bool FileExists(string path)
        {
            // 260 characters is the Windows MAX_PATH limit. At that length or above, the native
            // call with the extended path is used, and any GetFileAttributes failure, signalled by
            // uint.MaxValue, reads as the file not existing.
            if (path.Length < 260)
                return (System.IO.File.Exists(path));
            else
                return (NativeMethods.GetFileAttributes(LongPaths.ToExtendedPath(path)) != uint.MaxValue);
        }

        public static void DeleteFile(string path)
        {
            // For long paths, a false return from the native delete is turned into an exception.
            if (path.Length < 260)
                System.IO.File.Delete(path);
            else
                if (!NativeMethods.DeleteFile(LongPaths.ToExtendedPath(path)))
                    LongPaths.ThrowIfWin32Error();
        }

        public static void AppendUtf8Text(string path, string text)
        {
            AppendText(path, text, Encoding.UTF8);
        }

        public static void AppendText(string path, string text, System.Text.Encoding encoding)
        {
            // Short paths append through File.AppendAllText. Long paths open or create the file
            // through OpenAppendHandle and write the encoded bytes at the end.
            if (path.Length < 260)
            {
                System.IO.File.AppendAllText(path, text, encoding);
                return;
            }

            using (SafeFileHandle handle = OpenAppendHandle(LongPaths.ToExtendedPath(path)))
                using(FileStream stream = new FileStream(handle, FileAccess.Write))
                {
                    // Encoding.GetBytes emits no byte-order mark, so this branch writes only the
                    // encoded text.
                    Byte[] bytes = encoding.GetBytes(text);

                    // A freshly opened handle starts at offset 0, so the position is moved to the
                    // end first; otherwise existing content would be overwritten.
                    stream.Position = stream.Length;
                    stream.Write(bytes, 0, bytes.Length);
                }
        }

        public static void WriteUtf8Text(string path, string text)
        {
            WriteText(path, text, Encoding.UTF8);
        }

        public static void WriteText(string path, string text, System.Text.Encoding encoding)
        {
            if (path.Length < 260)
            {
                System.IO.File.WriteAllText(path, text, encoding);
                return;
            }

            // CreateWriteHandle uses CreateAlways, so an existing file is truncated and a missing
            // one created, with no sharing during the write. As in AppendText, no byte-order mark
            // is written on this branch.
            using (SafeFileHandle handle = CreateWriteHandle(LongPaths.ToExtendedPath(path)))
                using (FileStream stream = new FileStream(handle, FileAccess.Write))
                {
                    Byte[] bytes = encoding.GetBytes(text);
                    stream.Write(bytes, 0, bytes.Length);
                }
        }

        public static void WriteBytes(string path, byte[] data)
        {
            if (path.Length < 260)
            {
                System.IO.File.WriteAllBytes(path, data);
                return;
            }

            // Uses the same create-or-truncate handle as WriteText, then writes the bytes in one
            // call.
            using (SafeFileHandle handle = CreateWriteHandle(LongPaths.ToExtendedPath(path)))
                using (FileStream stream = new FileStream(handle, FileAccess.Write))
                    stream.Write(data, 0, data.Length);
        }

        public static void CopyFile(string source, string destination)
        {
            // Existing destinations are never overwritten, so the copy fails if the destination
            // already exists.
            CopyFileOverwrite(source, destination, false);
        }

        public static void CopyFileOverwrite(string source, string destination, bool overwrite)
        {
            // The native route is taken when either path is 260 characters or longer. The native
            // CopyFile takes a fail-if-exists flag, hence the negated overwrite.
            if ((source.Length < 260) && (destination.Length < 260))
                File.Copy(source, destination, overwrite);
            else
                if (!NativeMethods.CopyFile(LongPaths.ToExtendedPath(source), LongPaths.ToExtendedPath(destination), !overwrite))
                    LongPaths.ThrowIfWin32Error();
        }

        public static void MoveFile(string source, string destination)
        {
            // As with copying, one long path is enough to take the native route.
            if ((source.Length < 260) && (destination.Length < 260))
                File.Move(source, destination);
            else
                if (!NativeMethods.MoveFile(LongPaths.ToExtendedPath(source), LongPaths.ToExtendedPath(destination)))
                    LongPaths.ThrowIfWin32Error();
        }

        public static string ReadUtf8Text(string path)
        {
            return ReadText(path, Encoding.UTF8);
        }

        public static string ReadText(string path, Encoding encoding)
        {
            // Unlike most readers here, this always takes the native route, for short paths too.
            // It opens the file with read and write sharing, so a file another process is writing
            // can still be read.
            using (SafeFileHandle handle = OpenReadHandle(LongPaths.ToExtendedPath(path)))
                using (FileStream stream = new FileStream(handle, FileAccess.Read))
                {
                    Byte[] bytes = new Byte[stream.Length];
                    // A single Read call fills a buffer sized to the file length at open time.
                    stream.Read(bytes, 0, bytes.Length);
                    // The bytes are decoded through a StreamReader, which drops a leading
                    // byte-order mark instead of keeping U+FEFF at the start of the result.
                    using (StreamReader reader = new StreamReader(new MemoryStream(bytes), encoding))
                        return reader.ReadToEnd();
                }
        }

        public static String[] ReadUtf8Lines(string path)
        {
            return ReadLines(path, Encoding.UTF8);
        }

        /// <summary>
        /// Short paths go through File.ReadAllLines. Long paths open the file with FileShare.None,
        /// which keeps others from opening it during the read.
        /// </summary>
        public static String[] ReadLines(string path, Encoding encoding)
        {
            if (path.Length < 260)
                return System.IO.File.ReadAllLines(path, encoding);

            string  line;
            List<string> lines = new List<string>();
            using (FileStream stream = OpenFileStream(path, FileMode.Open, FileAccess.Read, FileShare.None))
            using (StreamReader reader = new StreamReader(stream, encoding))
            {
                // ReadLine returns null at end of stream, so an empty file yields an empty array.
                while ((line = reader.ReadLine()) != null)
                    lines.Add(line);
            }

            return lines.ToArray();
        }

        /// <summary>
        /// Differs from ReadLines in sharing: FileShare.ReadWrite lets other processes keep the
        /// file open for writing, and the native route is used for every path length.
        /// </summary>
        public static String[] ReadLinesShared(string path, Encoding encoding)
        {
            string  line;
            List<string> lines = new List<string>();
            using (FileStream stream = OpenFileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (StreamReader reader = new StreamReader(stream, encoding))
            {
                while ((line = reader.ReadLine()) != null)
                    lines.Add(line);
            }

            return lines.ToArray();
        }

        public static byte[] ReadBytes(string path)
        {
            if (path.Length < 260)
                return System.IO.File.ReadAllBytes(path);

            using (SafeFileHandle handle = OpenReadHandle(LongPaths.ToExtendedPath(path)))
                using (FileStream stream = new FileStream(handle, FileAccess.Read))
                {
                    byte[] bytes = new Byte[stream.Length];
                    // The same single read into a buffer of the file's length as in ReadText.
                    stream.Read(bytes, 0, bytes.Length);
                    return bytes;
                }
        }

        public static void SetFileAttributes(string path, System.IO.FileAttributes attributes)
        {
            if (path.Length < 260)
                System.IO.File.SetAttributes(path, attributes);
            else
                NativeMethods.SetFileAttributes(LongPaths.ToExtendedPath(path), (UInt32)attributes);
        }

        public static System.IO.FileAttributes GetFileAttributes(string path)
        {
            if (path.Length < 260)
                return System.IO.File.GetAttributes(path);

            // The raw native attribute value is cast straight to FileAttributes.
            return (System.IO.FileAttributes)NativeMethods.GetFileAttributes(LongPaths.ToExtendedPath(path));
        }

        #endregion

        #region Streaming

        /// <summary>
        /// Each handle helper converts paths of 260 characters or more itself and turns an invalid
        /// handle into an exception.
        /// </summary>
        private static SafeFileHandle CreateWriteHandle(string path)
        {
            if (path.Length >= 260)
                path = LongPaths.ToExtendedPath(path);

            SafeFileHandle handle = NativeMethods.CreateFile(path, FileGenericWrite, FileShareNone, IntPtr.Zero, CreateAlways, 0, IntPtr.Zero);
            if (handle.IsInvalid)
                LongPaths.ThrowIfWin32Error();

            return handle;
        }

        private static SafeFileHandle OpenAppendHandle(string path)
        {
            if (path.Length >= 260)
                path = LongPaths.ToExtendedPath(path);

            // CreateNew succeeds only when the file is missing. If it fails, for example because
            // the file exists, the file is opened with OpenExisting, and the error is raised only
            // when both attempts fail.
            SafeFileHandle handle = NativeMethods.CreateFile(path, FileGenericWrite, FileShareNone, IntPtr.Zero, CreateNew, 0, IntPtr.Zero);
            if (handle.IsInvalid)
            {
                handle = NativeMethods.CreateFile(path, FileGenericWrite, FileShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
                if (handle.IsInvalid)
                    LongPaths.ThrowIfWin32Error();
            }

            return handle;
        }

        internal static SafeFileHandle OpenReadHandle(string path)
        {
            if (path.Length >= 260)
                path = LongPaths.ToExtendedPath(path);

            // Reads share both reading and writing, so files held open by writers can still be
            // read.
            SafeFileHandle handle = NativeMethods.CreateFile(path, FileGenericRead, FileShareReadWrite, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
            if (handle.IsInvalid)
                LongPaths.ThrowIfWin32Error();

            return handle;
        }

        internal static SafeFileHandle OpenReadWriteHandle(string path)
        {
            if (path.Length >= 260)
                path = LongPaths.ToExtendedPath(path);

            // Read-write access with no sharing, used by SetFileTimes to change timestamps.
            SafeFileHandle handle = NativeMethods.CreateFile(path, FileGenericReadWrite, FileShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
            if (handle.IsInvalid)
                LongPaths.ThrowIfWin32Error();

            return handle;
        }

        public static System.IO.FileStream OpenFile(string path, System.IO.FileAccess access = System.IO.FileAccess.Read)
        {
            // The extended path and OpenExisting are used for every call, so a missing file throws
            // instead of being created.
            string  extendedPath = LongPaths.ToExtendedPath(path);

            SafeFileHandle handle;
            // A Write or ReadWrite request is opened with read and write rights and no sharing;
            // a Read request is opened for reading with read sharing only.
            if (access != System.IO.FileAccess.Read)
                handle = NativeMethods.CreateFile(extendedPath, FileGenericReadWrite, FileShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
            else
                handle = NativeMethods.CreateFile(extendedPath, FileGenericRead, FileShareRead, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
            if (handle.IsInvalid)
                LongPaths.ThrowIfWin32Error();
            // The FileStream takes ownership of the handle and closes it when disposed.
            return new System.IO.FileStream(handle, access);
        }

        public static System.IO.FileStream OpenWriteFile(string path)
        {
            // Write access goes through OpenFile's read-write, unshared branch, and the file must
            // already exist.
            return OpenFile(path, System.IO.FileAccess.Write);
        }

        public static System.IO.FileStream OpenFileStream(string path, System.IO.FileMode mode, System.IO.FileAccess access, System.IO.FileShare share)
        {
            // Each FileMode maps to a CreateFile disposition. Append opens or creates the file
            // like OpenOrCreate, and the stream is moved to its end further down.
            UInt32 disposition = 0;
            switch (mode)
            {
                case System.IO.FileMode.CreateNew: disposition = CreateNew; break;
                case System.IO.FileMode.Create: disposition = CreateAlways; break;
                case System.IO.FileMode.Open: disposition = OpenExisting; break;
                case System.IO.FileMode.OpenOrCreate: disposition = OpenAlways; break;
                case System.IO.FileMode.Truncate: disposition = TruncateExisting; break;
                case System.IO.FileMode.Append: disposition = OpenAlways; break;
            }

            // Each of the three FileAccess values maps to its access mask.
            UInt32 desiredAccess = 0;
            switch (access)
            {
                case System.IO.FileAccess.Read: desiredAccess = FileGenericRead; break;
                case System.IO.FileAccess.Write: desiredAccess = FileGenericWrite; break;
                case System.IO.FileAccess.ReadWrite: desiredAccess = FileGenericReadWrite; break;
            }

            // Only the listed single values map to a share mode. A combination such as
            // FileShare.Read | FileShare.Delete matches no case and stays 0, which means no
            // sharing.
            UInt32 shareMode = 0;
            switch (share)
            {
                case System.IO.FileShare.None: shareMode = FileShareNone; break;
                case System.IO.FileShare.Read: shareMode = FileShareRead; break;
                case System.IO.FileShare.Write: shareMode = FileShareWrite; break;
                case System.IO.FileShare.ReadWrite: shareMode = FileShareReadWrite; break;
                case System.IO.FileShare.Delete: shareMode = FileShareDelete; break;
                // Inheritable is passed through as its raw flag value.
                case System.IO.FileShare.Inheritable: shareMode = (UInt32)share; break;
            }

            // The extended path is used here for every path length.
            SafeFileHandle handle = NativeMethods.CreateFile(LongPaths.ToExtendedPath(path), desiredAccess, shareMode, IntPtr.Zero, disposition, 0, IntPtr.Zero);
            if (handle.IsInvalid)
                LongPaths.ThrowIfWin32Error();

            FileStream stream = new System.IO.FileStream(handle, access);
            // Seeking to the end makes Append write after the existing content.
            if (mode == System.IO.FileMode.Append)
                stream.Seek(0, SeekOrigin.End);

            return stream;
        }

        public static System.IO.FileStream CreateFileStream(string path)
        {
            // Opens for reading and writing, creating the file or truncating an existing one, with
            // no sharing.
            return OpenFileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None);
        }
        #endregion

        #endregion

        #region Date

        public static void SetFileTimes(string path, DateTime? creationTime, DateTime? lastWriteTime, DateTime? lastAccessTime)
        {
            // When no time is given, the file is not opened at all.
            if ((creationTime == null) && (lastWriteTime == null) && (lastAccessTime == null))
                return;

            // The exclusive read-write handle is disposed when the using block ends, even if
            // SetFileTime fails.
            using (SafeFileHandle handle = OpenReadWriteHandle(path))
            {
                // Absent times are passed to the native call as 0.
                Int64 creation = (creationTime != null) ? ((DateTime)creationTime).ToFileTimeUtc() : 0;
                Int64 lastWrite = (lastWriteTime != null) ? ((DateTime)lastWriteTime).ToFileTimeUtc() : 0;
                Int64 lastAccess = (lastAccessTime != null) ? ((DateTime)lastAccessTime).ToFileTimeUtc() : 0;
                // The native SetFileTime takes the creation, last-access and last-write times in
                // that order, so lastAccess is passed before lastWrite.
                if (!NativeMethods.SetFileTime(handle, ref creation, ref lastAccess, ref lastWrite))
                    throw new System.ComponentModel.Win32Exception();
            }
        }

        public static void SetCreationTime(string path, DateTime time)
        {
            // The local time is converted to UTC here, and the Utc setter does the rest.
            SetCreationTimeUtc(path, time.ToUniversalTime());
        }
        public static void SetLastWriteTime(string path, DateTime time)
        {
            SetLastWriteTimeUtc(path, time.ToUniversalTime());
        }
        public static void SetLastAccessTime(string path, DateTime time)
        {
            SetLastAccessTimeUtc(path, time.ToUniversalTime());
        }

        public static void SetCreationTimeUtc(string path, DateTime time)
        {
            SetFileTimes(path, time, null, null);
        }
        public static void SetLastWriteTimeUtc(string path, DateTime time)
        {
            SetFileTimes(path, null, time, null);
        }
        public static void SetLastAccessTimeUtc(string path, DateTime time)
        {
            SetFileTimes(path, null, null, time);
        }

        public static bool TrySetCreationTime(string path, DateTime time)
        {
            // Any exception from the setter is reported as false.
            try
            {
                SetCreationTime(path, time);
                return true;
            }
            catch {}
            return false;
        }
        public static bool TrySetLastWriteTime(string path, DateTime time)
        {
            try
            {
                SetLastWriteTime(path, time);
                return true;
            }
            catch { }
            return false;
        }
        public static bool TrySetLastAccessTime(string path, DateTime time)
        {
            try
            {
                SetLastAccessTime(path, time);
                return true;
            }
            catch { }
            return false;
        }

        public static void GetFileTimes(string path, bool utc, out DateTime creationTime, out DateTime lastWriteTime, out DateTime lastAccessTime)
        {
            // Outputs start at DateTime.MinValue; a failed lookup throws Win32Exception before
            // they are changed.
            creationTime = lastWriteTime = lastAccessTime = DateTime.MinValue;

            NativeMethods.Win32FindData findData;
            // FindFirstFile reads the times from the directory entry without opening the file; a
            // return of -1 is the invalid-handle value.
            IntPtr findHandle = NativeMethods.FindFirstFile(LongPaths.ToExtendedPath(path), out findData);
            if (findHandle == (IntPtr)(-1))
                throw new System.ComponentModel.Win32Exception();

            // The search handle is closed at once because findData already holds the times.
            NativeMethods.FindClose(findHandle);

            creationTime = ToDateTime(findData.ftCreationTime, utc);
            lastWriteTime = ToDateTime(findData.ftLastWriteTime, utc);
            lastAccessTime = ToDateTime(findData.ftLastAccessTime, utc);
        }
        public static DateTime GetCreationTime(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            // false asks ToDateTime for local time, while the Utc getters pass true.
            GetFileTimes(path, false, out creation, out lastWrite, out lastAccess);
            return creation;
        }

        public static DateTime GetLastWriteTime(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            GetFileTimes(path, false, out creation, out lastWrite, out lastAccess);
            return lastWrite;
        }

        public static DateTime GetLastAccessTime(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            GetFileTimes(path, false, out creation, out lastWrite, out lastAccess);
            return lastAccess;
        }

        public static DateTime GetCreationTimeUtc(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            GetFileTimes(path, true, out creation, out lastWrite, out lastAccess);
            return creation;
        }

        public static DateTime GetLastWriteTimeUtc(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            GetFileTimes(path, true, out creation, out lastWrite, out lastAccess);
            return lastWrite;
        }

        public static DateTime GetLastAccessTimeUtc(string path)
        {
            DateTime creation, lastWrite, lastAccess;
            GetFileTimes(path, true, out creation, out lastWrite, out lastAccess);
            return lastAccess;
        }

        public static bool TryGetCreationTime(string path, out DateTime time)
        {
            // On failure, time stays DateTime.MinValue and false is returned.
            time = DateTime.MinValue;
            try
            {
                time = GetCreationTime(path);
                return true;
            }
            catch { }
            return false;
        }

        public static bool TryGetLastWriteTime(string path, out DateTime time)
        {
            time = DateTime.MinValue;
            try
            {
                time = GetLastWriteTime(path);
                return true;
            }
            catch { }
            return false;
        }

        public static bool TryGetLastAccessTime(string path, out DateTime time)
        {
            time = DateTime.MinValue;
            try
            {
                time = GetLastAccessTime(path);
                return true;
            }
            catch { }
            return false;
        }

        private static DateTime ToDateTime(System.Runtime.InteropServices.ComTypes.FILETIME fileTime, bool utc)
        {
            try
            {
                // dwLowDateTime is a signed int, so it is cast to UInt32 before the OR to avoid
                // sign extension. For example, a low part of -1 becomes 0xFFFFFFFF rather than a
                // value with all 64 bits set.
                Int64 value = ((Int64)fileTime.dwHighDateTime << 32) | (UInt32)fileTime.dwLowDateTime;
                return (utc) ? DateTime.FromFileTimeUtc(value) : DateTime.FromFileTime(value);
            }
            catch {}
            // Values the DateTime conversion rejects, such as an out-of-range time, give
            // DateTime.MinValue.
            return DateTime.MinValue;
        }
        #endregion
    }
}
