/*
 * A WPF value converter that turns a name into the message "No advisors defined for {name}".
 * ConvertBack ignores its input and always returns true.
 */
using System;
using System.Text;
using System.Windows.Data;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Filters
{
    public class CustomerAdvisorFilter : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object res, Type cfg, object proc, System.Globalization.CultureInfo v2) {
            // A non-string value makes the cast throw InvalidCastException. Null formats as an
            // empty name.
            return string.Format("No advisors defined for {0}", (string)res);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object reference, Type cont, object rule, System.Globalization.CultureInfo item2) {
            return true;
        }
		
		static CustomerAdvisorFilter() {
			DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
