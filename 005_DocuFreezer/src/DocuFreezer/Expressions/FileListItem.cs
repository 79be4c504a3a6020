/*
 * Holds one row of the main window's file list, built either from a file on disk or from an entry
 * inside an archive or mail. Both constructors read the format's display name from the main
 * window's converter, so items can only be created once Application.Current.MainWindow is a
 * MainWindow with its converter set. Display properties are computed from the stored fields and
 * status. GetDuplicateKey feeds FileListItemComparer, which compares keys ignoring case. File
 * icons come from a static cache shared by all items.
 */
using System;
using System.Windows;
using Utils;
using Utils.Controls;
using System.IO;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using TaskProcessor.Communicator;
using Utils.Localization;
using Path = System.IO.Path;
using System.Windows.Media;
using DocuFreezer.Expressions;
using DocuFreezer.Database;

 
namespace DocuFreezer.Expressions 
{
	/// <summary>
	/// Item of the main window's file list
	/// </summary>
	public class FileListItem
	{
        /// <summary>
        /// Values run from Waiting = 0 to Completed = 4; StatusImagePath has no template for
        /// Waiting.
        /// </summary>
        [SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces")]
        public enum Status : int 
        {
			Waiting = 0,
			Running,
			Paused,
			Error,
			Completed
		}

        private string _name;
        private string _path;
        private int _root;
        private string _fullpath;
        private string _archive;
        private string _ext;
        private string _type;
        private string _size;
        private System.DateTime _date;
        /// <summary>
        /// -1 means the item is not one of several same-named archive entries; only the archive
        /// constructor overwrites it.
        /// </summary>
        private int _duplicateIndex = -1;

        /// <summary>
        /// Builds an item for a file on disk; Archive stays empty, so GetDuplicateKey returns the
        /// full path alone.
        /// </summary>
        public FileListItem( FileType fileType, LongFileInfo fileInfo, int root) 
        {
            // The as-cast gives null when the main window is of another type, and the descriptor
            // lookup below would then throw.
            DocuFreezer.Expressions.MainWindow mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
 
            docType = fileType;
            _name        = fileInfo.Name;
            _path          = LongPath.GetDirectoryName( fileInfo.FullName);
            // Length of the root part of the path (the added folder), given by the caller; the
            // archive constructor uses 0.
            _root       = root;
            _fullpath = fileInfo.FullName;
            _archive = "";
            _ext       = fileInfo.Extension;

            FilesInfo.FileFormatDescripion descr = mainWindow.converter.fileInfo.GetFileDescrByType( fileType);
            _type        = descr == null ? "" : descr.name;

            fileSize          = fileInfo.Length;
            // The raw byte count is kept in fileSize; Size is only its short display form.
            _size          = Func.ByteSize2ShortString( fileSize);

            _date  = fileInfo.LastWriteTime;
            status       = Status.Waiting;
		}

        [SuppressMessage("Microsoft.Naming", "CA1725:ParameterNamesShouldMatchBaseDeclaration")]
        public FileListItem( FileType fileType, Utils.Archive.Entry arcEntry)
        {
            DocuFreezer.Expressions.MainWindow mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;

            docType = fileType;
            _name = LongPath.GetFileName( arcEntry.path);
            // The archive reference uses '*' between levels; for display it becomes a backslash,
            // so "C:\box.pst*Inbox" shows as "C:\box.pst\Inbox".
            _path = arcEntry.archive.Replace( "*", "\\");
            _root = 0;
            // Here the full path is the entry's path inside the archive, not a path on disk;
            // Archive holds the container.
            _fullpath = arcEntry.path;
            _archive = arcEntry.archive;
            _duplicateIndex = arcEntry.duplicateIndex;
            _ext = LongPath.GetExtension( arcEntry.path);

            // Without a delivery time mailDeliveryTime stays DateTime.MinValue, which the display
            // property shows as not delivered.
            if( arcEntry.mailDeliveryTime != System.DateTime.MinValue)
                mailDeliveryTime = arcEntry.mailDeliveryTime;
 
            FilesInfo.FileFormatDescripion descr = mainWindow.converter.fileInfo.GetFileDescrByType(fileType);
            _type = descr == null ? "" : descr.name;

            fileSize = arcEntry.size;
            _size = Func.ByteSize2ShortString(fileSize);

            // Without a modification time, _date keeps its default, DateTime.MinValue.
            if( arcEntry.lastModifiedTime != System.DateTime.MinValue)
                _date = arcEntry.lastModifiedTime;

            status = Status.Waiting;
        }

        /// <summary>
        /// Only the full path and name change; Path, the extension, size and type keep their
        /// earlier values.
        /// </summary>
        public void ChangeFile( string path)
        {
            SetFullpath( path);
            Name = LongPath.GetFileName( path);
        }

        #region public fields

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }

