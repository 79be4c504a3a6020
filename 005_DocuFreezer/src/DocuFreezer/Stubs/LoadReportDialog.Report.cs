/*
 * Builds the text of the report after a load from the counters. The first line, with tried and
 * added counts, is always written; each kind of problem then adds its own paragraph only when its
 * count is above zero, listing files, extensions or reasons. The text is stored for ShowReport and
 * also put into Text_txt.
 */
using System.Linq;
using System.Text;
using DocuFreezer.Expressions;
using Utils.Localization;

namespace DocuFreezer.Stubs
{
    /// <summary>
    /// The report after loading files: how many files were tried
    /// and added, and which were not added and why.
    /// </summary>
    public partial class LoadReportDialog
    {
        /// <summary>
        /// Chaining to this() runs InitializeComponent first, so Text_txt exists before it is
        /// filled.
        /// </summary>
        public LoadReportDialog(MainWindow.LoadCounters counters) : this()
        {
            // Called before any counter or list is read for the report.
            counters.PrepareReport();
            var text = new StringBuilder();
            text.AppendFormat(T._("{0} file(s) tried, {1} file(s) added to the list."), counters.attempted, counters.added).Append('\n');
            if (counters.notFound > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) not found:"), counters.notFound).Append('\n')
                    .Append(string.Join("\n", counters.notFoundFiles)).Append('\n');
            if (counters.notDocuments > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) are not documents ({1}):"), counters.notDocuments, string.Join(", ", counters.notDocumentExts)).Append('\n')
                    .Append(string.Join("\n", counters.notDocumentFiles)).Append('\n');
            if (counters.unsupported > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) can't be converted: {1}"), counters.unsupported,
                    string.Join(", ", counters.unsupportedExts.Select(x => x.Item2 == Utils.AppId.Unknown ? x.Item1 : x.Item1 + " (" + x.Item2 + ")"))).Append('\n');
            if (counters.unsupportedArchiveItems > 0)
                text.Append('\n').AppendFormat(T._("{0} archive item(s) of unsupported types: {1}"), counters.unsupportedArchiveItems, string.Join(", ", counters.unsupportedArchiveExts)).Append('\n');
            if (counters.duplicates > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) are in the list already."), counters.duplicates).Append('\n');
            if (counters.failed > 0)
                text.Append('\n').AppendFormat(T._("{0} file(s) could not be loaded:"), counters.failed).Append('\n')
                    .Append(string.Join("\n", counters.failedFiles.Select(x => x.Item1 + ": " + x.Item2))).Append('\n');
            if (counters.ocrUpdateNeeded)
                text.Append('\n').Append(T._("Please update the OCR engine to convert these files.")).Append('\n');
            // Kept in reportText so that ShowReport can set the text again and decide whether to
            // open the window.
            reportText = text.ToString();
            Text_txt.Text = reportText;
        }
    }
}
