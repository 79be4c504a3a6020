/*
 * Packs a byte array into Base64 text and back. TryEncode writes a fixed header with the payload
 * length and a CRC-32 of the raw bytes, adds the output of ByteArrayHelper.Compress, and
 * Base64-encodes the whole buffer with line breaks. TryDecode reverses this and checks the
 * decompressed length and checksum against the header. It also accepts buffers without the header
 * markers, decompressing them whole with no check. Both methods catch every exception and report
 * it as false.
 */
using System;
using System.IO;

namespace Logging
{
    public static class Base64Packer
    {
        /// <summary>
        /// Pack = 1 removes padding, so the header is exactly 10 bytes: two marker bytes and two
        /// 4-byte fields. TryDecode gets this size from Marshal.SizeOf and skips it before
        /// decompressing.
        /// </summary>
        [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
        private struct PackedHeader
        {
            public byte MarkerOne;
            public byte MarkerTwo;
            public UInt32 PayloadLength;
            public UInt32 Checksum;
            public PackedHeader(UInt32 payloadLength, UInt32 checksum)
            {
                MarkerOne = (byte)'w';
                MarkerTwo = (byte)'\x88';
                PayloadLength = payloadLength;
                Checksum = checksum;
            }
        }

        public static bool TryEncode(byte[] data, out string encoded)
        {
            encoded = "";
            if (data.Length == 0)
                return false;

            try
            {
                // Crappy header code...
                MemoryStream stream = new MemoryStream();
                // The checksum covers the uncompressed input, seeded with 0, so TryDecode can
                // compare it with the decompressed output.
                PackedHeader header = new PackedHeader((UInt32)data.Length, ByteArrayHelper.Crc32(0, data));
                StreamExtensions.TryWriteStruct<PackedHeader>(stream, header);

                if (!ByteArrayHelper.Compress(data, stream, true))
                    return false;

                stream.Position = 0;
                // Convert.FromBase64String ignores white space, so the inserted line breaks do not
                // disturb decoding.
                encoded = Convert.ToBase64String(stream.ToArray(), Base64FormattingOptions.InsertLineBreaks);

                return (encoded != "");
            }
            catch { }
            return false;
        }

        public static bool TryDecode(string encoded, MemoryStream output)
        {
            try
            {
                byte[] packed = Convert.FromBase64String(encoded);

                // Crappy header code...
                if (packed.Length < 3)
                    return false;

                // Without the two marker bytes, the whole buffer goes to Decompress and its result
                // is returned as is, with no length or checksum check.
                if ((packed[0] != 'w') || (packed[1] != '\x88'))
                    return ByteArrayHelper.Decompress(new MemoryStream(packed, 0, packed.Length, false), output, true);

                int headerSize = System.Runtime.InteropServices.Marshal.SizeOf(typeof(PackedHeader));
                // The buffer must hold the header plus at least 3 bytes of compressed data, which
                // is 13 bytes in all.
                if (packed.Length < (headerSize + 3))
                    return false;

                // Pinning keeps the buffer's address fixed while the header is copied out of its
                // first bytes, and the pin is released at once.
                System.Runtime.InteropServices.GCHandle pin = System.Runtime.InteropServices.GCHandle.Alloc(packed, System.Runtime.InteropServices.GCHandleType.Pinned);
                PackedHeader header = ((PackedHeader)System.Runtime.InteropServices.Marshal.PtrToStructure(pin.AddrOfPinnedObject(), typeof(PackedHeader)));
                pin.Free();

                if (!ByteArrayHelper.Decompress(new MemoryStream(packed, headerSize, packed.Length - headerSize, false), output, true))
                    return false;

                // output.Length and output.ToArray() cover the whole stream, so output should be
                // empty on entry. On a mismatch, false is returned but the decompressed bytes stay
                // in output.
                if (((UInt32)output.Length != header.PayloadLength) || (header.Checksum != ByteArrayHelper.Crc32(0, output.ToArray())))
                    return false;

                return true;
            }
            catch { }
            return false;
        }
    }
}
