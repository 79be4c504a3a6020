/*
 * Maps a bool binding value to WPF Visibility: true hides the element while keeping its layout
 * space, and false shows it.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace DocuFreezer.Dictionaries
{
    public class CreatorValueDic : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null or non-bool value throws on this cast.
            if ((bool)value)
                return Visibility.Hidden;
            return Visibility.Visible;
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
