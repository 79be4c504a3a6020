/*
 * Multi-binding converter that formats four byte channels, given alpha, red, green, blue, as a
 * lower-case hex color string through Color.ToString. Example: 255, 255, 0, 0 gives "#ffff0000".
 * Inputs of any other count or type are not converted; the first value is passed through as is.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Media;



namespace Utils.Controls
{
    public class HexColorConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type TargetType, object parameter, CultureInfo culture)
        {
            if (values.Length == 4)
            {
                byte r, g, b, a;
                object value = values[0];
                if (value is byte)
                {
                    a = (byte)value;
                    value = values[1];
                    if (value is byte)
                    {
                        r = (byte)value;
                        value = values[2];
                        if (value is byte)
                        {
                            g = (byte)value;
                            value = values[3];
                            if (value is byte)
                            {
                                b = (byte)value;
                                return Color.FromArgb(a, r, g, b).
                                    ToString().ToLowerInvariant();
                            }
                        }
                    }
                }
            }
            // Fallback for inputs that are not four bytes: the first value is returned unchanged.
            return values[0];
        }
        public object[] ConvertBack(object value, Type[] targetTypes,
                   object parameter, CultureInfo culture)
        {
            // One-way only; converting back throws.
            throw new NotSupportedException();
        }
    }
}
