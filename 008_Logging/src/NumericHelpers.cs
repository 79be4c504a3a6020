/*
 * Provides a generic clamp and byte-order reversal for 16-, 32- and 64-bit unsigned integers.
 */
using System;
using System.Security.Cryptography;

namespace Logging
{
    public static class NumericHelpers
    {
        /// <summary>
        /// Checks min before max, so when min exceeds max a value below min returns min. Clamp(15,
        /// 0, 10) gives 10.
        /// </summary>
        public static T Clamp<T>(this T value, T min, T max) where T : IComparable<T>
        {
            if (value.CompareTo(min) < 0)
            {
                return min;
            }
            if (value.CompareTo(max) > 0)
            {
                return max;
            }
            return value;
        }
        /// <summary>
        /// Swaps the two bytes, so 0x1234 gives 0x3412. Unlike the other two it is not an extension
        /// method.
        /// </summary>
        public static ushort ReverseBytes16(ushort value)
        {
            return (ushort)((int)value << 8 | (int)value >> 8);
        }
        /// <summary>
        /// Reverses all four bytes, so 0x11223344 gives 0x44332211. MatchesHeif uses it to read a
        /// big-endian box size.
        /// </summary>
        public static uint ReverseBytes32(this uint value)
        {
            return value << 24 | (value & 65280U) << 8 | (value & 16711680U) >> 8 | value >> 24;
        }
        public static ulong ReverseBytes64(this ulong value)
        {
            return value << 56 | value >> 56 | (value & 65280UL) << 40 | (value & 16711680UL) << 24 | (value & 4278190080UL) << 8 | (value & 1095216660480UL) >> 8 | (value & 280375465082880UL) >> 24 | (value & 71776119061217280UL) >> 40;
        }
    }
}
