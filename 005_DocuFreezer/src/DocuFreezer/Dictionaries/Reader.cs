/*
 * A WPF dialog. At construction it loads its content, makes Text_txt span three grid rows and
 * calls DisableParser with Close. LogoutParser hides TryAgain_btn, shows the dialog modally and,
 * if the result is true, sets m_Serializer to Close before returning that result.
 */
using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using Utils;

namespace DocuFreezer.Dictionaries
{
    /// <summary>
    /// Interaction logic for Reader.xaml
    /// </summary>
    public partial class Reader
    { 
        public enum ActivityTypeId
        {
            Skip,
            Close
        }
        Polices.Server dic;
        string @base = null;
        private ActivityTypeId m_Serializer = ActivityTypeId.Close;

        private string AssetParser()
        { 
            return null;
        }

        public void IncludeParser(string res)
        {
        }

        string _Task = null;

        private void DisableParser(ActivityTypeId first)
        {
        }

        public string WriteParser()
        {
            return null;
        }

        public void ReflectParser(string setup)
        {
        }

        public Reader()
        {
            InitializeComponent();
            // SetRowSpan sets an attached property, so Text_txt covers three rows of its parent
            // Grid, counted from its own row.
            Grid.SetRowSpan(Text_txt, 3);

            DisableParser(ActivityTypeId.Close);
        }

        private void RunParser(object item, System.Windows.RoutedEventArgs pred)
        { 
        }

        public bool? LogoutParser()
        {
            // Collapsed removes the button from layout, unlike Hidden, so it takes up no space
            // while the dialog is open.
            TryAgain_btn.Visibility = System.Windows.Visibility.Collapsed;

            bool? res = this.ShowDialog();
            // Only an explicit true changes m_Serializer; false and null leave it as it was.
            if (res == true) m_Serializer = ActivityTypeId.Close;
            return res;
        }

        private void CallParser(object key, System.Windows.RoutedEventArgs ord)
        {
        }

        private void InvokeParser(object first, System.Windows.RoutedEventArgs second)
        {
        }

        private void CalcParser(object init, System.Windows.RoutedEventArgs token)
        {
        }

        private void CloneParser(object v, System.Windows.Controls.TextChangedEventArgs caller)
        {
        }

        private bool _Consumer = true;
    }
}
