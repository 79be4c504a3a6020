using System;
using System.Drawing;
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

    /// <summary>
    /// How LoadFromFile hands over samples deeper than 8 bits: AsIs reports the file's own depth
    /// (e.g. RGB_48), TopSample keeps the top 8 bits of each sample (RGB_24).
    /// </summary>
    public enum GPLoadSampleDepthBehavior { AsIs = 0, TopSample = 2 }

    /// <summary>Pages of other colour models (CMYK, YCbCr) come out as RGB unless makeRawOutput is set.</summary>
    public enum GPColorProfileAction { Ignore = 0, ConvertToSRGB = 1 }

    /// <summary>
    /// Data_CropSizeTo.x1/y1: Leave takes them as the width and height of the rectangle at x0/y0,
    /// Assume as the right and bottom margins (the far corner is assumed at width - x1, height - y1).
    /// </summary>
    public enum GPCropX1Y1Behavior { Leave = 0, Assume = 1 }

    public enum GPCallbackMode { Start = 0, InProgress = 1, Complete = 2 }

    /// <summary>
    /// The contract with the native GP library: task ids, task data (sequential layouts; the
    /// native side, stubs/GP/gp.h, follows them field by field) and the calls that marshal them.
    /// Every task returns a Utils.RC number. Colours of 64 bits are A:R:G:B with 16 bits each, of
    /// 32 bits A:R:G:B with 8 bits each. A raw tile holds pixels as System.Drawing lays them out:
    /// RGB types blue first, MONO one bit per pixel with 1 for white, rows stride bytes apart
    /// (-1: GetLineBytes with the 4-byte gap).
    /// </summary>
    public static class GPInterface
    {
        public enum TaskId
        {
            DestroyImage = 1, Dispose = DestroyImage, SetCallback = 2, ImageSettings = 3,
            LoadFromFile = 10, SeekToPage = 11, GetInfo = 12, CreateFromMemoryPixmap = 13,
            SaveToFile = 20,
            GetRawTile = 30, GetTile = 31, SetRawTile = 32,
            ConvertColorspace = 40, Opaque = 41, Painter = 42, Scale = 43,
            Rotate = 50, Mirror = 51, CropSizeTo = 52, AutoCrop = 53,
            Grayscale = 60, Levels = 61, Contrast = 62, Gamma = 63, Brightness = 64, Sharpen = 65, SmoothingNoise = 66, BinaryThreshold = 67,
            AddWatermark = 70
        }

        /// <summary>The numbers of Tp_PagePainter.Command, which the engine casts to this.</summary>
        public enum PainterCommand { FillRectangle = 0, DrawRectangle = 1, Rectangle = 2 }

        /// <summary>Results of the GP calls: Utils.RC numbers; rcOK is RC 0.</summary>
        public enum GPResults : uint { rcOK = 0 }

        /// <summary>Progress: userData points to a Data_CallbackData; false stops the task.</summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate bool GPCallback(IntPtr userData);

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_IO { public IntPtr buffer; public UIntPtr bufferSize; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_MemoryPixmap { public IntPtr scan0; public int width; public int height; public int stride; public uint pixelType; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_CallbackData { public double pos; public IntPtr userData; public GPCallbackMode mode; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_SetCallback { public GPCallback clbFun; public IntPtr clbParam; }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct Data_ImageSettings { [MarshalAs(UnmanagedType.LPWStr)] public string spoolFilePath; }

        /// <summary>From filePath, or from io.buffer when that is set; lastError comes back filled on failure.</summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct Data_LoadFromFile
        {
            public Data_IO io;
            [MarshalAs(UnmanagedType.LPWStr)] public string filePath;
            public int sampleDepthBehavior;
            public int colorProfileAction;
            public byte autoRotateByExifOrientationTag;
            public byte makeRawOutput;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)] public string lastError;

            public Data_LoadFromFile(string filePath) { this = default; this.filePath = filePath; }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Metadata { public IntPtr iptc; public IntPtr exif; public int iptcSize; public int exifSize; public byte expandBinaryToReadable; }

        /// <summary>pageIdx in: -1 for the current page, else the page asked about.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_GetInfo
        {
            public ulong pictureFormat;
            public IntPtr width;
            public IntPtr height;
            public IntPtr pages;
            public IntPtr pageIdx;
            public Data_Metadata meta;
            public uint pixelType;
            public float xres;
            public float yres;
            public int orientationAngle;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 256)] public uint[] pal;

            public Data_GetInfo(bool allocatePalette) { this = default; pageIdx = (IntPtr)(-1); if (allocatePalette) pal = new uint[256]; }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_SeekToPage { public int pageIdx; public Data_SeekToPage(int pageIdx) { this.pageIdx = pageIdx; } }

        /// <summary>pixelType 0 keeps the image's own; formatDetails points to JPEG_Details or TIFF_Details.</summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct Data_SaveToFile
        {
            public ulong pictureFormat;
            public IntPtr formatDetails;
            [MarshalAs(UnmanagedType.LPWStr)] public string filePath;
            public uint pixelType;
            public float xres;
            public float yres;
            public byte dither;
            public byte appendToFile;

            public Data_SaveToFile(string filePath) { this = default; this.filePath = filePath; }
        }

        /// <summary>process: the JPEG frame marker, 0xC0 baseline or 0xC2 progressive.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct JPEG_Details { public int process; public int quality; public JPEG_Details(int process) { this.process = process; quality = 85; } }

        /// <summary>compression: the TIFF compression tag value (Utils TiffCompression), -1 for a fitting one.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct TIFF_Details { public int compression; public TIFF_Details(int compression) { this.compression = compression; } }

        /// <summary>
        /// A page of mpx's size and pixel type, filled from mpx.scan0 or, when that is zero, with
        /// backgroundColor; xres/yres 0 give 96 dpi.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_CreateImage { public ulong backgroundColor; public Data_MemoryPixmap mpx; public float xres, yres; }

        /// <summary>The top-left mpx.width x mpx.height pixels of the page, in mpx.pixelType.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_GetRawTile { public Data_MemoryPixmap mpx; }

        /// <summary>The page's rectangle x0, y0, width, height, resized to mpx's size, in mpx.pixelType.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_GetTile
        {
            public Data_MemoryPixmap mpx;
            public int x0, y0, width, height;
            public Data_GetTile(Data_MemoryPixmap mpx, int x0, int y0, int width, int height) { this.mpx = mpx; this.x0 = x0; this.y0 = y0; this.width = width; this.height = height; }
        }

        /// <summary>mpx's pixels put on the page at x0, y0.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_SetRawTile { public Data_MemoryPixmap mpx; public int x0; public int y0; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_ConvertColorspace
        {
            public uint pixelType;
            public byte dither;
            public Data_ConvertColorspace(Utils.PixelType pt) { pixelType = (uint)pt; dither = 0; }
        }

        /// <summary>scaleType: Utils.ScaleType (0 nearest, 1 bilinear, 2 bicubic, 8 Lanczos).</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Scale
        {
            public int width, height, scaleType;
            public Data_Scale(int width, int height) { this.width = width; this.height = height; scaleType = 1; }
        }

        /// <summary>
        /// Width or height -1 reaches the page edge. With unitInPercents the rectangle is in percent of
        /// the page size, pen width and round radius in percent of its mean side; else pixels.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Painter
        {
            public ulong brushColor;
            public ulong penColor;
            public double penWidth;
            public double roundRadius;
            public PainterCommand cmd;
            public int x, y, width, height;
            public byte unitInPercents;
        }

        /// <summary>Every pixel's alpha is multiplied by alpha / 65535.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Opaque { public ushort alpha; }

        /// <summary>Clockwise degrees; the page grows to hold the turned picture.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Rotate { public double angle; public ulong backgroundColor; public byte interpolate; }

        /// <summary>flip: 1 left-right, 2 top-bottom, 3 both.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Mirror { public int flip; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_CropSizeTo { public long x0, y0, x1, y1; public ulong backgroundColor; public GPCropX1Y1Behavior x1y1mode; }

        /// <summary>tolerance: percent of the full scale a border pixel may differ from backgroundColor.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_AutoCrop { public ulong backgroundColor; public double tolerance; }

        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Grayscale { }

        /// <summary>Each channel stretched over the full range.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Levels { }

        /// <summary>Unsharp mask: radius in pixels, amount in percent, threshold in levels.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Sharpen { public double radius; public int amount; public int threshold; }

        /// <summary>percent -100..100, or the range stretched when autoContrast is set.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Contrast { public int percent; public byte autoContrast; }

        /// <summary>Gamma in percent: 100 leaves the page as it is.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Gamma { public int percent; }

        /// <summary>-100..100 percent of the full scale added.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_Brightness { public int percent; }

        /// <summary>type 0: 3x3 median; otherwise a 3x3 Gaussian.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_SmoothingNoise { public int type; }

        /// <summary>The page becomes MONO: luminance at or above threshold white, the rest black.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct Data_BinaryThreshold { public byte threshold; }

        /// <summary>
        /// An image (filePath, or io.buffer when set) scaled to imageSizePercent of the page (-1 as it
        /// is), or a text whose line height is textSizePercent of the page height; turned by
        /// rotationAngle degrees clockwise; placed by xpos/ypos (-1 left/top, 0 centre, 1
        /// right/bottom) and moved inwards by the offsets (pixels, or percent of the page).
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        public struct Data_AddWatermark
        {
            public Data_IO io;
            public double textSizePercent;
            public double imageSizePercent;
            public double rotationAngle;
            public double xOffset;
            public double yOffset;
            [MarshalAs(UnmanagedType.LPWStr)] public string text;
            [MarshalAs(UnmanagedType.LPWStr)] public string filePath;
            [MarshalAs(UnmanagedType.LPWStr)] public string fontFamily;
            public uint textForeColor;
            public uint textBackColor;
            public int xpos, ypos;
            public int opacity;
            public byte bold, italic, underline, offsetUnitInPercents, setOpacity;

            public Data_AddWatermark(string text, string filePath)
            {
                this = default;
                this.text = text; this.filePath = filePath;
                textSizePercent = 5; imageSizePercent = -1; textForeColor = 0xFF000000; opacity = 100;
            }
        }

        public static Utils.RC CreateImage(out IntPtr image)
        {
            image = IntPtr.Size == 8 ? GP64.CreateImage() : GP32.CreateImage();
            return image == IntPtr.Zero ? Utils.RC.OutOfMemory : Utils.RC.Ok;
        }

        /// <summary>
        /// inData (a Data_* struct or null) goes to the library in unmanaged memory; outData is the
        /// same struct read back after the call, failed or not (null when inData is).
        /// </summary>
        public static Utils.RC ProcessImage(IntPtr image, TaskId taskId, object inData, out object outData)
        {
            outData = null;
            if (image == IntPtr.Zero) return Utils.RC.NotInitialized;
            IntPtr ptr = IntPtr.Zero;
            try
            {
                if (inData != null)
                {
                    int size = Marshal.SizeOf(inData);
                    ptr = Marshal.AllocHGlobal(size);
                    Marshal.Copy(new byte[size], 0, ptr, size);
                    Marshal.StructureToPtr(inData, ptr, false);
                }
                int rc = IntPtr.Size == 8 ? GP64.ProcessImage(image, (int)taskId, ptr) : GP32.ProcessImage(image, (int)taskId, ptr);
                if (inData != null) outData = Marshal.PtrToStructure(ptr, inData.GetType());
                return (Utils.RC)(uint)rc;
            }
            finally
            {
                if (ptr != IntPtr.Zero)
                {
                    Marshal.DestroyStructure(ptr, inData.GetType());
                    Marshal.FreeHGlobal(ptr);
                }
            }
        }

        /// <summary>The first page's info without keeping the file open; meta stays empty.</summary>
        public static Utils.RC GetInfoFromFile(string filepath, out Data_GetInfo info)
        {
            info = new Data_GetInfo(true);
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(Data_GetInfo)));
            try
            {
                Marshal.StructureToPtr(info, ptr, false);
                int rc = IntPtr.Size == 8 ? GP64.GetInfoFromFile(filepath, ptr) : GP32.GetInfoFromFile(filepath, ptr);
                info = (Data_GetInfo)Marshal.PtrToStructure(ptr, typeof(Data_GetInfo));
                return (Utils.RC)(uint)rc;
            }
            finally { Marshal.FreeHGlobal(ptr); }
        }

        public static IntPtr StructToPtr<T>(this T s) where T : struct
        {
            IntPtr ptr = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(T)));
            Marshal.StructureToPtr(s, ptr, false);
            return ptr;
        }

        public static Utils.PixelType PixelFormat2PixelType(PixelFormat pf)
        {
            switch (pf)
            {
                case PixelFormat.Format1bppIndexed: return Utils.PixelType.MONO;
                case PixelFormat.Format4bppIndexed: return Utils.PixelType.INDEXED_4;
                case PixelFormat.Format8bppIndexed: return Utils.PixelType.INDEXED_8;
                case PixelFormat.Format16bppGrayScale: return Utils.PixelType.GRAY_16;
                case PixelFormat.Format24bppRgb: return Utils.PixelType.RGB_24;
                case PixelFormat.Format32bppRgb: return Utils.PixelType.RGBX_32;
                case PixelFormat.Format32bppArgb:
                case PixelFormat.Format32bppPArgb: return Utils.PixelType.RGBA_32;
                case PixelFormat.Format48bppRgb: return Utils.PixelType.RGB_48;
                case PixelFormat.Format64bppArgb:
                case PixelFormat.Format64bppPArgb: return Utils.PixelType.RGBA_64;
                default: return Utils.PixelType.Unknown;
            }
        }

        public static PixelFormat PixelType2PixelFormat(Utils.PixelType pt)
        {
            switch (pt)
            {
                case Utils.PixelType.MONO:
                case Utils.PixelType.INDEXED_1: return PixelFormat.Format1bppIndexed;
                case Utils.PixelType.INDEXED_4: return PixelFormat.Format4bppIndexed;
                case Utils.PixelType.INDEXED_8: return PixelFormat.Format8bppIndexed;
                case Utils.PixelType.GRAY_16: return PixelFormat.Format16bppGrayScale;
                case Utils.PixelType.RGB_24: return PixelFormat.Format24bppRgb;
                case Utils.PixelType.RGBX_32: return PixelFormat.Format32bppRgb;
                case Utils.PixelType.RGBA_32: return PixelFormat.Format32bppArgb;
                case Utils.PixelType.RGB_48: return PixelFormat.Format48bppRgb;
                case Utils.PixelType.RGBA_64: return PixelFormat.Format64bppArgb;
                default: return PixelFormat.Undefined;
            }
        }

        /// <summary>Bytes of a row of width pixels: with gap padded to 4 bytes, without it to whole bytes.</summary>
        public static long GetLineBytes(int width, Utils.PixelType pt, bool gap)
        {
            long bits = (long)width * (((uint)pt >> 8) & 0xFF) * ((uint)pt & 0xFF);
            return gap ? (bits + 31) / 32 * 4 : (bits + 7) / 8;
        }

        /// <summary>
        /// Resizes the current page as a Tp_Scale asks: the size in its units (percent of the page,
        /// pixels, or a length at scale.dpi), fitted by fitMode and aligned by fitAlign on a canvas
        /// of fillColor where the fit leaves room or crops; nozoom never enlarges the picture.
        /// </summary>
        public static Utils.RC ResizeImage(IntPtr image, TaskProcessor.Communicator.Tp_Scale scale)
        {
            Utils.RC rc = ProcessImage(image, TaskId.GetInfo, new Data_GetInfo(true), out object o);
            if (rc != Utils.RC.Ok) return rc;
            var info = (Data_GetInfo)o;
            double sw = info.width.ToInt64(), sh = info.height.ToInt64(), w, h;
            if (scale.units == Logging.UnitConverter.LengthUnit.Percent) { w = sw * (double)scale.width / 100; h = sh * (double)scale.height / 100; }
            else
            {
                w = (double)Logging.UnitConverter.ConvertValue(scale.dpi, scale.units, scale.width, Logging.UnitConverter.LengthUnit.Pixel);
                h = (double)Logging.UnitConverter.ConvertValue(scale.dpi, scale.units, scale.height, Logging.UnitConverter.LengthUnit.Pixel);
            }
            if (w < 1 || h < 1) return Utils.RC.InvalidParameter;
            double fx = w / sw, fy = h / sh;
            bool canvas = scale.fitMode == Utils.FitMode.FitInSize || scale.fitMode == Utils.FitMode.FillInSize;
            switch (scale.fitMode)
            {
                case Utils.FitMode.FitInSize:
                case Utils.FitMode.Thumbnail: fx = fy = Math.Min(fx, fy); break;
                case Utils.FitMode.FillInSize: fx = fy = Math.Max(fx, fy); break;
                case Utils.FitMode.FitWidth: fy = fx; break;
                case Utils.FitMode.FitHeight: fx = fy; break;
            }
            if (scale.nozoom) { fx = Math.Min(fx, 1); fy = Math.Min(fy, 1); }
            int tw = Math.Max(1, (int)(sw * fx + 0.5)), th = Math.Max(1, (int)(sh * fy + 0.5));
            rc = ProcessImage(image, TaskId.Scale, new Data_Scale(tw, th) { scaleType = (int)scale.scaleType }, out o);
            if (rc != Utils.RC.Ok || !canvas) return rc;
            int cw = (int)(w + 0.5), ch = (int)(h + 0.5);
            int Offset(int room) => scale.fitAlign == Utils.Position.sub ? 0 : scale.fitAlign == Utils.Position.super ? room : room / 2;
            var crop = new Data_CropSizeTo()
            {
                x0 = -Offset(cw - tw), y0 = -Offset(ch - th), x1 = cw, y1 = ch,
                backgroundColor = Utils.GraphicsExtensions.RGBA32_2_RGBA64(scale.fillColor),
                x1y1mode = GPCropX1Y1Behavior.Leave
            };
            return ProcessImage(image, TaskId.CropSizeTo, crop, out o);
        }

        /// <summary>The picture format of an image file type (Utils.FileType 900..), else Unknown.</summary>
        public static Utils.PictureFormat ToPictureFormat(Utils.FileType ft)
        {
            switch (ft)
            {
                case Utils.FileType.Jpeg: return Utils.PictureFormat.JPEG;
                case Utils.FileType.Tiff: return Utils.PictureFormat.TIFF;
                case Utils.FileType.Png: return Utils.PictureFormat.PNG;
                case Utils.FileType.Gif: return Utils.PictureFormat.GIF;
                case Utils.FileType.Bmp: return Utils.PictureFormat.BMP;
                default: return Utils.PictureFormat.Unknown;
            }
        }

        /// <summary>A bitmap of pixel format pf from rows laid out as GetLineBytes (with gap) gives.</summary>
        public static Bitmap CreateBitmap(byte[] data, int width, int height, PixelFormat pf)
        {
            var bmp = new Bitmap(width, height, pf);
            int stride = (int)GetLineBytes(width, PixelFormat2PixelType(pf), true);
            BitmapData bd = bmp.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, pf);
            for (int y = 0; y < height; y++)
                Marshal.Copy(data, y * stride, bd.Scan0 + y * bd.Stride, Math.Min(stride, Math.Abs(bd.Stride)));
            bmp.UnlockBits(bd);
            return bmp;
        }

        /// <summary>A GP image made from a GDI+ bitmap (24 and 32 bpp as they are, other formats as 32bppArgb).</summary>
        private static Utils.RC FromBitmap(GPImageWrapper gp, Bitmap bmp)
        {
            Utils.RC rc = gp.Create();
            if (rc != Utils.RC.Ok) return rc;
            PixelFormat pf = bmp.PixelFormat == PixelFormat.Format24bppRgb || bmp.PixelFormat == PixelFormat.Format32bppRgb ? bmp.PixelFormat : PixelFormat.Format32bppArgb;
            BitmapData bd = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, pf);
            try
            {
                var data = new Data_CreateImage()
                {
                    mpx = new Data_MemoryPixmap() { width = bmp.Width, height = bmp.Height, stride = bd.Stride, pixelType = (uint)PixelFormat2PixelType(pf), scan0 = bd.Scan0 },
                    xres = bmp.HorizontalResolution,
                    yres = bmp.VerticalResolution
                };
                return ProcessImage(gp.Handle, TaskId.CreateFromMemoryPixmap, data, out _);
            }
            finally { bmp.UnlockBits(bd); }
        }

        /// <summary>Saves a GDI+ image to outFile by the [Image] keys of ini (see GPImageWrapper.SaveToFile).</summary>
        public static Utils.RC SaveToFileViaGP(Image image, string outFile, Logging.IniFile ini, GPCallback clbFun = null, object clbParam = null)
        {
            try
            {
                using (var gp = new GPImageWrapper())
                using (Bitmap bmp = image as Bitmap == null ? new Bitmap(image) : null)
                {
                    Utils.RC rc = FromBitmap(gp, bmp ?? (Bitmap)image);
                    if (rc == Utils.RC.Ok && clbFun != null) rc = gp.SetCallback(clbFun, clbParam);
                    if (rc != Utils.RC.Ok) return rc;
                    ini.SetString("Image", "OutFilepath", outFile);
                    return gp.SaveToFile(ini);
                }
            }
            catch { return Utils.RC.InternalError; }
        }

        /// <summary>A copy of bmp in pixel format pf (with pf's palette for indexed formats), or null with rc set.</summary>
        public static Bitmap ConvertColorspaceViaGP(Bitmap bmp, out Utils.RC rc, PixelFormat pf, bool dither = false, GPCallback clbFun = null, object clbParam = null)
        {
            Bitmap result = null;
            try
            {
                using (var gp = new GPImageWrapper())
                {
                    rc = FromBitmap(gp, bmp);
                    if (rc == Utils.RC.Ok && clbFun != null) rc = gp.SetCallback(clbFun, clbParam);
                    if (rc == Utils.RC.Ok)
                        rc = ProcessImage(gp.Handle, TaskId.ConvertColorspace, new Data_ConvertColorspace(PixelFormat2PixelType(pf)) { dither = dither ? (byte)1 : (byte)0 }, out _);
                    GpBitmapData bd = null;
                    if (rc == Utils.RC.Ok) rc = gp.GetPageBitmapData(out bd);
                    if (rc != Utils.RC.Ok) return null;
                    using (bd)
                    {
                        result = new Bitmap(bd.Width, bd.Height, pf);
                        if ((pf & PixelFormat.Indexed) != 0)
                        {
                            ColorPalette pal = result.Palette;
                            for (int i = 0; i < pal.Entries.Length; i++) pal.Entries[i] = Color.FromArgb((int)gp.Info.pal[i]);
                            result.Palette = pal;
                        }
                        BitmapData rd = result.LockBits(new Rectangle(0, 0, bd.Width, bd.Height), ImageLockMode.WriteOnly, pf);
                        for (int y = 0; y < bd.Height; y++)
                            Marshal.Copy(bd.Data, y * bd.Stride, rd.Scan0 + y * rd.Stride, Math.Min(bd.Stride, Math.Abs(rd.Stride)));
                        result.UnlockBits(rd);
                        result.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution);
                    }
                }
            }
            catch
            {
                result?.Dispose();
                result = null;
                rc = Utils.RC.InternalError;
            }
            return result;
        }

        /// <summary>
        /// Loads an image file (or, when data is given, an image in memory) as a 32bppArgb bitmap
        /// at the file's resolution, its opacity set to opacity percent when setOpacity is.
        /// </summary>
        public static GPResults LoadImageViaGP(out Bitmap bmp, string filePath, byte[] data, bool setOpacity, int opacity, GPCallback clbFun = null, object clbParam = null)
        {
            bmp = null;
            try
            {
                using (var gp = new GPImageWrapper())
                {
                    Utils.RC rc = gp.Create();
                    if (rc == Utils.RC.Ok && clbFun != null) rc = gp.SetCallback(clbFun, clbParam);
                    if (rc == Utils.RC.Ok) rc = data != null ? gp.LoadFromMemory(data) : gp.LoadFromFile(filePath);
                    if (rc != Utils.RC.Ok) return (GPResults)(uint)rc;
                    float xres = gp.Info.xres, yres = gp.Info.yres;
                    rc = gp.GetBitmap(out bmp, setOpacity, opacity);
                    if (bmp != null) bmp.SetResolution(xres, yres);
                    return (GPResults)(uint)rc;
                }
            }
            catch { return (GPResults)(uint)Utils.RC.InternalError; }
        }
    }
}
