/*
 * Declares the base class that FacadeTokenizerMock extends, with a virtual RevertConfiguration it
 * may override. It also contains nested types: a sealed helper class, four packed uint records, an
 * auto-layout struct and an explicit-layout union of four bytes over one uint. Each method returns
 * a constant regardless of its arguments: true for bools, null for strings, byte arrays and
 * RegistryKey, zero for numbers, and default values for PageOrientationValues and
 * UserResourceShareMode. No method touches the instance fields, so the order of calls does not
 * matter.
 */
using Utils;
using Microsoft.Win32;
using System.Security.AccessControl;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Models;
using System.Runtime.InteropServices;

namespace DocuFreezer.Stubs
{
    public partial class RegMockStub
    {
        /// <summary>
        /// The constructor body is empty and ignores all five arguments, so these fields keep their
        /// defaults: null for the logger, string and list, zero for the ints and false for the
        /// bools.
        /// </summary>
        protected XmlLogger _AuthenticationStruct;
        protected readonly string registryStruct;
        protected readonly int visitorStruct;
        protected readonly int m_AdapterStruct;
        protected readonly bool m_StrategyStruct;
		protected bool m_UtilsStruct;
        private readonly List<string> definitionStruct;

        /// <summary>
        /// Runs once, before the first instance or static member is used. ExpressionSingleton and
        /// RefQueueFilter have their own static constructors, so each of them calls RunMapper
        /// separately when it is first touched.
        /// </summary>
        static RegMockStub()
        {
            AdapterInfoModel.RunMapper();
        }

        private sealed class ExpressionSingleton
        {
            public string m_ConfigurationSingleton;

            static ExpressionSingleton()
            {
                AdapterInfoModel.RunMapper();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ExpressionSingleton()
            {
            }

            /// <summary>
            /// Returns true for any x, including null or empty; x is not inspected.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool CloneMapper(string x)
            {
                return true;
            }
        }

        /// <summary>
        /// Returns null rather than an open RegistryKey, so a caller must test for null before
        /// using the result.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected RegistryKey CheckProperty()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RegMockStub(string reference, int second_high, int idxrule, bool isvisitor2, bool isinit3)
        {
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool InterruptMock()
        {
            return true;
        }

        /// <summary>
        /// When the argument is omitted, 6 is passed. C# copies the default into each call site at
        /// compile time, so changing it only affects callers that are recompiled.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PageOrientationValues RateMock(int version_res = 6)
        {
            return default(PageOrientationValues);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public PageOrientationValues PopMock(string config)
        {
            return default(PageOrientationValues);
        }


        /// <summary>
        /// Sequential layout with Pack = 1 keeps the five uints in declaration order with no
        /// padding: 5 × 4 = 20 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct AdvisorInfo
        {
            internal uint m_AccountInfo;
            internal uint dispatcherInfo;
            internal uint parameterInfo;
            internal uint m_ConsumerInfo;
            internal uint m_ConnectionInfo;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RegMockStub.PageOrientationValues PublishMock(string param, int startb = 6)
        {
            return default(PageOrientationValues);
        }

       [MethodImpl(MethodImplOptions.NoInlining)]
        private RegMockStub.PageOrientationValues ChangeMock(string item, string cont, string res)
        {
            return default(PageOrientationValues);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string RunMock()
        {
            return null;
        }

        /// <summary>
        /// Virtual, so a derived class may replace it; this base version returns true for any i.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual bool RevertConfiguration(string i)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool DefineMock(string init, string caller, string third)
        {
            return true;
        }

        /// <summary>
        /// caller is set to 0 and true is returned for any value, null included.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool AssetMock(string value, out uint caller)
        {
            caller = 0;
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CancelMock()
        {
            return null;
        }

        /// <summary>
        /// Returns null rather than an empty array, so code that reads Length or iterates the
        /// result must check for null first.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private byte[] LoginMock(string asset)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string SetMock(byte[] reference)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string StopMock(string i, int contstart)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private int CallMock(char res)
        {
            return 0;
        }

        /// <summary>
        /// Same packing as AdvisorInfo: three uints in 12 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct AlgoRecordList
        {
            internal uint listenerInfo;
            internal uint _SchemaInfo;
            internal uint m_ProducerInfo;

        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        private byte ReadMock(string task)
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string SelectMock(string reference)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static int ExcludeMock(uint infostart)
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool MapMock(uint v)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string GetMock()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string SortMock(int offset_value = 6)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string ForgotMock(string key)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void PushMock(string setup)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool VerifyMock(string init)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string PostMock()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string CreateMock()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string RevertMock()
        {
            return null;
        }

        /// <summary>
        /// Only first6 is optional, with a default of null. None of the eight parameters is read,
        /// and the method returns null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string RestartProperty(string init, int caller_count, int controlcount, int col2_count, string pred3, int param4, string key5, string first6 = null)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool InsertProperty(string value, out string token)
        {
            token = null;
            return true;
        }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct ContextMapperWriter
        {
            public uint threadInfo;
            public uint _CustomerInfo;
            public uint merchantInfo;

        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool ListProperty(string instance, string b, string pool, out string info2)
        {
            info2 = null;
            return true;
        }

        /// <summary>
        /// key is passed by ref, so the struct is not copied; it is left unchanged, and the method
        /// returns true.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool InitProperty(ref AdvisorTokenizerConsumer key)
        {
            return true;
        }

        /// <summary>
        /// With LayoutKind.Auto the runtime may reorder these fields, so the struct has no fixed
        /// memory layout and cannot be marshaled to native code.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        private struct AdvisorTokenizerConsumer
        {
            public string m_MapperSingleton;

            public RegMockStub m_FieldSingleton;
            public uint tokenizerSingleton;
        }

        /// <summary>
        /// Six packed uints in declaration order, 24 bytes in total.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct ProcInfo
        {
            internal uint dicSingleton;
            internal uint m_IssuerSingleton;
            internal uint m_StructSingleton;
            internal uint m_InfoSingleton;
            internal uint _SingletonSingleton;
            internal uint m_RecordSingleton;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static uint ManageProperty(uint initsize)
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static string RegisterProperty()
        {
            return null;
        }

        /// <summary>
        /// Explicit layout places the four bytes at offsets 0 to 3 over the uint at offset 0, so
        /// writing either view changes the other. On a little-endian machine, setting
        /// m_WriterSingleton to 0x11223344 gives identifierSingleton 0x44, _QueueSingleton 0x33,
        /// mockSingleton 0x22 and propertySingleton 0x11.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        public struct RefQueueFilter
        {
            [FieldOffset(0)] internal byte identifierSingleton;
            [FieldOffset(1)] internal byte _QueueSingleton;
            [FieldOffset(2)] internal byte mockSingleton;
            [FieldOffset(3)] internal byte propertySingleton;
            [FieldOffset(0)] public uint m_WriterSingleton;

            /// <summary>
            /// A struct's static constructor runs when a static member is first accessed or an
            /// instance constructor is explicitly called; default(RefQueueFilter) alone does not
            /// trigger it.
            /// </summary>
            static RefQueueFilter()
            {
                AdapterInfoModel.RunMapper();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public bool PrintMapper()
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public bool TestMapper()
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public UserResourceShareMode OrderMapper()
            {
                return default(UserResourceShareMode);
            }
            /// <summary>
            /// The getter returns default(UserResourceShareMode) and reads none of the overlaid
            /// byte or uint fields.
            /// </summary>
            public UserResourceShareMode Settings
            {
                [MethodImpl(MethodImplOptions.NoInlining)]
                get
                {
                    return default(UserResourceShareMode);
                }
            }
        }
    }
}
