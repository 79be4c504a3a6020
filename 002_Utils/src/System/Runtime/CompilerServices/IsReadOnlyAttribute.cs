using System;

namespace System.Runtime.CompilerServices
{
    //
    // Summary:
    //     Specifies that an output will not be mutated after it is returned and that
    //     a reference return value should not be copied defensively at the call site.
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Field | AttributeTargets.Method | AttributeTargets.Property | AttributeTargets.ReturnValue, Inherited = false)]
    internal
    sealed class IsReadOnlyAttribute : Attribute
    {
    }
}
