/*
 * One part of EventStruct, a ServiceStruct whose install override, user agent and IncludeMock
 * return default values without reading their inputs. The nested PublisherInfo and ObjectMockStub
 * types hold further stubs, and each of the three types runs AdapterInfoModel.RunMapper in its
 * static constructor.
 */
using System;
using System.Factories;
using System.Models;
using System.Runtime.CompilerServices;
using DocuFreezer.Writers;
using Utils;

namespace System.States
{
    public partial class EventStruct : ServiceStruct
    {
        /// <summary>
        /// Every argument is ignored, and the result is always default(RC).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override RC OnInstallImpl(AppLogger info, bool validatemap, bool iscontrol, string x2,
            UserResourceShareMode cont3, UserResourceShareMode setup4, bool isinit5)
        { return default(RC); }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override string GetUserAgent()
        { return default; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC IncludeMock()
        { return default(RC); }

        static EventStruct()
        {
            AdapterInfoModel.RunMapper();
        }

        [Serializable]
        private sealed partial class PublisherInfo
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            static PublisherInfo()
            {
                // _RepositoryInfo is assigned last, after RunMapper, FindMapper and AddRule have
                // returned, so the shared instance is built only once those calls complete.
                AdapterInfoModel.RunMapper();
                AdapterInfoModel.FindMapper();

                InterpreterMapperWriter.AddRule();

                _RepositoryInfo = new PublisherInfo();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public PublisherInfo()
                : base()
            {
            }

            /// <summary>
            /// Returns default(RC) regardless of filepath or installLog.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal RC EnableMapper(string filepath, XmlLogger installLog)
            { return default(RC); }

        }

        private sealed class ObjectMockStub
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public ObjectMockStub()
                : base()
            {
            }

            /// <summary>
            /// Does nothing with ini.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal void WriteMapper(IniFile ini)
            {
            }

            static ObjectMockStub()
            {
                AdapterInfoModel.RunMapper();
            }

        }
    }
}
