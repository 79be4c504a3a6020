/*
 * Four attachment-handling choices, with explicit values 0 through 3.
 */
namespace Const
{
    public enum ETreatAttachments
    {
        taIgnore = 0,
        taSeparate = 1,
        taCombine = 2,
        taConvertOnlyAttachments = 3
    };
}
