using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using CaldaZa;
using Utils;

namespace TaskLauncher
{
    partial class PrintWrapper
    {
        /// <summary>
        /// Print routes of TaskLauncher's own that stand in a format's engine list beside the
        /// engine's helpers: convert the file to PDF, or to TIFF, and print that. No engine helper
        /// has these numbers.
        /// </summary>
        internal const HelperId Tp_ConvertToPDF_PDFLibSop = (HelperId)2000;
        internal const HelperId Tp_ConvertToImage_ImageEx = (HelperId)2001;

        /// <summary>
        /// For each format, the engines that print it (asked from the engine, installed ones only),
        /// followed by printing a PDF conversion where the format converts to PDF.
        /// </summary>
        internal Dictionary<FileType, List<HelperId>> FormatsAndHelpers
        {
            get
            {
                if (formatsAndHelpers != null)
                    return formatsAndHelpers;
                var res = new Dictionary<FileType, List<HelperId>>();
                foreach (var hid in tlc.GetEnabledHelperIdList())
                {
                    var hi = new ITaskProc.CHelperInfo { procedureID = ITaskProc.EProcID.Print, checkInstalledApps = true };
                    try
                    {
                        if (tlc.tpImpl.GetHelperInfo(hid, ref hi) != RC.Ok || hi.srcFilesList == null)
                            continue;
                    }
                    catch (Exception e)
                    {
                        log.Error($"Helper {hid}: {e.Message}\n");
                        continue;
                    }
                    foreach (FileType ft in hi.srcFilesList.Distinct())
                        (res.TryGetValue(ft, out var l) ? l : res[ft] = new List<HelperId>()).Add((HelperId)hid);
                }
                foreach (var ft in tlc.Cfw.codecs.SelectMany(c => c.SourceTypes).Distinct().ToList())
                    if (ft != FileType.Pdf && tlc.CanConvert(ft, FileType.Pdf))
                        (res.TryGetValue(ft, out var l) ? l : res[ft] = new List<HelperId>()).Add(Tp_ConvertToPDF_PDFLibSop);
                foreach (var x in res)
                    OrderByPriority(x.Key, x.Value, HelperId.PatagamesPdfium, HelperId.GDIImage);
                return formatsAndHelpers = res;
            }
        }

        /// <summary>The paper of the user's region: A4 where the metric system is used, else Letter.</summary>
        internal static Utils.Paper.PageSize DefaultPaperForRegion()
        {
            return new Utils.Paper.PageSize(RegionInfo.CurrentRegion.IsMetric ? Utils.Paper.Format.A4 : Utils.Paper.Format.Letter, -1M, -1M);
        }
    }
}
