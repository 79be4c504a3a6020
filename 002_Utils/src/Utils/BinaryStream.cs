/*
 * Reads and writes unsigned and signed integers of 1, 2, 4 or 8 bytes over a wrapped Stream. It
 * builds or splits each value byte by byte in the order chosen at construction, so the byte order
 * of the machine running the code never matters. Every typed read and write goes through one
 * 16-byte scratch buffer and records the outcome in IsEofOrError, which callers check after the
 * call instead of catching exceptions. The raw Read and Write pass-throughs leave that flag alone,
 * and the position and length helpers turn stream exceptions into return values.
 */
namespace Utils {
    using System;
    using System.IO;

    public class BinaryStream {
        /// <summary>
        /// Scratch buffer reused by every typed read and write; its 16-byte size is the largest
        /// count FillBuffer accepts.
        /// </summary>
        readonly byte[] buffer = new byte[16];

        public BinaryStream(Stream baseStream, bool dataIsBigEndian) {
            this.BaseStream = baseStream;
            this.dataIsBigEndian = dataIsBigEndian;
        }

        public Stream BaseStream { get; private set; }
        /// <summary>
        /// Each typed read or write overwrites this: true when the stream returned fewer bytes than
        /// asked or threw, false otherwise. Check it after a call, because the reads still return a
        /// value.
        /// </summary>
        public bool IsEofOrError;
        /// <summary>
        /// When true the most significant byte comes first on the stream; when false the least
        /// significant byte comes first.
        /// </summary>
        protected bool dataIsBigEndian;

        /// <summary>
        /// Plain pass-through that returns the stream's byte count and does not touch IsEofOrError.
        /// </summary>
        public int Read(byte[] buffer, int offset, int count) {
            return BaseStream.Read(buffer, offset, count);
        }

        public byte ReadByte() {
            FillBuffer(1);
            return buffer[0];
        }

        /// <summary>
        /// Example: bytes 0x12 0x34 give 0x1234 when the data is big-endian and 0x3412 when it is
        /// little-endian.
        /// </summary>
        public ushort ReadUInt16() {
            FillBuffer(2);
            if (dataIsBigEndian) {
                return (ushort)(buffer[0] << 8 | buffer[1]);
            }
            return (ushort)(buffer[1] << 8 | buffer[0]);
        }

        /// <summary>
        /// Reinterprets the 16 bits as signed, so bytes 0xFF 0xFF read as -1.
        /// </summary>
        public short ReadInt16() {
            return (short)ReadUInt16();
        }

        public int ReadInt32() {
            return (int)ReadUInt32();
        }

        /// <summary>
        /// Each byte is widened to uint before shifting, so the first big-endian byte lands in bits
        /// 24 to 31.
        /// </summary>
        public uint ReadUInt32() {
            FillBuffer(4);
            if (dataIsBigEndian) {
                return (uint)buffer[0] << 24 | (uint)buffer[1] << 16 | (uint)buffer[2] << 8 | buffer[3];
            }
            return (uint)buffer[3] << 24 | (uint)buffer[2] << 16 | (uint)buffer[1] << 8 | buffer[0];
        }

        public long ReadInt64() {
            return (long)ReadUInt64();
        }

        /// <summary>
        /// Widening to ulong before the shift is required: a byte promoted to int has its shift
        /// count masked to five bits, so a shift by 56 would act as a shift by 24.
        /// </summary>
        public ulong ReadUInt64() {
            FillBuffer(8);
            if (dataIsBigEndian) {
                return (ulong)buffer[0] << 56 | (ulong)buffer[1] << 48 | (ulong)buffer[2] << 40 | (ulong)buffer[3] << 32 |
                       (ulong)buffer[4] << 24 | (ulong)buffer[5] << 16 | (ulong)buffer[6] << 8 | buffer[7];
            }
            return (ulong)buffer[7] << 56 | (ulong)buffer[6] << 48 | (ulong)buffer[5] << 40 | (ulong)buffer[4] << 32 |
                   (ulong)buffer[3] << 24 | (ulong)buffer[2] << 16 | (ulong)buffer[1] << 8 | buffer[0];
        }

        /// <summary>
        /// Requests exactly numBytes into the start of the scratch buffer with a single Read call.
        /// A partial read counts as end of data and is not retried. A count above 16 throws
        /// ArgumentOutOfRangeException before anything is read.
        /// </summary>
        protected void FillBuffer(int numBytes) {
            if (numBytes > buffer.Length) {
                throw new ArgumentOutOfRangeException(string.Format("{0} > {1}", numBytes, buffer.Length));
            }
            var numToAlloc = Math.Min(numBytes, buffer.Length);
            try {
                var bytesRead = BaseStream.Read(buffer, 0, numToAlloc);
                IsEofOrError = bytesRead < numToAlloc;
            } catch {
                // Stream exceptions are swallowed, so this flag is the only sign of failure.
                IsEofOrError = true;
            }
        }

