/*
 * Reads the job INI's EditOper_ sections and adds one per-page operation to the conversion's edit
 * list for each section with a recognised procedure name, in the order GetSectionNames returns
 * them. A watermark section adds nothing unless it is enabled. Each procedure name picks a Tp_
 * reader that parses the section, and the parsed values fill a new engine operation. SourceTypes
 * and DestinationTypes give the codec's formats, or an empty sequence when none are set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using static CaldaZa.ITaskProc;
using TaskProcessor.Communicator;
using Utils;

namespace TaskLauncher
{
    public partial class ConvertFileWrapper
    {
        public partial class Codec
        {
            /// <summary>The source formats the helper reads.</summary>
            internal IEnumerable<FileType> SourceTypes => src ?? Enumerable.Empty<FileType>();

            /// <summary>The formats the helper writes.</summary>
            internal IEnumerable<FileType> DestinationTypes => dst ?? Enumerable.Empty<FileType>();

            /// <summary>
            /// Turns the job's EditOper_&lt;n&gt;_&lt;procedure&gt; sections into the engine's
            /// per-page operations of this conversion: text watermarks (the demo label, AddDemoLabel,
            /// among them), image and barcode watermarks, page rotation and auto-rotation. A
            /// watermark that is not enabled is left out.
            /// </summary>
            private void AddEditOpers()
            {
                // A null section list is treated as no sections.
                foreach (string section in cini.GetSectionNames("EditOper_") ?? new List<string>())
                {
                    // op stays null for a disabled watermark or an unrecognised procedure, so the
                    // check below adds nothing for those sections.
                    CPerPageAction op = null;
                    switch (section.Substring(section.IndexOfNth("_", 2) + 1))
                    {
                        case nameof(ProcId.AddTextWatermark):
                        // Demo-label sections are parsed and applied exactly like text watermarks.
                        case "AddDemoLabel":
                            var tw = Tp_TextWatermark.FromIni(cini, section, "");
                            if (tw.enabled)
                                tw.To_CTextOnPageWatermark((CTextOnPageWatermark)(op = new CTextOnPageWatermark()));
                            break;
                        case nameof(ProcId.AddImageWatermark):
                            var iw = Tp_ImageWatermark.FromIni(cini, section, "");
                            if (iw.enabled)
                                iw.To_CImageFileOnPageWatermark((CImageFileOnPageWatermark)(op = new CImageFileOnPageWatermark()), PrepareImageWatermark);
                            break;
                        case nameof(ProcId.AddBarcode):
                            var bw = Tp_BarcodeWatermark.FromIni(cini, section, "");
                            if (bw.enabled)
                                bw.To_CBarcodeOnPageWatermark((CBarcodeOnPageWatermark)(op = new CBarcodeOnPageWatermark()));
                            break;
                        case nameof(ProcId.PageAutoRotate):
                            var ar = Tp_AutoRotatePages.FromIni(cini, section, "");
                            // Rotation sections have no enabled check, and tpobj keeps the parsed
                            // settings with the operation.
                            op = new CPageAutoRotate { tpobj = ar, sPageRange = ar.pageRange, nOrientation = (EPageOrientation)ar.pageOrientation, bClockwiseRotation = ar.rotationClockwise };
                            break;
                        case nameof(ProcId.PageRotate):
                            var rp = Tp_RotatePages.FromIni(cini, section, "");
                            op = new CPageRotate { tpobj = rp, sPageRange = rp.pageRange, angle = rp.angle, bClockwiseRotation = rp.rotationClockwise };
                            break;
                    }
                    if (op != null)
                    {
                        cde.EditOperationsList.Add(op);
                    }
                }
            }
        }
    }
}
