/*
 * Compares numbers using a RenameRequestTypes operator and returns the operator's symbol. The
 * decimal comparison treats values that differ by less than prec as equal before ordering them, so
 * near-equal values pass the inclusive operators and fail the strict ones. The int comparison is
 * exact.
 */
using System;

namespace DocuFreezer.Lists
{
    public partial class TokenizerService
    {
        public static bool PrepareSystem(decimal left, decimal right, decimal prec = 0.009M)
        {
            return DeleteSystem(RenameRequestTypes.Equal, left, right, prec);
        }

        public static bool DeleteSystem(RenameRequestTypes sel, decimal left, decimal right, decimal prec = 0.009M)
        {
            switch (sel)
            {
                case RenameRequestTypes.Equal: return Math.Abs(left - right) < prec;
                // With the default prec 0.009, left 1.005 and right 1.000 differ by 0.005, so More
                // gives false and MoreEquals gives true.
                case RenameRequestTypes.More: return (Math.Abs(left - right) < prec) ? false : (left > right);
                case RenameRequestTypes.MoreEquals: return (Math.Abs(left - right) < prec) ? true : (left >= right);
                case RenameRequestTypes.Less: return (Math.Abs(left - right) < prec) ? false : (left < right);
                case RenameRequestTypes.LessEquals: return (Math.Abs(left - right) < prec) ? true : (left <= right);

                // Any operator not listed makes every comparison false.
                default: return false;
            }
        }

        public static bool InvokeSystem(RenameRequestTypes sel, int left, int right)
        {
            switch (sel)
            {
                case RenameRequestTypes.Equal: return left == right;
                case RenameRequestTypes.More: return left > right;
                case RenameRequestTypes.MoreEquals: return left >= right;
                case RenameRequestTypes.Less: return left < right;
                case RenameRequestTypes.LessEquals: return left <= right;

                // Unlisted operators compare false here too.
                default: return false;
            }
        }

        public static string ReadSystem(RenameRequestTypes operation)
        {
            switch (operation)
            {
                case RenameRequestTypes.Equal: return "=";
                case RenameRequestTypes.More: return ">";
                case RenameRequestTypes.MoreEquals: return ">=";
                case RenameRequestTypes.Less: return "<";
                case RenameRequestTypes.LessEquals: return "<=";

                // Unlisted operators display as "?".
                default: return "?";
            }
        }
    }
}
