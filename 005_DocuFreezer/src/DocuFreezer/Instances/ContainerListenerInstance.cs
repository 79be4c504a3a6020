/*
 * One item's record: a Status, a Utils.FileType, a Utils.RC result code, DateTime stamps, long
 * counters and a PropertyPoolConsumer. It also exposes string, template and image properties for
 * WPF binding, such as Name, Size, Path, ErrorText and FileIconImagePath. An instance can be built
 * from a Utils.LongFileInfo plus an int, or from a Utils.Archive.Entry; both constructors also
 * take a FileType. A single static string-to-ImageSource dictionary is shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace DocuFreezer.Instances
{
    public class ContainerListenerInstance
    {
        /// <summary>
        /// The members are numbered 0 to 4 explicitly, so Waiting is the default value of any
        /// Status field left unset, such as m_PublisherWrapper.
        /// </summary>
        public enum Status
        {
            Waiting = 0,
            Running = 1,
            Paused = 2,
            Error = 3,
            Completed = 4
        }

        private string @global;
        private string _Map;
        private int m_Params;
        private string m_Broadcaster;
        private string _Ref;
        private int _Importer;
        private string _Writer;
        private string parameter;
        private string tokenizer;
        private DateTime _Value;
        internal bool configuration;
        public long _Request;
        public long _Stub;
        public long proc;
        public long algoWrapper;
        internal DateTime _WrapperWrapper;
        public Utils.FileType m_AccountWrapper;
        public Utils.RC m_ParserWrapper;
        public Status m_PublisherWrapper;
        public DocuFreezer.Consumers.PropertyPoolConsumer utilsWrapper;

        /// <summary>
        /// Because this is static, one dictionary keyed by string serves every instance for the
        /// life of the app domain. Dictionary.Add throws on a key that already exists, while the
        /// indexer replaces the value.
        /// </summary>
        private static Dictionary<string, ImageSource> m_InterceptorWrapper = new Dictionary<string, ImageSource>();

        public string MailDeliveryTime_Display
        {
            get { return null; }
        }

        public ContainerListenerInstance(Utils.FileType v, Utils.LongFileInfo visitor, int start_proc)
        {
        }

        public ContainerListenerInstance(Utils.FileType param, Utils.Archive.Entry token)
        {
        }

        public void DestroyParser(string def)
        {
        }

        public string Name
        {
            get { return null; }
            set { }
        }

        public string Type
        {
            get { return null; }
            set { }
        }

        public string Size
        {
            get { return null; }
            set { }
        }

        public string Path
        {
            get { return null; }
            set { }
        }

        public int RevertParser()
        {
            return 0;
        }

        public void MovePublisher(int value)
        {
        }

        public string CreatePublisher()
        {
            return null;
        }

        public void ExcludePublisher(string asset)
        {
        }

        public string Archive
        {
            get { return null; }
            set { }
        }

        public int VisitPublisher()
        {
            return 0;
        }

        internal string RunPublisher()
        {
            return null;
        }

        /// <summary>
        /// Returns true whatever the item's state, so any binding on this property always sees
        /// true.
        /// </summary>
        public bool HasSeparateSettings
        {
            get { return true; }
        }

        public string ItemCustomSettingsFilepath
        {
            get { return null; }
            set { }
        }

        public string ItemCustomSettingsFilename_Display
        {
            get { return null; }
        }

        public DataTemplate StatusImagePath
        {
            get { return null; }
        }

        public string ErrorText
        {
            get { return null; }
        }

        public string ErrorRowHeight
        {
            get { return null; }
        }

        /// <summary>
        /// ImageSource is the WPF base type for bitmap and drawing images, and it matches the value
        /// type of the shared static dictionary.
        /// </summary>
        public ImageSource FileIconImagePath
        {
            get { return null; }
        }
    }
}
