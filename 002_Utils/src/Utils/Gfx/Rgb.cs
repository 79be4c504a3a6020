using System.Runtime.InteropServices;

namespace Utils.Gfx
{
	// One pixel of the packed pixel types, in memory order (B, G, R[, A]), as RGB96F/RGBA128F.

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct RGB24 { public byte b, g, r; }

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct RGB48 { public ushort b, g, r; }

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct RGBA32 { public byte b, g, r, a; }

	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	public struct RGBA64 { public ushort b, g, r, a; }

	/// <summary>
	/// Channels of a 0xAARRGGBB value (a BGRA pixel read as one uint), and the 32/64-bit colour
	/// conversions of GraphicsExtensions.
	/// </summary>
	public static class Rgb
	{
		public static byte GetAlpha8(uint bgra) { return (byte)(bgra >> 24); }
		public static byte GetRed8_BGR(uint bgra) { return (byte)(bgra >> 16); }
		public static byte GetGreen8(uint bgra) { return (byte)(bgra >> 8); }
		public static byte GetBlue8_BGR(uint bgra) { return (byte)bgra; }
		public static ulong RGBA32_2_RGBA64(uint rgba32) { return GraphicsExtensions.RGBA32_2_RGBA64(rgba32); }
		public static uint RGBA64_2_RGBA32(ulong rgba64) { return GraphicsExtensions.RGBA64_2_RGBA32(rgba64); }
	}
}
