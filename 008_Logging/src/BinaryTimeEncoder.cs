using System;
using System.Globalization;

namespace Logging
{
    /// <summary>
    /// Writes numbers as fixed-width upper-case hexadecimal: 16 digits for 64-bit values, 8 for
    /// 32-bit ones. Used for the "T" time stamps (DateTime.ToBinary values) of the XML log and for
    /// unique file and folder names.
    /// </summary>
    public static class BinaryTimeEncoder
    {
        public static string EncodeUlong(ulong value)
        {
            return value.ToString("X16", CultureInfo.InvariantCulture);
        }

        public static string EncodeUint(uint value)
        {
            return value.ToString("X8", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Encodes a signed value through its two's-complement bits, so negative values (local
        /// times from ToBinary) keep 16 digits.
        /// </summary>
        public static string EncodeLong(long value)
        {
            return EncodeUlong(unchecked((ulong)value));
        }

        /// <summary>
        /// Reverses EncodeLong; throws FormatException or OverflowException on text that is not up to 16
        /// hexadecimal digits.
        /// </summary>
        public static long DecodeLong(string text)
        {
            return unchecked((long)ulong.Parse(text.Trim(), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture));
        }
    }
}
