/*
 * A WPF value converter that shows the fixed string "PscRev" whatever the input is. ConvertBack
 * strips each literal "PscRev*" from the edited string.
 */
using System;
using System.Text;
using System.Windows.Data;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Stubs
{
    public class MerchantWrapper : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object item, Type selection, object comp, System.Globalization.CultureInfo token2) {
            return "PscRev";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object info, Type result, object role, System.Globalization.CultureInfo param2) {
            // String.Replace matches the asterisk as a plain character, not a pattern. A
            // non-string value makes the cast throw.
            return ((string)info).Replace("PscRev*", "");
        }
		
		static MerchantWrapper() {
			DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
