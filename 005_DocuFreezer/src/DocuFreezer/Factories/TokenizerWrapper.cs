/*
 * Extends GlobalWrapper with members whose results are fixed: they ignore their inputs, set any
 * out parameters to defaults, true or null, and report true. Like its base class, the type calls
 * CandidateParser.InitMock from a static constructor before first use.
 */
using Utils;
using DocuFreezer.Configurations;
using DocuFreezer.Containers;

namespace DocuFreezer.Factories
{
    class TokenizerWrapper : GlobalWrapper
    {
        /// <summary>
        /// Every out parameter must be assigned before returning: the two modes get their defaults,
        /// role is set to true and param4 to null, while asset2 and ivk3 are never read.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal bool PatchServer(out UserResourceShareMode value, out UserResourceShareMode vis, out bool role, UserResourceShareMode asset2, UserResourceShareMode ivk3, out string param4)
        {
            value = default(UserResourceShareMode);
            vis = default(UserResourceShareMode);
            role = true;
            param4 = null;
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal bool ResetServer(string info, string ord)
        {
            return true;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void DisableServer(GenerationScope first)
        {
        }

        /// <summary>
        /// Static, so no instance is needed; returns true for every mode value.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        internal static bool TestServer(UserResourceShareMode key)
        {
            return true;
        }

        /// <summary>
        /// Runs once before TokenizerWrapper is first used and calls CandidateParser.InitMock.
        /// </summary>
        static TokenizerWrapper()
        {
            CandidateParser.InitMock();
        }
    }
}
