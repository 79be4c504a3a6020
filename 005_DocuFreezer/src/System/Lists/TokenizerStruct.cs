/*
 * WPF value converter whose Convert and ConvertBack both return null for any input, so a binding
 * that uses it receives null in either direction.
 */
using System;
using System.Windows.Data;

namespace System.Lists
{
    public class TokenizerStruct : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        public object ConvertBack(object reference, Type map, object util, System.Globalization.CultureInfo init2)
        {
            return null;
        }
    }
}
