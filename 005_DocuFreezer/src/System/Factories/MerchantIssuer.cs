/*
 * Models one input item built either from a file on disk or from an archive entry. Each item
 * stores its byte length twice, a timestamp, its Utils.FileType, a status and new per-item
 * containers. Both constructors run the same sequence: clear two string fields, zero infoStruct,
 * take the time and length from the source, create the dictionary and Utils.RC, call QueryQueue
 * with an empty string, then fetch a ThreadIssuer. The display and path properties return null or
 * default and discard assigned values, and the base-class overrides return fixed results. The
 * private nested ReponseInfo passes macro expansion to the item's FileType through CommandQueue.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace System.Factories
{
    public class MerchantIssuer : DocuFreezer.Mappers.SpecificationExpressionMapper
    {
        internal bool m_DicStruct;

        /// <summary>
        /// These start at -1 until assigned. Both constructors write the source length into
        /// m_IssuerStruct and _StructStruct and 0 into infoStruct, while _SingletonStruct stays -1.
        /// </summary>
        public long m_IssuerStruct = -1;
        public long _StructStruct = -1;
        public long infoStruct = -1;
        public long _SingletonStruct = -1;

        /// <summary>
        /// File items take the file's LastWriteTime, and archive items take local DateTime.Now at
        /// construction.
        /// </summary>
        internal DateTime recordStruct;

        private string _ListenerIssuer;
        private string schemaIssuer;
        private int _ProducerIssuer;

        private string advisorIssuer;
        private string _AccountIssuer;
        private int _DispatcherIssuer;

        public Utils.FileType _IdentifierStruct;
        public Utils.RC queueStruct;
        private string parameterIssuer;

        public Dictionary<string, string> m_MockStruct = null;

        private string m_ConsumerIssuer;

        private string m_ConnectionIssuer;

        public Status _PropertyStruct;
        /// <summary>
        /// Static, so all MerchantIssuer instances share one map.
        /// </summary>
        private static readonly Dictionary<string, ImageSource> m_FieldStruct = new Dictionary<string, ImageSource>();

        /// <summary>
        /// Set in UTC by the field initializer, which runs before either constructor body;
        /// recordStruct holds a time from the file or local time instead.
        /// </summary>
        private DateTime _ProcIssuer = DateTime.UtcNow;

        /// <summary>
        /// Declaration order numbers Waiting 0 through Completed 4, and default(Status) is Waiting,
        /// so _PropertyStruct reads Waiting until assigned.
        /// </summary>
        public enum Status
        {
            Waiting,
            Running,
            Paused,
            Error,
            Completed
        }
        private readonly Exporters.Val _WriterStruct = new Exporters.Val();
        public Filters.ThreadIssuer _MapperStruct;

        public string MailDeliveryTime_Display => null;

        public MerchantIssuer(Utils.FileType setup, Utils.LongFileInfo caller, int size_res)
        {
            // Both string fields end up as the same empty string, not null.
            m_ConnectionIssuer = string.Empty;
            m_ConsumerIssuer = m_ConnectionIssuer;
            infoStruct = 0;
            recordStruct = caller.LastWriteTime;
            _IdentifierStruct = setup;
            // The length goes into two fields, so a 2048-byte file sets both to 2048.
            m_IssuerStruct = caller.Length;
            _StructStruct = caller.Length;
            m_MockStruct = new Dictionary<string, string>();
            queueStruct = new Utils.RC();
            // Runs with an empty string before parameterIssuer and _MapperStruct are assigned, so
            // those two are still null during this call.
            QueryQueue("");
            parameterIssuer = String.Empty;
            // Obtained through the static getInstance factory with 0 and a single space.
            _MapperStruct = Filters.ThreadIssuer.getInstance(0, " ");
        }

        public MerchantIssuer(Utils.FileType ident, Utils.Archive.Entry pred)
        {
            m_ConnectionIssuer = string.Empty;
            m_ConsumerIssuer = m_ConnectionIssuer;
            infoStruct = 0;
            // The entry supplies only Length, so the timestamp is the local time when the object
            // is created.
            recordStruct = DateTime.Now;
            _IdentifierStruct = ident;
            m_IssuerStruct = pred.Length;
            _StructStruct = pred.Length;
            m_MockStruct = new Dictionary<string, string>();
            queueStruct = new Utils.RC();
            QueryQueue("");
            parameterIssuer = String.Empty;
            _MapperStruct = Filters.ThreadIssuer.getInstance(0," ");
        }
        public void QueryQueue(string value)
        {
        }

        /// <summary>
        /// The getter returns null and the setter discards its value; Type, Size, Path, Archive and
        /// ItemCustomSettingsFilepath behave the same way.
        /// </summary>
        public string Name
        {
            get => null;
            set { }
        }

        public string Type
        {
            get => null;
            set { }
        }

        public string Size
        {
            get => null;
            set { }
        }

        /// <summary>
        /// Reads DateTime.MinValue whatever is assigned.
        /// </summary>
        public DateTime Date
        {
            get => default;
            set { }
        }

        public string Date_Display => null;

        public string Path
        {
            get => null;
            set { }
        }

        public int MapQueue()
        {
            return 0;
        }

        public void GetQueue(int startkey)
        {
        }

        public string ForgotQueue()
        {
            return null;
        }

        public void PushQueue(string value)
        {
        }

        public string Archive
        {
            get => null;
            set { }
        }

        public int RevertQueue()
        {
            return 0;
        }

        internal string InsertMock() => null;

        /// <summary>
        /// Always true for every item.
        /// </summary>
        public bool HasSeparateSettings => true;
        public string ItemCustomSettingsFilepath
        {
            get => null;
            set { }
        }

        public string ItemCustomSettingsFilename_Display => null;

        private bool InterruptQueue(string asset)
        {
            return true;
        }

        internal void RateQueue(Dictionary<string, string> msg) {
		}
        public string PopQueue(int firstPosition)
        {
            return null;
        }

        public DataTemplate StatusImagePath => null;

        public string ErrorText => null;

        public string ErrorRowHeight => null;

        public ImageSource FileIconImagePath => null;

        /// <summary>
        /// The base class is always told that file info can be fetched.
        /// </summary>
        protected override bool CanGetFileInfo()
        {
            return true;
        }

        protected override string PropertyToString(string config)
        {
            return null;
        }

        /// <summary>
        /// Returns default(Utils.RC) for any id.
        /// </summary>
        protected override Utils.RC GetInfo(string id)
        {
            return default;
        }

        /// <summary>
        /// Returns null, so base-class code that uses the list view must handle a missing view.
        /// </summary>
        protected override ListView GetListView()
        {
            return null;
        }

        public static void PublishQueue()
        {
        }

        [System.Serializable]
        private sealed class WatcherInfo {
            public static readonly WatcherInfo _InvocationInfo = new WatcherInfo();
            /// <summary>
            /// Static, so one delegate slot is shared by every WatcherInfo.
            /// </summary>
            public static Action poolInfo;

            public WatcherInfo()
            {
            }

            /// <summary>
            /// All three parameters are ref, but none is changed, so callers see their values
            /// unchanged.
            /// </summary>
            internal void InitMapper(ref string macro, ref string[] parameters, ref bool forFilePath) {

            }
            internal void ManageMapper() {
            }
        }

        /// <summary>
        /// policyInfo must be set before RegisterMapper is called; if it or its _IdentifierStruct
        /// is null, the call throws NullReferenceException.
        /// </summary>
        private sealed class ReponseInfo
        {
            public MerchantIssuer policyInfo;
            internal string RegisterMapper(string macro, string[] param) {
                // Passes macro and param unchanged to the item's FileType and returns its result
                // as is.
                return policyInfo._IdentifierStruct.CommandQueue(macro, param);
            }
        }
    }
}
