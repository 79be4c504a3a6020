/*
 * Static helper methods that ignore every argument: the bool ones always return true and the
 * string ones always return null.
 */
using System.Runtime.CompilerServices;

namespace DocuFreezer.Instances
{
    public partial class SystemListenerInstance
    {
        /// <summary>
        /// prec defaults to 0.009 but has no effect on the result.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool VerifyInterceptor(decimal first, decimal attr, decimal prec = 0.009M) { return true; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool RateInterceptor(FilterUtilsExpression item, decimal col, decimal control, decimal prec = 0.009M) { return true; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool SearchInterceptor(FilterUtilsExpression setup, int index_vis, int third) { return true; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string PublishInterceptor(FilterUtilsExpression param) { return null; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string MapInterceptor(FilterUtilsExpression def) { return null; }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string PrepareInterceptor(FilterUtilsExpression config) { return null; }
		
		static SystemListenerInstance() {
			DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
