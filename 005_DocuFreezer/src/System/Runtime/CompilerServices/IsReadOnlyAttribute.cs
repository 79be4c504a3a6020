/*
 * Internal sealed attribute type whose constructor returns at once; its static constructor calls
 * CandidateParser.InitMock the first time the type is used.
 */
using DocuFreezer.Containers;
using System;
using System.Runtime.CompilerServices;

#pragma warning disable
namespace System.Runtime.CompilerServices
{
    internal sealed class IsReadOnlyAttribute : Attribute
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public IsReadOnlyAttribute()
        {
            return;
        }
        static IsReadOnlyAttribute()
        {
            CandidateParser.InitMock();
        }
    }
}
