/*
 * Overrides RevertConfiguration from RegMockStub to report success for any input without acting.
 */
namespace System.States
{
    internal class MapIssuerState : DocuFreezer.Stubs.RegMockStub
    {
        public override bool RevertConfiguration(string first)
        {
            return true;
        }
    }
}
