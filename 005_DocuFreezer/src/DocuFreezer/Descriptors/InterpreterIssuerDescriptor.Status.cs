using Utils.Localization;

namespace DocuFreezer.Descriptors
{
    /// <summary>
    /// The summary after a run with failed files, under the names Status calls it by
    /// (PolicyService): the counts, a field to send an error report, and whether the converted
    /// items are removed from the list.
    /// </summary>
    public partial class InterpreterIssuerDescriptor
    {
        /// <summary>Files converted.</summary>
        public int parserService;

        /// <summary>Files that failed.</summary>
        public int databaseService
        {
            get { return m_ProductWrapper; }
            set { m_ProductWrapper = value; }
        }

        /// <summary>Shows the summary; true when "Remove converted items" is ticked.</summary>
        public bool? RegisterSingleton()
        {
            Text1_txt.Text = string.Format(T._("{0} file(s) converted, {1} file(s) failed.\nThe errors are shown in the list and in the log."), parserService, databaseService);
            Text2_txt.Text = T._("Send an error report to the support (your e-mail address):");
            callbackWrapper.m_TemplateWrapper = Text1_txt.Text;
            ShowDialog();
            return RemoveConvertedItems_cbx.IsChecked;
        }

        /// <summary>Shows a notice (its text) in this window.</summary>
        private void EffectUtils(ResItem item)
        {
            Text1_txt.Text = item.Text;
            ShowDialog();
        }
    }
}
