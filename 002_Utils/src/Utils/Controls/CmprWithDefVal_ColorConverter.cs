/*
 * Multi-binding converter that compares a color built from four byte channels with a default color
 * and returns a font weight. Matching colors give FontWeights.Normal and differing colors give
 * Bold.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Globalization;



namespace Utils.Controls
{
    public class CmprWithDefVal_ColorConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type TargetType, object parameter, CultureInfo culture)
        {
            // Expected order is red, green, blue, alpha, then the default Color. Any other count
            // or any wrong type falls through to Normal.
            if (values.Length == 5)
            {
                byte r, g, b, a;
                Color DefaultColor;
                object value = values[0];
                if (value is byte)
                {
                    r = (byte)value;
                    value = values[1];
                    if (value is byte)
                    {
                        g = (byte)value;
                        value = values[2];
                        if (value is byte)
                        {
                            b = (byte)value;
                            value = values[3];
                            if (value is byte)
                            {
                                a = (byte)value;
                                value = values[4];
                                if (value is Color)
                                {
                                    DefaultColor = (Color)value;
                                    // The inputs arrive as r, g, b, a but FromArgb takes alpha
                                    // first. Example: values 255, 0, 0, 255 with a default of
                                    // opaque red rebuild the same color, so the result is Normal.
                                    return (Color.FromArgb(a, r, g, b) == DefaultColor) ? FontWeights.Normal : FontWeights.Bold;
                                }
                            }
                        }
                    }
                }
            }
            return FontWeights.Normal;
        }
        public object[] ConvertBack(object value, Type[] targetTypes,
               object parameter, CultureInfo culture)
        {
            // Only one-way bindings are supported; writing back from the target throws.
            throw new NotSupportedException();
        }
    }
}
