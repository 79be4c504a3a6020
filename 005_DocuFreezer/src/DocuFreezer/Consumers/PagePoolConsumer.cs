/*
 * The constructor calls GetParser with false and does not show anything. The public methods return
 * fixed results: ConcatParser and CheckParser give true, and CountParser gives null. The class
 * keeps a NoticeData reference and string and flag fields, each starting as null or false.
 */
using System.Windows;

namespace DocuFreezer.Consumers
{
    /// <summary>
    /// Interaction logic for PagePoolConsumer.xaml
    /// </summary>
    public partial class PagePoolConsumer
    {

        Polices.NoticeData m_Policy = null;

        public string CountParser()
        {
            return null;
        }

        public void StartParser(string res)
        {
        }

        public bool ConcatParser()
        {
            return true;
        }

        private string merchant = null;
        bool m_Comparator = false;

        private void GetParser(bool isinstance)
        {
        }

        public PagePoolConsumer()
        {
            GetParser(false);
        }


        private void StopParser(object task, RoutedEventArgs visitor)
        {
        }

        public bool? CheckParser()
        {
            return true;
        }

        private void QueryParser(object setup, RoutedEventArgs token)
        {
        }

        private void ValidateParser(object instance, RoutedEventArgs counter)
        {
        }

        bool _Page;
    }
}
