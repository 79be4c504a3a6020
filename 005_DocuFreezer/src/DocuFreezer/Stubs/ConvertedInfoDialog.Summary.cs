using System;
using DocuFreezer.Expressions;
using Utils.Localization;

namespace DocuFreezer.Stubs
{
    /// <summary>
    /// The summary after a run without failures: the count and time, a button that opens the output
    /// folder, and whether the converted items are removed from the list.
    /// </summary>
    public partial class ConvertedInfoDialog
    {
        /// <summary>Files converted.</summary>
        public int convertedCount
        {
            get { return converted; }
            set { converted = value; }
        }

        /// <summary>Time the run took.</summary>
        public TimeSpan elapsedTime
        {
            get { return elapsed; }
            set { elapsed = value; }
        }

        /// <summary>Shows the summary; true when "Remove converted items" is ticked.</summary>
        public bool? ShowSummary()
        {
            int count = converted;
            TimeSpan time = elapsed;
            noticeData.outFolder = (Owner as MainWindow)?.OutFolder ?? "";
            Text_txt.Text = string.Format(T._("{0} file(s) successfully converted in {1:hh\\:mm\\:ss}."), count, time);
            noticeData.text = Text_txt.Text;
            ShowDialog();
            return RemoveConvertedItems_cbx.IsChecked;
        }

        /// <summary>Shows a notice (its text) in this window.</summary>
        private void ShowNotice(ResItem item)
        {
            Text_txt.Text = item.Text;
            ShowDialog();
        }
    }
}
