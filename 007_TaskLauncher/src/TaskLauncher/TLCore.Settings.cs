/*
 * Configures the task processing engine from an INI file in two passes. Init_TaskProc runs only
 * while no engine exists. It reads the Settings section into fields and into a global settings
 * object, then creates and initialises the engine and sets helper paths and font folders. Last, it
 * sets up the log, retrying once after trying to free a locked log file. SetLoadingSettings copies
 * the LoadingSettings section into the engine's keyed LoadingSettings store and refreshes the
 * launcher's own script flag, disabled helper set and extension map. It uses tpImpl without a null
 * check, so the engine must already exist.
 */
using Utils;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime;
using System.Text;
using CaldaZa;
using TaskProcessor.Communicator;

namespace TaskLauncher
{
    internal partial class TLCore
    {
        /// <summary>
        /// Returns Ok, CantCreateLogFile or TaskProcInitFailed. errorDetails is only appended to,
        /// never cleared. ini may be null; every Settings read then falls back to its default
        /// through the ?. and ?? pairs.
        /// </summary>
        private RC Init_TaskProc(IniFile ini, ref string errorDetails, ref string debugMsg)
        {
            if (tpImpl == null)
            {
                // stageX is renamed before each group of steps so the catch block can report which
                // step threw.
                var stageX = "Get settings";
                try
                {
                    // The cast to long happens before the multiplication, so large values don't
                    // overflow int. The default 512 gives 536,870,912 bytes; 4096 MB would give
                    // 4,294,967,296, which int can't hold.
                    leaksLimit = (long)(ini?.GetInt("Settings", "LeaksLimitMb", 512) ?? 512) * 1024 * 1024;
                    restartAfterJobs = ini?.GetInt("Settings", "RestartAfterJobs", 4096) ?? 4096;
                    // Zero and negative values fall back to 4096, the same as a missing entry.
                    if (restartAfterJobs < 1)
                        restartAfterJobs = 4096;

                    tempFolderPath = ini?.GetString("Settings", "TempFolderPath", "");
                    // A missing entry, or a null ini, makes GetString yield null or empty. A
                    // unique folder under the system temp directory, based on AppName, is used
                    // instead.
                    if (tempFolderPath.IsNullOrEmpty())
                    {
                        tempFolderPath = FSExtensions.GetUniqueFolderName(LongPath.GetTempDirectory(), AppName, true);
                    }

                    log.TPPath = ini?.GetString("Settings", "LogFilePath", "");
                    // Without a configured path, the engine log is tp_log.xml in the temp folder
                    // and the helper log is that path plus ".2.xml", i.e. tp_log.xml.2.xml. With a
                    // configured path, the helper log comes from LogFilePath_TP and may stay
                    // empty.
                    if (log.TPPath.IsNullOrEmpty())
                    {
                        log.TPPath = tempFolderPath + @"\tp_log.xml";
                        log.HelperLogPath = log.TPPath + ".2.xml";
                    }
                    else
                    {
                        log.HelperLogPath = ini?.GetString("Settings", "LogFilePath_TP", "");
                    }
                    // With an ini, a missing entry means Normal. With no ini at all, the level is
                    // Debug2.
                    log.Level = ini?.GetEnum<IXLogger.Verbosity>("Settings", "LogVerbosity", IXLogger.Verbosity.Normal) ?? IXLogger.Verbosity.Debug2;

                    // globalSettings holds the same object that goes to Init, so the callback
                    // assigned below reaches both. The timeout is read as long and cast to int;
                    // the default of 300,000 ms is five minutes.
                    var settings = globalSettings = new ITaskProc.CGlobalSettings
                    {
                        Callback = null,
                        m_sTempFolderPath = tempFolderPath,
                        m_sLogFilePath = log.HelperLogPath,
                        nTimeoutInMilliseconds = (int)(ini?.GetLong("Settings", "Timeout", 300_000) ?? 300_000),
                        m_bUseABC = ini?.GetBool("Settings", "UseABC", false) ?? false,
                        m_bUseTesseract = ini?.GetBool("Settings", "UseOCR", false) ?? false,
                        m_bUseCopyOfTheSourceFile = ini?.GetBool("Settings", "UseCopyOfTheSourceFile", false) ?? false,
                    };
                    // Callback stays null unless EnableCallback is true, which is the default.
                    if (ini?.GetBool("Settings", "EnableCallback", true) ?? true)
                        settings.Callback = CallbackImpl;

                    stageX = "Create CTaskProc";
                    // ExpandMacro is handed over when the engine is constructed, before Init runs.
                    tpImpl = new CTaskProc
                        {
                            ExpandMacro = ExpandMacro,
                        };

                    stageX = "Init() CTaskProc";
                    tpImpl.Init(settings);

                    // The ?. yields null when no GhostScript app info is found.
                    tpImpl.LoadingSettings.SetValue("PCL.GhostPCLPath", appInfo.GetAppInfo(Utils.AppId.GhostScript)?.exePath);

                    stageX = "Get settings part2";
                    // The folders reported by CAD software come first, then the SHXFontFolders
                    // list. An empty combined list is stored as null, the same value stored when
                    // the option is off.
                    if (ini?.GetBool("Settings", "TryUseSHXFonts", true) ?? true)
                    {
                        var shxfonts = new List<string>();
                        var softwareFonts = appInfo.CollectCADFontFolders();
                        if (softwareFonts != null)
                            shxfonts.AddRange(softwareFonts);
                        var shxfonts2 = ini?.GetStringList("Settings", "SHXFontFolders", null);
                        if (shxfonts2 != null)
                            shxfonts.AddRange(shxfonts2);

                        tpImpl.LoadingSettings.SetValue("CAD.FontsFolders", shxfonts.IsNullOrEmpty() ? null : shxfonts.ToArray());
                    }
                    else
                        tpImpl.LoadingSettings.SetValue("CAD.FontsFolders", (string[])null);

                    // IVHelper.exe and DRHelper.exe are expected in the folder of the running
                    // assembly. The KOMPAS path is null when that app isn't found.
                    tpImpl.LoadingSettings.SetValue(
                        "CAD.IVHelperPath", 
                        LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + @"\IVHelper.exe");
                    tpImpl.LoadingSettings.SetValue(
                        "KOMPAS.ExecutablePath", 
                        appInfo.GetAppInfo(Utils.AppId.KOMPAS)?.exePath);
                    tpImpl.LoadingSettings.SetValue(
                        "CAD.DRHelperPath", 
                        LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + @"\DRHelper.exe");

                    stageX = "PostSetup";
                    // Bitness comes from the pointer size: 8 bytes shows x64, anything else x32.
                    tlapp.SetBuildInfoText($"Config: {AppDomain.CurrentDomain.SetupInformation.TargetFrameworkName} {(IntPtr.Size == 8 ? "x64" : "x32")}, ABC: {settings.m_bUseABC}, OCR: {settings.m_bUseTesseract}");
                    con.Ok("Init Ok\n");

                    // This memory reading is taken after the engine and its settings are in place,
                    // so their allocation is part of it.
                    processMemory0 = GetProcessMemory();

                    // Log setup gets a second attempt. The message built here is used only if the
                    // retry fails too; otherwise it is dropped.
                    if (!log.Setup(out var errMsg1, out var triedFilename))
                    {
                        string newErrMsg = errMsg1.IsNullOrEmpty() ? $"TL.Can't create logfile: \"{triedFilename}\"" : $"TL.Can't create logfile\n{errMsg1}\nFilepath: \"{triedFilename}\"";
                        // The locking processes are ended and the file deleted only when the tried
                        // file exists. Each blocker line lists its first item, whether it was
                        // terminated, and its third item.
                        if (triedFilename.FileExists())
                        {
                            newErrMsg += $"\n\nTry to delete locked logfile\n";
                            List<Tuple<string, bool, string>> blockers;
                            {
                                bool res = FSExtensions.KillLocksAndDeleteFileReport(triedFilename, out blockers);
                                if (!blockers.IsNullOrEmpty())
                                {
                                    newErrMsg += $"({blockers.Count}) locking process(es) found:\n";
                                    foreach (var x in blockers)
                                        newErrMsg += $"\t{x.Item1}\t{(x.Item2 ? "Terminated" : "Can't terminate")}\t{x.Item3}\n";
                                }
                                if (res)
                                    newErrMsg += "Delete successfully";
                                else
                                    newErrMsg += "Delete failed";
                            }
                        }

                        // The retry reuses errMsg1 and triedFilename. Only a second failure
                        // returns CantCreateLogFile.
                        if (!log.Setup(out errMsg1, out triedFilename))
                        {
                            errorDetails += newErrMsg;
                            return RC.CantCreateLogFile;
                        }
                    }

                    // tm1, tm2 and tm3 are written with millisecond precision, in the same format
                    // the catch block uses.
                    log.Trace("TL.Started=" + tm1.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\nTL.ctor-exit=" + tm2.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\nTL.SendMsg=" + tm3.ToString("yyyy-MM-dd HH:mm:ss.fff"));

                    log.TryAppendFromTPHelperLog(RC.Ok, true, "TL.TaskProc initialized! ");
                }
                catch (Exception ex1)
                {
                    // The exception text is prefixed with the failing stage. The whole of
                    // errorDetails, including anything the caller put there, is echoed to the
                    // console.
                    errorDetails += "\n" + stageX + ": " + ex1.ToString() + "\n";
                    errorDetails += "TL.Started=" + tm1.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\nTL.ctor-exit=" + tm2.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\nTL.SendMsg=" + tm3.ToString("yyyy-MM-dd HH:mm:ss.fff");
                    con.Error(errorDetails + "\n");
                    return RC.TaskProcInitFailed;
                }
            }
            // When the engine already exists, nothing is read again and the result is Ok.
            return RC.Ok;
        }

