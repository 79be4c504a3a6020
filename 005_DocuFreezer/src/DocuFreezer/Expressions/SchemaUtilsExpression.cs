/*
 * A WPF value converter that yields true for null, false for anything that is not a
 * ProcessApplication, and for a ProcessApplication true only when its CradleToken is null.
 * ConvertBack returns its input unchanged.
 */
using System;
using System.Windows.Data;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Expressions
{
    public class SchemaUtilsExpression : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object item, Type col, object helper, System.Globalization.CultureInfo attr2) {
            if (item != null) {
                var v = (item as DocuFreezer.Applications.ProcessApplication);
                if (v == null) {
                    return false;
                }

                DocuFreezer.Applications.ProcessApplication context = v;
                // Example: a ProcessApplication whose CradleToken is set converts to false.
                return (context.CradleToken == null);
            }
            // Null input is treated the same as an application with no token.
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object task, Type visitor, object dir, System.Globalization.CultureInfo caller2) {
            return task;
        }
        
        static SchemaUtilsExpression() {
			DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
