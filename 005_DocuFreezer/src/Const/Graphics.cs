namespace Const
{
    public static class Graphics
    {
        /// <summary>
        /// 85 is a good enough compression, and it saves lots of space
        /// </summary>
        public const int DefaultJpegQuality = 85;

        #region PixelType

        /// <summary>
        /// A PixelType value packs samples per pixel in bits 8-15 and bits per sample in bits 0-7.
        /// For example, 0x0308 is 3 samples of 8 bits, which is 24 bits and 3 bytes.
        /// </summary>
        public static uint SamplesPerPixel(this PixelType pt)
        {
            return (uint)pt >> 8 & 0xff;
        }

        public static uint BitsPerSample(this PixelType pt)
        {
            return (uint)pt & 0xff;
        }

        public static uint BitsPerPixel(this PixelType pt)
        {
            return pt.BitsPerSample() * pt.SamplesPerPixel();
        }

        public static uint BytesPerPixel(this PixelType pt)
        {
            // Integer division rounds down, so a 1-bit format gives 0 bytes.
            return pt.BitsPerPixel() >> 3;
        }

        /// <summary>
        /// returns 4 Bytes of ARGB packet sequentially
        /// Expected input:     0..255
        /// Returned output:    0x00000000 .. 0xFFFFFFFF (max. 4G)
        /// </summary>
        /// <param name="a">Alpha</param>
        /// <param name="r">Red</param>
        /// <param name="g">Green</param>
        /// <param name="b">Blue</param>
        public static uint ARGB(byte a, byte r, byte g, byte b)
        {
            // ARGB(255, 1, 2, 3) gives 0xFF010203.
            return ((uint)a << 24) | ((uint)r << 16) | ((uint)g << 8)  | (uint)b;
        }




        #endregion 
    }
}
