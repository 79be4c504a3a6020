using System;
using System.IO;
using System.IO.Compression;
using System.Runtime.InteropServices;

namespace Logging
{
    /// <summary>
    /// Byte-array search, comparison, struct conversion, CRC-32 and deflate compression. Some
    /// members carry the short names (P, m, x) under which other files call them.
    /// </summary>
    public static class ByteArrayHelper
    {
        private static readonly uint[] CrcTable = BuildCrcTable();

        private static uint[] BuildCrcTable()
        {
            var table = new uint[256];
            for (uint n = 0; n < 256; n++)
            {
                uint c = n;
                for (int k = 0; k < 8; k++)
                    c = (c & 1) != 0 ? 0xEDB88320u ^ (c >> 1) : c >> 1;
                table[n] = c;
            }
            return table;
        }

        /// <summary>
        /// Continues the CRC-32 (IEEE 802.3, as zlib's crc32) of earlier data given as crc; pass 0
        /// to start.
        /// </summary>
        public static uint Crc32(uint crc, byte[] data)
        {
            crc = ~crc;
            foreach (byte b in data)
                crc = CrcTable[(crc ^ b) & 0xFF] ^ (crc >> 8);
            return ~crc;
        }

        public static uint x(uint crc, byte[] data) => Crc32(crc, data);

        /// <summary>
        /// Deflates data into output. With leaveOpen false, output is closed afterwards.
        /// </summary>
        public static bool Compress(byte[] data, Stream output, bool leaveOpen)
        {
            try
            {
                using (var deflate = new DeflateStream(output, CompressionMode.Compress, leaveOpen))
                    deflate.Write(data, 0, data.Length);
                return true;
            }
            catch { }
            return false;
        }

        /// <summary>
        /// Inflates input to its end into output. With leaveOpen false, input is closed afterwards.
        /// </summary>
        public static bool Decompress(Stream input, Stream output, bool leaveOpen)
        {
            try
            {
                using (var deflate = new DeflateStream(input, CompressionMode.Decompress, leaveOpen))
                    deflate.CopyTo(output);
                return true;
            }
            catch { }
            return false;
        }

        public static int IndexOf(byte[] data, byte[] pattern) => IndexOf(data, 0, pattern);

        /// <summary>
        /// First index at or after start where pattern occurs, or -1.
        /// </summary>
        public static int IndexOf(byte[] data, int start, byte[] pattern)
        {
            if (pattern.Length == 0) return -1;
            for (int i = Math.Max(start, 0); i <= data.Length - pattern.Length; i++)
                if (RangeEquals(data, i, pattern, 0, pattern.Length))
                    return i;
            return -1;
        }

        /// <summary>
        /// True when both arrays hold the same bytes.
        /// </summary>
        public static bool AreEqual(byte[] first, byte[] second)
        {
            return first.Length == second.Length && RangeEquals(first, 0, second, 0, first.Length);
        }

        /// <summary>
        /// True when count bytes match from the two offsets; false when either range runs past its
        /// array.
        /// </summary>
        public static bool RangeEquals(byte[] first, int firstOffset, byte[] second, int secondOffset, int count)
        {
            if (firstOffset + count > first.Length || secondOffset + count > second.Length) return false;
            for (int i = 0; i < count; i++)
                if (first[firstOffset + i] != second[secondOffset + i])
                    return false;
            return true;
        }

        /// <summary>
        /// Reads a struct from the start of data, in its marshalled layout.
        /// </summary>
        public static T P<T>(byte[] data) where T : struct
        {
            var handle = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                return (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            }
            finally
            {
                handle.Free();
            }
        }

        /// <summary>
        /// Writes a struct to a new array, in its marshalled layout.
        /// </summary>
        public static byte[] m<T>(T value) where T : struct
        {
            var data = new byte[Marshal.SizeOf(typeof(T))];
            var handle = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                Marshal.StructureToPtr(value, handle.AddrOfPinnedObject(), false);
            }
            finally
            {
                handle.Free();
            }
            return data;
        }
    }
}
