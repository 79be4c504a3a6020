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
	public class ConsumerFilterExpression
	{
        /// <summary>
        /// Lifecycle of one list item; every constructor starts an item at Waiting, and
        /// StatusImagePath shows no image for that state.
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

        private string identifier;
        private string _Attr;
        private int _Manager;
        private string m_Broadcaster;
        private string m_Method;
        private string test;
        private string _Getter;
        private string m_Field;
        private System.DateTime m_Attribute;
        private int _Iterator = -1;

        /// <summary>
        /// Builds an item for a file on disk; Archive stays empty, so SearchProccesor returns the
        /// full path alone.
        /// </summary>
        public ConsumerFilterExpression( FileType param, LongFileInfo counter, int next_rule) 
        {
            // Needs the main window already created, because the type description is looked up
            // through its task.
            DocuFreezer.Expressions.MainWindow b = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
 
            m_Advisor = param;
            identifier        = counter.Name;
            _Attr          = LongPath.GetDirectoryName( counter.FullName);
            _Manager       = next_rule;
            m_Broadcaster = counter.FullName;
            m_Method = "";
            test       = counter.Extension;

            FilesInfo.FileFormatDescripion f = b.converter.fileInfo.GetFileDescrByType( param);
            // An unknown file type gets an empty type name, not null.
            _Getter        = f == null ? "" : f.name;

            _Global          = counter.Length;
            // The raw byte count is kept in _Global; Size is only its short display form.
            m_Field          = Func.ByteSize2ShortString( _Global);

            m_Attribute  = counter.LastWriteTime;
            m_Proc       = Status.Waiting;
		}

        [SuppressMessage("Microsoft.Naming", "CA1725:ParameterNamesShouldMatchBaseDeclaration")]
        public ConsumerFilterExpression( FileType last, Utils.Archive.Entry token)
        {
            DocuFreezer.Expressions.MainWindow b = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;

            m_Advisor = last;
            identifier = LongPath.GetFileName( token.path);
            // Turns the container key into a display path by replacing every "*" with a backslash.
            _Attr = token.archive.Replace( "*", "\\");
            _Manager = 0;
            m_Broadcaster = token.path;
            m_Method = token.archive;
            // Keeps the duplicate index of the entry, so entries sharing a path can be told apart;
            // disk files keep -1.
            _Iterator = token.duplicateIndex;
            test = LongPath.GetExtension( token.path);

            // Without a delivery time _Exporter stays DateTime.MinValue, which the display
            // property shows as not delivered.
            if( token.mailDeliveryTime != System.DateTime.MinValue)
                _Exporter = token.mailDeliveryTime;
 
            FilesInfo.FileFormatDescripion f = b.converter.fileInfo.GetFileDescrByType(last);
            _Getter = f == null ? "" : f.name;

            _Global = token.size;
            m_Field = Func.ByteSize2ShortString(_Global);

            // Without a modified time Date stays DateTime.MinValue.
            if( token.lastModifiedTime != System.DateTime.MinValue)
                m_Attribute = token.lastModifiedTime;

            m_Proc = Status.Waiting;
        }

        /// <summary>
        /// Updates the stored path first and then takes the display name from that same new path.
        /// </summary>
        public void SortProccesor( string reference)
        {
            ManageProccesor( reference);
            Name = LongPath.GetFileName( reference);
        }

        #region public fields

        public string Name
        {
            get { return identifier; }
            set { identifier = value; }
        }

        public string Type
        {
            get { return _Getter; }
            set { _Getter = value; }
        }

        public string Size
        {
            get { return m_Field; }
            set { m_Field = value; }
        }

        public System.DateTime Date
        {
            get { return m_Attribute; }
            set { m_Attribute = value; }
        }
        
        public string Path
        {
            get { return _Attr; }
            set { _Attr = value; }
        }

         public string MailDeliveryTime_Display
        {
            get {
                // Shows the delivery time in the short general pattern of the current culture.
                return _Exporter == System.DateTime.MinValue ? T._("-not delivered-") : _Exporter.ToString("g");
            }
        }
       

        [SpecialName]
        public int PublishProccesor()
        {
            return _Manager;
        }

        [SpecialName]
        public void CollectProccesor( int value)
        {
            _Manager = value;
        }

        [SpecialName]
        public string ConcatProccesor()
        {
           return m_Broadcaster;
        }

        [SpecialName]
        public void ManageProccesor( string last)
        {
           m_Broadcaster = last;
        }

        public string Archive
        {
            get { return m_Method; }
            set { m_Method = value; }
        }

        [SpecialName]
        public int LogoutProccesor()
        {
            return _Iterator;
        }

        [SpecialName]
        internal string SearchProccesor()
        {
            // Key used to detect duplicates in the list: disk files give their full path, archive
            // entries give the container path, a backslash, and the entry path.
            return StringExtensions.IsNullOrEmpty( Archive) ? ConcatProccesor() : Path + @"\" + ConcatProccesor();
        }

        #endregion

        #region Status

        public System.Windows.DataTemplate StatusImagePath
        {
            get
            {
                DocuFreezer.Expressions.MainWindow b = Application.Current.MainWindow as DocuFreezer.Expressions.MainWindow;
                // Waiting has no case and returns null, so waiting rows show no status image.
                switch ( m_Proc)
                {

                    case Status.Running:
                        return b.FileList.Resources["Status_Running"] as System.Windows.DataTemplate;

                    case Status.Paused:
                        return b.FileList.Resources["Status_Paused"] as System.Windows.DataTemplate;

                    case Status.Error:
                        return b.FileList.Resources["Status_Error"] as System.Windows.DataTemplate;

                    case Status.Completed:
                        return b.FileList.Resources["Status_Completed"] as System.Windows.DataTemplate;
                }

                return null;
            }
        }

		public string ErrorText
		{
			get 
			{
				if( m_Proc == Status.Error)
					return string.Format( "Error: " + Func.GetErrorCodeString( _Decorator) + ".");
				return null;
			}
		}

		public string ErrorRowHeight
		{
			get 
			{
				// These strings feed a row height binding; "0" hides the error row and "Auto"
				// sizes it to its text.
				if( m_Proc != Status.Error)
					return "0";
				return "Auto";
			}
		}

		#endregion

        #region FileIconImagePath

        /// <summary>
        /// Icon cache shared by all items, keyed by extension, so each extension asks the shell
        /// only once.
        /// </summary>
        private static System.Collections.Generic.Dictionary<string, ImageSource> _StatusService;

        static ConsumerFilterExpression()
        {
            _StatusService = new System.Collections.Generic.Dictionary<string, ImageSource>();
        }

        public ImageSource FileIconImagePath
        {
            get
            {
                if (!_StatusService.ContainsKey(test))
                    _StatusService[test] = Utils.Func.GetIcon((string.IsNullOrEmpty(LongPath.GetTempPath()) ? "" : LongPath.GetTempPath()) + @"dummy" + test, true);
                return _StatusService[test];
            }
        }
        #endregion

        internal bool m_Instance;

        // source file size
        public long _Global;

        public long producer;

        public long m_Param;

        public long interpreter;

        // date when the email was delivered
        internal DateTime _Exporter;

        public FileType m_Advisor;

        public ERetcode _Decorator;

        public ConsumerFilterExpression.Status m_Proc;

    }
}
