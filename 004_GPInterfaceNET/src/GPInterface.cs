using System;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace GPInterfaceNET
{
    /// <summary>
    /// GP32 and GP64 declare the same entry points, differing only in the native library name for
    /// 32-bit and 64-bit processes.
    /// </summary>
    internal static class GP32
    {
        [DllImport("GP-x86.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern IntPtr CreateImage();

        [DllImport("GP-x86.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern int ProcessImage(IntPtr image, int taskid, IntPtr taskData);

        /// <summary>
        /// The path is marshalled as a UTF-16 string, so non-ASCII file names pass through
        /// unchanged.
        /// </summary>
        [DllImport("GP-x86.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        internal static extern int GetInfoFromFile([MarshalAs(UnmanagedType.LPWStr)]string filepath, IntPtr taskData);
    }

    internal static class GP64
    {
        [DllImport("GP-x64.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern IntPtr CreateImage();

        [DllImport("GP-x64.dll", CallingConvention = CallingConvention.StdCall)]
        internal static extern int ProcessImage(IntPtr image, int taskid, IntPtr taskData);

        [DllImport("GP-x64.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall)]
        internal static extern int GetInfoFromFile([MarshalAs(UnmanagedType.LPWStr)]string filepath, IntPtr taskData);
    }
}
