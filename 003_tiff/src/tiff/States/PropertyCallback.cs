/*
 * Defines a callback derived from ObjectCallback whose static constructor calls
 * PropertyRegExpression.AssetService. Its methods do no work, and each bool method returns true.
 */
using Utils;

namespace tiff.States {
    public class PropertyCallback : System.Dispatcher.ObjectCallback {
        static PropertyCallback() {
            System.Expressions.PropertyRegExpression.AssetService();
        }
        #region Reg
        public bool EnableReg(bool isv) {
            return true;
        }
        private void PatchReg(bool isconfig) {
        }
        internal bool ConcatReg() {
            return true;
        }
        private void FlushReg() {
        }
        private void InterruptReg(SyncResultCode v) {
        }
        private bool ListReg() {
            return true;
        }
        /// <summary>
        /// Accepts any value, including null, and reports true.
        /// </summary>
        public override bool StartComparator(string value) {
            return true;
        }
        private void CustomizeReg() {
        }
        #endregion
    }
}
