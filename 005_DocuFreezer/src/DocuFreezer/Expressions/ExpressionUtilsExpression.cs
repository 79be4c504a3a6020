/*
 * ValueWrapper subclass that replaces the install hook and the user-agent lookup with fixed
 * results: default(RC) and null. SetPublisher returns default(RC) as well. The static constructor
 * calls CandidateParser.InitMock before first use.
 */
using DocuFreezer.Configurations;
using DocuFreezer.Containers;
using Utils;
using System.Runtime.CompilerServices;

#pragma warning disable
namespace DocuFreezer.Expressions
{
    public class ExpressionUtilsExpression : ValueWrapper
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public override RC OnInstallImpl(AppLogger task, bool excludevisitor, bool canrole, string col2, UserResourceShareMode first3, UserResourceShareMode pol4, bool checkpred5)
        {
            return default;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override string GetUserAgent()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RC SetPublisher()
        {
            return default;
        }
        static ExpressionUtilsExpression()
        {
            CandidateParser.InitMock();
        }
    }
}
