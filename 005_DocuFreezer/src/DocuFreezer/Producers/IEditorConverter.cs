/*
 * Converts a bound TextBox or RichTextBox into the matching IEditor adapter, so one editing
 * interface serves both controls. Any other value converts to null. Converting back always throws
 * NotSupportedException, so the converter works in one direction only.
 */
namespace DocuFreezer.Producers {
    using System;
    using System.Windows.Data;
    using System.Windows.Controls;
    using DocuFreezer.Database;
    using System.Globalization;
    
    public class IEditorConverter : System.Windows.Data.IValueConverter {
        
        object System.Windows.Data.IValueConverter.Convert(object def, System.Type selection, object cont, System.Globalization.CultureInfo key3) {
            if (def is TextBox) {
                return new TextBoxAdapter(def as TextBox);
            }
            if (def is RichTextBox) {
                return new RichTextBoxAdapter(def as RichTextBox);
            }
            return null;
        }
        
        object System.Windows.Data.IValueConverter.ConvertBack(object config, System.Type diff, object ident, System.Globalization.CultureInfo map0) {
            System.NotSupportedException exc;
            exc = new System.NotSupportedException();
            throw exc;
        }
    }
}
