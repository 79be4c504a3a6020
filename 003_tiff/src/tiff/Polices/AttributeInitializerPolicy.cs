/*
 * Static-only type whose static constructor calls PropertyRegExpression.AssetService once, before
 * its first use.
 */
using System.Expressions;

namespace tiff.Polices
{
    internal static class AttributeInitializerPolicy
    {
        static AttributeInitializerPolicy()
        {
            PropertyRegExpression.AssetService();
        }
    }
}
