/*
 * Declares a listener class whose fields hold identifiers, counters, a volatile flag, links to a
 * processor, an importer and a rules state, and lists of strings and Schema objects, plus a set of
 * private nested helper types. Every method returns a fixed value (null, true, 0 or a default) or
 * does nothing, and none of them reads or writes the fields, so no call order is required. Each
 * type's static constructor calls PropertyRegExpression.AssetService once, before that type is
 * first used. Several nested types hold a reference back to a ListenerSchema or to one another,
 * forming a chain from ItemCallback through ImporterTestsRecord and RecordCallback to the outer
 * class.
 */
using System.Collections.Generic;
using System.Dispatcher;
using System.Expressions;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Text;
using TaskProcessor.Communicator;
using tiff.Database;
using tiff.Wrappers;
using Utils;

namespace System.Schemes
{
    /// <summary>
    /// Per-instance state lives in the fields below. m_Dispatcher is static, so one value is shared
    /// by every instance and by the nested types.
    /// </summary>
    public class ListenerSchema
    {
        private string m_Identifier;

        private string service;

        private int _Candidate;

        private int broadcaster;
        /// <summary>
        /// Declared volatile, so a write made on one thread is seen by reads on other threads
        /// without a lock. This gives visibility only, not an atomic read-modify-write.
        /// </summary>
        private volatile bool m_Object;

        private string m_Factory;

        private string m_Wrapper;
        private string _Class;

        internal static ListenerSchema m_Dispatcher;
        internal FileType _Comparator;
        internal tiff.States.RulesProccesorState tests;

        internal WPFConsoleApp proccesor;
        internal tiff.Database.Importer m_Task;
        private List<string> thread;
        /// <summary>
        /// observer, m_Invocation and _Registry all hold Schema objects and start out null, because
        /// neither an initializer nor the constructor body creates them.
        /// </summary>
        private List<Schema> observer;
        private List<Schema> m_Invocation;
        private List<Schema> _Registry;

