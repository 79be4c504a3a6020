/*
 * Equality comparer for MerchantIssuer that treats any two items as equal and hashes all of them
 * to 0, so a HashSet using it keeps at most one item.
 */
using System.Collections.Generic;

namespace DocuFreezer.Mappers
{
    internal class CallbackExpressionMapper : IEqualityComparer<System.Factories.MerchantIssuer>
    {
        public bool Equals(System.Factories.MerchantIssuer asset, System.Factories.MerchantIssuer pred)
        {
            return true;
        }

        public int GetHashCode(System.Factories.MerchantIssuer first)
        {
            return 0;
        }
    }
}
