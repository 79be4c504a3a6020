/*
 * Colour models for image data, explicitly numbered 0 through 5.
 */
namespace Const
{
    public enum EColorspaceType
    {
        csRgb  = 0,
        csRgba = 1,
        csGray = 2,
        csIndexed = 3,
        csCmyk = 4,
        csLab = 5,
    };
}
