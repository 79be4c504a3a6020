/*
 * Turns a drag-and-drop of virtual files into file names and in-memory contents. GetData answers
 * "FileGroupDescriptorW" by parsing the descriptor stream with ReadFileNames. It answers
 * "FileContents" by first getting those names to learn the count, then calling ReadContent once
 * per index, and it hands every other format to the wrapped data object. ReadContent asks that
 * same object, through its COM interface, for one file's contents and copies them out of a stream
 * or a global memory handle before releasing the medium.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using ComTypes = System.Runtime.InteropServices.ComTypes;

namespace DocuFreezer
{
    /// <summary>
    /// The data of files dropped from a mail client (e.g. attachments or messages dragged from
    /// Outlook), which come as virtual files: "FileGroupDescriptorW" gives their names and
    /// "FileContents" their contents, one stream per file, read through the drop's COM data object.
    /// </summary>
    internal class OutlookDataObject
    {
        /// <summary>
        /// In a FILEDESCRIPTORW, 72 bytes of fields come before cFileName, which holds 260 UTF-16
        /// characters (520 bytes), so each descriptor takes 72 + 520 = 592 bytes.
        /// </summary>
        private const int FileDescriptorSize = 592;
        private const int FileNameOffset = 72;

        private readonly System.Windows.IDataObject data;

        public OutlookDataObject(System.Windows.IDataObject data)
        {
            this.data = data;
        }

        /// <summary>string[] for "FileGroupDescriptorW", MemoryStream[] for "FileContents", else the drop's own data.</summary>
        public object GetData(string format)
        {
            switch (format)
            {
                case "FileGroupDescriptorW":
                    // The "as" cast gives null when the drop lacks this format or holds something
                    // other than a MemoryStream, and ReadFileNames then returns an empty array.
                    return ReadFileNames(data.GetData("FileGroupDescriptorW") as MemoryStream);
                case "FileContents":
                    // The names only supply the count, so contents[i] belongs to names[i]; with no
                    // names the result is an empty array and no COM call is made.
                    string[] names = (string[])GetData("FileGroupDescriptorW");
                    var contents = new MemoryStream[names.Length];
                    for (int i = 0; i < names.Length; i++)
                        contents[i] = ReadContent(i);
                    return contents;
                default:
                    return data.GetData(format);
            }
        }

        /// <summary>The names of a FILEGROUPDESCRIPTORW: a count, then one 592-byte FILEDESCRIPTORW each.</summary>
        internal static string[] ReadFileNames(MemoryStream descriptor)
        {
            if (descriptor == null)
                return new string[0];
            byte[] bytes = descriptor.ToArray();
            // The first four bytes hold the descriptor count; a buffer shorter than that counts as
            // zero files.
            int count = bytes.Length >= 4 ? BitConverter.ToInt32(bytes, 0) : 0;
            // The count is clamped to the descriptors that really fit: with 1000 bytes, (1000 - 4)
            // / 592 = 1, so a stated count of 3 yields one name.
            var names = new string[Math.Max(0, Math.Min(count, (bytes.Length - 4) / FileDescriptorSize))];
            for (int i = 0; i < names.Length; i++)
            {
                // Descriptor i starts at 4 + i * 592, and its name at 72 bytes further on; for i =
                // 1 that is byte 668, and 520 bytes are decoded.
                string name = Encoding.Unicode.GetString(bytes, 4 + i * FileDescriptorSize + FileNameOffset, FileDescriptorSize - FileNameOffset);
                // The name ends at the first NUL; if there is none, all 260 characters are kept.
                int end = name.IndexOf('\0');
                names[i] = end >= 0 ? name.Substring(0, end) : name;
            }
            return names;
        }

        /// <summary>The contents of the index-th virtual file (an IStream or an HGLOBAL of the drop).</summary>
        private MemoryStream ReadContent(int index)
        {
            var com = (ComTypes.IDataObject)data;
            // lindex selects which virtual file is wanted, and the tymed mask accepts either a
            // stream or a global memory handle.
            var format = new ComTypes.FORMATETC
            {
                cfFormat = (short)DataFormats.GetDataFormat("FileContents").Id,
                dwAspect = ComTypes.DVASPECT.DVASPECT_CONTENT,
                lindex = index,
                ptd = IntPtr.Zero,
                tymed = ComTypes.TYMED.TYMED_ISTREAM | ComTypes.TYMED.TYMED_HGLOBAL,
            };
            // A failing HRESULT is raised here as an exception, before the try, so no medium is
            // released in that case.
            com.GetData(ref format, out ComTypes.STGMEDIUM medium);
            try
            {
                var result = new MemoryStream();
                // Any other medium type leaves the result empty.
                if (medium.tymed == ComTypes.TYMED.TYMED_ISTREAM)
                {
                    var stream = (ComTypes.IStream)Marshal.GetObjectForIUnknown(medium.unionmember);
                    // Stat supplies the stream size used to size the buffer; flag 1 asks it not to
                    // return the name.
                    stream.Stat(out ComTypes.STATSTG stat, 1);
                    var buffer = new byte[stat.cbSize];
                    stream.Read(buffer, buffer.Length, IntPtr.Zero);
                    result.Write(buffer, 0, buffer.Length);
                    Marshal.ReleaseComObject(stream);
                }
                else if (medium.tymed == ComTypes.TYMED.TYMED_HGLOBAL)
                {
                    // GlobalLock yields a pointer to the block, and GlobalSize gives the number of
                    // bytes copied.
                    IntPtr source = GlobalLock(medium.unionmember);
                    try
                    {
                        var buffer = new byte[(long)GlobalSize(medium.unionmember)];
                        Marshal.Copy(source, buffer, 0, buffer.Length);
                        result.Write(buffer, 0, buffer.Length);
                    }
                    finally
                    {
                        // Unlocking in finally keeps the block from staying locked if the copy
                        // throws.
                        GlobalUnlock(medium.unionmember);
                    }
                }
                // Rewound so that callers read from the first byte.
                result.Position = 0;
                return result;
            }
            finally
            {
                // Frees the stream or memory handle held by the medium, even when copying failed.
                ReleaseStgMedium(ref medium);
            }
        }

        [DllImport("kernel32.dll")] private static extern IntPtr GlobalLock(IntPtr hMem);
        [DllImport("kernel32.dll")] private static extern bool GlobalUnlock(IntPtr hMem);
        [DllImport("kernel32.dll")] private static extern UIntPtr GlobalSize(IntPtr hMem);
        [DllImport("ole32.dll")] private static extern void ReleaseStgMedium(ref ComTypes.STGMEDIUM medium);
    }
}