        /// <summary>
        /// Adding 0.5 and truncating rounds half up only for non-negative input, e.g. 8.275 gives
        /// 827.5 + 0.5 = 828. Negative input truncates toward zero, e.g. -1 gives -99.5, then -99.
        /// </summary>
        int InchToHundredthsOfInchI(decimal inches) => (int)(100 * inches + 0.5m);
        /// <summary>
        /// The result is kept unrounded as a decimal, unlike the integer version above.
        /// </summary>
        decimal MMToHundredthsOfInch(decimal mm) => 100 * Measurement.ConvertValue(96, Measurement.LengthUnit.Millimetre, mm, Measurement.LengthUnit.Inch);
        /// <summary>
        /// 25.4 mm per inch is exact, so 4 inches gives 101.6 mm.
        /// </summary>
        decimal Inch2MM(decimal inch) => inch * 25.4m;

        /// <summary>
        /// ini must not be null here, unlike in Init_TaskProc. Most store keys repeat the INI key
        /// name; the exceptions are the TEXT font fields and the two PDF helper ids below. Enum
        /// values are plain casts of integers, so a number outside the enum passes through
        /// unchecked.
        /// </summary>
        private void SetLoadingSettings(IniFile ini)
        {
            tpImpl.LoadingSettings.SetValue("DOC.UpdateFields", ini.GetBool("LoadingSettings", "DOC.UpdateFields", false));
            tpImpl.LoadingSettings.SetValue("DOC.MarkupMode", ini.GetInt("LoadingSettings", "DOC.MarkupMode", -1));
            tpImpl.LoadingSettings.SetValue("DOC.HideRevisions", ini.GetBool("LoadingSettings", "DOC.HideRevisions", false));

            tpImpl.LoadingSettings.SetValue("DOC.SkipComments", ini.GetBool("LoadingSettings", "DOC.SkipComments", false));
            tpImpl.LoadingSettings.SetValue("DOC.ExportCreateBookmarks", ini.GetInt("LoadingSettings", "DOC.ExportCreateBookmarks", 2));
            tpImpl.LoadingSettings.SetValue("DOC.EnableMacros", ini.GetBool("LoadingSettings", "DOC.EnableMacros", false));
            tpImpl.LoadingSettings.SetValue("DOC.DownscaleShapesToPageSize", ini.GetBool("LoadingSettings", "DOC.DownscaleShapesToPageSize", false));
            tpImpl.LoadingSettings.SetValue("DOC.MailMerge", ini.GetBool("LoadingSettings", "DOC.MailMerge", false));
            tpImpl.LoadingSettings.SetValue("DOC.MailMergeDataSource", ini.GetString("LoadingSettings", "DOC.MailMergeDataSource", ""));
            tpImpl.LoadingSettings.SetValue("CAD.PrintModelView", (TaskInvoker.CadPrintModelView)ini.GetInt("LoadingSettings", "CAD.PrintModelView", (int)TaskInvoker.CadPrintModelView.Print));
            tpImpl.LoadingSettings.SetValue("CAD.FontsToBold", ini.GetBool("LoadingSettings", "CAD.FontsToBold", false));
            tpImpl.LoadingSettings.SetValue("CAD.WorksheetName", ini.GetString("LoadingSettings", "CAD.WorksheetName", "*all*"));
            tpImpl.LoadingSettings.SetValue("CAD.SplitWorksheets", ini.GetBool("LoadingSettings", "CAD.SplitWorksheets", false));
            tpImpl.LoadingSettings.SetValue("CAD.DefaultLineWeight", ini.GetInt("LoadingSettings", "CAD.DefaultLineWeight", -1));
            tpImpl.LoadingSettings.SetValue("CAD.DisplayLineWeight", (ITaskProc.EDisplayLineWeight)ini.GetInt("LoadingSettings", "CAD.DisplayLineWeight", -1));
            tpImpl.LoadingSettings.SetValue("CAD.SkipLayersWithoutPlotEnabledFlag", ini.GetBool("LoadingSettings", "CAD.SkipLayersWithoutPlotEnabledFlag", false));
            {
                // System.Drawing.Printing.PaperSize takes hundredths of an inch, hence the
                // conversion. The name is a fresh GUID on every call, and A3 is the default.
                var ps = Utils.Paper.PageSize.FromIni(ini, "LoadingSettings", "CAD.PaperSizeLimit", "A3");
                tpImpl.LoadingSettings.SetValue("CAD.PaperSizeLimit", new System.Drawing.Printing.PaperSize(Guid.NewGuid().ToString(),
                    InchToHundredthsOfInchI(ps.inchX), InchToHundredthsOfInchI(ps.inchY)));
            }
            {
                // Positions 0 to 3 of one entry are read with defaults 25, 20, 25, 20 and passed
                // to CPageMargins in that order. The TEXT, HTML and MSG margins repeat this
                // pattern.
                decimal[] xm = new decimal[]
                {
                    ini.GetDecimal("LoadingSettings", "CAD.PageMargins", 25m, 0),
                    ini.GetDecimal("LoadingSettings", "CAD.PageMargins", 20m, 1),
                    ini.GetDecimal("LoadingSettings", "CAD.PageMargins", 25m, 2),
                    ini.GetDecimal("LoadingSettings", "CAD.PageMargins", 20m, 3)
                };
                tpImpl.LoadingSettings.SetValue("CAD.PageMargins", new ITaskProc.CPageMargins(xm[0], xm[1], xm[2], xm[3]));
            }
            {
                var eDrawings = appInfo.GetAppInfo(Utils.AppId.EDrawings);
                // The helper path is set only when eDrawings is found with a non-empty fullname;
                // otherwise the key keeps any earlier value. A 64-bit OS selects a path under ed64
                // that includes fullname, and a 32-bit OS a fixed path under ed32. The choice
                // depends on the OS, not the process.
                if (eDrawings != null && !eDrawings.fullname.IsNullOrEmpty())
                    tpImpl.LoadingSettings.SetValue("CAD.eDrawingsHelperPath",
                        Environment.Is64BitOperatingSystem
                            ? LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + @"\ed64\" + eDrawings.fullname + @"\eDrawingsX64Helper.exe"
                            : LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + @"\ed32\eDrawingsX32Helper.exe");
            }
            tpImpl.LoadingSettings.SetValue("PCL.LinesPerPage", ini.GetInt("LoadingSettings", "PCL.LinesPerPage", -1));
            tpImpl.LoadingSettings.SetValue("PCL.DetectPLTFileDimension", ini.GetBool("LoadingSettings", "PCL.DetectPLTFileDimension", true));
            tpImpl.LoadingSettings.SetValue("PDF.DrawAnnotations", ini.GetBool("LoadingSettings", "PDF.DrawAnnotations", true));
            tpImpl.LoadingSettings.SetValue("PDF.PortfolioFilesSorting", ini.GetString("LoadingSettings", "PDF.PortfolioFilesSorting", null));
            tpImpl.LoadingSettings.SetValue("PDF.FromHtmlPageSize", PageSizeFromIni("PDF.FromHtmlPageSize"));
            tpImpl.LoadingSettings.SetValue("PDF.FromMailPageSize", PageSizeFromIni("PDF.FromMailPageSize"));
            tpImpl.LoadingSettings.SetValue("PDF.UpdateCertificateIcon", ini.GetBool("LoadingSettings", "PDF.UpdateCertificateIcon", false));
            tpImpl.LoadingSettings.SetValue("PDF.LoadImageAsJPEG", ini.GetBool("LoadingSettings", "PDF.LoadImageAsJPEG", false));
            tpImpl.LoadingSettings.SetValue("PDF.LoadImageAsJPEGQuality", ini.GetInt("LoadingSettings", "PDF.LoadImageAsJPEGQuality", 75));
            tpImpl.LoadingSettings.SetValue("TEXT.CodePage", ini.GetInt("LoadingSettings", "TEXT.CodePage", -1));
            // TEXT.Font packs several values into one entry. Position 1 is the size, 2 the weight,
            // 3 the italic flag, 5 the colour and 7 the charset. The face name comes from the call
            // without a position.
            tpImpl.LoadingSettings.SetValue("TEXT.FontSize", (double)ini.GetDecimal("LoadingSettings", "TEXT.Font", 11.0m, 1));
            tpImpl.LoadingSettings.SetValue("TEXT.Color", ini.GetUInt("LoadingSettings", "TEXT.Font", 0XFF000000, 5).ToSystemDrawingColor());
            // The default is 15/100 = 0.15.
            tpImpl.LoadingSettings.SetValue("TEXT.LineSpacing", (double)ini.GetDecimal("LoadingSettings", "TEXT.LineSpacing", 15m / 100));
            tpImpl.LoadingSettings.SetValue("TEXT.LogFont", new CLogFont()
            {
                sFaceName = ini.GetString("LoadingSettings", "TEXT.Font", "Consolas"),
                nWeight = (CLogFont.FontWeight)ini.GetInt("LoadingSettings", "TEXT.Font", (int)CLogFont.FontWeight.FW_NORMAL, 2),
                nFlags = ini.GetBool("LoadingSettings", "TEXT.Font", false, 3) ? CLogFont.FontFlags.PDFFONT_ITALIC : 0,
                nCharSet = (CLogFont.FontCharSet)ini.GetInt("LoadingSettings", "TEXT.Font", (int)CLogFont.FontCharSet.DEFAULT_CHARSET, 7)
            });
            {
                // The same conversion as the CAD limit, with A4 as the default.
                var ps = Utils.Paper.PageSize.FromIni(ini, "LoadingSettings", "TEXT.PaperSize", "A4");
                tpImpl.LoadingSettings.SetValue("TEXT.PaperSize", new System.Drawing.Printing.PaperSize(Guid.NewGuid().ToString(),
                    InchToHundredthsOfInchI(ps.inchX), InchToHundredthsOfInchI(ps.inchY)));
            }
            {
                decimal[] xm = new decimal[]
                {
                    ini.GetDecimal("LoadingSettings", "TEXT.PageMargins", 25m, 0),
                    ini.GetDecimal("LoadingSettings", "TEXT.PageMargins", 20m, 1),
                    ini.GetDecimal("LoadingSettings", "TEXT.PageMargins", 25m, 2),
                    ini.GetDecimal("LoadingSettings", "TEXT.PageMargins", 20m, 3)
                };
                tpImpl.LoadingSettings.SetValue("TEXT.PageMargins", new ITaskProc.CPageMargins(xm[0], xm[1], xm[2], xm[3]));
            }

            // Without an entry, the list holds the single item "*all*".
            tpImpl.LoadingSettings.SetValue("XLS.WorksheetNames", ini.GetStringList("LoadingSettings", "XLS.WorksheetNames", new List<string>() { "*all*" }));
            tpImpl.LoadingSettings.SetValue("XLS.SplitWorksheets", ini.GetBool("LoadingSettings", "XLS.SplitWorksheets", false));
            tpImpl.LoadingSettings.SetValue("XLS.HideMainWnd", ini.GetBool("LoadingSettings", "XLS.HideMainWnd", true));
            tpImpl.LoadingSettings.SetValue("XLS.ExportScaleMode", (Utils.ScaleMode)ini.GetInt("LoadingSettings", "XLS.ExportScaleMode", (int)Utils.ScaleMode.FitAllColumnsOnOnePage));
            tpImpl.LoadingSettings.SetValue("XLS.ExportZoomPercent", ini.GetInt("LoadingSettings", "XLS.ExportZoomPercent", 100));
            tpImpl.LoadingSettings.SetValue("XLS.PrintHeadings", ini.GetBool("LoadingSettings", "XLS.PrintHeadings", false));
            tpImpl.LoadingSettings.SetValue("XLS.PrintComments", (Constants.XlPrintLocation)ini.GetInt("LoadingSettings", "XLS.PrintComments", (int)Constants.XlPrintLocation.xlPrintSheetEnd));
            tpImpl.LoadingSettings.SetValue("XLS.ExportPageOrientation", (ITaskProc.EPageOrientation)ini.GetInt("LoadingSettings", "XLS.ExportPageOrientation", (int)ITaskProc.EPageOrientation.AsInDocument));
            tpImpl.LoadingSettings.SetValue("XLS.Gridlines", ini.GetBool("LoadingSettings", "XLS.Gridlines", false));

            tpImpl.LoadingSettings.SetValue("CSV.Separator", ini.GetString("LoadingSettings", "CSV.Separator", ";"));
            tpImpl.LoadingSettings.SetValue("CSV.AutoFitColumns", ini.GetBool("LoadingSettings", "CSV.AutoFitColumns", true));
            tpImpl.LoadingSettings.SetValue("PPT.PrintOutputType", (Constants.XlPrintLocation)ini.GetInt("LoadingSettings", "PPT.PrintOutputType", (int)Constants.XlPrintLocation.xlPrintSheetEnd));

            tpImpl.LoadingSettings.SetValue("ZPL.dpmm", ini.GetInt("LoadingSettings", "ZPL.dpmm", 8));
            // The INI gives label sizes in inches and the store holds millimetres. The default 4 x
            // 6 inches becomes 101.6 x 152.4 mm.
            tpImpl.LoadingSettings.SetValue("ZPL.Width", Inch2MM(ini.GetDecimal("LoadingSettings", "ZPL.Width", 4)));
            tpImpl.LoadingSettings.SetValue("ZPL.Height", Inch2MM(ini.GetDecimal("LoadingSettings", "ZPL.Height", 6)));
            tpImpl.LoadingSettings.SetValue("ZPL.ProxyHost", ini.GetString("LoadingSettings", "ZPL.ProxyHost", null));
            tpImpl.LoadingSettings.SetValue("ZPL.ProxyPort", ini.GetInt("LoadingSettings", "ZPL.ProxyPort", 0));
            tpImpl.LoadingSettings.SetValue("ZPL.MaxLabelsPerRequest", ini.GetInt("LoadingSettings", "ZPL.MaxLabelsPerRequest", 30));

            {
                tpImpl.LoadingSettings.SetValue("HTML.CodePage", ini.GetInt("LoadingSettings", "HTML.CodePage", -1));
                {
                    decimal[] xm = new decimal[]
                    {
                        ini.GetDecimal("LoadingSettings", "HTML.PageMargins", 25m, 0),
                        ini.GetDecimal("LoadingSettings", "HTML.PageMargins", 20m, 1),
                        ini.GetDecimal("LoadingSettings", "HTML.PageMargins", 25m, 2),
                        ini.GetDecimal("LoadingSettings", "HTML.PageMargins", 20m, 3)
                    };
                    tpImpl.LoadingSettings.SetValue("HTML.PageMargins", new ITaskProc.CPageMargins(xm[0], xm[1], xm[2], xm[3]));
                }
                // `default` is 0m here, so a missing entry stores 0.0.
                tpImpl.LoadingSettings.SetValue("HTML.ZoomLevel", (double)ini.GetDecimal("LoadingSettings", "HTML.ZoomLevel", default));
                tpImpl.LoadingSettings.SetValue("HTML.AutoFitX", (ITaskProc.EHtmlToPdfAutoFitMode)ini.GetInt("LoadingSettings", "HTML.AutoFitX", (int)ITaskProc.EHtmlToPdfAutoFitMode.ShrinkToFit));
                tpImpl.LoadingSettings.SetValue("HTML.AutoFitY", (ITaskProc.EHtmlToPdfAutoFitMode)ini.GetInt("LoadingSettings", "HTML.AutoFitY", (int)ITaskProc.EHtmlToPdfAutoFitMode.None));
                tpImpl.LoadingSettings.SetValue("HTML.AllowProprietaryMediaFormats", ini.GetBool("LoadingSettings", "HTML.AllowProprietaryMediaFormats", true));
                tpImpl.LoadingSettings.SetValue("MSG.DateCulture", ini.GetString("LoadingSettings", "MSG.DateCulture", null));
                tpImpl.LoadingSettings.SetValue("MSG.PageBreakAfterMessageHeader", ini.GetBool("LoadingSettings", "MSG.PageBreakAfterMessageHeader", false));
                {
                    decimal[] xm = new decimal[]
                    {
                        ini.GetDecimal("LoadingSettings", "MSG.PageMargins", 25m, 0),
                        ini.GetDecimal("LoadingSettings", "MSG.PageMargins", 20m, 1),
                        ini.GetDecimal("LoadingSettings", "MSG.PageMargins", 25m, 2),
                        ini.GetDecimal("LoadingSettings", "MSG.PageMargins", 20m, 3)
                    };
                    tpImpl.LoadingSettings.SetValue("MSG.PageMargins", new ITaskProc.CPageMargins(xm[0], xm[1], xm[2], xm[3]));
                }
                tpImpl.LoadingSettings.SetValue("MSG.KeepHeader", ini.GetBool("LoadingSettings", "MSG.KeepHeader", true));
            }
            tpImpl.LoadingSettings.SetValue("Visio.PauseAfterLoadingFile", ini.GetInt("LoadingSettings", "Visio.PauseAfterLoadingFile", 3));
            {
                tpImpl.LoadingSettings.SetValue("ImageRaster.ColorProfileAction", (Utils.Gfx.ColorProfileAction)ini.GetInt("LoadingSettings", "ImageRaster.ColorProfileAction", (int)Utils.Gfx.ColorProfileAction.IgnoreProfile));
                tpImpl.LoadingSettings.SetValue("RasterImageHelperId", (Utils.RasterImageHelperId)ini.GetInt("LoadingSettings", "RasterImageHelperId", 0));
            }
            tpImpl.LoadingSettings.SetValue("RebexMHT2PDFHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "RebexMHT2PDFHelperId", (int)ITaskProc.EHelperID.AsposeWords));
            // Here and on the next line the store key differs from the INI key: the store key
            // carries a "PDF." prefix and the INI key begins with "Pdf".
            tpImpl.LoadingSettings.SetValue("PDF.ExtractAttachmentsHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "PdfExtractAttachmentsHelperId", (int)ITaskProc.EHelperID.PatagamesPdfium));
            tpImpl.LoadingSettings.SetValue("PDF.PdfPageResizeHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "PdfPageResizeHelperId", (int)ITaskProc.EHelperID.ABCPDF));
            tpImpl.LoadingSettings.SetValue("MsgExtractAttachmentsHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "MsgExtractAttachmentsHelperId", (int)ITaskProc.EHelperID.Rebex));
            tpImpl.LoadingSettings.SetValue("FileList2IniHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "FileList2IniHelperId", (int)ITaskProc.EHelperID.Excel));
            tpImpl.LoadingSettings.SetValue("OcrHelperId", (ITaskProc.EHelperID)ini.GetInt("LoadingSettings", "OcrHelperId", (int)ITaskProc.EHelperID.PatagamesOCR));
            tpImpl.LoadingSettings.SetValue("SkipRepeatedPages", ini.GetBool("LoadingSettings", "SkipRepeatedPages", false));
            tpImpl.LoadingSettings.SetValue("CorruptFileAction", (Utils.CorruptFileAction)ini.GetInt("LoadingSettings", "CorruptFileAction", (int)Utils.CorruptFileAction.Skip));

            // These three values live in the launcher itself, not in the engine's store.
            enableCustomScripts = ini.GetBool("LoadingSettings", "EnableCustomScripts", true);
            // The set is cleared before refilling, so repeated calls replace rather than add. A
            // null list from GetEnumList leaves it empty.
            disabledHelpers.Clear();
            ini.GetEnumList<ITaskProc.EHelperID>("LoadingSettings", "DisabledHelpers")?.ForEach(x => disabledHelpers.Add(x));
            additionalExts.Clear();
            // Each AddExt_ key names a target extension and lists the extensions mapped onto it.
            // For example, AddExt_PDF with the list XPS, OXPS gives additionalExts["xps"] = "pdf"
            // and additionalExts["oxps"] = "pdf".
            var addExtKeys = ini.GetKeyNames("LoadingSettings", "AddExt_");
            if (!addExtKeys.IsNullOrEmpty())
                foreach (var key in addExtKeys)
                {
                    var exts = ini.GetStringList("LoadingSettings", key);
                    // 7 is the length of "AddExt_". The length check skips a bare "AddExt_" key,
                    // whose suffix would be empty.
                    if (!exts.IsNullOrEmpty() && key.Length > 7)
                    {
                        string mappedExt = key.Substring(7).ToLowerInvariant();
                        // Keys are lowercased, so an extension listed under two AddExt_ keys keeps
                        // the mapping written last.
                        foreach (var ext in exts)
                            additionalExts[ext.ToLowerInvariant()] = mappedExt;
                    }
                }

            // A page size entry of the LoadingSettings section in the engine's form; "Default", or
            // no entry, leaves both sides at -1 and the engine's own choice.
            ITaskProc.CPageSize PageSizeFromIni(string key)
            {
                // No default is passed here, unlike the CAD and TEXT paper sizes.
                var ps = Utils.Paper.PageSize.FromIni(ini, "LoadingSettings", key);
                return new ITaskProc.CPageSize { width = ps.inchX, height = ps.inchY };
            }
        }
    }
}
