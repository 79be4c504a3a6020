/*
 * Declares two interfaces with no implementation here: one exposes read-only text, an in-place
 * text replacement and a set of manager lifecycle calls, and the other returns an object of its
 * own type.
 */
namespace DocuFreezer.Bridges
{
    public interface AdvisorServerBridge
    {
        string Text { get; }
        int DestroyManager();
        int InstantiateManager();
        void LoginManager(int idx_task, int tokenmax);
        void Replace(int start, int length, string ReplaceWith);

        void ComputeManager();

        void ConnectManager();
    }

    public interface MockServerBridge
    {
        MockServerBridge ShowAsWizardPage();
    }
}
