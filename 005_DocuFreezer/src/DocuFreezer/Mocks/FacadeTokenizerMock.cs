/*
 * Extends RegMockStub with methods that return fixed results: the bool methods return true
 * whatever their arguments, and out parameters receive the default share-mode value, false or
 * null.
 */
using Microsoft.Win32;
using System.Security.AccessControl;
using Utils;
using DocuFreezer.Stubs;
using System.Runtime.CompilerServices;
using System.Models;
using Microsoft.Win32.SafeHandles;

namespace DocuFreezer.Mocks
{
    internal class FacadeTokenizerMock : RegMockStub 
    {
        static FacadeTokenizerMock()
        {
            AdapterInfoModel.RunMapper();
        }

       /// <summary>
       /// task2 and def3 are never read. def and result both receive
       /// default(UserResourceShareMode), which is the zero value of that type.
       /// </summary>
       [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool EnableProperty(out UserResourceShareMode def, out UserResourceShareMode result, out bool consumer, UserResourceShareMode task2, UserResourceShareMode def3, out string vis4)
        {
            def = default(UserResourceShareMode);
            result = default(UserResourceShareMode);
            consumer = false;
            vis4 = null;
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal bool WriteProperty(string key, string token)
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void FillProperty(RegMockStub.CachingHint param)
        {
        }

        /// <summary>
        /// Static, so it can be called without an instance. It returns true for every share-mode
        /// value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal static bool StartProperty(UserResourceShareMode i)
        {
            return true;
        }
    }
}
