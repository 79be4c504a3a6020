/*
 * Displays log text in a LogViewer control. SetText only stores the text. DisplayText stores it
 * and calls Display only after some instance has run SourceInitialized and only when the text is
 * non-empty; otherwise it returns null. SourceInitialized registers the window with NoticeWindows.
 */
using DocuFreezer.Bridges;
using DocuFreezer.Instances;
using DocuFreezer.Polices;
using System.Windows;

namespace DocuFreezer.Wrappers
{
    public partial class LogViewerDialog : Window
    {
        private bool okClicked;
        /// <summary>
        /// Static, so once any log window has initialized its source, DisplayText displays in every
        /// later instance too.
        /// </summary>
        private static bool sourceInitialized = false;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static LogViewerDialog()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
            DocuFreezer.Containers.CandidateParser.MapMock();
            DocuFreezer.Instances.NoticeWindows.AssetCode();
        }

        public LogViewerDialog(string title)
        {
            InitializeComponent();
        }

        public bool? DisplayText(string text)
        {
            LogViewer.LogText = text;

            // Before any window's SourceInitialized has run, DisplayText still stores the text but
            // returns null without displaying it.
            if (!sourceInitialized ||
                text == "")
            {
                return null;
            }

            return LogViewer.Display(true);
        }

        public void SetText(string text)
        {
            LogViewer.LogText = text;
        }

        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            okClicked = true;
        }

        private void Window_SourceInitialized(object sender, System.EventArgs e)
        {
            Instances.NoticeWindows.RegisterLogViewer(this);

            sourceInitialized = true;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // WPF raises SourceInitialized before Loaded, so text stored earlier by SetText or
            // DisplayText is replaced here by the shared NoticeData text.
            this.LogViewer.LogText = NoticeWindows.GetData().text;
        }
    }

}
