using Utils.Localization;

namespace DocuFreezer.Descriptors
{
    /// <summary>
    /// The summary after a run with failed files, as the main window shows it: the counts, a field to
    /// send an error report, and whether the converted items are removed from the list.
    /// </summary>
    public partial class ErrorReportDialog
    {
        /// <summary>Files converted.</summary>
        public int convertedCount;

        /// <summary>Files that failed.</summary>
        public int failedCount
        {
            get { return failed; }
            set { failed = value; }
        }

        /// <summary>Shows the summary; true when "Remove converted items" is ticked.</summary>
        public bool? ShowSummary()
        {
            Text1_txt.Text = string.Format(T._("{0} file(s) converted, {1} file(s) failed.\nThe errors are shown in the list and in the log."), convertedCount, failedCount);
            Text2_txt.Text = T._("Send an error report to the support (your e-mail address):");
            noticeData.text = Text1_txt.Text;
            ShowDialog();
            return RemoveConvertedItems_cbx.IsChecked;
        }

        /// <summary>Shows a notice (its text) in this window.</summary>
        private void ShowNotice(ResItem item)
        {
            Text1_txt.Text = item.Text;
            ShowDialog();
        }
    }
}