        public void Write(byte[] buffer, int offset, int count) {
            BaseStream.Write(buffer, offset, count);
        }

        /// <summary>
        /// Writes have no partial case: the call either completes and clears the flag, or throws
        /// and sets it.
        /// </summary>
        public void WriteByte(byte val) {
            try {
                BaseStream.WriteByte(val);
                IsEofOrError = false;
            } catch {
                IsEofOrError = true;
            }
        }

        /// <summary>
        /// Little-endian puts the low byte first, so 0x1234 is written as 0x34 0x12.
        /// </summary>
        public void WriteUInt16(ushort val) {
            try {
                if (dataIsBigEndian) {
                    buffer[0] = (byte)(val >> 8);
                    buffer[1] = (byte)val;
                } else {
                    buffer[0] = (byte)val;
                    buffer[1] = (byte)(val >> 8);
                }

                BaseStream.Write(buffer, 0, 2);
                IsEofOrError = false;
            } catch {
                IsEofOrError = true;
            }
        }

        /// <summary>
        /// Big-endian writes 0x11223344 as 11 22 33 44; little-endian writes it as 44 33 22 11.
        /// </summary>
        public void WriteUInt32(uint val) {
            try {
                if (dataIsBigEndian) {
                    buffer[0] = (byte)(val >> 24);
                    buffer[1] = (byte)((val >> 16) & 0xFF);
                    buffer[2] = (byte)((val >> 8) & 0xFF);
                    buffer[3] = (byte)val;
                } else {
                    buffer[0] = (byte)val;
                    buffer[1] = (byte)((val >> 8) & 0xFF);
                    buffer[2] = (byte)((val >> 16) & 0xFF);
                    buffer[3] = (byte)(val >> 24);
                }

                BaseStream.Write(buffer, 0, 4);
                IsEofOrError = false;
            } catch {
                IsEofOrError = true;
            }
        }

        public void WriteUInt64(ulong val) {
            try {
                if (dataIsBigEndian) {
                    buffer[0] = (byte)(val >> 56);
                    buffer[1] = (byte)((val >> 48) & 0xFF);
                    buffer[2] = (byte)((val >> 40) & 0xFF);
                    buffer[3] = (byte)((val >> 32) & 0xFF);
                    buffer[4] = (byte)((val >> 24) & 0xFF);
                    buffer[5] = (byte)((val >> 16) & 0xFF);
                    buffer[6] = (byte)((val >> 8) & 0xFF);
                    buffer[7] = (byte)val;
                } else {
                    buffer[0] = (byte)val;
                    buffer[1] = (byte)((val >> 8) & 0xFF);
                    buffer[2] = (byte)((val >> 16) & 0xFF);
                    buffer[3] = (byte)((val >> 24) & 0xFF);
                    buffer[4] = (byte)((val >> 32) & 0xFF);
                    buffer[5] = (byte)((val >> 40) & 0xFF);
                    buffer[6] = (byte)((val >> 48) & 0xFF);
                    buffer[7] = (byte)(val >> 56);
                }

                BaseStream.Write(buffer, 0, 8);
                IsEofOrError = false;
            } catch {
                IsEofOrError = true;
            }
        }

        /// <summary>
        /// Returns whatever TrySeek on the base stream reports.
        /// </summary>
        public bool TrySetPos(long pos) {
            return BaseStream.TrySeek(pos);
        }

        /// <summary>
        /// On failure, such as a stream that cannot report its position, pos is left at 1 and false
        /// is returned.
        /// </summary>
        public bool TryGetPos(out long pos) {
            pos = 1L;
            try {
                pos = BaseStream.Position;
                return true;
            } catch {
            }
            return false;
        }

        /// <summary>
        /// Unlike TrySetPos, this takes a seek origin, so pos may be relative to the current
        /// position or to the end.
        /// </summary>
        public bool TrySeekTo(long pos, SeekOrigin origin) {
            try {
                BaseStream.Seek(pos, origin);
                return true;
            } catch {
            }
            return false;
        }

        /// <summary>
        /// Returns -1 instead of throwing when the stream cannot report a length, for example when
        /// it is not seekable.
        /// </summary>
        public long TryGetLength() {
            try {
                return BaseStream.Length;
            } catch {
            }
            return -1L;
        }
    }
}
