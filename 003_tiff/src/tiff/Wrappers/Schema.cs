/*
 * Plain data holder with a public string, an int and an RC reference. Its static constructor runs
 * PropertyRegExpression.AssetService once, before first use.
 */
using System.Expressions;
using System.Runtime.CompilerServices;
using Utils;

namespace tiff.Wrappers
{
    public class Schema
    {
        public string worker;
        public int _Container;
        public RC m_Consumer;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Schema()
        {
        }

        static Schema()
        {
            PropertyRegExpression.AssetService();
        }
    }
}
