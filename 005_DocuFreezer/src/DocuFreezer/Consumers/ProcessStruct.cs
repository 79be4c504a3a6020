/*
 * Holds application settings derived from Utils.AppSettings whose members answer with fixed
 * values: every bool method on ProcessStruct returns true, OrderMock and MoveMock return null, and
 * the rest have empty bodies. A private nested ParamsInfo supplies two item predicates through one
 * shared static instance: one matches a single exact name and the other accepts everything.
 */
namespace DocuFreezer.Consumers
{
    public class ProcessStruct : Utils.AppSettings
    {
        private readonly System.States.ValueIssuerState m_MappingStruct = new System.States.ValueIssuerState();
        private static class ExceptionInfo {
            public static System.Func<string, string> productInfo;
        }

        /// <summary>
        /// The forcespec argument is accepted but not stored or read.
        /// </summary>
        public ProcessStruct(bool forcespec)
        {
        }

        private void CollectMock(string ident)
        {
        }

        internal void ResetMock()
        {
        }

        private void CloneMock(string item)
        {
        }

        internal void ResolveMock()
        {
        }

        private bool ConnectMock()
        {
            return true;
        }

        /// <summary>
        /// The rule argument is passed by ref but is neither read nor assigned, and the result is
        /// always null, so callers must handle a null node.
        /// </summary>
        private static Utils.Controls.PrEdNode MoveMock(string groupName, Utils.Controls.PrEdNode connection, ref WriterQueueMapping rule)
        {
            return null;
        }

        private static void CalcMock(ref WriterQueueMapping setup)
        {
        }

        [System.Serializable]
        private sealed class ParamsInfo
        {
            /// <summary>
            /// Shared instance for reaching the predicates; the public constructor still allows
            /// further instances.
            /// </summary>
            public static readonly ParamsInfo _ContainerInfo = new ParamsInfo();

            public ParamsInfo()
            {
            }

            /// <summary>
            /// Matches only the exact, case-sensitive name IgnorePLv, so "ignoreplv" gives false; a
            /// null Name gives false, but a null x throws NullReferenceException.
            /// </summary>
            internal bool CheckMapper(Utils.Controls.ItemBase x) {
                return object.Equals(x.Name, "IgnorePLv");
            }
            /// <summary>
            /// Accepts every item, so as a filter it keeps all input.
            /// </summary>
            internal bool CalculateMapper(Utils.Controls.ItemBase x) {
                return true;
            }
        }
        /// <summary>
        /// The path argument is ignored and success is always reported.
        /// </summary>
        public bool Load(string from)
        {
            return true;
        }

        public bool CustomizeMock(string value)
        {
            return true;
        }
        /// <summary>
        /// Overrides the base loader and reports success without reading any source.
        /// </summary>
        public override bool Load()
        {
            return true;
        }
        public bool PrintMock()
        {
            return true;
        }

        internal void TestMock(bool isv)
        {
        }

        public ProcessStruct OrderMock()
        {
            return null;
        }
        public void InvokeMock(System.States.WatcherIssuerState init)
        {
        }
        /// <summary>
        /// Overrides the base saver and reports success without writing anything.
        /// </summary>
        public override bool Save()
        {
            return true;
        }

        private void ViewMock(string i)
        {
        }

        public static void ReflectMock(in Utils.IniFile from, Utils.Controls.PrEdNode cont)
        {
        }

        /// <summary>
        /// A struct, so MoveMock and CalcMock take it by ref to let changes reach the caller's
        /// copy.
        /// </summary>
        private struct WriterQueueMapping
        {
            public Utils.Controls.PropertyItemList refInfo;
        }
    }
}
