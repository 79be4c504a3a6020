/*
 * Converts a binding value for WPF. When a gate check passes and the incoming value equals true,
 * it returns the converter parameter parsed as a double. In every other case the value goes to a
 * shared callback, which ConvertBack also uses.
 */
using System;
using System.Text;
using System.Windows.Data;
using System.Globalization;

namespace System.Mappers
{
    public class Product : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Expressions.PropertyRegExpression.AwakeService(2))
            {
                Nullable<bool> result = null;
                if (object.Equals(value, true))
                {
                    result = true;
                }
                else
                {
                    // This branch only ever sets false, and a number is returned only for true, so
                    // a false result falls through to the shared callback just as a null one does.
                    if (System.Managers.ProductFactory.AwakeService(null))
                    {
                        result = false;
                    }
                }
                if (result.HasValue)
                {
                    if (result == true)
                    {
                        // The parameter must be a string holding a number. A null or non-string
                        // parameter throws, and parsing uses the thread's current culture rather
                        // than the culture argument.
                        return Double.Parse((string)parameter);
                    }
                }
            }
            return System.Root.ParametersContainer.m_FactoryCallback(value);
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return System.Root.ParametersContainer.m_FactoryCallback(value);
        }

        /// <summary>
        /// Runs AssetService once, before the type is first used.
        /// </summary>
        static Product()
        {
            Expressions.PropertyRegExpression.AssetService();
        }
    }
}
