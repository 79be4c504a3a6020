/*
 * Adds seek, read and struct-marshalling helpers to Stream. Most report failure through a false,
 * null or default return instead of throwing.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

using System.Text;

namespace Logging
{
    public static class StreamExtensions
    {
        /// <summary>
        /// Only positions strictly below Length succeed, so seeking to the end returns false. A
        /// negative position throws inside the try and also gives false.
        /// </summary>
        public static bool TrySeek(this Stream stream, long position)
        {
            try
            {
                if (position < stream.Length)
                {
                    stream.Position = position;
                    return true;
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Returns null unless exactly length bytes come back from a single Read call.
        /// </summary>
        public static string ReadString(this Stream stream, int length)
        {
            try
            {
                byte[] buffer = new byte[length];
                if (length == stream.Read(buffer, 0, length))
                {
                    return Encoding.UTF8.GetString(buffer, 0, length);
                }
            }
            catch { }
            return null;
        }
        /// <summary>
        /// BitConverter combines the bytes in machine order. On failure, result keeps its previous
        /// value.
        /// </summary>
        public static bool TryReadUInt32(this Stream stream, ref uint result)
        {
            try
            {
                byte[] buffer = new byte[4];
                if (4 == stream.Read(buffer, 0, 4))
                {
                    result = BitConverter.ToUInt32(buffer, 0);
                    return true;
                }
            }
            catch { }
            return false;
        }
        /// <summary>
        /// Reads the marshalled size of T into a pinned buffer and converts it. A conversion
        /// failure returns default(T).
        /// </summary>
        public static T ReadStruct<T>(this Stream stream) where T : struct
        {
            int size = Marshal.SizeOf(typeof(T));
            byte[] buffer = new byte[size];
            stream.Read(buffer, 0, size);
            T result = default(T);
            var handle = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                result = (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
            }
            catch { return default(T); }
            finally
            {
                handle.Free();
            }
            return result;
        }
        /// <summary>
        /// Copies the struct's bytes straight from a pinned handle, which requires T to be
        /// blittable.
        /// </summary>
        public static bool TryWriteStruct<T>(this Stream stream, T value) where T : struct
        {
            byte[] buffer = new byte[Marshal.SizeOf(typeof(T))];
            var handle = GCHandle.Alloc(value, GCHandleType.Pinned);
            try
            {
                Marshal.Copy(handle.AddrOfPinnedObject(), buffer, 0, buffer.Length);
                stream.Write(buffer, 0, buffer.Length);
            }
            catch { return false; }
            finally
            {
                handle.Free();
            }
            return true;
        }
        /// <summary>
        /// Goes through unmanaged memory, so T may hold fields that need marshalling.
        /// DestroyStructure releases what those fields allocated, and the finally frees the block
        /// even when writing fails.
        /// </summary>
        public static bool TryWriteStructNative<T>(this Stream stream, T value) where T : struct
        {
            IntPtr memory = IntPtr.Zero;
            try
            {
                int size = Marshal.SizeOf(typeof(T));
                memory = Marshal.AllocHGlobal(size);
                Marshal.StructureToPtr(value, memory, false);
                byte[] buffer = new byte[size];
                Marshal.Copy(memory, buffer, 0, size);
                Marshal.DestroyStructure(memory, typeof(T));
                stream.Write(buffer, 0, buffer.Length);
            }
            catch { return false; }
            finally
            {
                if (memory != IntPtr.Zero)
                    Marshal.FreeHGlobal(memory);
            }
            return true;
        }
    }
}
