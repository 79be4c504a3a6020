/*
 * Keeps the NoticeData passed at construction and wires button handlers that either do nothing or
 * check thread access on the WebBrowser. PatchUtils stores IncludeUtils's result in
 * m_ConfigWrapper and returns null on both branches.
 */
using DocuFreezer.Polices;
using System.Windows;
using System.Windows.Controls;

namespace DocuFreezer.Configurations
{
    public partial class CallbackParserConfig : Window
    {
        private NoticeData m_ErrorWrapper;
        private bool m_ConfigWrapper;

        static CallbackParserConfig()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        /// <summary>
        /// Keeps the passed consumer as the NoticeData reference; the WebBrowser is only built by
        /// InitializeComponent afterwards.
        /// </summary>
        public CallbackParserConfig(NoticeData first)
        {
            m_ErrorWrapper = first;
            InitializeComponent();
        }

        private void CloneUtils(object value, RoutedEventArgs vis)
        {

        }

        private void AssetUtils(object last,RoutedEventArgs ivk)
        {
            // VerifyAccess throws InvalidOperationException when it runs on a thread other than
            // the one that owns WebBrowser.
            WebBrowser.VerifyAccess();
        }

        private bool IncludeUtils()
        {
            return true;
        }

        private string PatchUtils(NoticeData asset)
        {
            // IncludeUtils returns true, so m_ConfigWrapper is set to true here and the early
            // return below is not taken.
            m_ConfigWrapper = IncludeUtils();
            if (m_ConfigWrapper == false)
            {
                return null;
            }

            return null;
        }

    }

}
