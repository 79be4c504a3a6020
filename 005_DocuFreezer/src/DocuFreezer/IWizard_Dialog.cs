/*
 * Declares one member, ShowAsWizardPage, whose result is itself an IWizard_Dialog.
 */
namespace DocuFreezer
{
    public interface IWizard_Dialog
    {
        IWizard_Dialog ShowAsWizardPage();
    }
}
