/*
 * Binding converter between a FindReplaceMgr.SearchScope value and an int. Convert casts the bound
 * value to int, and ConvertBack casts the int back to the enum.
 */
namespace DocuFreezer.Visitors {

    using System;
    using System.Windows.Data;
    using DocuFreezer.Configurations;
    using System.Globalization;

    public class SearchScopeToInt : System.Windows.Data.IValueConverter {

        object System.Windows.Data.IValueConverter.Convert(object def, System.Type vis, object cont, System.Globalization.CultureInfo last3) {
            return (int)def;
        }
        
        object System.Windows.Data.IValueConverter.ConvertBack(object info, System.Type vis, object definition, System.Globalization.CultureInfo setup) {
            return (DocuFreezer.Visitors.FindReplaceMgr.SearchScope)info;
        }
    }
}