        /// <summary>
        /// Compares strings by reporting every pair as equal. A sort that uses it leaves the order
        /// unspecified, because List&lt;T&gt;.Sort is not a stable sort.
        /// </summary>
        private class ThreadReaderFilter : IComparer<string>
        {
            /// <summary>
            /// NoInlining stops the JIT from inlining the method, so it keeps its own stack frame.
            /// Most methods in this file carry the same attribute.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            public int Compare(string res, string cust)
            {
                return 0;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ThreadReaderFilter()
            {
            }

            /// <summary>
            /// Runs once per AppDomain, before the first instance is created or a static member is
            /// used. Every type in this file has a static constructor of this form.
            /// </summary>
            static ThreadReaderFilter()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Returns null on every call, so callers must handle a null string.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string InterruptSchema()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void ListSchema(string text)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string InsertSchema()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void CountSchema(string ident)
        {
        }

        /// <summary>
        /// ResetSchema and AwakeSchema both return 0 without reading any field.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int ResetSchema()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void DefineSchema(int previoustask)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int AwakeSchema()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void ReadSchema(int v_start)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string ChangeSchema()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void CreateSchema(string last)
        {
        }

        /// <summary>
        /// DeleteSchema, RestartSchema and OrderSchema each return true unconditionally, so a
        /// caller that branches on the result always takes the success path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool DeleteSchema()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool RestartSchema()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool OrderSchema()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void RegisterSchema(bool silent)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ListenerSchema()
        {
        }

        /// <summary>
        /// Returns null for any setup value, so the result must be null-checked before use.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private AnnotationCallbackDispatcher ForgotSchema(AnnotationCallbackDispatcher.Type setup)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void CalcSchema(AnnotationCallbackDispatcher.Type item)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetupSchema()
        {
        }

        /// <summary>
        /// C# requires the out parameter to be assigned on every return path. Here it receives the
        /// default value of AnnotationCallbackDispatcher.Type, and the method reports true for any
        /// info string, including null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ExcludeSchema(string info, out AnnotationCallbackDispatcher.Type pol)
        {
            pol = default(AnnotationCallbackDispatcher.Type);
            return true;
        }

        /// <summary>
        /// Returns null and appends nothing to consumer, so the builder's contents are the same
        /// after the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC GetSchema(string config, ScriptItem pred, StringBuilder consumer)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC PushSchema(string[] key)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC StartSchema(string[] def)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC VisitSchema(string reference, string reg, int removeUTILAt, int indexOfValue, int value3min)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string SetSchema()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FillSchema(string info, string ord)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CallSchema(string key)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void MoveSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FindSchema(Utils.CmdLineWrapper def)
        {
        }

        /// <summary>
        /// pred always comes back as a new, empty list, so callers can iterate it without a null
        /// check. The RC result is null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC TestSchema(string info, out List<Schema> pred)
        {
            RC tpObj = null;
            pred = new List<Schema>();

            return tpObj;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string InvokeSchema(bool isi = true)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CancelSchema(string i, string caller)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool CheckSchema()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ResolveSchema()
        {
            return true;
        }

        /// <summary>
        /// Returns a null RC whatever init holds.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private RC CollectSchema(string init)
        {
            RC tpObj = null;

            return tpObj;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ConnectSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void VerifySchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void QuerySchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void MapSchema(string init)
        {
        }

        /// <summary>
        /// The (object, UnhandledExceptionEventArgs) signature matches
        /// UnhandledExceptionEventHandler, so the method can be attached to
        /// AppDomain.UnhandledException. On .NET Framework, HandleProcessCorruptedStateExceptions
        /// together with SecurityCritical lets catch blocks in this method see corrupted-state
        /// exceptions such as access violations. The body has no catch block.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        [HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void RunSchema(object ident, UnhandledExceptionEventArgs map)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PopSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PrepareSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ReflectSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void NewSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool SearchSchema()
        {
            return true;
        }

        /// <summary>
        /// Returns null, so a caller that invokes the returned callback must check it first.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal tiff.States.PropertyCallback PublishSchema()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ValidateSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void IncludeSchema()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void EnableSchema()
        {
        }

        /// <summary>
        /// Returns true without reading item and without adding to visitor or serv.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool PatchSchema(string item, List<Schema> visitor, HashSet<string> serv)
        {
            return true;
        }

        /// <summary>
        /// Static, so it can be called without an instance. It returns a null RC for any instance
        /// string.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static RC ConcatSchema(string instance)
        {
            RC tpObj = null;
            return tpObj;
        }

        /// <summary>
        /// attr is passed by ref but never reassigned, so the caller's list reference is unchanged.
        /// The result is always 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static int FlushSchema(string def, ref List<Schema> attr)
        {
            return 0;
        }

        /// <summary>
        /// This static constructor is separate from those of the nested types. Each nested type's
        /// static constructor runs on that type's own first use, not when the outer class is
        /// initialized.
        /// </summary>
        static ListenerSchema()
        {
            PropertyRegExpression.AssetService();
        }

        /// <summary>
        /// Serializable marks the type for formatter-based serialization. Static fields, such as
        /// the delegates below, are not part of any serialized state.
        /// </summary>
        [Serializable]
        private sealed class TemplateRegExpression
        {
            /// <summary>
            /// The single shared instance. Because the field is static readonly, it can be assigned
            /// only in the static constructor.
            /// </summary>
            public static readonly TemplateRegExpression _IteratorCallback;
            /// <summary>
            /// These delegate fields match the instance methods below by signature: structCallback
            /// matches GetService; the six Func&lt;Schema, string&gt; fields match the six
            /// string-returning Schema methods; the DateTime pair matches VisitService and
            /// CheckService; the long pair matches ConnectService and VerifyService;
            /// m_ExpressionCallback matches RunService; and m_PolicyCallback matches
            /// PrepareService. All of them start null.
            /// </summary>
            public static Func<string, Schema> structCallback;
            public static Func<Schema, string> codeCallback;
            public static Func<Schema, string> serializerCallback;
            public static Func<Schema, DateTime> _IssuerCallback;
            public static Func<Schema, DateTime> _RuleCallback;
            public static Func<Schema, string> m_GetterCallback;
            public static Func<Schema, string> _ExporterCallback;
            public static Func<Schema, long> customerCallback;
            public static Func<Schema, long> accountCallback;
            public static Func<Schema, string> pageCallback;
            public static Func<Schema, string> m_GlobalCallback;
            public static Action<string> m_ExpressionCallback;
            public static Func<string, bool> m_PolicyCallback;

            /// <summary>
            /// Order matters: AssetService, PostService and CountConfiguration all run before
            /// _IteratorCallback is created, so the instance constructor never runs ahead of them.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            static TemplateRegExpression()
            {
                PropertyRegExpression.AssetService();
                PropertyRegExpression.PostService();
                StrategyComparatorWrapper.CountConfiguration();
                _IteratorCallback = new TemplateRegExpression();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public TemplateRegExpression()
            {
            }

            /// <summary>
            /// CalcService and SetupService return true for every CmdLineItem, including null.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool CalcService(CmdLineItem x)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool SetupService(CmdLineItem x)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void ExcludeService(ProccesorFactoryEntry x)
            {
            }

            /// <summary>
            /// Returns null for any string, so a lookup never yields a Schema.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal Schema GetService(string x)
            {
                return null;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string PushService(Schema x)
            {
                return null;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string StartService(Schema x)
            {
                return null;
            }

            /// <summary>
            /// VisitService and CheckService return default(DateTime), which is DateTime.MinValue,
            /// not the current time.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal DateTime VisitService(Schema x)
            {
                return default(DateTime);
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal DateTime CheckService(Schema x)
            {
                return default(DateTime);
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string ResolveService(Schema x)
            {
                return null;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string CollectService(Schema x)
            {
                return null;
            }

            /// <summary>
            /// ConnectService and VerifyService return 0L regardless of the Schema passed.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal long ConnectService(Schema x)
            {
                return 0L;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal long VerifyService(Schema x)
            {
                return 0L;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string QueryService(Schema x)
            {
                return null;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal string MapService(Schema x)
            {
                return null;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void RunService(string x)
            {
            }

            /// <summary>
            /// PopService and PrepareService report true for any argument.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool PopService(AnnotationCallbackDispatcher x)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool PrepareService(string line)
            {
                return true;
            }
        }

        /// <summary>
        /// Holds no state. CalculateReg returns true for every dispatcher, so it acts as an
        /// accept-all predicate.
        /// </summary>
        private sealed class MethodFactoryModel
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public MethodFactoryModel()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool CalculateReg(AnnotationCallbackDispatcher x)
            {
                return true;
            }

            static MethodFactoryModel()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Stores one public string. SortReg returns true for any dispatcher without consulting
        /// that string.
        /// </summary>
        private sealed class ContextFactoryModel
        {
            public string m_RepositoryCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public ContextFactoryModel()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool SortReg(AnnotationCallbackDispatcher x)
            {
                return true;
            }

            static ContextFactoryModel()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Carries a back-reference to a ListenerSchema and an int. ImporterTestsRecord holds one
        /// of these, and ItemCallback holds an ImporterTestsRecord, so an ItemCallback reaches the
        /// outer instance in three hops.
        /// </summary>
        private sealed class RecordCallback
        {
            public ListenerSchema m_MessageCallback;
            public int _RulesCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public RecordCallback()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool ManageReg(ProccesorFactoryEntry x)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void PrintReg(ProcId procId, TaskProcessor.Communicator.Tp_Base tpObj)
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void ViewReg()
            {
            }

            /// <summary>
            /// Returns a null RC without enumerating flist, so a lazily built sequence passed in
            /// runs none of its code. succeed and ppfa are also not read.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal RC RemoveReg(bool succeed, IEnumerable<Schema> flist, Tp_PostProcessFilesAction ppfa)
            {
                RC tpObj = null;

                return tpObj;
            }

            static RecordCallback()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Stores a FileType. LogoutReg returns true for every entry without comparing against it.
        /// </summary>
        private sealed class TagFactoryModel
        {
            public FileType _StubCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public TagFactoryModel()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool LogoutReg(ProccesorFactoryEntry x)
            {
                return true;
            }

            static TagFactoryModel()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Links a string to a RecordCallback. AddReg returns true for any file name.
        /// </summary>
        private sealed class ImporterTestsRecord
        {
            public string _ConnectionCallback;
            public RecordCallback m_ValCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public ImporterTestsRecord()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool AddReg(string file)
            {
                return true;
            }

            static ImporterTestsRecord()
            {
                PropertyRegExpression.AssetService();
            }
        }

        private sealed class ItemCallback
        {
            public int parameterCallback;
            public int interceptorCallback;
            public ImporterTestsRecord m_VisitorCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public ItemCallback()
            {
            }

            /// <summary>
            /// RevertReg returns true for any subfolder, and ForgotService returns null for any
            /// key.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool RevertReg(string subfolder)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal Schema ForgotService(string x)
            {
                return null;
            }

            static ItemCallback()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Holds a back-reference to a ListenerSchema and a string. ReflectService does nothing
        /// with either.
        /// </summary>
        private sealed class FilterComparatorWrapper
        {
            public ListenerSchema statusCallback;
            public string m_PrototypeCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public FilterComparatorWrapper()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void ReflectService()
            {
            }

            static FilterComparatorWrapper()
            {
                PropertyRegExpression.AssetService();
            }
        }

        /// <summary>
        /// Holds a back-reference to a ListenerSchema and a bool. NewService leaves both untouched.
        /// </summary>
        private sealed class DescriptorCallback
        {
            public ListenerSchema specificationCallback;
            public bool advisorCallback;
            [MethodImpl(MethodImplOptions.NoInlining)]
            public DescriptorCallback()
            {
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void NewService()
            {
            }

            static DescriptorCallback()
            {
                PropertyRegExpression.AssetService();
            }
        }
    }
}
