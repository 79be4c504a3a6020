/*
 * Tests the GP image engine through its wrapper and its task interface. The pictures are drawn
 * with System.Drawing: 80 × 60 white with a red block, or two grey halves. Apply loads such a
 * picture the way the engine does, runs one task, and copies the result out as 32-bit pixels so
 * the test can check chosen pixels, the size, or the pixel type afterwards. Other tests cover
 * loading, scaling and saving (a TIFF with an appended page, JPEG and PNG), collages, images built
 * from stripes, progress callbacks, and each adjustment task, with expected numbers worked out
 * from the test pictures.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using GPInterfaceNET;
using Xunit;
using static GPInterfaceNET.GPInterface;

public class GPInterfaceNETTests : IDisposable
{
    /// <summary>
    /// A new folder per test instance holds the pictures drawn and the files the engine writes.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), "GPInterfaceNETTests-" + Guid.NewGuid().ToString("N"));

    public GPInterfaceNETTests() { Directory.CreateDirectory(dir); }
    public void Dispose() { try { Directory.Delete(dir, true); } catch { } }
    string PathOf(string name) => Path.Combine(dir, name);

    /// <summary>An 80 x 60 picture saved by System.Drawing: white with a red 30 x 20 block at 10, 10,
    /// or (halves) grey 100 on the left and grey 150 on the right.</summary>
    string Sample(string name, ImageFormat format, bool halves = false)
    {
        using (var b = new Bitmap(80, 60, PixelFormat.Format24bppRgb))
        {
            using (var g = Graphics.FromImage(b))
            {
                g.Clear(halves ? Color.FromArgb(100, 100, 100) : Color.White);
                // Columns 40 to 79 get grey 150 and the rest stays grey 100, so the edge lies
                // between x = 39 and x = 40.
                if (halves) g.FillRectangle(new SolidBrush(Color.FromArgb(150, 150, 150)), 40, 0, 40, 60);
                else g.FillRectangle(Brushes.Red, 10, 10, 30, 20);
            }
            b.Save(PathOf(name), format);
        }
        return PathOf(name);
    }

    /// <summary>
    /// Builds the [Image] section that SaveToFile reads: the output path, the picture format and
    /// the pixel type, with RGB_24 when none is given.
    /// </summary>
    static Logging.IniFile ImageIni(string outFile, Utils.FileType type, Utils.PixelType pixelType = Utils.PixelType.RGB_24)
    {
        var ini = new Logging.IniFile();
        ini.SetString("Image", "OutFilepath", outFile);
        ini.SetInt("Image", "PictureFormat", (int)type);
        ini.SetInt("Image", "PixelType", (int)pixelType);
        return ini;
    }

    /// <summary>Loads a file as the engine's GP helper does, runs one task on it and hands back its
    /// pixels (as 32bppArgb) and pixel type.</summary>
    static Bitmap Apply(string file, TaskId task, object data, out Utils.PixelType pixelType) => Apply(file, img => ProcessImage(img, task, data, out _), out pixelType);

    static Bitmap Apply(string file, Func<IntPtr, Utils.RC> operation, out Utils.PixelType pixelType)
    {
        // The native image handle must be released with the Dispose task, which the outer finally
        // does even when an assertion fails.
        Assert.Equal(Utils.RC.Ok, CreateImage(out IntPtr img));
        try
        {
            // TopSample and ConvertToSRGB are the load options the engine's helper uses, so the
            // pixels match what the product sees.
            var load = new Data_LoadFromFile(file) { sampleDepthBehavior = (int)GPLoadSampleDepthBehavior.TopSample, colorProfileAction = (int)GPColorProfileAction.ConvertToSRGB };
            Assert.Equal(Utils.RC.Ok, ProcessImage(img, TaskId.LoadFromFile, load, out _));
            Assert.Equal(Utils.RC.Ok, operation(img));
            // The size is read after the operation, because tasks such as rotate and crop change
            // it.
            Assert.Equal(Utils.RC.Ok, ProcessImage(img, TaskId.GetInfo, new Data_GetInfo(true), out object o));
            var info = (Data_GetInfo)o;
            int w = info.width.ToInt32(), h = info.height.ToInt32();
            // Four bytes per pixel with no row padding, to match the stride w × 4 below.
            var buffer = new byte[w * 4 * h];
            // The buffer is pinned so the garbage collector cannot move it while native code
            // writes through scan0.
            var pin = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                var tile = new Data_GetRawTile() { mpx = new Data_MemoryPixmap() { width = w, height = h, stride = w * 4, pixelType = (uint)Utils.PixelType.RGBA_32, scan0 = pin.AddrOfPinnedObject() } };
                Assert.Equal(Utils.RC.Ok, ProcessImage(img, TaskId.GetRawTile, tile, out _));
            }
            finally { pin.Free(); }
            // The pixel type comes from the image itself, while the tile was always fetched as
            // RGBA_32.
            pixelType = (Utils.PixelType)info.pixelType;
            return CreateBitmap(buffer, w, h, PixelFormat.Format32bppArgb);
        }
        finally { ProcessImage(img, TaskId.Dispose, null, out _); }
    }

    static Bitmap Apply(string file, TaskId task, object data) => Apply(file, task, data, out _);

    /// <summary>
    /// The colour checks allow a margin, because JPEG and scaling change colours slightly.
    /// </summary>
    static bool IsRed(Color c) => c.R > 200 && c.G < 60 && c.B < 60;
    static bool IsWhite(Color c) => c.R > 240 && c.G > 240 && c.B > 240;

    [Fact]
    public void Load_ReadsSizePagesAndPixelType()
    {
        var files = new Dictionary<string, Utils.PixelType> {
            [Sample("a.png", ImageFormat.Png)] = Utils.PixelType.RGB_24, [Sample("a.jpg", ImageFormat.Jpeg)] = Utils.PixelType.RGB_24,
            [Sample("a.bmp", ImageFormat.Bmp)] = Utils.PixelType.RGB_24, [Sample("a.gif", ImageFormat.Gif)] = Utils.PixelType.INDEXED_8 };
        foreach (var f in files)
            using (var gp = new GPImageWrapper())
            {
                Assert.Equal(Utils.RC.Ok, gp.Create());
                Assert.Equal(Utils.RC.Ok, gp.LoadFromFile(f.Key));
                Assert.Equal((80, 60, 1, f.Value), (gp.Width, gp.Height, gp.Info.pages.ToInt32(), (Utils.PixelType)gp.Info.pixelType));
            }
        using (var gp = new GPImageWrapper())
        {
            gp.Create();
            // Loading a missing file fails and leaves the size at 0.
            Assert.NotEqual(Utils.RC.Ok, gp.LoadFromFile(PathOf("missing.png")));
            Assert.Equal(0, gp.Width);
        }
    }

    [Fact]
    public void ScaleAndSave_TiffWithAppendedPage_Jpeg_Png()
    {
        using (var gp = new GPImageWrapper())
        {
            gp.Create();
            Assert.Equal(Utils.RC.Ok, gp.LoadFromFile(Sample("a.png", ImageFormat.Png)));
            // Halving the size moves the red block to x 5–19, y 5–14, which is why (12, 10) is red
            // and (35, 25) is white.
            Assert.Equal(Utils.RC.Ok, gp.Scale(40, 30));
            Assert.Equal((40, 30), (gp.Width, gp.Height));
            var tif = ImageIni(PathOf("o.tif"), Utils.FileType.Tiff);
            Assert.Equal(Utils.RC.Ok, gp.SaveToFile(tif));
            // The second save appends a page in MONO with TIFF compression 4, instead of
            // overwriting the file.
            tif.SetBool("Image", "Append", true);
            tif.SetInt("Image", "PixelType", (int)Utils.PixelType.MONO);
            tif.SetInt("Image", "TiffCompression", 4);
            Assert.Equal(Utils.RC.Ok, gp.SaveToFile(tif));
            var jpg = ImageIni(PathOf("o.jpg"), Utils.FileType.Jpeg);
            jpg.SetInt("Image", "JpegQuality", 90);
            Assert.Equal(Utils.RC.Ok, gp.SaveToFile(jpg));
            // The same picture is saved again at quality 5, and that file must be smaller than the
            // one at quality 90.
            jpg.SetString("Image", "OutFilepath", PathOf("low.jpg"));
            jpg.SetInt("Image", "JpegQuality", 5);
            Assert.Equal(Utils.RC.Ok, gp.SaveToFile(jpg));
            Assert.Equal(Utils.RC.Ok, gp.SaveToFile(ImageIni(PathOf("o.png"), Utils.FileType.Png)));
        }
        using (var b = new Bitmap(PathOf("o.tif")))
        {
            Assert.Equal(2, b.GetFrameCount(FrameDimension.Page));
            Assert.True(IsRed(b.GetPixel(12, 10)) && IsWhite(b.GetPixel(35, 25)));
            b.SelectActiveFrame(FrameDimension.Page, 1);
            // On the monochrome page the red area has become black.
            Assert.Equal(Color.Black.ToArgb(), b.GetPixel(12, 10).ToArgb());
        }
        foreach (var f in new[] { "o.jpg", "o.png" })
            using (var b = new Bitmap(PathOf(f)))
                Assert.True(b.Size == new Size(40, 30) && Math.Round(b.HorizontalResolution) == 96 && IsRed(b.GetPixel(12, 10)) && IsWhite(b.GetPixel(35, 25)), f);
        Assert.True(new FileInfo(PathOf("low.jpg")).Length < new FileInfo(PathOf("o.jpg")).Length);
        using (var gp = new GPImageWrapper())
        {
            gp.Create();
            Assert.Equal(Utils.RC.Ok, gp.LoadFromFile(PathOf("o.tif")));
            Assert.Equal(2, gp.Info.pages.ToInt32());
            // The pixel type is read from page 1, the appended monochrome page.
            Assert.Equal(Utils.RC.Ok, gp.SeekToPage(1));
            Assert.Equal(Utils.PixelType.MONO, (Utils.PixelType)gp.Info.pixelType);
        }
    }

    Logging.IniFile CollageIni(string outFile)
    {
        var ini = new Logging.IniFile();
        ini.SetIndexedStrings(new List<string> { Sample("1.png", ImageFormat.Png), Sample("2.bmp", ImageFormat.Bmp), Sample("3.jpg", ImageFormat.Jpeg) }, "Collage", "F_");
        // Two columns and one row give two cells per page, with 10 pixels between them.
        ini.SetInt("Collage", "Columns", 2);
        ini.SetInt("Collage", "Rows", 1);
        ini.SetInt("Collage", "CollageWidth", 200);
        ini.SetInt("Collage", "CollageHeight", 100);
        ini.SetInt("Collage", "GapX", 10);
        ini.SetString("Collage", "Unit", "Pixel");
        ini.SetInt("Collage", "DPI", 150);
        ini.SetULong("Collage", "BackgroundColor", 0xFFFF00000000FFFF, 0, "{0:X16}"); // blue
        ini.SetString("Collage", "OutFile", outFile);
        return ini;
    }

    [Fact]
    public void Collage_PlacesImagesInCellsOnPagesOfTheCollageSize()
    {
        // The output format comes from the .tif extension of OutFile.
        Assert.Equal(Utils.RC.Ok, new CollageMaker().Build(CollageIni(PathOf("c.tif"))));
        using (var b = new Bitmap(PathOf("c.tif")))
        {
            Assert.Equal(2, b.GetFrameCount(FrameDimension.Page)); // three images, two cells a page
            Assert.Equal((200, 100, 150f), (b.Width, b.Height, b.HorizontalResolution));
            Assert.Equal(Color.Blue.ToArgb(), b.GetPixel(0, 0).ToArgb());
            Assert.True(IsRed(b.GetPixel(5 + 25, 20 + 20)) && IsRed(b.GetPixel(110 + 5 + 25, 20 + 20))); // cells 90 wide, images centred
            Assert.Equal(Color.Blue.ToArgb(), b.GetPixel(100, 50).ToArgb()); // the gap
        }
    }

    [Fact]
    public void Collage_WithoutOutFile_Fails()
    {
        // An empty OutFile is refused with BadFilename.
        Assert.Equal(Utils.RC.BadFilename, new CollageMaker().Build(CollageIni("")));
    }

    [Fact]
    public void StrippedImage_JoinsStripesIntoOnePicture()
    {
        var ini = ImageIni(PathOf("s.png"), Utils.FileType.Png);
        ini.SetInt("Image", "Width", 64);
        ini.SetInt("Image", "Height", 100);
        // 100 rows in stripes of 40 make three stripes of 40, 40 and 20 rows; the last 40-row
        // bitmap is cut to 20.
        ini.SetInt("Image", "StripeHeight", 40);
        ini.SetInt("Image", "StripePixelFormat", (int)PixelFormat.Format32bppArgb);
        using (var img = new StrippedImage())
        {
            Assert.Equal(Utils.RC.Ok, img.Create(ini));
            var colors = new[] { Color.Red, Color.Lime, Color.Blue };
            for (int i = 0; i < 3; i++)
                using (var stripe = new Bitmap(64, 40, PixelFormat.Format32bppArgb))
                {
                    using (var g = Graphics.FromImage(stripe)) g.Clear(colors[i]);
                    Assert.Equal(Utils.RC.Ok, img.AddStripe(i, stripe));
                }
            // Stripe index 3 lies outside the three stripes and is refused.
            Assert.Equal(Utils.RC.InvalidParameter, img.AddStripe(3, new Bitmap(64, 40)));
            Assert.Equal(Utils.RC.Ok, img.SaveToFile());
        }
        using (var b = new Bitmap(PathOf("s.png")))
        {
            Assert.Equal(new Size(64, 100), b.Size);
            // (5, 39) is the last red row and (5, 40) the first green row; (0, 99) is the last row
            // of the cut third stripe.
            Assert.Equal(new[] { Color.Red.ToArgb(), Color.Lime.ToArgb(), Color.Blue.ToArgb(), Color.Blue.ToArgb() },
                new[] { b.GetPixel(5, 39).ToArgb(), b.GetPixel(5, 40).ToArgb(), b.GetPixel(63, 80).ToArgb(), b.GetPixel(0, 99).ToArgb() });
        }
    }

    [Fact]
    public void Callback_ReportsProgressAndStopsTheTaskWhenItSaysNo()
    {
        var modes = new List<GPCallbackMode>();
        // The callback returns true for the first call (Start) and false for the second, because
        // the count then reaches 2; that false is what stops the load.
        GPCallback stop = p => { modes.Add(((Data_CallbackData)Marshal.PtrToStructure(p, typeof(Data_CallbackData))).mode); return modes.Count < 2; };
        using (var gp = new GPImageWrapper())
        {
            gp.Create();
            Assert.Equal(Utils.RC.Ok, gp.SetCallback(stop, this));
            // A false answer from the callback makes the load end with UserAbort.
            Assert.Equal(Utils.RC.UserAbort, gp.LoadFromFile(Sample("a.png", ImageFormat.Png)));
        }
        Assert.Equal(new[] { GPCallbackMode.Start, GPCallbackMode.InProgress }, modes.ToArray());

        // A later callback replaces the first one.
        int calls = 0;
        using (var gp = new GPImageWrapper())
        {
            gp.Create();
            gp.SetCallback(stop, this);
            // If the first callback were still in place it would stop the load; the Ok result
            // shows the new one replaced it.
            Assert.Equal(Utils.RC.Ok, gp.SetCallback(p => { calls++; return true; }, this));
            Assert.Equal(Utils.RC.Ok, gp.LoadFromFile(Sample("a.png", ImageFormat.Png)));
        }
        Assert.True(calls > 0);
    }

    [Fact]
    public void Rotate_TurnsClockwise()
    {
        // Turned clockwise, the 80 × 60 picture becomes 60 × 80, and the red block moves to x
        // 30–49, y 10–39.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.Rotate, new Data_Rotate() { angle = 90 }))
            Assert.True(b.Size == new Size(60, 80) && IsRed(b.GetPixel(40, 20)) && IsWhite(b.GetPixel(15, 20)));
        // At 30° the corners fall outside the turned picture, so the canvas grows and the corners
        // get the blue background colour.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.Rotate, new Data_Rotate() { angle = 30, interpolate = 1, backgroundColor = 0xFFFF00000000FFFF }))
            Assert.True(b.Width > 80 && b.Height > 60 && b.GetPixel(0, 0).ToArgb() == Color.Blue.ToArgb());
    }

    [Fact]
    public void ResizeImage_FitsIntoTheSizeOnAFilledCanvas()
    {
        // 80 × 60 fitted into 100 × 100 becomes 100 × 75 and is centred, which leaves blue bands
        // of about 12 rows at the top and bottom.
        var scale = new TaskProcessor.Communicator.Tp_Scale() { width = 100, height = 100, units = Logging.UnitConverter.LengthUnit.Pixel, fitMode = Utils.FitMode.FitInSize, fitAlign = Utils.Position.center, fillColor = 0xFF0000FF };
        using (var b = Apply(Sample("a.png", ImageFormat.Png), img => ResizeImage(img, scale), out _))
            Assert.True(b.Size == new Size(100, 100) && b.GetPixel(50, 5).ToArgb() == Color.Blue.ToArgb() && IsRed(b.GetPixel(30, 30)) && IsWhite(b.GetPixel(90, 80)));
    }

    [Fact]
    public void Painter_FillsAndFramesARectangle()
    {
        // The rectangle is given in pixels: from x 50 to 70, with a 2-pixel black frame and a blue
        // fill.
        var data = new Data_Painter() { cmd = PainterCommand.Rectangle, x = 50, y = 5, width = 20, height = 20, penWidth = 2, brushColor = 0xFFFF00000000FFFF, penColor = 0xFFFF000000000000, unitInPercents = 0 };
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.Painter, data))
            Assert.Equal((Color.Black.ToArgb(), Color.Blue.ToArgb(), Color.White.ToArgb()), (b.GetPixel(50, 15).ToArgb(), b.GetPixel(60, 15).ToArgb(), b.GetPixel(75, 15).ToArgb()));
    }

    [Fact]
    public void Mirror_FlipsLeftRight()
    {
        // flip = 1 is a left-right flip: red columns 10–39 move to 40–69.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.Mirror, new Data_Mirror() { flip = 1 }))
            Assert.True(IsRed(b.GetPixel(55, 20)) && IsWhite(b.GetPixel(20, 20)));
    }

    [Fact]
    public void CropSizeTo_ByMarginsOrByRectangle()
    {
        // With Assume, x1 and y1 act as right and bottom margins here: 80 − 10 − 10 = 60 wide and
        // 60 − 10 − 20 = 30 high, starting at the red corner.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.CropSizeTo, new Data_CropSizeTo() { x0 = 10, y0 = 10, x1 = 10, y1 = 20, x1y1mode = GPCropX1Y1Behavior.Assume }))
            Assert.True(b.Size == new Size(60, 30) && IsRed(b.GetPixel(0, 0)) && IsWhite(b.GetPixel(30, 20)));
        // With Leave, the rectangle starts at x −20 and is 40 × 20, so its left 20 columns lie
        // outside the picture and get the blue background.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.CropSizeTo, new Data_CropSizeTo() { x0 = -20, y0 = 10, x1 = 40, y1 = 20, backgroundColor = 0xFFFF00000000FFFF, x1y1mode = GPCropX1Y1Behavior.Leave }))
            Assert.True(b.Size == new Size(40, 20) && b.GetPixel(5, 5).ToArgb() == Color.Blue.ToArgb() && IsWhite(b.GetPixel(25, 5)) && IsRed(b.GetPixel(35, 5)));
    }

    [Fact]
    public void AutoCrop_TrimsTheBackground()
    {
        // ulong.MaxValue is full white in every channel, so trimming it leaves only the 30 × 20
        // red block.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.AutoCrop, new Data_AutoCrop() { backgroundColor = ulong.MaxValue, tolerance = 10 }))
            Assert.True(b.Size == new Size(30, 20) && IsRed(b.GetPixel(0, 0)) && IsRed(b.GetPixel(29, 19)));
    }

    [Fact]
    public void Grayscale_MakesAGreyPicture()
    {
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.Grayscale, new Data_Grayscale(), out var pt))
        {
            Assert.Equal(Utils.PixelType.GRAY_8, pt);
            // Pure red gives grey 76, which matches the 0.299 red weight of the usual luma
            // formula: 0.299 × 255 ≈ 76.
            Assert.Equal(Color.FromArgb(76, 76, 76).ToArgb(), b.GetPixel(20, 20).ToArgb());
        }
    }

    /// <summary>Grey of the two halves (100 and 150 before) after the task.</summary>
    (int left, int right) Halves(TaskId task, object data)
    {
        using (var b = Apply(Sample("h.png", ImageFormat.Png, halves: true), task, data))
            return (b.GetPixel(10, 30).R, b.GetPixel(70, 30).R);
    }

    [Fact]
    public void Levels_StretchesTheRange() => Assert.Equal((0, 255), Halves(TaskId.Levels, new Data_Levels()));

    [Fact]
    public void Contrast_MovesTonesApart()
    {
        var (l, r) = Halves(TaskId.Contrast, new Data_Contrast() { percent = 50 });
        // Contrast moves 100 down and 150 up, away from the middle.
        Assert.True(l < 90 && r > 160, $"{l} {r}");
    }

    /// <summary>
    /// The expected values match 255 × (v / 255)^(100 / 200): 100 gives 159.7, so 160, and 150
    /// gives 195.6, so 196.
    /// </summary>
    [Fact]
    public void Gamma_AboveHundredBrightens() => Assert.Equal((160, 196), Halves(TaskId.Gamma, new Data_Gamma() { percent = 200 }));

    /// <summary>
    /// 20 % of 255 is 51, so 100 becomes 151 and 150 becomes 201.
    /// </summary>
    [Fact]
    public void Brightness_AddsPercentOfFullScale() => Assert.Equal((151, 201), Halves(TaskId.Brightness, new Data_Brightness() { percent = 20 }));

    [Fact]
    public void Sharpen_RaisesContrastAtEdges()
    {
        using (var b = Apply(Sample("h.png", ImageFormat.Png, halves: true), TaskId.Sharpen, new Data_Sharpen() { radius = 2, amount = 100, threshold = 3 }))
            Assert.True(b.GetPixel(39, 30).R < 100 && b.GetPixel(40, 30).R > 150 && b.GetPixel(5, 30).R == 100);
    }

    [Fact]
    public void SmoothingNoise_RemovesASpeck()
    {
        string file = PathOf("speck.png");
        using (var b = new Bitmap(20, 20, PixelFormat.Format24bppRgb))
        {
            using (var g = Graphics.FromImage(b)) g.Clear(Color.White);
            b.SetPixel(10, 10, Color.Black);
            b.Save(file, ImageFormat.Png);
        }
        // Type 0 must remove a single black pixel in a white field.
        using (var b = Apply(file, TaskId.SmoothingNoise, new Data_SmoothingNoise() { type = 0 }))
            Assert.True(IsWhite(b.GetPixel(10, 10)));
    }

    [Fact]
    public void BinaryThreshold_MakesBlackAndWhite()
    {
        using (var b = Apply(Sample("h.png", ImageFormat.Png, halves: true), TaskId.BinaryThreshold, new Data_BinaryThreshold() { threshold = 127 }, out var pt))
        {
            // Thresholding at 127 makes grey 100 black and grey 150 white, and the result is
            // stored as MONO.
            Assert.Equal(Utils.PixelType.MONO, pt);
            Assert.Equal((Color.Black.ToArgb(), Color.White.ToArgb()), (b.GetPixel(10, 30).ToArgb(), b.GetPixel(70, 30).ToArgb()));
        }
    }

    [Fact]
    public void AddWatermark_PlacesAnImageOrAText()
    {
        string stamp = PathOf("stamp.png");
        using (var s = new Bitmap(10, 10, PixelFormat.Format24bppRgb))
        {
            using (var g = Graphics.FromImage(s)) g.Clear(Color.Blue);
            s.Save(stamp, ImageFormat.Png);
        }
        // xpos = 1, ypos = 1 puts the 10 × 10 stamp in the bottom-right corner, at x 70–79, y
        // 50–59.
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.AddWatermark, new Data_AddWatermark(null, stamp) { xpos = 1, ypos = 1 }))
            Assert.True(b.GetPixel(75, 55).ToArgb() == Color.Blue.ToArgb() && IsWhite(b.GetPixel(65, 55)));
        using (var b = Apply(Sample("a.png", ImageFormat.Png), TaskId.AddWatermark, new Data_AddWatermark("WW", null) { textSizePercent = 40, xpos = -1, ypos = 1, textForeColor = 0xFF0000FF }))
        {
            int blue = 0;
            // The text goes at the bottom left (xpos = −1), so blue text pixels are counted in the
            // lower left part of the picture, while the top right stays white.
            for (int y = 30; y < 60; y++) for (int x = 0; x < 40; x++) if (b.GetPixel(x, y).B > 200 && b.GetPixel(x, y).R < 100) blue++;
            Assert.True(blue > 20 && IsWhite(b.GetPixel(75, 5)), blue.ToString());
        }
    }
}
