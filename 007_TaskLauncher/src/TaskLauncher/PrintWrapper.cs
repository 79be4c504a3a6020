/*
 * Runs a print job described by an IniFile request. It prints optional cover and end cover pages,
 * the main file and the file's attachments in the order the request asks. It then rewrites the
 * same IniFile as the reply, listing every printed file with its format and page count. Each
 * single file goes through PrintFile1, which ranks the print helpers that can handle the format,
 * may first convert the file to PDF or TIFF through a sub-conversion, and tries the helpers in
 * turn until one succeeds. Copies, cover settings and a filtered snapshot of the request are held
 * in fields that PrintFile sets, so it must run before the cover and attachment printing. Two
 * further entry points report which formats and external apps the helpers support, and which
 * helper a given file would use.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Text;
using global::TaskProcessor.Communicator;
using Paper = Utils.Paper;

using CaldaZa;
using Utils;
using MacrosWrapper = Utils.MacrosWrapper;
using PrintOrder = CaldaZa.ITaskProc.EPrintOrder;
using PrintZoomMode = CaldaZa.ITaskProc.EScaleMode;
using PrinterColorMode = CaldaZa.ITaskProc.EPrinterColorMode;
using PageSelection = CaldaZa.ITaskProc.EPageRangeSelection;
using CollationMode = CaldaZa.ITaskProc.ECollationMode;
using PageOrientation = CaldaZa.ITaskProc.EPageOrientation;
using PrintDuplexMode = CaldaZa.ITaskProc.EDuplexMode;
using AutoRotation = CaldaZa.ITaskProc.EAutoRotation;
using HAlign = CaldaZa.ITaskProc.EHAlign;
using VAlign = CaldaZa.ITaskProc.EVAlign;
using TextOnPageWatermark = CaldaZa.ITaskProc.CTextOnPageWatermark;
using BarcodeOnPageWatermark = CaldaZa.ITaskProc.CBarcodeOnPageWatermark;
using ImageFileOnPageWatermark = CaldaZa.ITaskProc.CImageFileOnPageWatermark;
using PerPageWatermark = CaldaZa.ITaskProc.CPerPageWatermark;
namespace TaskLauncher
{
    partial class PrintWrapper
    {
        /// <summary>
        /// Launcher core reached through TLCore.Instance; it supplies the task processor, format
        /// detection, conversion, the temp folder and the console output used throughout.
        /// </summary>
        readonly TLCore tlc;
        readonly TPLog log;
        /// <summary>
        /// Kept between jobs and pointed at the requested printer in PrintFile.
        /// GetPrintHelpersForFormat compares its current duplex setting and default paper source
        /// with the request when it ranks helpers.
        /// </summary>
        readonly PrinterSettings printerSettings = new PrinterSettings();
        /// <summary>
        /// Filtered copy of the request, taken in PrintFile before any key is changed. Cover pages,
        /// macros data, the print-session flag and the copies-per-job limit are all read from it,
        /// so it must be set before anything is printed.
        /// </summary>
        IniFile originalIni;
        /// <summary>
        /// Requested copy count. It is saved so per-copy cover loops can force Copies to 1 in the
        /// request and restore it afterwards, and it is also passed into macros expansion.
        /// </summary>
        int copies;
        /// <summary>
        /// Effective cover page mode, after PrintFile has switched per-copy mode back to
        /// per-document mode in the cases where per-copy covers would change nothing.
        /// </summary>
        CoverPageMode cpm;
        /// <summary>
        /// Set for each job in PrintFile. A template is null when its flag is off, and
        /// PrintCoverPage returns Ok without printing when the flag is off or the template is
        /// empty.
        /// </summary>
        bool printCoverPage, printEndCoverPage, printCoverPageBeforeAttachments;
        string coverPageTemplate, endCoverPageTemplate, attachmentsCoverPagePageTemplate;
        Dictionary<FileType, List<HelperId>> formatsAndHelpers;
        /// <summary>
        /// Tri-state flag: null means the value has not been read yet for this job. PrintFile
        /// resets it so the next read takes the value from the new request.
        /// </summary>
        bool? startNewPrintSession;
        /// <summary>
        /// Returns the StartPrintSession request value on the first call of a job and false on
        /// every later call. Only the first item printed (a cover, the main file or an attachment,
        /// whichever comes first) asks for a new session.
        /// </summary>
        private bool GetStartNewPrintSession()
        {
            if (startNewPrintSession == null)
                startNewPrintSession = originalIni.GetBool("Query", "StartPrintSession", false);
            var result = (bool)startNewPrintSession;
            startNewPrintSession = false;   // Start new print session in actual file only single time
            return result;
        }
        //-------------------------------------------------------------
        internal PrintWrapper()
        {
            tlc = TLCore.Instance; log = tlc.log;
        }
        //-------------------------------------------------------------
        internal RC PrintFile(IniFile ini, ref string result, ref string errorDetails)
        {
            // Cleared so the first file of this job reads StartPrintSession from the new request,
            // instead of inheriting false from the previous job.
            startNewPrintSession = null;    // default value

            string printerName = ini.GetString("Query", "PrinterName", "");
            // The printer is reassigned only when it changes. The defaults of the printer selected
            // here are the ones checked while helpers are ranked.
            if (printerSettings.PrinterName != printerName)
                printerSettings.PrinterName = printerName;

            printCoverPage = ini.GetBool("Query", "PrintCoverPage", false);
            // Template bytes are read and decoded only when the matching flag is on. A missing key
            // leaves the template null, which PrintCoverPage treats as nothing to print.
            coverPageTemplate = printCoverPage ? ini.GetBytes("Query", "CoverPageTemplate")?.FromUnicodeBytes("") : null;
            printEndCoverPage = ini.GetBool("Query", "PrintEndCoverPage", false);
            endCoverPageTemplate = printEndCoverPage ? ini.GetBytes("Query", "EndCoverPageTemplate")?.FromUnicodeBytes("") : null;
            printCoverPageBeforeAttachments = ini.GetBool("Query", "PrintCoverPageBeforeAttachments", false);
            attachmentsCoverPagePageTemplate = printCoverPageBeforeAttachments ? ini.GetBytes("Query", "AttachmentsCoverPagePageTemplate")?.FromUnicodeBytes("") : null;

            // When the key is absent, attachments are printed after the main document.
            PrintAttachments printAttachments = (PrintAttachments)ini.GetInt("Query", "PrintAttachments", (int)PrintAttachments.AfterMainDocument);
            string filepath = ini.GetString("Query", "Filepath", "");
            // Cover macros and attachment names are derived from this path. It falls back to
            // Filepath when the request has no separate original path.
            string origialFilepath = ini.GetString("Query", "OriginalFilepath");
            if (origialFilepath == null) origialFilepath = filepath;

            // When this mode is on, only cover pages print: the main file is skipped below and
            // attachments are turned off here. The mode is switched off when a format filter is
            // set and the detected file type is not in it. If detection fails, the mode stays on.
            var pm = global::TaskProcessor.Communicator.Tp_PrintServicePagesOnly.FromIni(ini, "Query");
            if (pm.enabled && !pm.allFormats && !pm.selectedFormats.IsNullOrEmpty())
            {
                if (tlc.fileInfo.GetFileType(filepath, out FileType ft) == RC.Ok && !pm.selectedFormats.Contains(ft))
                    pm.enabled = false;
            }
            if (pm.enabled)
                printAttachments = PrintAttachments.DoNotPrint;

            copies = ini.GetInt("Query", "Copies", 1);
            cpm = (CoverPageMode)ini.GetInt("Query", "CoverPageMode", (int)CoverPageMode.AddCoverPagesPerDocument);

            // Per-copy covers only differ from per-document covers when there is more than one
            // copy and at least one enabled cover with a template. For example, Copies=3 with a
            // cover template keeps per-copy mode, while Copies=1 always falls back to per-document
            // mode.
            if (cpm == CoverPageMode.AddCoverPagesPerCopy && (copies == 1 || (!printCoverPage && !printEndCoverPage) || (coverPageTemplate.IsNullOrEmpty() && endCoverPageTemplate.IsNullOrEmpty())))
                cpm = CoverPageMode.AddCoverPagesPerDocument;

            // save original
            originalIni = ini.CloneFiltered();
            // Removed from the working request. PrintMainFile copies it back from originalIni for
            // the main file's print call only.
            ini.RemoveKey("Query", "OriginalFilepath");

            // Collects one entry per successfully printed file: its path, its format and the
            // number of pages printed, in print order. This list becomes the reply.
            var stat = new List<Tuple<string, FileType, int>>();
            // -1 marks that attachments have not been counted yet. TryPrintAttachments sets the
            // real count, which can be 0.
            int attCount = -1;

            RC rc = RC.Cancel;
            if (printAttachments == PrintAttachments.BeforeMainDocument ||
                printAttachments == PrintAttachments.AttachmentsOnly)
            {
                // Attachments are printed first here, both when they come before the main document
                // and when they are the only thing printed.
                rc = TryPrintAttachments(ini, stat, ref errorDetails, out attCount);
                if (rc != RC.Ok) return rc;
                // TryPrintAttachments rewrites Filepath and Copies in the request it receives. The
                // main document is therefore printed from a fresh copy of the saved original.
                ini = originalIni.CloneFiltered();
            }
            if (printAttachments == PrintAttachments.AttachmentsOnly)
            {
                // A count of 0 covers a file that cannot hold attachments and a file that has
                // none.
                if (attCount == 0)
                {
                    log.Warning("With the \"Print only attachments\" setting set, no attachments are found and there is nothing to print");
                    return RC.FileListIsEmpty;
                }
                // The main file and covers are skipped; the reply still lists the printed
                // attachments.
                goto Reply;
            }

            // Each copy is printed as its own one-copy set, so every copy gets its own covers.
            // With Copies=2 the order is cover, main, end cover, cover, main, end cover.
            if ((printCoverPage || printEndCoverPage) && cpm == CoverPageMode.AddCoverPagesPerCopy)
            {
                ini.SetInt("Query", "Copies", 1);
                for (int i = 0; i < copies; i++)
                {
                    if (printCoverPage)
                    {
                        rc = PrintCoverPage(filepath, origialFilepath, CoverPageType.Cover, stat, ref errorDetails);
                        if (rc != RC.Ok) return rc;
                    }
                    if (!pm.enabled)
                    {
                        rc = PrintMainFile(ini, stat, ref errorDetails);
                        if (rc != RC.Ok) return rc;
                    }

                    if (printEndCoverPage)
                    {
                        rc = PrintCoverPage(filepath, origialFilepath, CoverPageType.EndCover, stat, ref errorDetails);
                        if (rc != RC.Ok) return rc;
                    }
                }
                // Restores the requested count so that attachments printed afterwards read the
                // real value.
                ini.SetInt("Query", "Copies", copies);
            }
            else
            {
                // Per-document mode: one cover before and one end cover after the main file, which
                // is sent once with the full Copies value.
                if (printCoverPage)
                {
                    rc = PrintCoverPage(filepath, origialFilepath, CoverPageType.Cover, stat, ref errorDetails);
                    if (rc != RC.Ok) return rc;
                }
                if (!pm.enabled)
                {
                    rc = PrintMainFile(ini, stat, ref errorDetails);                if (rc != RC.Ok) return rc;
                }

                if (printEndCoverPage)
                {
                    rc = PrintCoverPage(filepath, origialFilepath, CoverPageType.EndCover, stat, ref errorDetails);
                    if (rc != RC.Ok) return rc;
                }
            }

            if (printAttachments == PrintAttachments.AfterMainDocument)
            {
                // Attachments were not counted earlier. The count is taken here only for formats
                // that can hold attachments, and an exception while counting ends the job with
                // PluginInternalError.
                if (attCount == -1)
                {
                    try
                    {
                        if (FilesInfo.CanHasAttachments(filepath))
                            attCount = tlc.Fiwr.GetAttachmentsCount(filepath, ini); // Slow
                    }
                    catch (Exception err)
                    {
                        log.Error(err + "\n");
                        return RC.PluginInternalError;
                    }
                }
                if (attCount > 0)
                {
                    // The separator cover before the attachment block is printed only when at
                    // least one attachment exists.
                    if (ini.GetBool("Query", "PrintCoverPageBeforeAttachments", false))
                    {
                        rc = PrintCoverPage(filepath, origialFilepath, CoverPageType.AllAttachments, stat, ref errorDetails);
                        if (rc != RC.Ok) return rc;
                    }

                    // TryPrintAttachments counts again internally. The value computed above only
                    // decides whether this block runs.
                    rc = TryPrintAttachments(ini, stat, ref errorDetails, out attCount);
                    if (rc != RC.Ok) return rc;
                }
            }

            // The request IniFile is reused as the reply. All its sections are cleared, Result
            // receives the return code and the number of printed files, and each printed file gets
            // its own section F_0, F_1 and so on.
            Reply:
            ini.ClearSections();
            ini.SetInt("Result", "Retcode", (int)rc);
            ini.SetInt("Result", "PrintedFiles", stat.Count);
            int sectidx = 0;
            foreach (var t in stat)
            {
                string sec = string.Format("F_{0}", sectidx++);
                // Files other than the main file (covers, attachments, converted outputs) are
                // printed from temp locations. Their reported path is therefore rebuilt as their
                // file name inside the main file's folder: for a main file docs/mail.msg, a
                // printed temp file invoice.pdf is reported as docs/invoice.pdf.
                if (filepath == t.Item1)
                    ini.SetString(sec, "Path", t.Item1);
                else
                    ini.SetString(sec, "Path", LongPath.CombineTwo(LongPath.GetParentDirectory(filepath), LongPath.GetFileNameOnly(t.Item1)));
                ini.SetInt(sec, "Type", (int)t.Item2);
                ini.SetInt(sec, "Pages", t.Item3);
            }
            result = ini.ToString();

            // Reaching the reply means every executed step returned Ok. The Retcode written above
            // is rc, which keeps its initial Cancel when no step ran, for example in
            // service-pages-only mode with no cover configured.
            return RC.Ok;

            // Prints the main document. A Word-style page range is first turned into a plain range
            // by the task processor, for .doc and .docx sources only. Any other source with such a
            // range, a failed conversion or an exception gives InvalidPageRange.
            RC PrintMainFile(IniFile ini2, List<Tuple<string, FileType, int>> stat2, ref string errorDetails2)
            {
                string pageRange = ini2.GetString("Query", "PageRange", "all");
                if (PageRangeWrapper.IsWordStylePageRange(pageRange))
                {
                    string srcFilepath = ini.GetString("Query", "Filepath", "");
                    if (srcFilepath.IsNullOrEmpty())
                        return RC.InvalidParameter;

                    // The type is detected from the path. Only Doc and DocX can take a Word-style
                    // range.
                    tlc.fileInfo.GetFileType(srcFilepath, out FileType srcFmt);
                    if (srcFmt == FileType.Doc || srcFmt == FileType.DocX)
                    {
                        // Asks the AsposeWords helper to convert the range. The SrcPwd passwords
                        // are passed along so a protected source can still be opened.
                        var gide = new CaldaZa.ITaskProc.GetInfo_DataExchange(null)
                        {
                            sFile = srcFilepath,
                            nMode = CaldaZa.ITaskProc.EGetInfoMode.ConvertPageRange,
                            sPageRange = pageRange,
                            helperID = CaldaZa.ITaskProc.EHelperID.AsposeWords
                        };
                        gide.saPassword.AddAll(ini.GetStringList("Query", "SrcPwd"));
                        try
                        {
                            log.Info("Try to transform Page Range: \"" + pageRange + "\"");
                            RC grc = tlc.tpImpl.GetDocInfo(ref gide);
                            if (grc == RC.Ok)
                            {
                                log.Info("Page Range transformed: \"" + pageRange + "\" -> \"" + gide.sPageRange + "\"");
                                // The converted range replaces PageRange in the request, so
                                // GetPrintSettingsFromIni later reads the plain form.
                                ini2.SetString("Query", "PageRange", gide.sPageRange);
                            }
                            else
                            {
                                log.Error("Invalid Page Range \"" + pageRange + "\": \"" + grc.GetDescription() + "\"");
                                return RC.InvalidPageRange;
                            }
                        }
                        catch (Exception err)
                        {
                            log.Error(err.ToString());
                            log.Error("Invalid Page Range: \"" + pageRange + "\"");
                            return RC.InvalidPageRange;
                        }
                    }
                    else
                    {
                        log.Error("MsWord style Page Range applicable for .DOC and .DOCX files only! \"" + LongPath.GetFileNameOnly(srcFilepath) + "\"");
                        return RC.InvalidPageRange;
                    }
                }

                // OriginalFilepath is copied from the saved original only for this print call and
                // removed again right after, which leaves the request as it was.
                ini2.CopyKey(originalIni, "Query", "OriginalFilepath");
                RC prc = PrintFile1(ini2, stat2, ref errorDetails2);
                ini2.RemoveKey("Query", "OriginalFilepath");
                return prc;
            }
        }
        //-------------------------------------------------------------
        RC PrintCoverPage(string filepath, string origialFilepath, CoverPageType coverPageType, List<Tuple<string, FileType, int>> stat, ref string errorDetails)
        {
            string cpTemplate;
            switch (coverPageType)
            {
                case CoverPageType.Cover:
                case CoverPageType.AttachmentCover:
                    // Attachment covers use the same templates and flags as the document covers;
                    // only the tray key and the temp name differ.
                    if (!printCoverPage || coverPageTemplate.IsNullOrEmpty()) return RC.Ok;
                    cpTemplate = coverPageTemplate; break;
                case CoverPageType.EndCover:
                case CoverPageType.AttachmentEndCover:
                    if (!printEndCoverPage || endCoverPageTemplate.IsNullOrEmpty()) return RC.Ok;
                    cpTemplate = endCoverPageTemplate; break;
                case CoverPageType.AllAttachments:
                    if (!printCoverPageBeforeAttachments || attachmentsCoverPagePageTemplate.IsNullOrEmpty()) return RC.Ok;
                    cpTemplate = attachmentsCoverPagePageTemplate; break;
                default: return RC.InvalidParameter;
            }

            // Macros data for expanding the template. The source path prefers the original path
            // over the temp path being printed.
            var mrs = new MacrosWrapper
            {
                srcFilepath = origialFilepath ?? filepath,
                customText = originalIni.GetString("Query", "CustomText", ""),
                customTexts = MacrosWrapper.CustomTextsFromIni(originalIni, "Query"),
                copies = copies,
                listItemNo = originalIni.GetInt("MacrosInfo", "ListItemNo", -1),
                printPageNumbering = Tp_PrintPageNumbering.FromIni(originalIni, "MacrosInfo", "")
            };

            // Remains PluginInternalError, the value returned after an exception is caught and
            // appended to errorDetails.
            RC rc = RC.PluginInternalError;
            string tmpFile = null;
            try
            {
                // cover template is already created
                if (cpTemplate.StartsWith("*"))
                {
                    string cpFilepath = cpTemplate.TrimStart('*');

                    string ext = cpFilepath.GetExtLower();
                    // GetExtLower returns the extension without a dot, so a file ending in .cover
                    // takes the INI cover path.
                    if (ext == "cover")
                        return PrintCoverPage_Cover(cpFilepath, ref errorDetails);
                    else if (tlc.fileInfo.GetFileType(ext, out FileType ft) == RC.Ok && ft != FileType.Unknown)
                        return PrintCoverPage_RawFile(cpFilepath, ref errorDetails);
                    else
                        cpTemplate = LongFile.ReadUtf8Text(cpFilepath);
                }

                // cover template is new style (INI)
                if (cpTemplate.TrimStart('\uFEFF').StartsWith("[", StringComparison.Ordinal))
                    return PrintCoverPage_Cover(null, ref errorDetails, cpTemplate);

                // cover template is old style (HTML)
                string result = mrs.Expand(cpTemplate);

                // The temp name is built by Printer.MakeCoverFilename from the printed file's
                // stem, the cover type and the html extension.
                string coverfilepath = LongPath.CombineTwo(tlc.tempFolderPath, Printer.MakeCoverFilename(LongPath.GetFileStem(filepath), coverPageType, "html"));
                LongFile.WriteText(coverfilepath, result, Encoding.UTF8);
                tmpFile = coverfilepath;
                // Cover pages get a minimal request: page 1 only, the job's printer and device
                // mode, its tray choice and the additional paper size. The page is marked as
                // additional, so PrintFile1 skips empty-page filtering for it.
                var cover = new IniFile();
                cover.SetString("Query", "Filepath", coverfilepath);
                cover.SetBool("Query", "ThisIsAdditionalPage", true);
                cover.SetString("Query", "PageRange", "1");
                cover.CopyKey(originalIni, "Query", "PrinterName");
                cover.CopyKey(originalIni, "Query", "PrinterRawDevmode");
                
                SetSourceTrayIdForCoverPage(cover);
                cover.CopyKey(originalIni, "Query", "AdditionalPaperSize");

                return PrintFile1(cover, stat, ref errorDetails);
            }
            catch (Exception err)
            {
                errorDetails += err.ToString() + "\n";
            }
            finally
            {
                // Runs on every exit path, including the early returns through the local
                // functions, because those functions store their own temp copies in tmpFile.
                tmpFile.DeleteFile();
            }
            return rc;

            // Each cover type has its own tray key. When that key resolves to AsInDocument, the
            // cover uses the job's own SourceTrayID instead.
            void SetSourceTrayIdForCoverPage(IniFile to)
            {
                SourceTrayId sti = SourceTrayId.AsInDocument;
                switch (coverPageType)
                {
                    case CoverPageType.Cover:
                    case CoverPageType.EndCover:
                        sti = (SourceTrayId)originalIni.GetInt("Query", "CoversTrayID", -3); break;
                    case CoverPageType.AllAttachments:
                        sti = (SourceTrayId)originalIni.GetInt("Query", "AllAttachmentCoverTrayID", -3); break;
                    case CoverPageType.AttachmentCover:
                    case CoverPageType.AttachmentEndCover:
                        sti = (SourceTrayId)originalIni.GetInt("Query", "AttachmentCoverTrayID", -3); break;
                }
                if (sti == SourceTrayId.AsInDocument)
                    to.SetInt("Query", "SourceTrayID", originalIni.GetInt("Query", "SourceTrayID", -2));
                else
                    to.SetInt("Query", "SourceTrayID", (int)sti);
            }
            // Builds an INI cover either from a file, which must set CoverPage or Placeholder in
            // General, or from the template text. It then prints a blank one-page PDF on which the
            // cover's edit operations act. A missing file gives FileNotFound; an unreadable or
            // undeclared file gives FileFormatNotSupported.
            RC PrintCoverPage_Cover(string coverfilepath, ref string errorDetails1, string body = null)
            {
                IniFile cover = null;
                if (body == null)
                {
                    cover = IniFile.FromFile(coverfilepath);
                    if (cover == null)
                    {
                        if (!coverfilepath.FileExists())
                        {
                            errorDetails1 += "Cover page file not found";
                            return RC.FileNotFound;
                        }
                        errorDetails1 += "The cover page file is not in the correct format";
                        return RC.FileFormatNotSupported;
                    }
                    if (!cover.GetBool("General", "CoverPage", false) && !cover.GetBool("General", "Placeholder", false))
                    {
                        errorDetails1 += "The cover page file is not in the correct format";
                        return RC.FileFormatNotSupported;
                    }
                }
                else
                    cover = IniFile.FromResource(body);

                // The blank page is sized from AdditionalPaperSize. Default means the region's
                // default paper, and a custom size falls back to a blank A4 page.
                coverfilepath = LongPath.CombineTwo(tlc.tempFolderPath, Printer.MakeCoverFilename(LongPath.GetFileStem(filepath), coverPageType, "pdf"));

                var addPaperSize = Utils.Paper.PageSize.FromIni(originalIni, "Query", "AdditionalPaperSize", "Default");
                if (addPaperSize.format == Paper.Format.Default)
                    addPaperSize = DefaultPaperForRegion().Clone();
                if (addPaperSize.format != Paper.Format.Custom)
                    LongFile.WriteBytes(coverfilepath, Utils.Const.GetBlankPDF(addPaperSize.inchX, addPaperSize.inchY));
                else
                    LongFile.WriteBytes(coverfilepath, Utils.Const.BlankA4_PDF);

                tmpFile = coverfilepath;
                cover.SetString("Query", "Filepath", coverfilepath);
                cover.SetBool("Query", "ThisIsAdditionalPage", true);
                cover.SetString("Query", "PageRange", "1");
                cover.CopyKey(originalIni, "Query", "PrinterName");
                cover.CopyKey(originalIni, "Query", "PrinterRawDevmode");
                
                SetSourceTrayIdForCoverPage(cover);
                cover.CopyKey(originalIni, "Query", "AdditionalPaperSize");

                // Text, image and barcode operations are marked ForPrinting, so
                // GetPrintSettingsFromIni turns them into per-page watermarks drawn during
                // printing. Text templates are expanded with the cover's macros first.
                EditOperationsHelper.EnumAllEditOperations(cover, (pid, sect, idx, baseWmrk) =>
                {
                    switch (pid)
                    {
                        case ProcId.AddTextWatermark:
                            cover.SetBool(sect, "ForPrinting", true);
                            cover.SetString(sect, "Template", mrs.Expand(cover.GetString(sect, "Template", "")));
                            break;
                        case ProcId.AddImageWatermark:
                        case ProcId.AddBarcode:
                            cover.SetBool(sect, "ForPrinting", true);
                            break;
                    }
                });

                return PrintFile1(cover, stat, ref errorDetails1);
            }
            // Copies the ready-made cover file into the temp folder under a cover name and prints
            // its first page. A failed copy gives PluginInternalError.
            RC PrintCoverPage_RawFile(string coverfilepath, ref string errorDetails1)
            {
                tmpFile = LongPath.CombineTwo(tlc.tempFolderPath, Printer.MakeCoverFilename(LongPath.GetFileStem(coverfilepath), coverPageType, LongPath.GetFileExtension(coverfilepath)));
                if (!FSExtensions.TryCopyFile(coverfilepath, tmpFile))
                    return RC.PluginInternalError;

                var cover = new IniFile();
                cover.SetString("Query", "Filepath", tmpFile);
                cover.SetBool("Query", "ThisIsAdditionalPage", true);
                cover.SetString("Query", "PageRange", "1");
                cover.CopyKey(originalIni, "Query", "PrinterName");
                cover.CopyKey(originalIni, "Query", "PrinterRawDevmode");

                SetSourceTrayIdForCoverPage(cover);
                cover.CopyKey(originalIni, "Query", "AdditionalPaperSize");

                return PrintFile1(cover, stat, ref errorDetails1);
            }
        }
        //-------------------------------------------------------------
        RC TryPrintAttachments(IniFile ini, List<Tuple<string, FileType, int>> stat, ref string errorDetails, out int attCount)
        {
            // Set first so that every early return, including the DoNotPrint one, reports 0 unless
            // counting took place.
            attCount = 0;

            PrintAttachments printAttachments = (PrintAttachments)ini.GetInt("Query", "PrintAttachments", (int)PrintAttachments.AfterMainDocument);
            if (printAttachments == PrintAttachments.DoNotPrint)
                return RC.Ok;

            RC rc = RC.Ok;
            string attOutFolder = null;
            try
            {
                string filepath = ini.GetString("Query", "Filepath", ""); ;
                // Formats that cannot hold attachments fall through with attCount 0 and Ok.
                if (FilesInfo.CanHasAttachments(filepath))
                {
                    attCount = tlc.Fiwr.GetAttachmentsCount(filepath, ini); // Slow
                    if (attCount > 0)
                    {
                        // Extraction uses the request's passwords, include and exclude masks and
                        // sort order. If it fails or yields nothing, its rc is returned; an empty
                        // result returns Ok.
                        rc = tlc.ExtractContentToTempFolder(filepath, ini.GetStringList("Query", "SrcPwd"), out attOutFolder, out List<Archive.Entry> attFiles,
                            extractIncludeMask: ini.GetStringList("Query", "ExtractIncludeMask"), extractExcludeMask: ini.GetStringList("Query", "ExtractExcludeMask"),
                            sortAttachments: (SortAttachments)ini.GetInt("Query", "SortAttachments", (int)SortAttachments.Type));
                        if (rc != RC.Ok || attFiles.IsNullOrEmpty())
                            return rc;

                        // Only printable files
                        if (ini.GetInt("Query", "UnknownAttachmentAction", (int)UnknownAttachmentAction.Ignore) != (int)UnknownAttachmentAction.TryToProcess)
                        {
                            var attFilesFlt = new List<Archive.Entry>();
                            foreach (var item in attFiles)
                            {
                                if (CanPrintFile(item.path, out string newExt))
                                {
                                    if (!newExt.IsNullOrEmpty())
                                    {
                                        var newFilename = item.path + "." + newExt;
                                        // A failed rename stops all attachment printing with
                                        // WriteError.
                                        if (!FSExtensions.RenameFileLogged(item.path, newFilename, Logging.RenameCollisionMode.Overwrite, log))
                                            return RC.WriteError;
                                        item.path = newFilename;
                                    }
                                    attFilesFlt.Add(item);
                                }
                                else
                                    log.Warning("\"" + item.path.ToTempVariablePath() + "\" was ignored as unknown file format");
                            }
                            // Having every attachment filtered out is not an error; rc is still Ok
                            // at this point.
                            if (attFilesFlt.IsEmpty())
                                return rc;
                            attFiles = attFilesFlt;
                        }

                        // Printing
                        string origialFilepath = originalIni.GetString("Query", "OriginalFilepath") ?? filepath;
                        foreach (var item in attFiles)
                        {
                            // Cover macros see the attachment as a child of its container: the
                            // attachment's file name is appended as a further path part to the
                            // container's original path, so mail.msg with invoice.pdf becomes
                            // mail.msg followed by invoice.pdf.
                            string origialAttFilepath = LongPath.CombineTwo(origialFilepath, LongPath.GetFileNameOnly(item.path));
                            if (printCoverPage || printEndCoverPage)
                            {
                                if (cpm == CoverPageMode.AddCoverPagesPerCopy)
                                {
                                    ini.SetInt("Query", "Copies", 1);
                                    for (int i = 0; i < copies; i++)
                                    {
                                        if (printCoverPage)
                                        {
                                            rc = PrintCoverPage(item.path, origialAttFilepath, CoverPageType.AttachmentCover, stat, ref errorDetails);
                                            if (rc != RC.Ok) return rc;
                                        }

                                        // Filepath is rewritten for each attachment. This is why
                                        // PrintFile re-clones the request after printing
                                        // attachments first.
                                        ini.SetString("Query", "Filepath", item.path);
                                        rc = PrintFile1(ini, stat, ref errorDetails);
                                        if (rc != RC.Ok) return rc;

                                        if (printEndCoverPage)
                                        {
                                            rc = PrintCoverPage(item.path, origialAttFilepath, CoverPageType.AttachmentEndCover, stat, ref errorDetails);
                                            if (rc != RC.Ok) return rc;
                                        }
                                    }
                                    // Restores the requested count before the next attachment.
                                    // continue skips the per-document branch below.
                                    ini.SetInt("Query", "Copies", copies);
                                    continue;
                                }
                            }

                            if (printCoverPage)
                            {
                                rc = PrintCoverPage(item.path, origialAttFilepath, CoverPageType.AttachmentCover, stat, ref errorDetails);
                                if (rc != RC.Ok) return rc;
                            }

                            ini.SetString("Query", "Filepath", item.path);
                            rc = PrintFile1(ini, stat, ref errorDetails);
                            if (rc != RC.Ok) return rc;

                            if (printEndCoverPage)
                            {
                                rc = PrintCoverPage(item.path, origialAttFilepath, CoverPageType.AttachmentEndCover, stat, ref errorDetails);
                                if (rc != RC.Ok) return rc;
                            }
                        }
                    }
                }
            }
            catch(Exception err)
            {
                log.Error(err + "\n");
                rc = RC.PluginInternalError;
            }
            finally
            {
                FSExtensions.TryDeleteDirectory(attOutFolder);
            }
            return rc;
        }
        //-------------------------------------------------------------
        bool HasNotInPrintOperation(List<string> editOpers, IniFile ini)
        {
            // EditOper_0_100
            if (!editOpers.IsNullOrEmpty())
            {
                foreach (string executedEditOper in editOpers)
                {
                    // The suffix after the underscore located by IndexOfNth is parsed as a ProcId.
                    // In the EditOper_0_100 pattern that suffix is the final number, which
                    // Enum.TryParse accepts as a numeric value.
                    if (!Enum.TryParse(executedEditOper.Substring(executedEditOper.IndexOfNth("_", 2) + 1), out ProcId procId))
                        return false;
                    switch (procId)
                    {
                        case ProcId.AddTextWatermark: case ProcId.AddImageWatermark: case ProcId.AddBarcode:
                            {
                                var wmr = new Tp_WatermarkBase();
                                wmr.Get(ini, executedEditOper, "");
                                if (wmr.forPrinting) continue;
                                return true;
                            }
                        default:
                            return true;
                    }
                }
                return false;
            }
            return false;
        }
        /// <summary>
        /// Returns true only when every edit operation is either a text or image watermark, or a
        /// page rotation whose angle is a multiple of 90 degrees or whose settings cannot be read.
        /// Any other operation, an unparseable section name, an empty list or an exception gives
        /// false. PrintFile1 uses the result to choose PDF conversion over image conversion.
        /// </summary>
        bool ApplicableForSaveToPDF(List<string> editOpers, IniFile ini)
        {
            bool IsRightAngle(int angle)
            {
                // Brings the angle into the range 0 to 359 by adding or subtracting 360: -90
                // becomes 270 and 450 becomes 90, both of which pass. 45 stays 45 and fails.
                for (; angle < 0; angle += 360) ;
                for (; angle >= 360; angle -= 360) ;
                bool rc = false;
                switch (angle)
                {
                    case 0: case 90: case 180: case 270: rc = angle - Math.Abs(angle) == 0; break;
                }
                return rc;
            }
            try
            {
                // EditOper_0_100
                if (!editOpers.IsNullOrEmpty())
                {
                    foreach (string executedEditOper in editOpers)
                    {
                        if (!Enum.TryParse(executedEditOper.Substring(executedEditOper.IndexOfNth("_", 2) + 1), out ProcId procId))
                            return false;
                        switch (procId)
                        {
                            case ProcId.PageRotate:
                                var rp = global::TaskProcessor.Communicator.Tp_RotatePages.FromIni(ini, executedEditOper);
                                if (rp == null || IsRightAngle(rp.angle)) continue;
                                return false;
                            case ProcId.AddTextWatermark: case ProcId.AddImageWatermark:
                                continue;
                            default: return false;
                        }
                    }
                    return true;
                }
            }
            catch { }
            return false;
        }
        //-------------------------------------------------------------
        RC PrintFile1(IniFile ini, List<Tuple<string, FileType, int>> stat, ref string errorDetails)
        {
            var dt0 = DateTime.Now;
            RC rc = RC.Cancel;
            var tempFolders = new List<string>();
            try
            {
                // Get file type
                string filepath = ini.GetString("Query", "Filepath", "");
                if (filepath.IsNullOrEmpty())
                    return RC.InvalidParameter;

                tlc.fileInfo.GetFileType(filepath, out FileType srcFmt);
                rc = GetHelperListForFormat(ini, srcFmt, out List<HelperId> helperList, out bool autoSelectMostSuitableEngine);

                if (rc != RC.Ok)
                {
                    log.Warning("TL.\"" + LongPath.GetFileNameOnly(filepath) + "\" can't detect print engine");
                    return rc;
                }
                if (helperList.IsNullOrEmpty())
                    return RC.UnknownOrDisabledHelper;

                // The first helper in the ranked list is the one logged. The data exchange built
                // next consumes the start-new-session flag, so only the first file of the job
                // requests a new session.
                log.Info(string.Format("TL.Print \"{0}\" on \"{1}\", Helper={2}", filepath.ToTempVariablePath(), ini.GetString("Query", "PrinterName", "?"), helperList[0]));

                // Prepare print settings
                var pde = new CaldaZa.ITaskProc.Print_DataExchange
                {
                    sFile = filepath,
                    jobIniFile = ini,
                    bStartNewPrintSession = GetStartNewPrintSession(),
                    PrintSettings = GetPrintSettingsFromIni(ini),
                };

                // Empty-page filtering applies only to the job's own files, never to pages marked
                // as additional. A non-empty result replaces the page range; an empty result
                // leaves the original range in place.
                var lstPassw = ini.GetStringList("Query", "SrcPwd");
                if (ini.GetBool("Query", "DisablePrintingEmptyPages", false) && !ini.GetBool("Query", "ThisIsAdditionalPage", false))
                {
                    var apt = ini.GetDecimal("FileInfo", "EmptyPage_PixelThreshold", 0.5M); // %
                    var act = ini.GetDecimal("FileInfo", "EmptyPage_ChannelThreshold", 4);
                    rc = tlc.Fiwr.GetNotEmptyPages(filepath, pde.PrintSettings.sPageRange, act, apt, lstPassw, out string notEmptyRange, out string trimmedRange);
                    if (rc != RC.Ok)
                    {
                        log.Error("Get not empty pages failed: " + rc.GetDescription());
                        return rc;
                    }
                    if (!notEmptyRange.IsNullOrEmpty())
                        pde.PrintSettings.sPageRange = notEmptyRange;
                }

                pde.saPassword.AddAll(lstPassw);

                // When the file came out of an archive, macros see it as the archive path plus the
                // file name instead of its temp location.
                var archiveFilepath = ini.GetString("Query", "Archive", "");
                pde.mw.srcFilepath = archiveFilepath.IsNullOrEmpty() ? filepath : LongPath.CombineTwo(archiveFilepath, LongPath.GetFileNameOnly(filepath));
                pde.mw.customText = ini.GetString("Query", "CustomText", "");
                pde.mw.customTexts = MacrosWrapper.CustomTextsFromIni(ini, "Query");
                pde.mw.copies = copies;
                pde.mw.listItemNo = originalIni.GetInt("MacrosInfo", "ListItemNo", -1);
                pde.mw.printPageNumbering = Tp_PrintPageNumbering.FromIni(originalIni, "MacrosInfo", "");
                pde.mw.setNo = originalIni.GetInt("MacrosInfo", "SetNo", 1);
                // The container name comes from the saved request's Filepath, so covers,
                // attachments and converted files all report the main file's stem.
                pde.mw.containerName = LongPath.GetFileStem(originalIni.GetString("Query", "Filepath", ""));
                pde.mw.langId = originalIni.GetString("Localization", "Language", "en");

                // Optional per-page tray and colour maps override the single tray and colour
                // settings for the listed pages.
                var ntldTrayId = ini.ReadDictionary("Query", "TrayIdForPages", null);
                if (!ntldTrayId.IsNullOrEmpty())
                    pde.PrintSettings.TrayIDForPages = ntldTrayId;

                var pagesColor = ini.ReadDictionary("Query", "ColorModeForPages", null);
                if (!pagesColor.IsNullOrEmpty())
                {
                    foreach (var item in pagesColor)
                        pde.PrintSettings.ColorModeForPages[item.Key] = (CaldaZa.ITaskProc.EPrinterColorMode)item.Value;
                }

                // Checked only after all settings are gathered. An empty printer name stops before
                // any helper is called.
                if (pde.PrintSettings.sPrinterName.IsNullOrEmpty())
                    return RC.InvalidPrinterName;

                //-----------------------
                var editOpers = ini.GetSectionNames("EditOper_");
                // Edit operations the helpers cannot draw during printing, or a first helper that
                // cannot convert this format, put a conversion engine first. Raster sources use
                // image conversion, other sources use PDF conversion when ApplicableForSaveToPDF
                // allows it and image conversion otherwise. An engine already in the list is moved
                // up instead of being added again.
                if (!editOpers.IsNullOrEmpty() &&
                    (HasNotInPrintOperation(editOpers, ini) || !HasFeatureForFormat(helperList[0], CaldaZa.ITaskProc.EProcID.ConvertFile, srcFmt)))
                {
                    HelperId pdfHelper = Utils.FilesInfo.IsRaster(srcFmt)
                    ? Tp_ConvertToImage_ImageEx
                    : (ApplicableForSaveToPDF(editOpers, ini) ? Tp_ConvertToPDF_PDFLibSop : Tp_ConvertToImage_ImageEx);
                    if (helperList.Contains(pdfHelper))
                        OrderByUserSelectedPriority(helperList, pdfHelper);
                    else
                        helperList.Insert(0, pdfHelper);
                }

                // Splitting output into several print jobs goes through the PDF engine. It is
                // inserted first unless it already leads, so it can then appear twice in the list.
                if (pde.PrintSettings.m_nPagesPerPrintJob > 0 && helperList[0] != Tp_ConvertToPDF_PDFLibSop)
                    // Workaround of DirectPrinter error: 'A LightImage used in PrinterJob is no longer valid (disposed)'
                    helperList.Insert(0, Tp_ConvertToPDF_PDFLibSop);
                //-----------------------

                int i = 0;
                foreach (var hlp in helperList)
                {
                    ++i;
                    // Conversion engines do not print by themselves: PrintFile2 converts the file
                    // with them and prints the result. A failure here moves straight on to the
                    // next helper.
                    if (hlp == Tp_ConvertToPDF_PDFLibSop || hlp == Tp_ConvertToImage_ImageEx)
                    {
                        log.Info(string.Format("({0})Try print using {1}\n", i, hlp));
                        rc = PrintFile2(filepath, pde, srcFmt, hlp);
                        if (rc != RC.Ok) { continue; }
                        else break;
                    }

                    // Excel-based helpers take scaling from the EXCEL section and every other
                    // helper from Query. The values are set on each pass because the same pde is
                    // reused for every attempt.
                    pde.helperID = (CaldaZa.ITaskProc.EHelperID)hlp;
                    // If we want to print on excel's printer -> we make PrintScaleMode and PrintZoomPercent be used by Excel.
                    if (pde.helperID == CaldaZa.ITaskProc.EHelperID.Excel || pde.helperID == CaldaZa.ITaskProc.EHelperID.AsposeCells)
                    {
                        pde.PrintSettings.nScaleMode = (PrintZoomMode)ini.GetInt("EXCEL", "ScaleMode", (int)PrintZoomMode.Fit);
                        pde.PrintSettings.nZoomPercent = ini.GetInt("EXCEL", "ZoomLevel", 100);
                    }
                    else
                    {
                        pde.PrintSettings.nScaleMode = (PrintZoomMode)ini.GetInt("Query", "ScaleMode", (int)PrintZoomMode.AsIs);
                        pde.PrintSettings.nZoomPercent = ini.GetInt("Query", "ZoomLevel", 100);
                    }

                    log.Info(string.Format("({0})Try print with {1}\n", i, hlp));
                    log.ClearTPHelperLog();
                    // The helper log is cleared before each call and appended after it, so the job
                    // log shows only this attempt's helper output.
                    rc = Tp_Print(ref pde);
                    log.TryAppendFromTPHelperLog(rc);
                    if (rc == RC.Ok)
                    {
                        stat.Add(new Tuple<string, FileType, int>(filepath, srcFmt, pde.nPrintedPages));
                        break;
                    }
                    // The loop stops on success, on a launch error, when the helper reports that
                    // no other helper should be tried, or after the last helper. rc then keeps the
                    // last failure.
                    if (rc == RC.PluginLaunchError || rc == RC.PluginLaunchError || !pde.bCanTryAnotherHelper || hlp == helperList.Last())
                    {
                        break;
                    }
                    else
                        log.Warning("TL.Error: " + rc.GetDescription() + "\nTry another helper\n");
                }
            }
            catch (Exception err)
            {
                errorDetails += "\n" + err.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, titleText: "TP exception log:");
                return RC.InternalError;
            }
            finally
            {
                tempFolders.ForEach(x => FSExtensions.TryDeleteDirectory(x));
            }

            // The console shows Ok with the elapsed time, or the error with its details. The UI is
            // refreshed either way.
            if (rc == RC.Ok)
            {
                tlc.con.Ok(" Ok \n");
                log.Info(string.Format("TL.Time spent: {0:hh\\:mm\\:ss\\.fff}\n", DateTime.Now - dt0));
            }
            else
                tlc.con.Error("TL.Error: " + errorDetails + "\n" + rc.GetDescription() + "\n");

            tlc.tlapp.ForceRefreshUI();
            return rc;

            // Converts the file to PDF (with the PDF engine) or TIFF (with the image engine) and
            // prints each output file with helpers ranked for that format. Each printed output is
            // recorded under the source format. Watermark and barcode sections are taken out of
            // the request during conversion, so the conversion request does not carry them, and
            // are merged back afterwards for the printing step.
            RC PrintFile2(string filepath, CaldaZa.ITaskProc.Print_DataExchange pde, FileType srcf, HelperId cnvHelper)
            {
                var fmt = cnvHelper == Tp_ConvertToPDF_PDFLibSop ? FileType.Pdf : FileType.Tiff;
                IniFile sav = new IniFile();
                EditOperationsHelper.EnumAllEditOperations(ini, (procId, sect, idx, tpObj) =>
                {
                    switch (procId)
                    {
                        case ProcId.AddTextWatermark:
                        case ProcId.AddImageWatermark:
                        case ProcId.AddBarcode:
                            sav.MergeSection(ini, sect, true);
                            ini.RemoveSection(sect);
                            break;
                    }
                });

                RC rc2 = Subprint_ConvertFile(pde.sFile, fmt, out List<string> outFiles);
                if (rc2 != RC.Ok) return rc2;
                ini.MergeFrom(sav, true);

                // The suffix "2" marks this second ranking, for the converted format, in the log
                // lines.
                rc2 = GetHelperListForFormat(ini, fmt, out List<HelperId> hlpList, out bool _, "2");
                if (rc2 != RC.Ok)
                {
                    log.Warning("TL.\"" + LongPath.GetFileNameOnly(filepath) + "\" can't detect print engine-PDF-TIFF\n");
                    return rc2;
                }

                // Each converted file tries the engines in order until one succeeds. A file that
                // fails on every engine stops the run, and its result is returned.
                foreach (string outFile in outFiles)
                {
                    foreach (var hid in hlpList)
                    {
                        pde.helperID = (CaldaZa.ITaskProc.EHelperID)hid;
                        pde.sFile = outFile;
                        log.ClearTPHelperLog();
                        rc2 = Tp_Print(ref pde);
                        log.TryAppendFromTPHelperLog(rc2, tpLogMustExists: false);
                        if (rc2 == RC.Ok)
                        {
                            stat.Add(new Tuple<string, FileType, int>(pde.sFile, srcf, pde.nPrintedPages));
                            break;
                        }
                        // The last helper's failure is kept in rc2, and the check below then ends
                        // the loop over output files.
                        if (hid == hlpList.Last()) break;
                        log.Warning("TL.Error: " + rc2.GetDescription() + "\nTry another helper\n");
                    }
                    if (rc2 != RC.Ok) break;
                }

                // pde is shared with PrintFile1, so sFile is set back to the source path for any
                // later helper attempt there.
                pde.sFile = filepath;
                return rc2;
            }
            //-------------------------------------------------------------
            RC Subprint_ConvertFile(string filepath, FileType dstf, out List<string> outFiles)
            {
                outFiles = null;

                string outFolder = FSExtensions.GetUniqueFolderName(tlc.tempFolderPath, "prn", true);
                tempFolders.Add(outFolder);

                var subIni = new IniFile();
                subIni.SetString("Query", "Verb", "ConvertFile");
                subIni.SetString("Query", "OutFolder", outFolder);
                subIni.SetFileType("Query", "OutFormat", tlc.fileInfo, dstf, 0);
                subIni.SetInt("Query", "ExistingFileActions", (int)default(ExistingFileMode));
                subIni.CopyKey(ini, "Query", "RasterizationResolution");
                subIni.CopyKey(ini, "Query", "SrcPwd");
                subIni.CopyKey(ini, "Query", "ExtractIncludeMask");
                subIni.CopyKey(ini, "Query", "ExtractExcludeMask");
                subIni.CopyKey(ini, "Query", "SortAttachments");
                subIni.SetInt("Query", "ConvertAttachments", (int)TreatAttachments.Ignore);
                subIni.SetString("Query", "Filepath", filepath);
                subIni.SetBool("Query", "Grayscale", ini.GetInt("Query", "ColorMode", (int)PrinterColorMode.AsInPrinter) == (int)PrinterColorMode.Grayscale);

                // Additional pages keep their paper size through conversion through the PDF page
                // creation size; Default resolves to the region's paper.
                if (ini.GetBool("Query", "ThisIsAdditionalPage", false))
                {
                    var ps = Utils.Paper.PageSize.FromIni(ini, "Query", "AdditionalPaperSize", "Default");
                    if (ps.format == Paper.Format.Default)
                        ps = DefaultPaperForRegion().Clone();

                    // Saving page dimension for any file format
                    var pdfSaveSettings = new Pdf_SaveSettings
                    {
                        PageCreationWidth = ps.inchX,
                        PageCreationHeight = ps.inchY
                    };
                    pdfSaveSettings.Set(subIni, pdfSaveSettings.SectionName);
                }

                subIni.MergeFrom(ini.CloneFiltered("EditOper_"), true);

                outFiles = new List<string>();
                string redir = "";
                log.Info(string.Format("Print-Convert2{0} \"{1}\", out folder: \"{2}\"\n", dstf, filepath.ToTempVariablePath(), outFolder.ToTempVariablePath()));
                rc = tlc.ConvertFile(subIni, outFiles, ref redir, out List<Archive.Entry> _);
                if (rc != RC.Ok)
                    return rc;

                if (outFiles.IsNullOrEmpty())
                    return RC.FileListIsEmpty;
                return RC.Ok;
            }
        }
        /// <summary>
        /// Looks for a SetHelper_ key whose suffix matches the file type's name, ignoring case, so
        /// SetHelper_pdf matches FileType.Pdf. The key's value becomes the forced helper, and the
        /// auto-select flag is read from the same key with argument 1, defaulting to true. Without
        /// a matching key, auto-select stays on and no helper is forced.
        /// </summary>
        RC GetHelperListForFormat(IniFile ini, FileType srcf, out List<HelperId> hlpList, out bool autoSelectMostSuitableEngine, string suffix = "")
        {
            hlpList = null;
            autoSelectMostSuitableEngine = true;
            // Get forced helper for input format
            HelperId userSelect = HelperId.Unknown;
            var setHlpList = ini.GetKeyNames("Query", "SetHelper_");
            if (setHlpList != null)
            {
                foreach (var entry_name in setHlpList)
                {
                    // Substring(10) removes the 10-character SetHelper_ prefix before the
                    // comparison.
                    if (srcf.ToString().Equals(entry_name.Substring(10), StringComparison.InvariantCultureIgnoreCase))
                    {
                        userSelect = ini.GetEnum("Query", entry_name, HelperId.Unknown);
                        autoSelectMostSuitableEngine = ini.GetBool("Query", entry_name, true, 1);
                        break;
                    }
                }
            }

            return GetPrintHelpersForFormat(ini, srcf, out hlpList, suffix, autoSelectMostSuitableEngine, userSelect);
        }
        /// <summary>
        /// Returns UnknownOrDisabledHelper when no helper is registered for the type. With
        /// auto-select, helpers keep table order, but any helper lacking a feature the request
        /// needs is postponed to the end; the PDF conversion engine is accepted unconditionally.
        /// Example: with table [A, B, C], a grayscale job and B unable to print grayscale, the
        /// result is [A, C, B].
        /// </summary>
        RC GetPrintHelpersForFormat(IniFile ini, FileType fileType,
            out List<HelperId> result, string suffix, bool autoSelectMostSuitableEngine, HelperId userSelect)
        {
            result = null;
            if (!FormatsAndHelpers.ContainsKey(fileType))
            {
                // file is not supported by any engine
                return RC.UnknownOrDisabledHelper;
            }
            result = new List<HelperId>();
            if (autoSelectMostSuitableEngine)
            {
                var postponed = new List<HelperId>();
                foreach (var hid in FormatsAndHelpers[fileType])
                {
                    if (hid == Tp_ConvertToPDF_PDFLibSop)
                    {
                        log.Info(string.Format("PrintHelper{0} \"{1}\" accepted\n", suffix, hid));
                        result.Add(hid);
                        continue;
                    }

                    // Skip engine if Duplex mode is not supported
                    var duplexMode = (PrintDuplexMode)ini.GetInt("Query", "DuplexMode", (int)PrintDuplexMode.AsInPrinter);
                    if (duplexMode != PrintDuplexMode.AsInPrinter)
                    {
                        if ((int)printerSettings.Duplex != (int)duplexMode && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintDuplex, fileType))
                        {
                            postponed.Add(hid);
                            log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: Duplex\n", suffix, hid));
                            continue;
                        }
                    }

                    // Skip engine if pdf can't be printed as image
                    if (ini.GetBool("Query", "PrintAsImage", false) && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintAsImage, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintAsImage\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with selecting paper format option
                    var paperSizeID = (PaperSizeId)ini.GetInt("Query", "PaperSizeID", (int)PaperSizeId.AsInPrinter);
                    if (paperSizeID != PaperSizeId.AsInPrinter && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintPaperSizeID, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PaperSizeID\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with selecting paper source option
                    var sourceTrayID = ini.GetInt("Query", "SourceTrayID", (int)SourceTrayId.PageSizeBased);
                    // Page-size-based tray selection always needs its feature. An explicit tray
                    // needs the tray feature only when it is not the printer's default paper
                    // source.
                    if (sourceTrayID == (int)SourceTrayId.PageSizeBased && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintSelectSrcTrayByPaperSize, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: SelectSrcTrayByPaperSize\n", suffix, hid));
                        continue;
                    }
                    if (sourceTrayID != (int)SourceTrayId.PageSizeBased && sourceTrayID != (int)SourceTrayId.AsInPrinter && sourceTrayID != printerSettings.DefaultPageSettings.PaperSource.RawKind && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintSelectSrcTray, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: SelectSrcTray\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print on different source trays option
                    if (ini.HasValue("Query", "TrayIdForPages", -1) && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintOnSeveralSrcTrays, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintOnSeveralSrcTrays\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with selecting color option
                    var colorMode = (CaldaZa.ITaskProc.EPrinterColorMode)ini.GetInt("Query", "ColorMode", (int)CaldaZa.ITaskProc.EPrinterColorMode.AsInPrinter);
                    if (colorMode == CaldaZa.ITaskProc.EPrinterColorMode.Grayscale && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintInGrayscale, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintInGrayscale\n", suffix, hid));
                        continue;
                    }
                    if (colorMode == CaldaZa.ITaskProc.EPrinterColorMode.Color && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintInColor, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintInColor\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with differnet color mode option for different pages option
                    if (ini.HasValue("Query", "ColorModeForPages", -1) && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintDifferentPagesInDifferentColorMode, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintDifferentPagesInDifferentColorMode\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with PagesCollage option
                    if (Tp_PagesCollage.FromIni(ini, "PagesCollage", "").enabled && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintAsCollage, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PagesCollage\n", suffix, hid));
                        continue;
                    }

                    // Skip engine if engine can't print with selecting zoom level
                    if (ini.GetInt("Query", "ScaleMode", (int)PrintZoomMode.AsIs) == (int)PrintZoomMode.ZoomLevel && !HasFeatureForFormat(hid, CaldaZa.ITaskProc.EProcID.PrintZoomLevel, fileType))
                    {
                        postponed.Add(hid);
                        log.Warning(string.Format("PrintHelper{0} \"{1}\" postponed due to: PrintZoomLevel\n", suffix, hid));
                        continue;
                    }

                    result.Add(hid);
                    log.Info(string.Format("PrintHelper{0} \"{1}\" accepted\n", suffix, hid));
                }
                // Postponed helpers are kept as fallbacks at the end, in their original relative
                // order, rather than dropped.
                result.AddRange(postponed);
            }
            else
            {
                log.Info("Auto select helpers is disabled");
                // With auto-selection off, the list is taken as it is, in a copy, so later
                // reordering leaves the shared table entry alone.
                result = new List<HelperId>(FormatsAndHelpers[fileType]);
            }
            // Applied in both modes, so a forced helper leads the chain even when auto-selection
            // postponed it.
            if (result.Contains(userSelect))
                OrderByUserSelectedPriority(result, userSelect);
            var s = "Helpers" + suffix + " chain: ";
            foreach (var item in result)
                s += string.Format("\"{0}\" ", item);
            log.Info(s);
            return RC.Ok;
        }
        /// <summary>
        /// Asks the helper, with installed-app checks on, which source formats it handles for the
        /// given procedure. Returns true only if that list contains the type; a failed query or a
        /// null list counts as no support.
        /// </summary>
        bool HasFeatureForFormat(HelperId hid, CaldaZa.ITaskProc.EProcID pid, FileType ft)
        {
            var hi = new CaldaZa.ITaskProc.CHelperInfo
            {
                procedureID = pid,
                checkInstalledApps = true
            };
            if (tlc.tpImpl.GetHelperInfo((CaldaZa.ITaskProc.EHelperID)hid, ref hi) == RC.Ok)
                return hi.srcFilesList?.Contains((CaldaZa.ITaskProc.EFileType)ft) ?? false;
            return false;
        }
        //-------------------------------------------------------------
        void OrderByUserSelectedPriority(List<HelperId> hids, HelperId userSelectedHelper)
        {
            // Change the helper ordering.
            if (hids.Contains(userSelectedHelper))
            {
                // The helper that is forced - moves to the top of the priority list.
                hids.Remove(userSelectedHelper);
                hids.Insert(0, userSelectedHelper);
            }
        }
        /// <summary>
        /// Moves the listed helpers that are present to the front, in the order given: [A, B, C]
        /// with order (C, A) becomes [C, A, B]. When the saved request asks for internal engines
        /// and the format is known, the first AsposeWords or AsposeCells helper found after
        /// position 0 is then moved to the front.
        /// </summary>
        void OrderByPriority(FileType from, List<HelperId> hids, params HelperId[] order)
        {
            var exists = new List<HelperId>();
            foreach (var item in order)
                if (hids.Contains(item))
                {
                    exists.Add(item);
                    hids.Remove(item);
                }
            hids.InsertRange(0, exists);
            if ((originalIni?.GetBool("Query", "UseInternalEnginesWheneverPossible", false) ?? false) && from != FileType.Unknown)
                for (int i = 1; i < hids.Count; i++)
                {
                    var curu = hids[i];
                    if (curu == HelperId.AsposeWords || curu == HelperId.AsposeCells)
                    {
                        var x = hids[i];
                        hids.RemoveAt(i);
                        hids.Insert(0, x);
                        break;
                    }
                }
        }
        //-------------------------------------------------------------
        internal RC GetPrintFormats(IniFile ini, ref string result, ref string errorDetails)
        {
            RC rc;
            var appIdHs = new HashSet<AppId>();
            var hi = new CaldaZa.ITaskProc.CHelperInfo
            {
                procedureID = CaldaZa.ITaskProc.EProcID.ConvertFile,
                checkInstalledApps = false
            };
            foreach (CaldaZa.ITaskProc.EHelperID hidT in Enum.GetValues(typeof(CaldaZa.ITaskProc.EHelperID)))
            {
                if (hidT == CaldaZa.ITaskProc.EHelperID.Unknown) continue;
                try
                {
                    rc = tlc.tpImpl.GetHelperInfo(hidT, ref hi);
                    if (rc == RC.Ok)
                    {
                        if (hi.externalAppsIDs != null) foreach (var appid in hi.externalAppsIDs)
                                appIdHs.Add((AppId)appid);
                        continue;
                    }
                    // Special checking for Pdf printer
                    if (rc == RC.FileListIsEmpty)
                    {
                        var hi2 = new CaldaZa.ITaskProc.CHelperInfo
                        {
                            procedureID = CaldaZa.ITaskProc.EProcID.ConvertFile,
                            checkInstalledApps = false
                        };
                        rc = tlc.tpImpl.GetHelperInfo(hidT, ref hi2);
                        if (rc == RC.Ok)
                            if (hi2.dstFilesList.Contains(CaldaZa.ITaskProc.EFileType.Pdf) || hi2.dstFilesList.Contains(CaldaZa.ITaskProc.EFileType.Ps))
                            {
                                if (hi2.externalAppsIDs != null) foreach (var appid in hi2.externalAppsIDs)
                                        appIdHs.Add((AppId)appid);
                                continue;
                            }
                    }
                }
                catch (Exception err)
                {
                    // A failure for one helper is logged and the loop goes on with the next
                    // helper.
                    log?.Error(err.ToString());
                }
            }
            // An empty helper table yields InvalidParameter, and no reply is written.
            rc = FormatsAndHelpers.IsEmpty() ? RC.InvalidParameter : RC.Ok;
            if (rc == RC.Ok)
            {
                tlc.con.Ok(" Ok \n");

                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                foreach (var fh in FormatsAndHelpers)
                    ini.SetEnumList("Result", "F_" + fh.Key.ToString(), fh.Value);
                if (!appIdHs.IsNullOrEmpty())
                    ini.SetEnumList("Result", "AllPossibleApps", appIdHs.ToList());
                result = ini.ToString();
            }
            else
                tlc.con.Error("GetPrintFormats: \"" + rc.GetDescription() + "\"\n");
            tlc.tlapp.ForceRefreshUI();
            return rc;
        }
        //-------------------------------------------------------------
        internal RC GetResolvedPrintSettingsForFile(IniFile ini, ref string result, ref string errorDetails)
        {
            string filepath = ini.GetString("Query", "Filepath", "");
            if (filepath.IsNullOrEmpty())
                return RC.InvalidParameter;

            RC rc = tlc.GetFileType(filepath, out FileType ft, out bool forcedFormatRecognition);
            if (rc == RC.Ok)
            {
                rc = GetHelperListForFormat(ini, ft, out List<HelperId> helperList, out bool autoSelectMostSuitableEngine);
                if (rc != RC.Ok) return rc;

                if (helperList.IsNullOrEmpty())
                    return RC.UnknownOrDisabledHelper;

                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                ini.SetInt("Result", "HelperId", (int)helperList[0]);
                ini.SetBool("Result", "HelperId", autoSelectMostSuitableEngine, 1);
                result = ini.ToString();
            }
            return rc;
        }
        /// <summary>
        /// A file is printable when its type is detected and the helper table has an entry for it;
        /// Eml is refused while OSVersionInfo.Release is below 19. When GetFileType reports forced
        /// recognition, the type name is returned as the extension to append, so an attachment
        /// named scan detected as Pdf is renamed scan.Pdf by TryPrintAttachments.
        /// </summary>
        public bool CanPrintFile(string filepath, out string correctExtension)
        {
            correctExtension = null;
            if (tlc.GetFileType(filepath, out FileType ft, out bool forcedFormatRecognition) == RC.Ok)
            {
                if (FormatsAndHelpers.ContainsKey(ft))
                {
                    if (ft == FileType.Eml && (int)OSVersionInfo.Release < 19)
                        return false;
                    if (forcedFormatRecognition)
                        correctExtension = ft.ToString();
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Maps Query keys to the task processor's print settings, with defaults for missing keys:
        /// all pages, one copy, and colour and duplex as in the printer. When pages collage is
        /// enabled, its layout is copied. Every text, image or barcode edit operation marked
        /// ForPrinting becomes a per-page watermark, and the list is left unset when there are
        /// none.
        /// </summary>
        internal static CaldaZa.ITaskProc.CPrintSettings GetPrintSettingsFromIni(IniFile ini)
        {
            var ps = new CaldaZa.ITaskProc.CPrintSettings(null)
            {
                sPrinterName = ini.GetString("Query", "PrinterName", ""),
                nColorMode = (PrinterColorMode)ini.GetInt("Query", "ColorMode", (int)PrinterColorMode.AsInPrinter),
                bPrintAsImage = ini.GetBool("Query", "PrintAsImage", false),
                bVectorizeText = ini.GetBool("Query", "VectorizeText", false),
                sPageRange = ini.GetString("Query", "PageRange", "all"),
                nPageRangeSelection = (PageSelection)ini.GetInt("Query", "PageRangeSelection", (int)PageSelection.All),
                nReverseOrder = (PrintOrder)ini.GetInt("Query", "ReverseOrder", (int)PrintOrder.Direct),
                nCollate = (CollationMode)ini.GetInt("Query", "Collate", (int)CollationMode.ByDocuments),
                nCopies = ini.GetInt("Query", "Copies", 1),
                nPageOrientation = (PageOrientation)ini.GetInt("Query", "PageOrientation", (int)PageOrientation.AsInDocument),
                nDuplexMode = (PrintDuplexMode)ini.GetInt("Query", "DuplexMode", (int)PrintDuplexMode.AsInPrinter),
                nPaperSizeID = ini.GetInt("Query", "PaperSizeID", (int)PaperSizeId.AsInPrinter),
                nSourceTrayID = ini.GetInt("Query", "SourceTrayID", (int)SourceTrayId.PageSizeBased),
                nResolutionID = ini.GetInt("Query", "ResolutionID", -999),
                nAutoRotate = (AutoRotation)ini.GetInt("Query", "AutoRotate", (int)AutoRotation.None),
                nHorAlign = (HAlign)ini.GetInt("Query", "HorAlign", (int)HAlign.Left),
                nVerAlign = (VAlign)ini.GetInt("Query", "VerAlign", (int)VAlign.Top),
                nScaleMode = (PrintZoomMode)ini.GetInt("Query", "ScaleMode", (int)PrintZoomMode.AsIs),
                nZoomPercent = ini.GetInt("Query", "ZoomLevel", 100),
                nHorOffset = ini.GetInt("Query", "HorOffset", 0),
                nVerOffset = ini.GetInt("Query", "VerOffset", 0),
                bPrintCutMarks = ini.GetBool("Query", "PrintCutMarks", false),
                bOverprint = ini.GetBool("Query", "Overprint", false),
                m_nPagesPerPrintJob = ini.GetInt("Query", "PrintEveryNPagesAsNewPrintJob", 0),
            };

            var pc = Tp_PagesCollage.FromIni(ini, "PagesCollage", "");
            if (pc.enabled)
            {
                ps.PagesCollage.nHorPagesOnTheSheet = pc.horPagesOnTheSheet;
                ps.PagesCollage.nVerPagesOnTheSheet = pc.verPagesOnTheSheet;
                ps.PagesCollage.horSpace = pc.horSpace;
                ps.PagesCollage.verSpace = pc.verSpace;
                ps.PagesCollage.bDrawFrameRect = pc.drawFrameRect;
                ps.PagesCollage.sbFrameRectBrush = new System.Drawing.SolidBrush(pc.frameRectColor.ToSystemDrawingColor());
                // Booklet mode switches scaling to Booklet and always lays out two pages across
                // and one down, whatever counts the collage settings gave.
                if (pc.bookletMode) ps.nScaleMode = PrintZoomMode.Booklet;
                if (pc.bookletMode)
                {
                    ps.PagesCollage.nHorPagesOnTheSheet = 2;
                    ps.PagesCollage.nVerPagesOnTheSheet = 1;
                }
                // An enabled collage text watermark is added to the collage's own watermark list,
                // which is created on first use.
                if (pc.printTextWatermark.enabled)
                {
                    if (ps.PagesCollage.printInWatermarks == null)
                        ps.PagesCollage.printInWatermarks = new List<PerPageWatermark>();
                    var btw = new TextOnPageWatermark(null);
                    pc.printTextWatermark.To_CTextOnPageWatermark(btw);
                    ps.PagesCollage.printInWatermarks.Add(btw);
                }
            }

            var perPageWatermrks = new List<CaldaZa.ITaskProc.CPerPageWatermark>();
            global::TaskProcessor.Communicator.EditOperationsHelper.EnumAllEditOperations(ini, (ProcId procId, Tp_Base tpObj) =>
            {
                switch (procId)
                {
                    case ProcId.AddTextWatermark:
                        if (tpObj is Tp_TextWatermark twm && twm.forPrinting)
                        {
                            var txtwmr = new TextOnPageWatermark(null);
                            twm.To_CTextOnPageWatermark(txtwmr);
                            perPageWatermrks.Add(txtwmr);
                        }
                        break;
                    case ProcId.AddImageWatermark:
                        if (tpObj is Tp_ImageWatermark iwm && iwm.forPrinting)
                        {
                            var imgwmr = new ImageFileOnPageWatermark(null);
                            // Image watermarks are prepared through the core singleton, because
                            // this method is static and has no instance fields.
                            iwm.To_CImageFileOnPageWatermark(imgwmr, (wmr, pr) => TLCore.Instance.PrepareImageWatermark(wmr, pr));
                            perPageWatermrks.Add(imgwmr);
                        }
                        break;
                    case ProcId.AddBarcode:
                        if (tpObj is Tp_BarcodeWatermark bwm && bwm.forPrinting)
                        {
                            var barwmr = new BarcodeOnPageWatermark(null);
                            bwm.To_CBarcodeOnPageWatermark(barwmr);
                            perPageWatermrks.Add(barwmr);
                        }
                        break;
                }
            });
            if (!perPageWatermrks.IsEmpty())
                ps.printInWatermarks = perPageWatermrks;

            return ps;
        }
        //-------------------------------------------------------------
        RC Tp_Print(ref CaldaZa.ITaskProc.Print_DataExchange pde)
        {
            // Read from the saved original, so the limit also applies to covers, whose requests
            // are built without it.
            int maxCopiesPerJob = originalIni.GetInt("Query", "MaxCopiesPerJob", -1);
            int currNumOfCopies = pde.PrintSettings.nCopies;

            if (maxCopiesPerJob >= 1 && currNumOfCopies > 1 && currNumOfCopies > maxCopiesPerJob)
            {
                // Example: 7 copies with a limit of 3 gives 7/3 = 2 full jobs plus a remainder of
                // 1, so three jobs of 3, 3 and 1 copies.
                int jobsCount = (int)(currNumOfCopies / maxCopiesPerJob);
                int extraJobs = currNumOfCopies % maxCopiesPerJob;
                if (extraJobs != 0)
                    jobsCount++;
                int printedPages = 0;
                RC prepareJobsRetCode = RC.Cancel;
                for (int i = 0; i < jobsCount; i++)
                {
                    if (extraJobs != 0 && i == jobsCount - 1)
                        pde.PrintSettings.nCopies = extraJobs;
                    else
                        pde.PrintSettings.nCopies = maxCopiesPerJob;
                    // Reset before each job so that each job's page count is added exactly once.
                    pde.nPrintedPages = 0;
                    prepareJobsRetCode = tlc.tpImpl.PrintFile(ref pde);
                    if (prepareJobsRetCode != RC.Ok)
                        break;
                    printedPages += pde.nPrintedPages;
                }
                pde.PrintSettings.nCopies = currNumOfCopies;
                pde.nPrintedPages = printedPages;
                return prepareJobsRetCode;
            }
            else
                return tlc.tpImpl.PrintFile(ref pde);
        }
    }
}
