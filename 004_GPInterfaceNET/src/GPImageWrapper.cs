/*
 * Owns one native GP image handle and runs operations on it as GPInterface.ProcessImage tasks,
 * each described by a Data_* struct. Create obtains the handle, optionally with a blank page.
 * Loading, seeking, scaling, colour conversion, painting and saving then act on that handle, and
 * Clear or Dispose destroys it together with any progress callback. Page facts such as size, page
 * count, pixel type and resolution come from a cached GetInfo result. Operations that change the
 * page invalidate that cache, and the next read of Info, Width or Height fetches it again.
 * GetBitmap and GetPageBitmapData copy the current page into managed memory.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using Logging;
using Utils;

namespace GPInterfaceNET
{
    public class GPImageWrapper : IDisposable
    {
        /// <summary>
        /// Sent with every load; when set, the library turns the picture according to its EXIF
        /// orientation tag.
        /// </summary>
        public bool AutoRotateByExifOrientationTag { get; set; } = true;

        /// <summary>
        /// Zero means no image. GPInterface.ProcessImage returns NotInitialized for any task on a
        /// zero handle.
        /// </summary>
        private IntPtr image = IntPtr.Zero;
        public IntPtr Handle { get { return image; } }

        /// <summary>
        /// When set, loads keep the file's own colour model (makeRawOutput). Otherwise samples
        /// deeper than 8 bits are reduced to their top 8 bits.
        /// </summary>
        public bool LoadInNativeColorspace { get; set; }

        /// <summary>
        /// Holds the callback delegate and its parameter that were handed to the library.
        /// SetCallback replaces it and Clear disposes it.
        /// </summary>
        private Utils.UnmanagedCallbackHolder<GPInterface.GPCallback> cbh = null;//callback holder

        /// <summary>
        /// A zero width marks the cache as stale.
        /// </summary>
        private GPInterface.Data_GetInfo iinfo = new GPInterface.Data_GetInfo() { width = IntPtr.Zero };//image info

        private void InvalidateInfo()
        {
            iinfo.width = IntPtr.Zero;
        }

        /// <summary>
        /// Asks for the current page (pageIdx -1), and only when the cache is stale. The result
        /// code is not checked: whatever struct comes back becomes the cache. If its width is still
        /// zero the cache stays stale, and the next read asks again.
        /// </summary>
        private void RefreshInfo()
        {
            if (iinfo.width == IntPtr.Zero)
            {
                iinfo.pageIdx = (IntPtr)(-1);
                object outData;
                GPInterface.ProcessImage(image, GPInterface.TaskId.GetInfo, iinfo, out outData);
                if (outData != null) iinfo = (GPInterface.Data_GetInfo)outData;
            }
        }

        /// <summary>
        /// Returns a copy of the cached struct, and may call into the library first when the cache
        /// is stale.
        /// </summary>
        public GPInterface.Data_GetInfo Info { get { RefreshInfo(); return iinfo; } }

        /// <summary>
        /// Returns 0 when there is no image, without asking the library.
        /// </summary>
        public int Width { get { if (IsEmpty()) return 0; RefreshInfo(); return iinfo.width.ToInt32(); } }

        public int Height { get { if (IsEmpty()) return 0; RefreshInfo(); return iinfo.height.ToInt32(); } }

        /// <summary>
        /// Destroys any current image and callback first, so the same wrapper can be created again.
        /// </summary>
        public Utils.RC Create()
        {
            Clear();
            return GPInterface.CreateImage(out image);
        }

        /// <summary>
        /// With scan0 zero, the library fills a width x height page of pf's pixel type with
        /// backgroundColor. The stride of -1 means rows padded to 4 bytes.
        /// </summary>
        public Utils.RC Create(int width, int height, PixelFormat pf, ulong backgroundColor = 0)
        {
            Utils.RC rc = Create();
            if (rc != Utils.RC.Ok) return rc;
            var taskData = new GPInterface.Data_CreateImage()
            {
                mpx = new GPInterface.Data_MemoryPixmap() { width = width, height = height, stride = -1, pixelType = (uint)GPInterface.PixelFormat2PixelType(pf), scan0 = IntPtr.Zero },
                backgroundColor = backgroundColor
            };
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.CreateFromMemoryPixmap, taskData, out outData);
        }

        public bool IsEmpty()
        {
            return image == IntPtr.Zero;
        }

        public Utils.RC SetCallback(GPInterface.GPCallback clbFun, object clbParam)
        {
            // Each call creates a new holder; the previous one is disposed once the library has
            // accepted the new one. The current holder lives until Clear disposes it.
            Utils.UnmanagedCallbackHolder<GPInterface.GPCallback> prevCbh = cbh;
            cbh = new Utils.UnmanagedCallbackHolder<GPInterface.GPCallback>(clbFun, clbParam);

            GPInterface.Data_SetCallback taskData = new GPInterface.Data_SetCallback()
            {
                clbFun = cbh.Callback,
                clbParam = cbh.Pointer
            };
            object outData;
            Utils.RC rc = GPInterface.ProcessImage(image, GPInterface.TaskId.SetCallback, taskData, out outData);
            // On failure the new holder is dropped and the earlier one is kept, so the library's
            // existing callback keeps its holder.
            if (rc != Utils.RC.Ok) { cbh.Dispose(); cbh = prevCbh; }
            else if (prevCbh != null) prevCbh.Dispose();
            return rc;
        }

        /// <summary>
        /// After the handle and holder are released they are set to null, so a second call finds
        /// nothing left to release.
        /// </summary>
        public void Clear()
        {
            if (image != IntPtr.Zero)
            {
                object outData;
                var rc = GPInterface.ProcessImage(image, GPInterface.TaskId.DestroyImage, null, out outData);
                image = IntPtr.Zero;
            }
            if (cbh != null) cbh.Dispose();
            cbh = null;
            InvalidateInfo();
        }

        /// <summary>
        /// The finalizer also runs Clear, so a wrapper that was never disposed still destroys its
        /// native image when it is collected.
        /// </summary>
        ~GPImageWrapper()
        {
            Dispose(false);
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

        /// <summary>
        /// The cached info is invalidated first so that facts from the previous image are not
        /// reused.
        /// </summary>
        public Utils.RC LoadFromFile(string filepath)
        {
            if (filepath.IsNullOrEmpty()) return Utils.RC.InvalidParameter;
            InvalidateInfo();
            GPInterface.Data_LoadFromFile taskData = new GPInterface.Data_LoadFromFile(filepath)
            {
                autoRotateByExifOrientationTag = AutoRotateByExifOrientationTag ? (byte)1 : (byte)0
            };
            if (LoadInNativeColorspace)
                taskData.makeRawOutput = 1;
            else
                taskData.sampleDepthBehavior = (int)GPLoadSampleDepthBehavior.TopSample;
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.LoadFromFile, taskData, out outData);
        }

        /// <summary>
        /// The buffer is pinned only for the duration of the call. The LoadFromFile task reads from
        /// io.buffer when that is set, with filePath left null. Any exception, for example from
        /// pinning, returns InternalError.
        /// </summary>
        public Utils.RC LoadFromMemory(byte[] filebuffer)
        {
            if (filebuffer.IsNullOrEmpty()) return Utils.RC.InvalidParameter;
            InvalidateInfo();
            GCHandle? gch = null;
            try
            {
                gch = GCHandle.Alloc(filebuffer, GCHandleType.Pinned);
                IntPtr filebufferPtr = gch?.AddrOfPinnedObject() ?? IntPtr.Zero;
                GPInterface.Data_LoadFromFile taskData = new GPInterface.Data_LoadFromFile(null)
                {
                    autoRotateByExifOrientationTag = AutoRotateByExifOrientationTag ? (byte)1 : (byte)0
                };
                taskData.io.buffer = filebufferPtr;
                taskData.io.bufferSize = (UIntPtr)filebuffer.Length;
                if (LoadInNativeColorspace)
                    taskData.makeRawOutput = 1;
                else
                    taskData.sampleDepthBehavior = (int)GPLoadSampleDepthBehavior.TopSample;
                object outData;
                return GPInterface.ProcessImage(image, GPInterface.TaskId.LoadFromFile, taskData, out outData);
            }
            catch
            {
                return Utils.RC.InternalError;
            }
            finally
            {
                if (gch?.IsAllocated == true && gch != null)
                    ((GCHandle)gch).Free();
            }
        }

        /// <summary>
        /// Page indexes are zero-based, which is how AddCell seeks from page 1 onward after a load.
        /// </summary>
        public Utils.RC SeekToPage(int pageIndex)
        {
            InvalidateInfo();
            GPInterface.Data_SeekToPage taskData = new GPInterface.Data_SeekToPage(pageIndex);
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.SeekToPage, taskData, out outData);
        }

        /// <summary>
        /// Reads the [Image] keys of ini: OutFilepath, PictureFormat as a Utils.FileType,
        /// PixelType, XRes and YRes (defaulting to the image's own), Dithering (default on) and
        /// Append (default off). The format details are allocated in unmanaged memory and freed in
        /// the finally block.
        /// </summary>
        public Utils.RC SaveToFile(Logging.IniFile ini)
        {
            IntPtr ptr = IntPtr.Zero;
            Utils.RC rc = Utils.RC.InternalError;
            try
            {
                var taskData = new GPInterface.Data_SaveToFile(ini.GetString("Image", "OutFilepath"))
                {
                    pictureFormat = (ulong)GPInterface.ToPictureFormat((Utils.FileType)ini.GetInt("Image", "PictureFormat", (int)Utils.FileType.Tiff)),
                    pixelType = (uint)ini.GetInt("Image", "PixelType", (int)Utils.PixelType.RGB_24),
                    xres = (float)ini.GetDecimal("Image", "XRes", (decimal)Info.xres, 0),
                    yres = (float)ini.GetDecimal("Image", "YRes", (decimal)Info.yres, 0),
                    dither = ini.GetBool("Image", "Dithering", true) ? (byte)1 : (byte)0,
                    appendToFile = ini.GetBool("Image", "Append", false) ? (byte)1 : (byte)0
                };
                // JPEG gets process 192 (0xC0, baseline) with JpegQuality defaulting to 85. TIFF
                // gets TiffCompression, defaulting to Adobe Flate. Other formats are sent without
                // details.
                switch ((Utils.PictureFormat)(long)taskData.pictureFormat)
                {
                    case Utils.PictureFormat.JPEG:
                        var details = new GPInterface.JPEG_Details(192) { quality = ini.GetInt("Image", "JpegQuality", 85) };
                        taskData.formatDetails = details.StructToPtr();
                        break;
                    case Utils.PictureFormat.TIFF:
                        var tif = new GPInterface.TIFF_Details(ini.GetInt("Image", "TiffCompression", (int)Utils.TiffCompression.cmprsAdobeFlate));
                        taskData.formatDetails = tif.StructToPtr();
                        break;
                }
                ptr = taskData.formatDetails;
                object outData;
                rc = GPInterface.ProcessImage(image, GPInterface.TaskId.SaveToFile, taskData, out outData);
            }
            catch
            { }
            finally
            {
                if (ptr != IntPtr.Zero) Marshal.FreeHGlobal(ptr);
            }
            return rc;
        }

        /// <summary> see note inside</summary>
        public Utils.RC GetBitmap(out Bitmap bitmap, bool setOpacity, int opacityPercent)
        {
            bitmap = null;
            GpBitmapData pageBd = null;
            if (IsEmpty()) return Utils.RC.InvalidParameter;
            Utils.RC rc = Utils.RC.InternalError;
            try
            {
                // This changes the wrapper's own image, and the conversions stay after the call.
                // Opacity below 100 on a page without alpha first converts the page to 32bppArgb
                // so there is alpha to scale. The alpha factor is the percentage * 65535 / 100,
                // rounded, so 50 gives 32768.
                if (setOpacity)
                {
                    bool noAlpha = !((Utils.PixelType)Info.pixelType).HasALpha();
                    if (noAlpha && opacityPercent < 100)
                    {
                        rc = ConvertColorspace(PixelFormat.Format32bppArgb);
                        if (rc != Utils.RC.Ok) return rc;
                        noAlpha = false;
                    }
                    if (!noAlpha)
                    {
                        ushort alpha = (ushort)(opacityPercent * 65535.0 / 100 + 0.5);
                        rc = Opaque(alpha);
                        if (rc != Utils.RC.Ok) return rc;
                    }
                }
                rc = ConvertColorspace(PixelFormat.Format32bppArgb);//bitmap does not support grayscale images with bitdepth>8, set to 32bppArgb
                if (rc != Utils.RC.Ok) return rc;
                // The pixels are copied twice: first into pageBd's pinned array, then into the
                // bitmap. Disposing pageBd in the finally block releases the pin.
                rc = GetPageBitmapData(out pageBd);
                if (rc != Utils.RC.Ok) return rc;
                bitmap = GPInterface.CreateBitmap(pageBd.Data, pageBd.Width, pageBd.Height, PixelFormat.Format32bppArgb);
            }
            catch
            {
                rc = Utils.RC.UndefinedError;
            }
            finally
            {
                if (pageBd != null) pageBd.Dispose();
            }
            return rc;
        }

        /// <summary>
        /// The default scaleType of Data_Scale is 1, which is bilinear.
        /// </summary>
        public Utils.RC Scale(int width, int height)
        {
            InvalidateInfo();
            var taskData = new GPInterface.Data_Scale(width, height);
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.Scale, taskData, out outData);
        }

        /// <summary>
        /// x and y stay 0, and width and height of -1 reach the page edges, so the whole page is
        /// filled.
        /// </summary>
        public Utils.RC FillColor(ulong fillColor)
        {
            var taskData = new GPInterface.Data_Painter()
            {
                cmd = GPInterface.PainterCommand.FillRectangle,
                roundRadius = 0,
                brushColor = fillColor,
                width = -1,
                height = -1,
                unitInPercents = 0,
            };
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.Painter, taskData, out outData);
        }

        /// <summary>
        /// Each pixel's alpha is multiplied by alpha / 65535, so 65535 leaves it unchanged.
        /// </summary>
        public Utils.RC Opaque(ushort alpha)
        {
            var taskData = new GPInterface.Data_Opaque() { alpha = alpha };
            object outData;
            return GPInterface.ProcessImage(image, GPInterface.TaskId.Opaque, taskData, out outData);
        }

        /// <summary>
        /// Copies the whole current page, in its own pixel type, into a pinned managed array with
        /// rows padded to 4 bytes. For example, a 30-byte row gets a stride of 32. On success the
        /// pin passes to pageBd, which the caller must dispose to release it.
        /// </summary>
        public Utils.RC GetPageBitmapData(out GpBitmapData pageBd)
        {
            pageBd = null;
            GPInterface.Data_GetRawTile taskData = new GPInterface.Data_GetRawTile();
            // tile is a ref into taskData, so the fields set below end up in the struct sent to
            // the library.
            ref GPInterface.Data_MemoryPixmap tile = ref taskData.mpx;
            tile.width = Width;
            tile.height = Height;
            tile.stride = (int)GPInterface.GetLineBytes(tile.width, (Utils.PixelType)Info.pixelType, true);
            tile.pixelType = Info.pixelType;
            byte[] filebuffer = new byte[tile.stride * tile.height];

            GCHandle obj = GCHandle.Alloc(filebuffer, GCHandleType.Pinned);
            tile.scan0 = obj.AddrOfPinnedObject();

            object outData;
            Utils.RC rc = GPInterface.ProcessImage(Handle, GPInterface.TaskId.GetRawTile, taskData, out outData);
            if (rc != Utils.RC.Ok)
            {
                // No GpBitmapData takes the pin on failure, so it is released here.
                if (obj.IsAllocated) obj.Free();
                return rc;
            }

            pageBd = new GpBitmapData()
            {
                Width = Width,
                Height = Height,
                Stride = tile.stride,
                PixelFormat = GPInterface.PixelType2PixelFormat((Utils.PixelType)Info.pixelType),
                Scan0 = tile.scan0,
                Data = filebuffer,
                gch = obj
            };
            return rc;
        }

        /// <summary>
        /// The pixel type changes, so the cached info is invalidated; dither stays off.
        /// </summary>
        public Utils.RC ConvertColorspace(PixelFormat pf)
        {
            InvalidateInfo();
            GPInterface.Data_ConvertColorspace taskData = new GPInterface.Data_ConvertColorspace(GPInterface.PixelFormat2PixelType(pf));
            object outData;
            return GPInterface.ProcessImage(Handle, GPInterface.TaskId.ConvertColorspace, taskData, out outData);
        }

        /// <summary>
        /// Runs the same task with a GP pixel type given directly, for types that have no
        /// System.Drawing counterpart.
        /// </summary>
        public Utils.RC ConvertColorspace(Utils.PixelType pt)
        {
            InvalidateInfo();
            GPInterface.Data_ConvertColorspace taskData = new GPInterface.Data_ConvertColorspace(pt);
            object outData;
            return GPInterface.ProcessImage(Handle, GPInterface.TaskId.ConvertColorspace, taskData, out outData);
        }
    }
}
