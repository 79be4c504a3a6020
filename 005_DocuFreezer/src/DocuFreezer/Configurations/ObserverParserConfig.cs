/*
 * A WPF dialog window. The constructor loads its XAML-defined content through InitializeComponent,
 * and ListParser shows the window modally and hands back its dialog result. The class also holds a
 * Polices.Server reference, a string token, a flag and an ItemValidationError value that starts at
 * Close.
 */
namespace DocuFreezer.Configurations
{
    /// <summary>
    /// Interaction logic for ObserverParserConfig.xaml
    /// </summary>
    public partial class ObserverParserConfig
    {
        Polices.Server _Property;

        public enum ItemValidationError
        {
            /// <summary>
            /// Close has the explicit underlying value 3, and it is also the starting value of the
            /// role field.
            /// </summary>
            Close = 3
        }

        public string AwakeParser()
        {
            return null;
        }
        public void PostParser(string value)
        {
        }

        string token = null;
        ItemValidationError role = ItemValidationError.Close;

        private void FillParser(ItemValidationError setup)
        {
        }

        public ObserverParserConfig()
        {
            InitializeComponent();
        }


        private void NewParser(object ident, System.Windows.RoutedEventArgs counter)
        {
        }

        public bool? ListParser()
        {
            // ShowDialog blocks the caller until the window closes and returns its nullable dialog
            // result unchanged, so callers should test for true rather than for non-null.
            return ShowDialog();
        }

        private void RestartParser(object instance, System.Windows.RoutedEventArgs caller)
        {
        }

        private void ManageParser(object task, System.Windows.RoutedEventArgs caller)
        {
        }

        private void UpdateParser(object spec, System.Windows.RoutedEventArgs token)
        {
        }

        private void CustomizeParser(object res, System.Windows.RoutedEventArgs caller)
        {
        }

        bool m_Test;
    }
}
