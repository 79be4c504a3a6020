/*
 * Implements a value converter that ignores the bound value in both directions. Convert and
 * ConvertBack each return the converter parameter parsed as a double. Each first calls a gate
 * check, but both branches do the same thing.
 */
using System;
using System.Text;
using System.Windows.Data;
using System.Globalization;

namespace tiff.Identifiers
{
    public class Watcher : IValueConverter
    {
        object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            if (System.Expressions.PropertyRegExpression.AwakeService(860))
            {
                // The parameter must be a numeric string. A null, non-string or unparsable
                // parameter throws instead of producing a value.
                return Double.Parse((string)parameter);
            }
            else
            {
                return Double.Parse((string)parameter);
            }
        }

        object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            if (System.Expressions.PropertyRegExpression.AwakeService(862))
            {
                return Double.Parse((string)parameter);
            }
            else
            {
                return Double.Parse((string)parameter);
            }
        }

        static Watcher()
        {
            System.Expressions.PropertyRegExpression.AssetService();
        }
    }
}
