/*
 * Lets find-and-replace code work on a WPF TextBox through the IEditor interface, and supplies
 * value converters for bindings. IEditorConverter picks an adapter by control type. TextBoxAdapter
 * forwards reads and selection calls to the wrapped TextBox. The remaining two converters map a
 * search scope or a bool to an integer.
 */
using System;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Media.TextFormatting;

namespace FindReplace
{
    /// <summary>
    /// Editor adapter for TextBox.
    /// </summary>
    public class TextBoxAdapter : IEditor
    {
        TextBox te;
        public TextBoxAdapter(TextBox editor) { te = editor; }
        public string Text { get { return te.Text; } }
        public int SelectionStart { get { return te.SelectionStart; } }
        public int SelectionLength { get { return te.SelectionLength; } }
        public void BeginChange() { te.BeginChange(); }
        public void EndChange() { te.EndChange(); }
        public void Select(int start, int length) { te.Select(start, length); }

        /// <summary>
        /// Rebuilds the whole Text from the parts before and after the span, so for "hello world",
        /// Replace(6, 5, "there") yields "hello there". The values start and start + length must
        /// lie within the text, or Substring throws.
        /// </summary>
        public void Replace(int start, int length, string ReplaceWith)
        {
            te.Text = te.Text.Substring(0, start) + ReplaceWith + te.Text.Substring(start + length);
        }

    }

    /// <summary>
    /// Value converter from TextBox to IEditor.
    /// </summary>
    public class IEditorConverter : IValueConverter
    {
        object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            // Controls other than TextBox and RichTextBox yield null, which leaves the binding
            // without an editor.
            if (value is TextBox) return new TextBoxAdapter(value as TextBox);
            else if (value is RichTextBox) return new RichTextBoxAdapter(value as RichTextBox);
            else return null;
        }

        /// <summary>
        /// The converter is one-way only, since turning an editor back into a control is not
        /// supported.
        /// </summary>
        object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }
    }

    public class SearchScopeToInt : IValueConverter
    {
        object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            // Unboxes the boxed enum as its integer value, and ConvertBack unboxes the integer
            // back to SearchScope.
            return (int) value;
        }

        object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            return (FindReplaceMgr.SearchScope)value;
        }
    }

    public class BoolToInt : IValueConverter
    {
        object IValueConverter.Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {   // attempt ternary operator to make it sure compiler knows these are actually ints
            // true gives 1 and false gives 0, while a null value fails the unboxing and throws.
            return (bool)value == true ? 1 : 0;
        }

        object IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            throw new System.NotSupportedException();
        }
    }


}
