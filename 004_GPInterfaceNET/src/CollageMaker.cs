/*
 * Lays input images out as a grid of cells on background-coloured pages and writes each finished
 * page into a TIFF file. Build reads the [Collage] section of an ini: it counts the source pages,
 * turns gaps, padding, page size, grid and cell sizes into pixels, creates the page image, then
 * passes each file to AddCell. AddCell puts every page of a file into the next cell, shrinking
 * pages larger than a cell. After each placement it calls AddPage, which saves the page through
 * SaveTiffPage and refills it with the background when the grid is full or a flush is requested.
 * The layout fields that Build sets are shared state that AddCell and AddPage depend on, so Build
 * runs first.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using Logging;

namespace GPInterfaceNET
{
    public class CollageMaker : GPImageWrapper
    {
        /// <summary>
        /// Mode 0 flushes the page after every input file, so each file gets its own collage pages.
        /// Mode 1 lets consecutive files share a page until its grid is full.
        /// </summary>
        public enum BuildMode
        {
            OneMultipageImage_to_onePageCollageImage = 0,
            ListImages_to_multipageCollageImage = 1
        }

        private int collageWidth = 0;
        private int collageHeight = 0;
        private int cellWidth = 0;
        private int cellHeight = 0;
        private int columns = 0;
        private int rows = 0;
        private int gapX = 0;
        private int gapY = 0;
        /// <summary>
        /// This is the width that padding, all columns and the gaps between them need. AddCell
        /// centres the grid using the difference between this value and collageWidth.
        /// </summary>
        private int minWidth = 0;
        private int minHeight = 0;
        /// <summary>
        /// Fill colour for every new page, read from the ini as a 64-bit colour. It is
        /// ulong.MaxValue when the key is absent.
        /// </summary>
        private ulong backColor = 0;
        private decimal dpi = 96;
        private Utils.PixelType pixelType;
        /// <summary>
        /// Pixel values indexed 0..3 as left, top, right and bottom. Build and AddCell use them in
        /// that order.
        /// </summary>
        private List<int> padding;
        private string outFile;

        public Utils.RC Build(Logging.IniFile ini)
        {
            // Source files are read from the keys with the prefix F_. Having none means there is
            // nothing to build.
            List<string> inlist = ini.GetIndexedStrings("Collage", "F_");
            if (inlist.IsNullOrEmpty())
                return Utils.RC.InvalidParameter;

            //count available source pages
            var pagesTotal = 0;
            // This first pass only counts pages for deriving the grid. A file that fails to load
            // adds nothing here, but AddCell still tries it again.
            foreach (var inFile in inlist)
            {
                using (var inImage = new GPImageWrapper())
                    if (inImage.Create() == Utils.RC.Ok)
                        if (inImage.LoadFromFile(inFile) == Utils.RC.Ok)
                            pagesTotal += inImage.Info.pages.ToInt32();
            }
            if (pagesTotal == 0) return Utils.RC.EmptyList;

            //read source collage parameters
            var buildMode = (BuildMode)ini.GetInt("Collage", "BuildMode", 1, 0);
            Logging.UnitConverter measurement = new Logging.UnitConverter()
            {
                Dpi = ini.GetInt("Collage", "DPI", 96),
                Unit = ini.GetEnum<Logging.UnitConverter.LengthUnit>("Collage", "Unit", Logging.UnitConverter.LengthUnit.Inch),
            };
            dpi = measurement.Dpi;
            // Gaps and padding are given in the configured unit and rounded to pixels at the
            // configured DPI.
            gapX = measurement.RoundToPixels(ini.GetInt("Collage", "GapX", 0));
            gapY = measurement.RoundToPixels(ini.GetInt("Collage", "GapY", 0));
            padding = ini.GetIntList("Collage", "Padding");
            // Fewer than four padding values fall back to zero padding, so padding[0..3] always
            // exist later on.
            if (padding == null || padding.Count < 4)
                padding = new List<int> { 0, 0, 0, 0 };
            else for (int i = 0; i < padding.Count; i++) padding[i] = measurement.RoundToPixels(padding[i]);
            collageWidth = ini.GetInt("Collage", "CollageWidth", -1);
            collageHeight = ini.GetInt("Collage", "CollageHeight", -1);
            var paper = Utils.Paper.PageSize.FromIni(ini, "Collage", "PaperFormat");
            // A named paper format overrides CollageWidth and CollageHeight. Its size is in
            // inches, so a separate converter set to inches does the rounding.
            if (paper != null && paper.format != Utils.Paper.Format.Default)
            {
                var tempMsr = new Logging.UnitConverter()
                {
                    Dpi = measurement.Dpi,
                    Unit = Logging.UnitConverter.LengthUnit.Inch
                };
                collageWidth = tempMsr.RoundToPixels(paper.inchX);
                collageHeight = tempMsr.RoundToPixels(paper.inchY);
            }
            // Without a paper format, both sizes must be configured; their -1 defaults end the
            // build here.
            if (collageWidth < 0 || collageHeight < 0)
                return Utils.RC.InvalidParameter;
            // Orientation 2 swaps width and height after all sizes have been resolved.
            bool rotate = ini.GetInt("Collage", "Orientation", 1) == 2;
            if (rotate) RandomUtil.Swap(ref collageWidth, ref collageHeight);

            columns = ini.GetInt("Collage", "Columns", -1);
            rows = ini.GetInt("Collage", "Rows", -1);
            // If either count is missing, both are derived for a near-square grid. For example, 10
            // pages give columns = (int)(3.16 + 0.5) = 3 and rows = 10 / 3 rounded up = 4.
            if (columns < 0 || rows < 0)
            {
                columns = (int)(Math.Sqrt(pagesTotal) + 0.5);
                if (columns == 0)
                    return Utils.RC.InvalidParameter;
                rows = (pagesTotal / columns + (pagesTotal % columns == 0 ? 0 : 1));
            }

            cellWidth = ini.GetInt("Collage", "CellWidth", -1);
            cellHeight = ini.GetInt("Collage", "CellHeight", -1);
            // Missing cell sizes split the padded page evenly, with one gap taken from each cell.
            // Width 1000, padding 50 and 50, 3 columns and gap 10 give (1000 - 100) / 3 - 10 =
            // 290.
            if (cellWidth < 0 || cellHeight < 0)
            {
                cellWidth = (collageWidth - padding[0] - padding[2]) / columns - gapX;
                if (cellWidth < 1)
                    return Utils.RC.InvalidParameter;
                cellHeight = (collageHeight - padding[1] - padding[3]) / rows - gapY;
                if (cellHeight < 1)
                    return Utils.RC.InvalidParameter;
            }

            // This is the size the grid actually needs; a page that is too small grows to it.
            // Continuing the example, 50 + 870 + 20 + 50 = 990, so AddCell later adds half of the
            // spare 10 pixels as a margin.
            minWidth = padding[0] + cellWidth * columns + gapX * (columns - 1) + padding[2];
            minHeight = padding[1] + cellHeight * rows + gapY * (rows - 1) + padding[3];
            if (collageWidth < minWidth) collageWidth = minWidth;
            if (collageHeight < minHeight) collageHeight = minHeight;

            // The System.Drawing pixel format is also kept as the GP pixel type for the tiles and
            // for the saved TIFF.
            var inPixelFormat = (PixelFormat)ini.GetInt("Collage", "PixelFormat", (int)PixelFormat.Format24bppRgb);
            pixelType = GPInterface.PixelFormat2PixelType(inPixelFormat);
            backColor = ini.GetULong("Collage", "BackgroundColor", ulong.MaxValue);
            // Create destroys any earlier native image and makes a page of backColor in that
            // format.
            var rc = Create(collageWidth, collageHeight, inPixelFormat, backColor);
            if (rc != Utils.RC.Ok) return rc;

            // Without OutFile every save returns BadFilename, which ends the file loop below.
            outFile = ini.GetString("Collage", "OutFile");

            // index counts the cells filled on the current page; AddCell and AddPage advance it
            // and reset it.
            int index = 0;
            var addedCounter = 0;
            foreach (var inFile in inlist)
            {
                rc = AddCell(inFile, ref index);
                // Other failures only skip that file. BadFilename stops the loop because no page
                // can be written.
                if (rc == Utils.RC.Ok)  //sucessfull adding 
                    addedCounter++;
                else if (rc == Utils.RC.BadFilename)
                    break;
                if (buildMode == BuildMode.OneMultipageImage_to_onePageCollageImage)
                    AddPage(ref index, flush: true);
            }
            // Writes the last, partly filled page. With index 0 nothing is written, for example
            // after mode 0 has already flushed.
            rc = AddPage(ref index, flush: true);
            if (rc != Utils.RC.Ok) return rc;
            // A successful build needs at least one file placed.
            if (addedCounter <= 0) return Utils.RC.SomeActionsFailed;

            return Utils.RC.Ok;
        }

        /// <summary>
        /// Saves the current page as a TIFF at the collage DPI and pixel type. When outFile already
        /// exists the page is appended, so successive calls build one multipage file, including on
        /// top of a file that existed before the build.
        /// </summary>
        public Utils.RC SaveTiffPage()
        {
            if (outFile.IsNullOrEmpty()) return Utils.RC.BadFilename;
            var ini = new Logging.IniFile();
            ini.SetString("Image", "OutFilepath", outFile);
            ini.SetInt("Image", "PictureFormat", (int)Utils.FileType.Tiff);
            ini.SetInt("Image", "PixelType", (int)pixelType);
            ini.SetDecimal("Image", "XRes", dpi);
            ini.SetDecimal("Image", "YRes", dpi);
            ini.SetBool("Image", "Append", FileHelper.FileExists(outFile));
            return SaveToFile(ini);
        }

        /// <summary>
        /// Saves and clears the page when the grid is full, or on a flush when at least one cell is
        /// used; an empty page is never written. With a 3x4 grid, index 12 saves without a flush, a
        /// flush at index 5 also saves, and a flush at index 0 does nothing and returns Ok.
        /// </summary>
        private Utils.RC AddPage(ref int index, bool flush)
        {
            if (index >= columns * rows || (index > 0 && flush))
            {
                var rc = SaveTiffPage();
                if (rc != Utils.RC.Ok) return rc;
                rc = FillColor(backColor);
                if (rc != Utils.RC.Ok) return rc;
                index = 0;
            }
            return Utils.RC.Ok;
        }

        /// <summary>
        /// Places every page of filepath in consecutive cells starting at index. Each page is
        /// copied as a tile in the collage pixel type into a pinned managed buffer, then set onto
        /// the collage at its cell position. The first failing step returns its code, and pages
        /// already placed stay on the collage.
        /// </summary>
        private Utils.RC AddCell(string filepath, ref int index)
        {
            // A file that starts on a full grid first causes the page to be saved.
            Utils.RC rc = AddPage(ref index, false);
            if (rc != Utils.RC.Ok) return rc;
            rc = Utils.RC.InternalError;
            GCHandle? scan0handle = null;
            try
            {
                GPImageWrapper cell = new GPImageWrapper();
                rc = cell.Create();
                if (rc != Utils.RC.Ok) return rc;

                rc = cell.LoadFromFile(filepath);
                if (rc != Utils.RC.Ok) return rc;

                // The page count is read from Info again on each pass, and SeekToPage invalidates
                // the cached info, so the count comes from a fresh query.
                for (int page = 0; page < cell.Info.pages.ToInt32(); page++)
                {
                    if (page > 0)
                    {
                        rc = cell.SeekToPage(page);
                        if (rc != Utils.RC.Ok) return rc;
                    }

                    // Only pages larger than a cell are scaled, to the cell size; smaller pages
                    // keep their size and are centred.
                    if (cell.Width > cellWidth || cell.Height > cellHeight)
                    {
                        rc = cell.Scale(cellWidth, cellHeight);
                        if (rc != Utils.RC.Ok) return rc;
                    }

                    // The tile requests the whole page in the collage pixel type with rows padded
                    // to 4 bytes, so the buffer holds stride * height bytes.
                    var tile = new GPInterface.Data_MemoryPixmap()
                    {
                        width = cell.Width,
                        height = cell.Height,
                        stride = (int)GPInterface.GetLineBytes(cell.Width, pixelType, true),
                        pixelType = (uint)pixelType
                    };
                    var data = new GPInterface.Data_GetTile(tile, 0, 0, cell.Width, cell.Height);
                    byte[] filebuffer = new byte[data.mpx.stride * cell.Height];

                    // The previous page's pin is released before the new buffer is pinned; the
                    // finally block releases the last pin.
                    if (scan0handle?.IsAllocated == true && scan0handle != null) ((GCHandle)scan0handle).Free();
                    scan0handle = GCHandle.Alloc(filebuffer, GCHandleType.Pinned);
                    data.mpx.scan0 = scan0handle?.AddrOfPinnedObject() ?? IntPtr.Zero;

                    rc = GPInterface.ProcessImage(cell.Handle, GPInterface.TaskId.GetTile, data, out _);
                    if (rc != Utils.RC.Ok) return rc;

                    // x0 is left padding + column * (cell + gap) + half the spare cell width +
                    // half the page surplus. With padding 50, cell 290, gap 10, column 1, a page
                    // 200 wide and a surplus of 10, this gives 50 + 300 + 45 + 5 = 400. y0 is
                    // computed the same way from the row index / columns.
                    var rawTile = new GPInterface.Data_SetRawTile()
                    {
                        mpx = new GPInterface.Data_MemoryPixmap()
                        {
                            width = cell.Width,
                            height = cell.Height,
                            stride = (int)GPInterface.GetLineBytes(cell.Width, pixelType, true),
                            pixelType = (uint)pixelType,
                            scan0 = data.mpx.scan0
                        },
                        x0 = padding[0] + index % columns * (cellWidth + gapX) + (cellWidth - cell.Width) / 2 + (collageWidth - minWidth) / 2,
                        y0 = padding[1] + index / columns * (cellHeight + gapY) + (cellHeight - cell.Height) / 2 + (collageHeight - minHeight) / 2,
                    };
                    rc = GPInterface.ProcessImage(Handle, GPInterface.TaskId.SetRawTile, rawTile, out _);
                    if (rc != Utils.RC.Ok) return rc;
                    // Once the grid is full it is written out immediately, so the next page of
                    // this file starts on a fresh page.
                    index++;
                    rc = AddPage(ref index, false);
                    if (rc != Utils.RC.Ok) return rc;
                }
                return Utils.RC.Ok;
            }
            catch { }
            finally
            {
                if (scan0handle?.IsAllocated == true && scan0handle != null) ((GCHandle)scan0handle).Free();
            }
            return rc;
        }
    }
}
