/*
 * Declares GlobalWrapper, a class of fixed-result members plus several fixed-layout structs of
 * 32-bit unsigned counters. Every method with a result returns a constant (true, zero, null or the
 * default of its return type) and never reads its arguments or the class's fields. So calls can
 * come in any order, and no state passes between them. The structs only hold data;
 * ParserPublisherDic alone adds members, and its byte fields share storage with its uint field.
 * GlobalWrapper, ParserPublisherDic and RegServerWorker each call CandidateParser.InitMock from a
 * static constructor, which the runtime runs once before that type is first used.
 */
using System.Collections.Generic;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using DocuFreezer.Containers;

namespace DocuFreezer.Configurations
{
    public partial class GlobalWrapper
    {
        /// <summary>
        /// Protected, so derived types such as TokenizerWrapper can reach it; no member of this
        /// class assigns it, so it reads as null until something does.
        /// </summary>
        protected Utils.XmlLogger m_ParamsWrapper;

        /// <summary>
        /// Readonly fields can be set only by an initializer or a constructor, and the constructor
        /// below assigns none of them, so they keep null, 0, 0 and false.
        /// </summary>
        protected readonly string m_BroadcasterWrapper;
        protected readonly int _RefWrapper;
        protected readonly int importerWrapper;
        protected readonly bool writerWrapper;
        /// <summary>
        /// Sequential layout with Pack = 1 keeps the three uints in declared order at offsets 0, 4
        /// and 8 with no padding, so the struct marshals as 12 bytes.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
        internal struct FieldStructPage
        {
            internal uint _InvocationAccount;

            internal uint m_RegAccount;

            internal uint _CollectionAccount;
        }

        /// <summary>
        /// Six uints in declared order at offsets 0 through 20, for 24 bytes in all.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
        internal struct IssuerMappingStrategy
        {
            internal uint broadcasterAccount;

            internal uint m_RefAccount;

            internal uint m_ImporterAccount;

            internal uint m_WriterAccount;

            internal uint parameterAccount;

            internal uint codeAccount;
        }

        /// <summary>
        /// Explicit layout lets the four byte fields overlay m_ExceptionAccount, so writing through
        /// one view changes what the other reads.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)]
        public struct ParserPublisherDic
        {
            /// <summary>
            /// The bytes at offsets 0 to 3 are the uint's bytes in memory order; on a little-endian
            /// machine, a uint of 0x11223344 reads here as 0x44, 0x33, 0x22 and 0x11.
            /// </summary>
            [FieldOffset(0)]
            internal byte _TokenizerAccount;

            [FieldOffset(1)]
            internal byte _ValueAccount;

            [FieldOffset(2)]
            internal byte m_ConfigurationAccount;

            [FieldOffset(3)]
            internal byte requestAccount;

            /// <summary>
            /// Starts at offset 0 like _TokenizerAccount and covers all four bytes, so the whole
            /// struct is 4 bytes long.
            /// </summary>
            [FieldOffset(0)]
            public uint m_ExceptionAccount;

