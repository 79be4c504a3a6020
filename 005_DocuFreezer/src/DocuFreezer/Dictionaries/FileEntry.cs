/*
 * Holds one file's path, name, position, size, modification time, selection flag and optional
 * processing time, with State starting at -1.
 */
using System;

namespace DocuFreezer.Dictionaries
{
    public class FileEntry
    {
        public string FullPath;
        public string Name;
        public int Index;
        public long Size;
        public DateTime Modified;
        public bool Selected;
        public DateTime? Processed;
        public int State = -1;

        public FileEntry()
        {
        }
    }
}
