/*
 * Two merge orders, explicitly valued 0 and 1.
 */
namespace Const
{
    public enum EMergeType
    {
        mrAppend = 0,
        mrPrepend = 1
    };
}
