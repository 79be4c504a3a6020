/*
 * Resolution values: range 54 to 6000, default 96, rasterization 300.
 */
namespace Const
{
    public enum EStdRasterization
    {
        dpiMin = 54,
        dpiMax = 6000,
        dpiDefault = 96,
        dpiRasterization = 300,
    };
}
