using DocuFreezer.Bridges;
using DocuFreezer.Instances;
using DocuFreezer.Polices;
using System.Windows;

namespace DocuFreezer.Wrappers
{
    public partial class ThreadWrapper : Window
    {
        private bool _PredicateWrapper;
        /// <summary>
        /// Static, so once any log window has initialized its source, FlushUtils displays in every
        /// later instance too.
        /// </summary>
        private static bool m_TemplateWrapper = false;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static ThreadWrapper()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
            DocuFreezer.Containers.CandidateParser.MapMock();
            DocuFreezer.Instances.WorkerListenerInstance.AssetCode();
        }

        public ThreadWrapper(string init)
        {
            InitializeComponent();
        }

        public bool? FlushUtils(string info)
        {
            // The text is stored even when nothing is displayed.
            LogViewer.LogText = info;

            // Returns null without displaying until a window has been initialized, or when the
            // text is empty.
            if (!m_TemplateWrapper ||
                info == "")
            {
                return null;
            }

            return LogViewer.Display(true);
        }

        public void SetUtils(string item)
        {
            LogViewer.LogText = item;
        }

        private void StopUtils(object task, RoutedEventArgs caller)
        {
            // Only sets the flag; the window is not closed here.
            _PredicateWrapper = true;
        }

        private void CheckUtils(object last, System.EventArgs visitor)
        {
            // Registration runs at SourceInitialized, before Loaded fills the text from the shared
            // Server.
            Instances.WorkerListenerInstance.RegisterLogViewer(this);

            m_TemplateWrapper = true;
        }

        private void QueryUtils(object v, RoutedEventArgs vis)
        {
            Server serverWrapper;
            serverWrapper = WorkerListenerInstance.GetInstance();
            this.LogViewer.LogText = serverWrapper.m_TemplateWrapper;
        }
    }

}
