/*
 * Abstract partial base, built on InstallInfo, for install-time server settings. Every member
 * shown here returns a fixed value and ignores its arguments: true for the checks, 0 for the
 * counts, null for strings, and the type's default for RC and UserResourceShareMode results. Out
 * parameters are set to null and ref parameters are left as passed. The static constructor calls
 * CandidateParser.InitMock before the type is first used.
 */
using DocuFreezer.Containers;
using Microsoft.Win32;
using Utils;
using System.Runtime.CompilerServices;

#pragma warning disable

namespace DocuFreezer.Configurations
{
    public abstract partial class ValueWrapper : InstallInfo
    {
        #region Methods
        /// <summary>
        /// Both RegisterServer and FlushServer give default(UserResourceShareMode), so nothing
        /// distinguishes a registered mode from a flushed one.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal UserResourceShareMode RegisterServer()
        {
            return default;
        }

        /// <summary>
        /// ChangeServer and SetServer discard the mode they receive; a later RegisterServer still
        /// returns the default.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void ChangeServer(UserResourceShareMode init)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal UserResourceShareMode FlushServer()
        {
            return default;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void SetServer(UserResourceShareMode reference)
        {
        }

        /// <summary>
        /// CheckServer, ValidateServer, StartServer, ConcatServer and PopServer return true
        /// whatever the object's state.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool CheckServer()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool ValidateServer()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool StartServer()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool ConcatServer()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool PopServer()
        {
            return true;
        }

        /// <summary>
        /// ListServer, ManageServer and PostServer each return 0, so callers that size buffers or
        /// loops from them get an empty count.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int ListServer()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int ManageServer()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CustomizeServer()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int PostServer()
        {
            return 0;
        }

        /// <summary>
        /// mean_v is never read, and the call has no effect.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected void InterruptServer(int mean_v) { }

        /// <summary>
        /// All six arguments are ignored, and the result is default(RC) for any combination of
        /// flags and modes.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC WriteServer(bool excluderes, bool canselection, string state, UserResourceShareMode reference2, UserResourceShareMode init3, bool islast4) {
            return default;
        }

        /// <summary>
        /// Virtual install hook that returns default(RC) here; ExpressionUtilsExpression overrides
        /// it with the same result.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual RC OnInstallImpl(AppLogger task, bool deletecust, bool explicitserv, string vis2, UserResourceShareMode spec3, UserResourceShareMode task4, bool iscfg5)
        {
            return default;
        }

        /// <summary>
        /// dic is set to null and true is returned, so an override must set dic itself on every
        /// path.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected virtual bool AssetBridge(ProxyBridgeStub task, XmlLogger reg, out string dic)
        {
            dic = null;
            return true;
        }
        // 内部类
        public class ProxyBridgeStub : AppSettings
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            public ProxyBridgeStub(bool iskey, string visitor)
            {
                return;
            }
            static ProxyBridgeStub()
            {
                CandidateParser.InitMock();
            }
        }

        /// <summary>
        /// instance is passed by ref but left unchanged, and pol is not written to.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void OnSave_InstallInfoData(ref InstallInfoData instance, IniFile pol)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void PatchBridge(string reference, string attr) { }

        /// <summary>
        /// res comes back null next to default(RC), so a caller cannot tell a missing value from an
        /// empty one.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC ReflectServer(out string res)
        {
            res = null;
            return default;
        }

        /// <summary>
        /// def is taken by ref and not modified.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FindServer(ref ProductParserConfig def) { }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string CompareServer()
        {
            return null;
        }

        static ValueWrapper()
        {
            CandidateParser.InitMock();
        }
        #endregion
    }
}
