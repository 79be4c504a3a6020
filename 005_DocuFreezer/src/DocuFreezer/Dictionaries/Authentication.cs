using System;

namespace DocuFreezer.Dictionaries
{
    /// <summary>
    /// One entry of a saved file list (.flist, F_n sections) or of a mail-client drop, before it
    /// is added to the main window's list.
    /// </summary>
    public class Authentication
    {
        /// <summary>Length of the root part of the path (the added folder), restored with subfolders.</summary>
        public int _Indexer;
        /// <summary>The file, or the entry's path inside its archive.</summary>
        public string stub = "";
        /// <summary>The archive (or mail) the entry is in; empty for a file on disk.</summary>
        public string helper = "";
        /// <summary>Which of several same-named entries of the archive (-1: the only one).</summary>
        public int _Dispatcher = -1;
        /// <summary>Size in bytes of an archive entry.</summary>
        public long m_Server;
        /// <summary>Last write time of an archive entry.</summary>
        public DateTime _Class = DateTime.MinValue;
        /// <summary>Delivery time of a mail, when known.</summary>
        public DateTime? m_Error;
        /// <summary>The file is a temporary copy (a mail-client drop), deleted when the list is not kept.</summary>
        public bool _Message;
    }
}
