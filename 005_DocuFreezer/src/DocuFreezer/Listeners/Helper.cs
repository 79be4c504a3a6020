/*
 * Shows the window modally and returns provider only when the window was closed with DialogResult
 * true; otherwise it returns null.
 */
using System.Windows;
using DocuFreezer.Bridges;

namespace DocuFreezer.Listeners
{
    public partial class Helper : Window, MockServerBridge
    {
        public MockServerBridge ShowAsWizardPage()
        {
            if (provider == null)
                return null;

            if ((bool)ShowDialog())
            {
                return provider;
            }

            return null;
        }
    }
}
