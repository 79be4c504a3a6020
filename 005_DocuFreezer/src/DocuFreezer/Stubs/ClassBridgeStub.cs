/*
 * Extends AdvisorServerBridge around a TextBox. Each Manager method hides the base method with new
 * and forwards to it; LoginManager then also passes the TextBox's current text to Replace. Because
 * these members use new rather than override, they run only when called through a ClassBridgeStub
 * reference. A call through an AdvisorServerBridge reference reaches the base versions.
 */
using DocuFreezer.Instances;
using DocuFreezer.Bridges;
using System.Windows.Controls;

namespace DocuFreezer.Stubs
{
    public class ClassBridgeStub : AdvisorServerBridge
    {
        private TextBox specificationWrapper;

        static ClassBridgeStub()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        public ClassBridgeStub(TextBox spec)
        {
            this.specificationWrapper = spec;
        }

        public string Text
        {
            get
            {
                // Reads the TextBox on every access, so the result reflects edits made after
                // construction.
                return this.specificationWrapper.Text;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new int DestroyManager()
        {
            int dll = base.DestroyManager();

            // A nonzero base result is returned as is and zero returns 0, so the result always
            // equals the base's.
            if (dll != 0)
            {
                return dll;
            }

            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new int InstantiateManager()
        {
            int cc_Media = base.InstantiateManager();
            if (cc_Media != 0)
                return cc_Media;

            return 0;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new void ComputeManager()
        {
            base.ComputeManager();

        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new void ConnectManager()
        {
            base.ConnectManager();

        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new void LoginManager(int no__instance, int insert_VISAt)
        {
            base.LoginManager(no__instance, insert_VISAt);

            // The length is the end minus the start. For example, 4 and 10 replace 6 characters
            // starting at 4.
            Replace(no__instance, insert_VISAt - no__instance, specificationWrapper.Text);

        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public new void Replace(int start, int length, string ReplaceWith)
        {

        }
    }
}
