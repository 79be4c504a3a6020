/*
 * A WPF Window that implements INotifyPropertyChanged so XAML bindings can watch it;
 * OnPropertyChanged is the overridable hook for raising PropertyChanged. The constructor takes an
 * int and loads the XAML content. The window keeps int fields, a string, and DispatcherTimer and
 * Button slots, with handlers for click events, a plain EventArgs event and a CancelEventArgs
 * event whose handler can veto by setting Cancel.
 */
using System;
using System.Windows;


namespace DocuFreezer.Items
{
    /// <summary>
    /// Interaction logic for Setter.xaml
    /// </summary>
    public partial class Setter : System.Windows.Window, System.ComponentModel.INotifyPropertyChanged
    {
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string instance)
        {

        }

        int _Val;
        int m_Attr;
        int m_Registry;
        string m_Printer = null;
        /// <summary>
        /// A DispatcherTimer raises Tick on the UI thread, so its handler may update controls
        /// directly. This field starts as null.
        /// </summary>
        System.Windows.Threading.DispatcherTimer _Proccesor = null;

        public Setter(int itemstart)
        {
            InitializeComponent();
        }


        private void DefineParser(object ident, System.Windows.RoutedEventArgs cfg)
        {
        }

        private void EnableParser(object asset, System.EventArgs pred)
        {
        }

        private System.Windows.Controls.Button _Database = null;
        private void ReadParser(object key, RoutedEventArgs cust)
        {
        }



        private void PrintParser(object res, System.Windows.RoutedEventArgs col)
        {
        }

        private void VerifyParser(object value, System.ComponentModel.CancelEventArgs pol)
        {
        }


        internal static int RateParser(int reference_X)
        {
            return 0;
        }

        bool _Service;
    }
}
