/*
 * Defines an abstract annotation type, derived from InstallInfo, whose members do no work: each
 * returns a fixed value (default, true, 0 or null), sets out parameters to default and ignores its
 * arguments. Its static constructor calls PropertyRegExpression.AssetService once before the type
 * is first used. The nested MappingCallbackDispatcher does the same for its own type.
 */
using Utils;

namespace tiff.Annotations {
    public abstract partial class GetterCandidateAnnotation : InstallInfo {
        /// <summary>
        /// Runs once per type, before the first instance or static member is used.
        /// </summary>
        static GetterCandidateAnnotation() {
            global::System.Expressions.PropertyRegExpression.AssetService();
        }
        #region Reg
        /// <summary>
        /// Reads no state; CheckReg below likewise discards its argument.
        /// </summary>
        internal UserResourceShareMode VisitReg() {
            return default;
        }
        internal void CheckReg(UserResourceShareMode reference) {
        }
        internal UserResourceShareMode CollectReg() {
            return default;
        }
        internal void ConnectReg(UserResourceShareMode init) {
        }
        /// <summary>
        /// These checks return true whatever the object's state.
        /// </summary>
        internal bool QueryReg() {
            return true;
        }
        internal bool RunReg() {
            return true;
        }
        internal bool PrepareReg() {
            return true;
        }
        internal bool NewReg() {
            return true;
        }
        internal bool PublishReg() {
            return true;
        }
        /// <summary>
        /// These int queries return 0 whatever the object's state.
        /// </summary>
        public int IncludeReg() {
            return 0;
        }
        public int FindReg() {
            return 0;
        }
        public bool InvokeReg() {
            return true;
        }
        public int SetReg() {
            return 0;
        }
        protected void FillReg(int task_counter) {
        }
        /// <summary>
        /// All six parameters are ignored and the default RC is returned.
        /// </summary>
        public global::Utils.RC ExcludeReg(bool isvalue, bool injectvis, string state, UserResourceShareMode map2, UserResourceShareMode token3, bool compareselection4) {
            return default;
        }
        public virtual RC VisitComparator(AppLogger init, bool ispred, bool haveutil, string res2, UserResourceShareMode ivk3, UserResourceShareMode otherMode, bool isivk5) {
            return default;
        }
        /// <summary>
        /// third must be assigned before returning, so it is set to null.
        /// </summary>
        protected virtual bool CheckComparator(MappingCallbackDispatcher item, XmlLogger counter, out string third) {
            third = default;
            return true;
        }
        /// <summary>
        /// Leaves res and pol untouched, so saving adds nothing for this type.
        /// </summary>
        public override void OnSave_InstallInfoData(ref InstallInfoData res, IniFile pol) {
        }
        public virtual void CollectComparator(string first, string visitor) {
        }
        public global::Utils.RC GetReg(out string item) {
            item = default;
            return default;
        }
        private void PushReg(ref global::tiff.Annotations.GetterCandidateAnnotation.StatusDispatcherConfig first) {
        }
        /// <summary>
        /// Returns null, so any caller must handle a null string.
        /// </summary>
        private string StartReg() {
            return null;
        }
        #endregion
        #region NestedTypes
        public class MappingCallbackDispatcher : AppSettings {
            /// <summary>
            /// Triggers AssetService separately, on first use of the nested type.
            /// </summary>
            static MappingCallbackDispatcher() {
                global::System.Expressions.PropertyRegExpression.AssetService();
            }
            /// <summary>
            /// Both arguments are discarded.
            /// </summary>
            public MappingCallbackDispatcher(bool writei, string counter) {
            }
        }
        #endregion
    }
}
