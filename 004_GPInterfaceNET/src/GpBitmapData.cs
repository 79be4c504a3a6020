/*
 * Holds a copy of a page's pixels in a managed array together with the pin that keeps that array
 * in place. Clear, Dispose or the finalizer releases the pin once, and after that Scan0 must no
 * longer be used.
 */
using System;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace GPInterfaceNET
{
    public class GpBitmapData : IDisposable
    {
        public GCHandle? gch;

        ~GpBitmapData()
        {
            Dispose(false);
        }

        public void Clear()
        {
            if (gch?.IsAllocated == true) { gch.Value.Free(); gch = null; }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            Clear();
        }

        public int Width { get; set; }

        public int Height { get; set; }

        public int Stride { get; set; }

        public PixelFormat PixelFormat { get; set; }

        public byte[] Data { get; set; }

        public IntPtr Scan0 { get; set; } = IntPtr.Zero;
    }
}
