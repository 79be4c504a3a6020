/*
 * Copies watermark and mail settings from the Tp_ data objects into the CaldaZa ITaskProc engine
 * types, filling a target object that the caller passes in. The text, image and barcode converters
 * first write the fields that all watermarks share through To_CPerPageWatermark, directly for text
 * or by way of To_CImageOnPageWatermarkBase for image and barcode, and only then write the fields
 * of their own type. Most enums are cast by number, so their values must stay in step on both
 * sides. The two mail helpers choose an SSL mode and an attachment filter from the incoming-mail
 * settings.
 */
using System;
using CaldaZa;
using TaskLauncher;
using Utils;
using TaskProcessor.Communicator;

namespace TaskProcessor.Communicator {
    public static class Tp_Data_Extensions {

        /// <summary> Sets the fields of the CaldaZa type from a this object.</summary> 
        public static void To_CPrintTextWatermark(this Tp_PrintTextWatermark from, 
            CaldaZa.ITaskProc.CPrintTextWatermark to) {

            // Adding 0.5 and then truncating with the cast rounds a non-negative size half up, so
            // 11.5 becomes 12.0 and gives 12, while 11.4 becomes 11.9 and gives 11.
            to.nFontSize = (int) (from.font.size + 0.5m);
            to.sFontName = from.font.family;
            to.SetFontBrush(from.font.color.ToSystemDrawingColor());
            to.SetBackgroundBrush(from.backgroundColor.ToSystemDrawingColor());
            to.nRotAngle = from.rotationAngle;
            to.nHorPosition = from.horPos;
            to.nVertPosition = from.verPos;
            to.nHorOffset = from.horOffset;
            to.nVerOffset = from.verOffset;
            to.sTemplate = from.template;
            to.bIgnoreHardMarginsOnPage = from.ignoreHardMarginsOnPage;
        }

        /// <summary>The fields every watermark shares: page range, place, turn, offset, layer and link.</summary>
        static void To_CPerPageWatermark(Tp_WatermarkBase from, ITaskProc.CPerPageWatermark to) {
            // The target keeps a reference to the source object itself, not to a copy of its
            // values.
            to.tpobj = from;
            to.sPageRange = from.pageRange;
            to.nPageRangeSelection = (ITaskProc.EPageRangeSelection)from.pageRangeSelection;
            to.bIgnoreHardMarginsOnPage = from.ignoreHardMarginsOnPage;
            to.bZOrderForeground = from.zOrderForeground;
            to.nRotAngleGrad = from.rotationAngle;
            // When rotationClockwise is false, the direction is always CounterClockwise; no third
            // value can come from this flag.
            to.rotDirection = from.rotationClockwise ? ITaskProc.ERotationDirection.Clockwise : ITaskProc.ERotationDirection.CounterClockwise;
            // The numbers agree: LengthUnit Pixel..Point100 are EUnitMeasure pixels..points100, and
            // Position sub/center/super are EHAlign Left/Center/Right and EVAlign Top/Center/Bottom.
            to.offsetSizeUnit = (ITaskProc.EUnitMeasure)from.units;
            to.horOffset = from.horOffset;
            to.verOffset = from.verOffset;
            to.nHorPosition = (ITaskProc.EHAlign)from.horPos;
            to.nVertPosition = (ITaskProc.EVAlign)from.verPos;
            to.sURL = from.url;
        }

        /// <summary>
        /// The per-page fields are written first, so the image and barcode converters only need to
        /// add opacity, the size and their own fields.
        /// </summary>
        static void To_CImageOnPageWatermarkBase(Tp_WatermarkBase from, ITaskProc.CImageOnPageWatermarkBase to) {
            To_CPerPageWatermark(from, to);
            // The setOpacity flag is copied separately from the opacity value, so the engine is
            // told whether the value applies.
            to.setOpacity = from.setOpacity;
            to.opacity = from.opacity;
            // A size below zero means none was set, and the engine's default stays.
            if (from.imageSizePercent >= 0)
                to.imageSizePercentOfPageSize = from.imageSizePercent;
        }

        public static void To_CTextOnPageWatermark(this Tp_TextWatermark from, ITaskProc.CTextOnPageWatermark to) {
            To_CPerPageWatermark(from, to);
            to.sTemplate = from.template;
            to.sFontName = from.font.family;
            to.fontSize = from.font.size;
            to.fontSizeUnit = (ITaskProc.EUnitMeasure)from.font.sizeUnit;
            to.fontColor = from.font.color.ToSystemDrawingColor();
            to.backColor = from.backgroundColor.ToSystemDrawingColor();
            to.underline = from.font.underline;
            // The log font repeats the family and casts the weight by number; an italic font sets
            // PDFFONT_ITALIC, and any other font gets no flags.
            to.lFont = new CLogFont {
                sFaceName = from.font.family,
                nWeight = (CLogFont.FontWeight)from.font.weight,
                nFlags = from.font.italic ? CLogFont.FontFlags.PDFFONT_ITALIC : 0,
            };
        }

        public static void To_CImageFileOnPageWatermark(this Tp_ImageWatermark from, ITaskProc.CImageFileOnPageWatermark to,
            Func<ITaskProc.CImageFileOnPageWatermark, MacrosWrapper, bool> prepareWatermark) {
            To_CImageOnPageWatermarkBase(from, to);
            to.sImageFilePath = from.imagePath;
            to.embedImage = from.embedImage;
            to.embeddedImageData = from.embeddedImageData;
            // The callback is stored on the target and not called here; whatever runs it later
            // passes the watermark and a MacrosWrapper and reads back a bool.
            to.PrepareWatermark = prepareWatermark;
        }

        public static void To_CBarcodeOnPageWatermark(this Tp_BarcodeWatermark from, ITaskProc.CBarcodeOnPageWatermark to) {
            To_CImageOnPageWatermarkBase(from, to);
            // A new generator object replaces whatever the target held; its font and colours come
            // from the watermark's font and background settings.
            to.bcGenData = new ITaskProc.CBarcodeGenData {
                sContents = from.contents,
                fmt = (ITaskProc.EBarcodeFormat)from.format,
                width = from.width,
                height = from.height,
                margin = from.margin,
                bPureBarcode = from.pureBarcode,
                bGS1Format = from.GS1Format,
                fontSize = from.font.size,
                sFontName = from.font.family,
                clrForeground = from.font.color.ToSystemDrawingColor(),
                clrBackground = from.backgroundColor.ToSystemDrawingColor(),
            };
        }

        /// <summary>
        /// The mailbox's SSL mode for the engine. Auto becomes Implicit on the ports that speak TLS
        /// from the start (IMAPS 993, POP3S 995), else Explicit (STARTTLS), as Tp_SMTPServerSettings
        /// resolves its own.
        /// </summary>
        public static ITaskProc.SslMode ResolveAutoSsl(this Tp_IncomingEMailSettings from) =>
            from.sslMode != SslMode.Auto ? (ITaskProc.SslMode)from.sslMode
            : from.port == 993 || from.port == 995 ? ITaskProc.SslMode.Implicit : ITaskProc.SslMode.Explicit;

        /// <summary>HasAttachment -1 asks for no filter (null), 0 for mails without attachments, 1 for mails with.</summary>
        public static bool? HasAttachment2Bool(this Tp_IncomingEMailSettings from) => from.hasAttachment < 0 ? (bool?)null : from.hasAttachment != 0;
    }
}
