/*
 * Builds one image out of horizontal stripes supplied as bitmaps, then saves it. Create(ini) makes
 * a blank page from [Image] Width, Height and StripePixelFormat and keeps the ini. AddStripe
 * copies a stripe's pixels to its row offset, and SaveToFile writes the image with that same ini,
 * so Create must come first.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace GPInterfaceNET
{
    public class StrippedImage : GPImageWrapper
    {
        private Logging.IniFile ini;

        public Utils.RC Create(Logging.IniFile ini)
        {
            this.ini = ini;
            return Create(
                ini.GetInt("Image", "Width", 1),
                ini.GetInt("Image", "Height", 1),
                (PixelFormat)ini.GetInt("Image", "StripePixelFormat", (int)PixelFormat.Format24bppRgb));
        }

        public Utils.RC AddStripe(int stripeIndex, Bitmap stripeBmp)
        {
            int iw = ini.GetInt("Image", "Width", 1);
            int ih = ini.GetInt("Image", "Height", 1);
            int ish = ini.GetInt("Image", "StripeHeight", 1);

            // Works out the number of stripes and the height of the last one. Height 100 with
            // StripeHeight 30 gives 4 stripes, the last one 10 rows high.
            int numStripes = ih / ish + (ih % ish > 0 ? 1 : 0);

            int lastStripeHeight = ih % ish > 0 ? ih % ish : ish;
            if (stripeIndex >= numStripes) return Utils.RC.InvalidParameter;
            bool isLast = stripeIndex == (numStripes - 1);

            BitmapData bmpData = null;
            Utils.RC rc = Utils.RC.InternalError;
            try
            {
                bmpData = stripeBmp.LockBits(
                    new Rectangle(0, 0, stripeBmp.Width, stripeBmp.Height),
                    System.Drawing.Imaging.ImageLockMode.ReadOnly, stripeBmp.PixelFormat);
                // The stripe is read as rows of Width pixels in StripePixelFormat, padded to 4
                // bytes (stride -1), not by the bitmap's own size or format. y0 = StripeHeight *
                // index places stripe 2 at row 60 in the example above.
                var taskData = new GPInterface.Data_SetRawTile()
                {
                    mpx = new GPInterface.Data_MemoryPixmap()
                            {
                                width = iw,
                                height = isLast ? lastStripeHeight : ish,//height  
                                stride = -1,
                                pixelType = (uint)GPInterface.PixelFormat2PixelType((PixelFormat)ini.GetInt("Image", "StripePixelFormat", (int)PixelFormat.Format24bppRgb)),//pixelType  
                                scan0 = bmpData.Scan0
                            },
                    x0 = 0,
                    y0 = ish * stripeIndex
                };
                object outData;
                rc = GPInterface.ProcessImage(Handle, GPInterface.TaskId.SetRawTile, taskData, out outData);
            }
            catch
            { }
            finally
            {
                if (bmpData != null) stripeBmp.UnlockBits(bmpData);
            }
            return rc;
        }

        /// <summary>
        /// Uses the ini given to Create, so the [Image] save keys such as OutFilepath must be in
        /// it.
        /// </summary>
        public Utils.RC SaveToFile()
        {
            return SaveToFile(ini);
        }
    }
}
