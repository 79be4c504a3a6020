/*
 * Turns a list of string pairs into one display line for a WPF multi-binding, and colours the
 * TextBlock passed as the second binding value: black for a filled list, grey for the placeholder
 * text. Only one-way conversion is supported; ConvertBack throws.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;
using System.Windows.Data;
using System.Windows.Controls;
using System.Windows.Media.Effects;
using System.Windows.Automation;
using System.Windows.Documents;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using System.Xml.Serialization;
using Utils.Localization;
using System.Windows.Automation.Peers;

namespace Utils.Controls
{
    #region SLMWC_Converter
    [ValueConversion(typeof(System.Collections.Generic.List<Tuple<string, string>>), typeof(System.String))]
    public class SLMWC_Converter : IMultiValueConverter
    {
        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Requires exactly two values, the second being the target TextBlock; otherwise
            // UnsetValue tells WPF that no value was produced, so the property falls back to its
            // default.
            if (values.Length == 2 && values[1] is TextBlock)
            {
                var tb = (TextBlock)values[1];
                var list = values[0] as System.Collections.Generic.List<Tuple<string, string>>;
                if (list != null && !list.IsEmpty())
                {
                    var sb = new StringBuilder();
                    foreach (var item in list)
                    {
                        // Items that are not the same instance as the first get a leading
                        // separator, e.g. [(a,1),(b,2)] gives "a (1), b (2)".
                        if (item != list.First())
                        {
                            sb.Append(", ");
                        }
                        sb.Append(item.Item1 + " (" + item.Item2 + ")");
                    }
                    tb.Foreground = Brushes.Black;
                    return sb.ToString();
                }
                else
                {
                    tb.Foreground = Brushes.Gray;
                    return T._("List is empty...", "");
                }
            }
            
            return DependencyProperty.UnsetValue;
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
    #endregion
}
