/*
 * An equality comparer for ContainerListenerInstance that collections or LINQ Distinct can use.
 * Equals always returns true and GetHashCode always returns 0, so every pair of items compares as
 * equal.
 */
using System.Collections.Generic;
using DocuFreezer.Instances;

namespace DocuFreezer.Wrappers
{
    internal class ServerWrapper : IEqualityComparer<ContainerListenerInstance>
    {
        public bool Equals(ContainerListenerInstance res, ContainerListenerInstance reg)
        {
            return true;
        }

        public int GetHashCode(ContainerListenerInstance info)
        {
            return 0;
        }
    }
}
