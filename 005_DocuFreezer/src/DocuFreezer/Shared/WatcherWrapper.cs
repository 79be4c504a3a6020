/*
 * Static helpers whose bodies do nothing. Each method that returns a Utils.RC returns its default
 * value, and ReplaceCharacters leaves text unchanged.
 */
using System.Security.Principal;
using System.Runtime.CompilerServices;

namespace DocuFreezer.Shared
{
    public static class WatcherWrapper
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ReplaceCharacters(ref string text, string characters, string replacement) {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static Utils.RC ReadInterceptor(string config, string visitor, string helper, int asset2, int spec3) {
            return default(Utils.RC);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static Utils.RC ReadFileText(string path, ref string text)
        {
            return default(Utils.RC);
        }
		
		static WatcherWrapper() {
			DocuFreezer.Containers.CandidateParser.InitMock();
        }
    }
}
