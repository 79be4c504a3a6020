/*
 * Parses a shortcut's bytes to find the file it points to. GetTarget reads the file and maps the
 * outcome to a result code. ReadTarget checks the header, then walks the sections in file order,
 * advancing one position: it skips the ID list, tries LinkInfo through ReadLinkInfo, skips the
 * name, and finally resolves the relative path. ReadZString and ReadCountedString decode the two
 * string layouts the format uses.
 */
using System;
using System.IO;
using System.Text;
using Utils;

namespace DocuFreezer
{
    /// <summary>
    /// Reads the target of a Windows shortcut (.lnk, the Shell Link binary format): the local
    /// base path and path suffix of its LinkInfo, or its network share and suffix, else its
    /// relative path (taken from the shortcut's folder).
    /// </summary>
    internal static class ShortcutReader
    {
        /// <summary>
        /// The header is 0x4C bytes long, and its first field must hold that same size.
        /// </summary>
        private const int HeaderSize = 0x4C;
        /// <summary>
        /// Bits of the header's LinkFlags that say which optional sections follow the header.
        /// </summary>
        private const uint HasLinkTargetIDList = 0x01, HasLinkInfo = 0x02, HasName = 0x04, HasRelativePath = 0x08, IsUnicode = 0x80;
        /// <summary>
        /// Bits of LinkInfoFlags that say whether a local path or a network share is present.
        /// </summary>
        private const uint VolumeIDAndLocalBasePath = 0x01, CommonNetworkRelativeLinkAndPathSuffix = 0x02;

        /// <summary>
        /// Ok with the target, FileNotFound when the shortcut is missing or unreadable, BadData
        /// when it is no shortcut or holds no file system target.
        /// </summary>
        public static RC GetTarget(string lnkPath, out string target)
        {
            target = null;
            byte[] data;
            try
            {
                data = LongFile.Exists(lnkPath) ? Logging.FileHelper.ReadBytes(lnkPath) : null;
            }
            catch (IOException)
            {
                data = null;
            }
            // A missing file and a read that throws IOException both give FileNotFound.
            if (data == null)
                return RC.FileNotFound;
            try
            {
                // Offsets that point past the data make BitConverter or GetString throw
                // ArgumentException, which is turned into BadData.
                target = ReadTarget(data, LongPath.GetDirectoryName(lnkPath));
            }
            catch (ArgumentException)
            {
                target = null;
            }
            return target.IsNullOrEmpty() ? RC.BadData : RC.Ok;
        }

        private static string ReadTarget(byte[] data, string lnkFolder)
        {
            if (data.Length < HeaderSize || BitConverter.ToUInt32(data, 0) != HeaderSize)
                return null;
            // LinkFlags sits at offset 0x14 of the header.
            uint flags = BitConverter.ToUInt32(data, 0x14);
            int pos = HeaderSize;
            if ((flags & HasLinkTargetIDList) != 0)
                pos += 2 + BitConverter.ToUInt16(data, pos);
            if ((flags & HasLinkInfo) != 0)
            {
                string path = ReadLinkInfo(data, pos);
                if (!path.IsNullOrEmpty())
                    return path;
                // When LinkInfo gives no path, its first four bytes (its total size) are used to
                // move past it.
                pos += (int)BitConverter.ToUInt32(data, pos);
            }
            bool unicode = (flags & IsUnicode) != 0;
            if ((flags & HasName) != 0)
                ReadCountedString(data, ref pos, unicode);
            if ((flags & HasRelativePath) != 0)
            {
                string relative = ReadCountedString(data, ref pos, unicode);
                if (!relative.IsNullOrEmpty())
                    return Path.GetFullPath(Path.Combine(lnkFolder ?? "", relative.Replace('\\', Path.DirectorySeparatorChar)));
            }
            return null;
        }

        private static string ReadLinkInfo(byte[] data, int start)
        {
            int headerSize = (int)BitConverter.ToUInt32(data, start + 4);
            uint infoFlags = BitConverter.ToUInt32(data, start + 8);
            // A LinkInfo header of at least 0x24 bytes carries offsets to Unicode strings, which
            // are preferred over the ANSI ones.
            bool hasUnicode = headerSize >= 0x24;
            string suffix = hasUnicode
                ? ReadZString(data, start + (int)BitConverter.ToUInt32(data, start + 0x20), true)
                : ReadZString(data, start + (int)BitConverter.ToUInt32(data, start + 0x18), false);
            if ((infoFlags & VolumeIDAndLocalBasePath) != 0)
            {
                string basePath = hasUnicode
                    ? ReadZString(data, start + (int)BitConverter.ToUInt32(data, start + 0x1C), true)
                    : ReadZString(data, start + (int)BitConverter.ToUInt32(data, start + 0x10), false);
                // A base path "C:\Docs\" with suffix "a.doc" gives "C:\Docs\a.doc".
                return basePath + suffix;
            }
            if ((infoFlags & CommonNetworkRelativeLinkAndPathSuffix) != 0)
            {
                int network = start + (int)BitConverter.ToUInt32(data, start + 0x14);
                // The share name is found at the offset stored at +8 of the network block and is
                // read as ANSI; with a suffix it becomes share + "\" + suffix.
                string share = ReadZString(data, network + (int)BitConverter.ToUInt32(data, network + 8), false);
                return share.IsNullOrEmpty() ? null : share + (suffix.IsNullOrEmpty() ? "" : "\\" + suffix);
            }
            return null;
        }

        private static string ReadZString(byte[] data, int pos, bool unicode)
        {
            int end = pos;
            if (unicode)
            {
                // A Unicode string ends at a pair of zero bytes, so the scan steps by two; either
                // scan stops at the end of the data if no terminator is found.
                while (end + 1 < data.Length && (data[end] != 0 || data[end + 1] != 0))
                    end += 2;
                return Encoding.Unicode.GetString(data, pos, end - pos);
            }
            while (end < data.Length && data[end] != 0)
                end++;
            return Encoding.Default.GetString(data, pos, end - pos);
        }

        private static string ReadCountedString(byte[] data, ref int pos, bool unicode)
        {
            int count = BitConverter.ToUInt16(data, pos);
            pos += 2;
            // The 2-byte count is in characters, so a Unicode string takes twice as many bytes;
            // pos ends just past the string.
            int bytes = unicode ? count * 2 : count;
            string text = unicode ? Encoding.Unicode.GetString(data, pos, bytes) : Encoding.Default.GetString(data, pos, bytes);
            pos += bytes;
            return text;
        }
    }
}
