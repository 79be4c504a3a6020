/*
 * WPF value converter whose Convert and ConvertBack both return null for any input, so a binding
 * that uses it receives null in either direction.
 */
using System.Windows.Data;

namespace DocuFreezer
{
    public class RowNumberConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, System.Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
        public object ConvertBack(object ident, System.Type cont, object temp, System.Globalization.CultureInfo task2)
        {
            return null;
        }
    }
}
