/*
 * Logger subclass whose constructor hands the application name to AppLogger, with members that do
 * no work: the publisher lookup reports success with both outputs null, and the other publisher
 * methods return without acting. The outer class and its nested private class both call
 * CandidateParser.InitMock from their static constructors, so that call runs before either type is
 * first used.
 */
using DocuFreezer.Polices;
using Utils;
using Utils.Controls;

#pragma warning disable

using System.Runtime.CompilerServices;
using DocuFreezer.Containers;

namespace DocuFreezer.Configurations
{
    public class SingletonParserConfig : AppLogger
    {
        public SingletonParserConfig(string appName) : base(appName) { }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool ForgotPublisher(NoticeData key, out string cont, out string dic)
        {
            // Both outputs are null even though the method returns true, so callers should not
            // treat success as meaning a value was found.
            cont = null;
            dic = null;
            return true;
        }

        private sealed class FacadeAccount
        {
            // 默认构造函数
            [MethodImpl(MethodImplOptions.NoInlining)]
            public FacadeAccount()
            {
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool CheckMock(ItemBase x)
            {
                // Every item is accepted, including null, because x is never read.
                return true;
            }
            static FacadeAccount()
            {
                CandidateParser.InitMock();
            }
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void ConcatPublisher(string info) { }
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void GetPublisher() { }
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void PopPublisher(NoticeData spec) { }
        static SingletonParserConfig()
        {
            CandidateParser.InitMock();
        }
    }
}
