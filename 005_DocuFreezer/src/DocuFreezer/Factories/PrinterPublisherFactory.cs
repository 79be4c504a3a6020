/*
 * A WPF dialog built around one ContainerListenerInstance. The constructor loads the XAML content,
 * then stores the passed item in m_Field and the appendresult flag in definition for the window's
 * handlers to read. FlushParser returns true.
 */
using System.Windows;

namespace DocuFreezer.Factories
{
    /// <summary>
    /// Interaction logic for PrinterPublisherFactory.xaml
    /// </summary>
    public partial class PrinterPublisherFactory
    {
        Instances.ContainerListenerInstance m_Field;
        DocuFreezer.Polices.NoticeData _Specification;

        public PrinterPublisherFactory(Instances.ContainerListenerInstance v, bool appendresult)
        {
            InitializeComponent();

            m_Field = v;

            // definition is initialized to false where it is declared, but the constructor always
            // overwrites it with the caller's value.
            definition = appendresult;
        }

        private void CompareParser(object param, System.Windows.RoutedEventArgs token)
        {
        }

        private void RegisterParser(object config, System.Windows.RoutedEventArgs second)
        {
        }

        private void ChangeParser(object last, System.Windows.RoutedEventArgs result)
        {
        }

        private void SortParser(object task, System.Windows.RoutedEventArgs counter)
        {
        }


        private bool definition = false;

        private bool FlushParser()
        {
            return true;
        }



        private void SetParser()
        {
        }
    }
}