            /// <summary>
            /// Returns the default of UserResourceShareMode whatever the overlaid fields hold.
            /// </summary>
            public Utils.UserResourceShareMode Settings
            {
                [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
                get
                {
                    return default(Utils.UserResourceShareMode);
                }
            }

            /// <summary>
            /// CountMock and StartMock both return true for any field values; NoInlining makes the
            /// JIT keep each one as a real call rather than folding it into the caller.
            /// </summary>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public bool CountMock()
            {
                bool startSearch = true;

                return startSearch;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public bool StartMock()
            {
                return true;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public Utils.UserResourceShareMode ConcatMock()
            {
                return default(Utils.UserResourceShareMode);
            }

            /// <summary>
            /// Runs once, before the struct's first use, and calls CandidateParser.InitMock.
            /// </summary>
            static ParserPublisherDic()
            {
                CandidateParser.InitMock();
            }
        }

        protected bool _ParameterWrapper;

        /// <summary>
        /// Starts as null rather than an empty list, so code that enumerates it has to assign it
        /// first.
        /// </summary>
        private List<string> _CodeWrapper;

        /// <summary>
        /// Always returns a null RegistryKey, so a caller must check for null before opening
        /// subkeys or reading values.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        protected Microsoft.Win32.RegistryKey AssetServer()
        {
            return (Microsoft.Win32.RegistryKey)null;
        }

        /// <summary>
        /// Private nested holder of one public string; NewMock returns true for any argument, null
        /// included, and neither reads nor sets wrapperParser.
        /// </summary>
        private sealed class RegServerWorker
        {
            public string wrapperParser;

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            public RegServerWorker()
            {
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
            internal bool NewMock(string x)
            {
                return true;
            }

            static RegServerWorker()
            {
                CandidateParser.InitMock();
            }
        }

        /// <summary>
        /// Ignores all five arguments and sets no field.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GlobalWrapper(string item, int selectioncounter, int rulePosition, bool verifyinstance2, bool skipselection3)
        {
        }

        /// <summary>
        /// Returns true through a local, with no side effect.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool DestroyInterceptor()
        {
            bool entryConst = true;

            return entryConst;
        }

        /// <summary>
        /// InstantiateInterceptor and ComputeInterceptor return the default
        /// TypeSignatureArrayDimensionFields whatever is passed, whether the optional count is left
        /// at 6 or not.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GlobalWrapper.TypeSignatureArrayDimensionFields InstantiateInterceptor(int flagsfirst = 6)
        {
            return default(GlobalWrapper.TypeSignatureArrayDimensionFields);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public GlobalWrapper.TypeSignatureArrayDimensionFields ComputeInterceptor(string asset, int minselection = 6)
        {
            return default(GlobalWrapper.TypeSignatureArrayDimensionFields);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private GlobalWrapper.TypeSignatureArrayDimensionFields ConnectInterceptor(string reference, string cont, string third)
        {
            return default(GlobalWrapper.TypeSignatureArrayDimensionFields);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string LoginInterceptor()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public virtual bool DefineManager(string res)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool InitInterceptor(string task, string caller, string state)
        {
            return true;
        }

        /// <summary>
        /// C# requires an out parameter to be assigned on every path, so ivk is set to 0 before the
        /// method reports true.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool DeleteInterceptor(string param, out uint ivk)
        {
            ivk = 0;
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string SelectInterceptor()
        {
            return null;
        }

        /// <summary>
        /// AddInterceptor returns a null array and ViewInterceptor returns a null string;
        /// ViewInterceptor also accepts a null array, so a round trip of one into the other gives
        /// null.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private byte[] AddInterceptor(string v)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string ViewInterceptor(byte[] item)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string OrderInterceptor(string param, int IDvis)
        {
            return null;
        }

        /// <summary>
        /// CancelInterceptor returns 0 for any char, and RevertInterceptor returns a zero byte for
        /// any string.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private int CancelInterceptor(char param)
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private byte RevertInterceptor(string ident)
        {
            return 0;
        }

        /// <summary>
        /// Five uints at offsets 0 to 16 with no padding, for 20 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        internal struct RulesUtilsExpression
        {
            internal uint m_RecordAccount;

            internal uint m_MethodAccount;

            internal uint m_WatcherAccount;

            internal uint _GlobalAccount;

            internal uint _ParamsAccount;
        }

        /// <summary>
        /// Private to the class but with public fields; three uints, 12 bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct StatusAccountContainer
        {
            public uint m_ClientAccount;

            public uint _IdentifierAccount;

            public uint producerAccount;
        }

        /// <summary>
        /// MoveServer and SetupServer are static, so they need no instance and return null and 0
        /// respectively.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static string MoveServer(string config)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static int SetupServer(uint param_high)
        {
            return 0;
        }

        /// <summary>
        /// Returns true for every index, 0 and uint.MaxValue included.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool CreateServer(uint indexOfident)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string ExcludeServer()
        {
            return null;
        }

        /// <summary>
        /// Returns null whatever start_spec holds.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string CollectServer(int start_spec = 6)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string PushServer(string var1)
        {
            return null;
        }

        /// <summary>
        /// Does nothing for any argument, null included.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public void ResolveServer(string param)
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool VisitServer(string ident)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public string RemoveServer()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private string RunServer()
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static string LogoutServer()
        {
            return null;
        }

        /// <summary>
        /// Static; the eighth parameter is optional and defaults to null, and the method returns
        /// null for every combination of arguments.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static string CallServer(string ident, int cust, int indexOf_temp, int instance2count, string reg3, int spec4_min, string ident5, string connection6 = null)
        {
            return null;
        }

        /// <summary>
        /// Takes the struct by reference, so it could write to the caller's variable, but it
        /// neither reads nor changes it and returns true.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private bool InvokeServer(ref RepositoryManagerManager key)
        {
            return true;
        }

        /// <summary>
        /// Auto layout lets the runtime choose the field order, and the struct holds references (a
        /// string and a GlobalWrapper), so it cannot be marshaled to native code.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        private struct RepositoryManagerManager
        {
            public string _StubAccount;

            public GlobalWrapper procAccount;

            public uint m_AlgoParser;
        }

        /// <summary>
        /// Returns 0 for every input, including 0 and uint.MaxValue.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static uint CalcServer(uint instance_Z)
        {
            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static string CloneServer()
        {
            return null;
        }

        /// <summary>
        /// The runtime runs this once, before the first instance is created or a static member is
        /// used, and it calls CandidateParser.InitMock.
        /// </summary>
        static GlobalWrapper()
        {
            CandidateParser.InitMock();
        }
    }
}
