using System;
using System.Collections.Generic;
using DocuFreezer.Expressions;

namespace DocuFreezer.Database
{
    /// <summary>
    /// Compares list items by duplicate key without regard to case.
    /// </summary>
    class ValComparatorEntry : IEqualityComparer<ConsumerFilterExpression>
    {
        public bool Equals(ConsumerFilterExpression first, ConsumerFilterExpression pred)
        {
            return first.SearchProccesor().Equals(pred.SearchProccesor(), StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(ConsumerFilterExpression res)
        {
            // This hash ignores case, as Equals does, so keys that differ only in case
            // hash alike.
            return StringComparer.InvariantCultureIgnoreCase.GetHashCode(res.SearchProccesor());
        }
    }
}
