/*
 * Ties a delegate to a GC handle on a caller-supplied object, so native code can be given an
 * IntPtr that later leads back to that object. Set frees any earlier handle before it stores the
 * new delegate and allocates a new handle. Dispose or the finalizer frees it again. Pointer
 * reports IntPtr.Zero whenever no handle is allocated.
 */
using System;
using System.Runtime.InteropServices;
using Logging;

namespace Logging
{
    public static class GcHandleExtensions
    {
        #region methods

        /// <summary>
        /// Allocate a GC handle for an object.
        /// </summary>
        /// <returns>Pointer to the allocated handle.</returns>
        public static IntPtr AllocToIntPtr(this object value)
        {
            // GCHandle.Alloc with no handle type gives a normal handle, which keeps the object
            // alive until Free is called.
            return HandleToIntPtr(GCHandle.Alloc(value));
        }

        /// <summary>
        /// Allocate a GC handle for an object.
        /// </summary>
        /// <returns>Allocated handle.</returns>
        public static System.Runtime.InteropServices.GCHandle AllocHandle(this object value)
        {
            return System.Runtime.InteropServices.GCHandle.Alloc(value);
        }

        /// <summary>
        /// Conversion from GC handle to an IntPtr.
        /// </summary>
        /// <returns>Pointer.</returns>
        public static IntPtr HandleToIntPtr(this GCHandle value)
        {
            return GCHandle.ToIntPtr(value);
        }
        #endregion
    }
};

namespace Utils
{
    public class UnmanagedCallbackHolder<T> : IDisposable where T : Delegate
    {
        public T Callback { get; set; }

        public IntPtr Pointer
        {
            get
            {
                if (!Handle.IsAllocated)
                    return IntPtr.Zero;
                return GcHandleExtensions.HandleToIntPtr(Handle);
            }
        }

        public GCHandle Handle { get; private set; }

        public UnmanagedCallbackHolder()
        {
        }

        public UnmanagedCallbackHolder(T clbFun, object clbObjectParam)
        {
            Set(clbFun, clbObjectParam);
        }

        /// <summary>
        /// Frees the handle only when one is allocated and then resets it, so a second call finds
        /// nothing to free.
        /// </summary>
        private void Clear()
        {
            Callback = default(T);
            if (Handle.IsAllocated)
            {
                Handle.Free();
                Handle = default(GCHandle);
            }
        }

        public void Dispose()
        {
            Clear();
            GC.SuppressFinalize(this);
        }

        ~UnmanagedCallbackHolder()
        {
            Clear();
        }

        public void Set(T clbFun, object clbObjectParam)
        {
            Clear();
            Callback = clbFun;
            // A null object allocates no handle, so Pointer stays IntPtr.Zero while Callback is
            // still set.
            if (clbObjectParam != null)
                Handle = GcHandleExtensions.AllocHandle(clbObjectParam);
        }
    }
};
