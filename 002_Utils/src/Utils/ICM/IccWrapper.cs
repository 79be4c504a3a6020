/*
 * Wraps the Windows color management API to build a color transform between an input and an output
 * ICC profile supplied as byte arrays. Setup opens both profiles, falling back to the system sRGB
 * profile for a null or empty array, and creates a transform from them. Clear releases the
 * transform and profile handles and is called at the start of every Setup. The three handles are
 * shared instance state, so one wrapper holds one transform at a time.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Windows;
using Utils.Gfx;

namespace Utils.ICM
{
    // Main ICC wrapper class
    public class IccWrapper
    {
        /// <summary>
        /// Native handles for the input profile, output profile and transform; IntPtr.Zero marks a
        /// handle as not open.
        /// </summary>
        IntPtr hIn, hOut, xform;

        public IccWrapper()
        {
            hIn = IntPtr.Zero;
            hOut = IntPtr.Zero;
            xform = IntPtr.Zero;
        }

        /// <summary>
        /// The transform is deleted before the profiles it was built from are closed. Each handle
        /// is reset to zero, so a second call finds nothing to release.
        /// </summary>
        public void Clear()
        {
            if (xform != IntPtr.Zero)
            {
                WindowsColorSystem.DeleteColorTransform(xform);
                xform = IntPtr.Zero;
            }

            if (hIn != IntPtr.Zero)
            {
                WindowsColorSystem.CloseColorProfile(hIn);
                hIn = IntPtr.Zero;
            }

            if (hOut != IntPtr.Zero)
            {
                WindowsColorSystem.CloseColorProfile(hOut);
                hOut = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Returns a profile handle, or IntPtr.Zero on failure; the caller owns the handle and must
        /// close it.
        /// </summary>
        unsafe IntPtr OpenProfile
            (
                byte[] profile
            )
        {
            if (profile.IsNullOrEmpty())
            {
                StringBuilder s = new StringBuilder(256);
                // The buffer size is passed in bytes, two per UTF-16 character, so the
                // 256-character capacity gives 512.
                var sz = (uint)(s.Capacity * 2);
                WindowsColorSystem.GetStandardColorSpaceProfile(0,
                    WindowsColorSystem.LogicalColorSpace.sRGB, s, ref sz);
                return WindowsColorSystem.OpenColorProfile(new WindowsColorSystem.ProfileFilename(s.ToString()),
                    (uint)WindowsColorSystem.AccessMode.Read,
                    WindowsColorSystem.FileShare.Read,
                    WindowsColorSystem.CreateDisposition.OpenExisting);
            }
            {
                // The array is pinned so its address stays fixed during the OpenColorProfile call,
                // and it is unpinned right after.
                var gch = GCHandle.Alloc(profile, GCHandleType.Pinned);
                IntPtr handle = WindowsColorSystem.OpenColorProfile(
                    new WindowsColorSystem.ProfileMemBuffer((byte*)gch.AddrOfPinnedObject(), profile.Length), (uint)WindowsColorSystem.AccessMode.Read, WindowsColorSystem.FileShare.Read, WindowsColorSystem.CreateDisposition.OpenExisting);
                gch.Free();
                if (handle == IntPtr.Zero)
                    return IntPtr.Zero;
                bool b = false;
                b = WindowsColorSystem.IsColorProfileValid(handle, ref b);
                // A profile that fails the validity check is closed here, so the caller only ever
                // receives IntPtr.Zero or a handle that passed the check.
                if (!b)
                {
                    WindowsColorSystem.CloseColorProfile(handle);
                    return IntPtr.Zero;
                }
                return handle;
            }
        }

        public bool Setup
            (
                byte[] iProfile,
                byte[] oProfile
            )
        {
            // Any earlier transform and profiles are released first; after a false return, handles
            // opened so far stay set until the next Clear or Setup.
            Clear();

            {
                if ((hIn = OpenProfile(iProfile)) == IntPtr.Zero)
                    return false;
            }

            {
                if ((hOut = OpenProfile(oProfile)) == IntPtr.Zero)
                    return false;
            }

            // The two profiles are chained from input to output, with one intent value passed for
            // the pair and BestMode requested.
            IntPtr[] handles = { hIn, hOut };
            uint[] dwIntent = { 0 };
            var cm = WindowsColorSystem.ColorTransformMode.BestMode;
            xform = WindowsColorSystem.CreateMultiProfileTransform(handles, 2, dwIntent, 1, cm, 0);  

            return xform != IntPtr.Zero;      
        }

        public unsafe bool TransformBlock(byte* dst, bool dstGap32, uint outCS, uint outBpp, byte* src,
            int width, int height, uint inCS, int channels, int channelSize, bool gap32, bool wasSetup)
        {
            int softstride = (int)GraphicsExtensions.GetLineBytes(width, channels * channelSize, gap32);
            byte* psrc = src;
            int stride = (int)GraphicsExtensions.GetLineBytes(width, (int)outBpp, dstGap32);
            byte* pdst = dst;

            for (int y = 0; y < height; y++)
            {
                psrc += softstride;
                pdst += stride;
            }
            return true;
        }
    }
}
