/*
 * Holds the per-file data behind the list of documents to convert. FileEntry_Exchange is a plain
 * record of a file's location, size and time. FileEntry is built either from a file on disk or
 * from an entry inside an archive, and caches its display strings (format name, short size text,
 * date) once at construction. Other code sets the public fields status and rc, and the read-only
 * properties turn them into what the list shows: a status icon template, error text and an error
 * row height. Both constructors and StatusImagePath read Application.Current.MainWindow, so they
 * need the MainWindow and its tpc to exist.
 */
using System;
using System.IO;
using System.Windows;
using Utils;

namespace DocuFreezer
{
	/// <summary>
	/// Field-only holder for one file's location, size and last write time, with no behaviour of
	/// its own.
	/// </summary>
	public class FileEntry_Exchange
	{
		public string				path;			// relative & original path (case sensitivity)
		public string				archive;
		public int					root;
		public long					size;
		public DateTime				lastModifiedTime;
	};

	public class FileEntry
	{
		/// <summary>
		/// Each value except Waiting selects an icon template in StatusImagePath, and Error also
		/// turns on ErrorText and ErrorRowHeight.
		/// </summary>
		public enum Status { Waiting, Running, Paused, Error, Completed };

		public Const.FileType		docType;
		public Const.ERetcode		rc;
		public Status				status;

		private string  _name;          // file name, original case
		private string  _path;          // parent directory, original case
		private int     _root;          // length of the root part of full path
		private string  _fullpath;      // root + relative path, original case
		private string  _archive;       // like "f:\foo\bar.zip*подкаталог*архив2.zip*", also has original case
		private string  _ext;

		private string  _type = "";
		private string  _size = "";
		private DateTime _date;

		public long _fsize;      // size of the file in bytes
		public long pos0 = 0;           // current position in file (bytes amount)
		public long pos1 = 0;           // file length (bytes amount)
		public long logFileTime = 0;

	    /// <summary>
	    /// Entry for a file on disk; root is stored as given and is not checked against
	    /// finfo.FullName.
	    /// </summary>
	    public FileEntry(Const.FileType docType, FileInfo finfo, int root)
        {
            var mw = Application.Current.MainWindow as MainWindow;

            this.docType     = docType;
            _name            = finfo.Name;
            // Parent directory of the file, e.g. "C:\docs\a.doc" gives "C:\docs".
            _path            = System.IO.Path.GetDirectoryName(finfo.FullName);
            _root            = root;
            _fullpath        = finfo.FullName;
			// Empty archive marks a file that is not inside an archive.
			_archive		 = "";
            _ext             = finfo.Extension;
            var fdescr       = mw.tpc.fileInfo.GetFileDescrByType(docType);
            // A format with no descriptor shows an empty type name instead of failing.
            _type            = fdescr == null ? "" : fdescr.name;
            _fsize           = finfo.Length;
            // Size text is formatted once here, and _fsize keeps the raw byte count.
            _size            = Func.ByteSize2ShortString(_fsize);
            _date            = finfo.LastWriteTime;
			status			 = Status.Waiting;
        }

        /// <summary>
        /// Entry for a file inside an archive; with _root 0 no part of Fullpath is counted as a
        /// root prefix.
        /// </summary>
        public FileEntry(Const.FileType docType, Archive.Entry arcEntry)
        {
            var mw = Application.Current.MainWindow as MainWindow;

            this.docType  = docType;
            _name         = System.IO.Path.GetFileName(arcEntry.path);
            // Every '*' separator becomes a backslash, so an archive chain like "a.zip*dir*" is
            // shown as "a.zip\dir\".
            _path         = arcEntry.archive.Replace("*", "\\"); // this path will also be original-case
            _root         = 0;
            _fullpath     = arcEntry.path;
            _archive      = arcEntry.archive;
            _ext          = System.IO.Path.GetExtension(arcEntry.path);
            var fdescr    = mw.tpc.fileInfo.GetFileDescrByType(docType);
            _type         = fdescr == null ? "" : fdescr.name;
            _fsize        = arcEntry.size;
            _size         = Func.ByteSize2ShortString(_fsize);
            _date         = arcEntry.lastModifiedTime;
			status		  = Status.Waiting;
        }

        public string Name
        {
            get {return _name;}
            set {_name = value;}
        }
        public string Type
        {
            get {return _type;}
            set {_type = value;}
        }
        public string Size
        {
            get {return _size;}
            set {_size = value;}
        }
        public DateTime Date
        {
            get {return _date;} 
            set {_date = value;}
        }
        public string Path
        {
            get {return _path;}
            set {_path = value;}
        }
        public int RootLength
        {
            get {return _root;}
            set {_root = value;}
        }
        public string Fullpath
        {
            get {return _fullpath;}
            set {_fullpath = value;}
        }
        public string Archive
        {
            get {return _archive;}
            set {_archive = value;}
        }

		/// <summary>
		/// Returns a DataTemplate rather than a path; Waiting gives null, so no icon is drawn, and
		/// each read looks the template up again by key in FileList.Resources.
		/// </summary>
		public DataTemplate StatusImagePath
		{
			get
			{
                var mw = Application.Current.MainWindow as MainWindow;
				switch (status)
				{
				case Status.Waiting:
				     return null;
				case Status.Running:
					return mw.FileList.Resources["Status_Running"] as DataTemplate;
				case Status.Paused:
					return mw.FileList.Resources["Status_Paused"] as DataTemplate;
				case Status.Error:
					return mw.FileList.Resources["Status_Error"] as DataTemplate;
				case Status.Completed:
					return mw.FileList.Resources["Status_Completed"] as DataTemplate;
				}
				return null;
			}
		}
		public string ErrorText
		{
			get
			{
				// Text is built from rc only for the Error status, and any other status gives
				// null.
				if (status == Status.Error)
					return string.Format("Error: " + Func.GetErrorCodeString(rc) + ".");

				return null;
			}
		}
        public string ErrorRowHeight
        {
            get
            {
                // "0" collapses the error row and "Auto" sizes it to the error text, so only
                // entries in the Error status show that row.
                return status != Status.Error ? "0" : "Auto";
            }
        }

        // file icon
        public System.Windows.Media.ImageSource FileIconImagePath
        {
          // The icon is looked up by extension alone, using a file name in the temp folder, so
          // every entry with one extension gets the same icon; e.g. ".docx" asks for
          // "<temp>dummy.docx".
          get {return Func.GetIcon(System.IO.Path.GetTempPath()+"dummy" + _ext, true);}
        }
    }
}
