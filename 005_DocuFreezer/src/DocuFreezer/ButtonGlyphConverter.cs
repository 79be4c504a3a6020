/*
 * Provides a WPF IValueConverter for bindings, together with two families of static brushes.
 * Convert and ConvertBack return null for any value, target type, parameter or culture, so a
 * binding that uses this converter gets null in both directions. Static initialization builds the
 * six brushes and then makes three helper calls.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using System.Windows;
using Utils;
using System.Runtime.CompilerServices;
using System.Models;
using System.Windows.Media;
using System.Windows.Controls;
using DocuFreezer.Writers;
using System.Windows.Controls.Primitives;

namespace DocuFreezer
{
    public class ButtonGlyphConverter : IValueConverter
    {
        #region IValueConverter Members
        /// <summary>
        /// Orange-amber family: red goes from 243 up to 255 and then stays there, while green rises
        /// by 16 at each step, giving 243,159,0, then 255,175,0, then 255,191,0.
        /// </summary>
        static readonly SolidColorBrush brush1 = new SolidColorBrush(Color.FromRgb (243,159,0));
        static readonly SolidColorBrush brush2 = new SolidColorBrush(Color.FromRgb(255, 175, 0));
        static readonly SolidColorBrush brush3 = new SolidColorBrush(Color.FromRgb(255,191,0));

        /// <summary>
        /// Green family: each step adds 16 to every channel, so 13,165,126 becomes 29,181,142 and
        /// then 45,197,158.
        /// </summary>
        static readonly SolidColorBrush brush4 = new SolidColorBrush(Color.FromRgb(13,165,126));
        static readonly SolidColorBrush brush5 = new SolidColorBrush(Color.FromRgb(29, 181, 142));
        static readonly SolidColorBrush brush6 = new SolidColorBrush(Color.FromRgb(45, 197, 158));

        /// <summary>
        /// Static field initializers run before this body, so all six brushes exist before
        /// RunMapper, FindMapper and AddRule run, in that order, once per application domain.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static ButtonGlyphConverter()
        {
            AdapterInfoModel.RunMapper();
            AdapterInfoModel.FindMapper();
            InterpreterMapperWriter.AddRule();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ButtonGlyphConverter()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public object ConvertBack(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            return null;
        }
        #endregion
    }
}
