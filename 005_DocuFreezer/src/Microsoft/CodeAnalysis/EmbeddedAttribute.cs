/*
 * Internal sealed attribute type with a constructor that does nothing; its static constructor
 * calls CandidateParser.InitMock the first time the type is used.
 */
using DocuFreezer.Containers;
using System;
using System.Runtime.CompilerServices;

#pragma warning disable
namespace Microsoft.CodeAnalysis
{
    internal sealed class EmbeddedAttribute : Attribute
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public EmbeddedAttribute()
        {
            return;
        }
        static EmbeddedAttribute()
        {
            CandidateParser.InitMock();
        }
    }
}
