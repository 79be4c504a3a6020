using System;

namespace Microsoft.CodeAnalysis
{
    /// <summary>
    /// Used to indicate that a declaration is present only for the compiler
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct | AttributeTargets.Enum | AttributeTargets.Interface | AttributeTargets.Delegate)]
    internal sealed class EmbeddedAttribute : Attribute
    {
    }
}
