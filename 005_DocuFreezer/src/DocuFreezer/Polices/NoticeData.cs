using System.Windows;

namespace DocuFreezer.Polices
{
    /// <summary>
    /// The text that the program's notice windows show, shared by them
    /// (NoticeWindows.GetData()): the log viewer fills its view from
    /// text when it loads, the summaries keep their text and the output folder here.
    /// </summary>
    public class NoticeData
    {
        /// <summary>Marker of the first notice shown after the start ("123", then "234").</summary>
        public static string firstNoticeMarker = "123";

        /// <summary>The text shown (log, error details, summary).</summary>
        public string text = "";

        /// <summary>The output folder the success summary opens.</summary>
        public string outFolder = "";

        public int m_CounterWrapper_Error;
        public int m_RunnerWrapper;

        /// <summary>"True" or "False": whether a debugger was attached when the program started.</summary>
        public string debuggerAttached = System.Diagnostics.Debugger.IsAttached.ToString();

        public object output_no_VISWrapper;

        /// <summary>The log viewer window that is open, if any.</summary>
        public Window logViewer;
    }
}