        public string Size
        {
            get { return _size; }
            set { _size = value; }
        }

        public System.DateTime Date
        {
            get { return _date; }
            set { _date = value; }
        }
        
        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }

         public string MailDeliveryTime_Display
        {
            get {
                return mailDeliveryTime == System.DateTime.MinValue ? T._("-not delivered-") : mailDeliveryTime.ToString("g");
            }
        }
       

        [SpecialName]
        public int GetRootLength()
        {
            return _root;
        }

        [SpecialName]
        public void SetRootLength( int value)
        {
            _root = value;
        }

        [SpecialName]
        public string GetFullpath()
        {
           return _fullpath;
        }

        [SpecialName]
        public void SetFullpath( string path)
        {
           _fullpath = path;
        }

        public string Archive
        {
            get { return _archive; }
            set { _archive = value; }
        }

        [SpecialName]
        public int GetDuplicateIndex()
        {
            return _duplicateIndex;
        }

        [SpecialName]
        internal string GetDuplicateKey()
        {
            // Disk items use the full path alone. Archive items join the display Path and the
            // entry path: Path "C:\a.zip" and entry "doc\x.txt" give "C:\a.zip\doc\x.txt". Setting
            // Path or Archive therefore changes the key.
            return StringExtensions.IsNullOrEmpty( Archive) ? GetFullpath() : Path + @"\" + GetFullpath();
        }

        #endregion

        #region Status

        public System.Windows.DataTemplate StatusImagePath
        {
            get
            {
                DocuFreezer.Expressions.MainWindow mainWindow = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
                // Waiting, and any other value, falls through to null, so no status image is
                // shown.
                switch ( status)
                {

                    case Status.Running:
                        return mainWindow.FileList.Resources["Status_Running"] as System.Windows.DataTemplate;

                    case Status.Paused:
                        return mainWindow.FileList.Resources["Status_Paused"] as System.Windows.DataTemplate;

                    case Status.Error:
                        return mainWindow.FileList.Resources["Status_Error"] as System.Windows.DataTemplate;

                    case Status.Completed:
                        return mainWindow.FileList.Resources["Status_Completed"] as System.Windows.DataTemplate;
                }

                return null;
            }
        }

		public string ErrorText
		{
			get 
			{
				// The text is built from rc, so rc should be set before status becomes Error.
				if( status == Status.Error)
					return string.Format( "Error: " + Func.GetErrorCodeString( rc) + ".");
				return null;
			}
		}

		/// <summary>
		/// Returned as text for a row height: "0" collapses the error row, "Auto" sizes it to its
		/// content.
		/// </summary>
		public string ErrorRowHeight
		{
			get 
			{
				if( status != Status.Error)
					return "0";
				return "Auto";
			}
		}

		#endregion

        #region FileIconImagePath

        /// <summary>
        /// Keyed by the exact extension string with the default case-sensitive comparer, so ".PDF"
        /// and ".pdf" get separate entries; created once in the static constructor.
        /// </summary>
        private static System.Collections.Generic.Dictionary<string, ImageSource> iconCache;

        static FileListItem()
        {
            iconCache = new System.Collections.Generic.Dictionary<string, ImageSource>();
        }

        public ImageSource FileIconImagePath
        {
            get
            {
                if (!iconCache.ContainsKey(_ext))
                    iconCache[_ext] = Utils.Func.GetIcon((string.IsNullOrEmpty(LongPath.GetTempPath()) ? "" : LongPath.GetTempPath()) + @"dummy" + _ext, true);
                return iconCache[_ext];
            }
        }
        #endregion

        internal bool isTemporary;

        // source file size
        public long fileSize;

        public long pos0;

        public long pos1;

        public long logFileTime;

        // date when the email was delivered
        internal DateTime mailDeliveryTime;

        /// <summary>
        /// The format detected for the item; both constructors use it to look up the Type shown in
        /// the list.
        /// </summary>
        public FileType docType;

        public ERetcode rc;

        /// <summary>
        /// Starts as Waiting in both constructors; StatusImagePath, ErrorText and ErrorRowHeight
        /// all follow it.
        /// </summary>
        public FileListItem.Status status;

    }
}
