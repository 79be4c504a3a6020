/*
 * Extension methods read a PixelType's low byte as bits per sample and its next byte as samples
 * per pixel, multiply them and floor the result to whole bytes. ARGB packs four bytes into a uint,
 * alpha highest.
 */
namespace Const
{
	public static class Graphics
	{
		public const int DefaultJpegQuality = 85;
		public static uint SamplesPerPixel(this PixelType pt)
		{
			return ((uint)pt >> 8) & 0xFF;
		}
		public static uint BitsPerSample(this PixelType pt)
		{
			return (uint)pt & 0xFF;
		}
		public static uint BitsPerPixel(this PixelType pt)
		{
			return pt.BitsPerSample() * pt.SamplesPerPixel();
		}
		public static uint BytesPerPixel(this PixelType pt)
		{
			return pt.BitsPerPixel() >> 3;
		}
		public static uint ARGB(byte a, byte r, byte g, byte b)
		{
			return ((uint)a << 24) |
				   ((uint)r << 16) |
				   ((uint)g << 8) | b;
		}
	}
}
