/*
 * Holds one complete set of print options: the chosen printer and its raw DEVMODE, lookup tables
 * of the printer's paper sources and sizes, and public fields for copies, duplex, trays, scaling,
 * alignment, job naming and per-format print engines. Load fills the fields from an IniFile
 * section plus the fixed "General", "EXCEL", "MSG" and "PagesCollage" sections. SaveTo writes them
 * back, and Clone produces an independent copy for a single job. The paper source and size tables
 * are built lazily from the selected printer and are dropped whenever the printer name changes.
 * The Set_*_PIL methods add configuration-window items to a PropertyItemList, read from an IniFile
 * under the same key names that Load and SaveTo use. The owning Printer provides file-type
 * detection, available engines and its own general-section items.
 */
using System;
using System.Drawing.Printing;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Paper;

using Task = System.Threading.Tasks.Task;
using PrinterResolution = Utils.PrinterResolution;

namespace TaskProcessor.Communicator
{
    /// <summary>
    /// Only the internal constructor creates an instance, so code outside this assembly gets one
    /// from a Printer or from Clone.
    /// </summary>
    public class PrintSettings
    {
        /// <summary>
        /// The owning Printer. Load uses it to map helper keys to file types and to check them
        /// against available formats. The property-list builders use it for its own items, engine
        /// lists and cover page templates. Clone passes the same reference, so every copy shares
        /// one owner.
        /// </summary>
        private readonly Printer tpp;

        internal PrintSettings(Printer tpp)
        {
            // The reference is stored as given, with no null check. Load and the property-list
            // builders dereference it.
            this.tpp = tpp;
        }

        #region Printer name

        /// <summary>
        /// Get and set printer name
        /// </summary>
        public string PrinterName
        {
            // The printer name has no field of its own here. It lives in selectedPrinterSettings,
            // so reading and writing go straight through to that object.
            get
            {
                return selectedPrinterSettings.PrinterName;
            }
            set
            {
                // The comparison must happen before the assignment on the next line. Otherwise the
                // old and new names would always match, and the cleanup below would never run.
                bool printerWasChanged = selectedPrinterSettings.PrinterName != value;
                selectedPrinterSettings.PrinterName = value;
                // Setting the same name again skips the whole block, so the cached tables, tray
                // choices and per-page trays stay as they are.
                if (printerWasChanged)
                {
                    // The cached DEVMODE and the source and size tables describe the old printer.
                    // Clearing them makes the next PaperSources or PaperSizes read rebuild from
                    // the new one.
                    ClearCachedSettings();
                    // CanDuplex is read from the new printer. A duplex choice made for a
                    // duplex-capable printer falls back to the printer default when the new
                    // printer cannot print both sides.
                    if (!selectedPrinterSettings.CanDuplex) duplexMode = DuplexMode.PrinterDefault;
                    // Positive tray values are RawKind numbers of the old printer's trays and mean
                    // nothing on the new one. Negative values (-1, -2, -3) are logical choices
                    // that stay valid on any printer, so only positive ones are reset. The
                    // document tray returns to Def_PaperSourceForDocument; the others return to
                    // AsInDocument.
                    if (paperSourceForDocument > 0) paperSourceForDocument = Def_PaperSourceForDocument;
                    // Same rule as the document tray, but the fallback is AsInDocument: a cover
                    // page then takes the tray of the document it accompanies.
                    if (paperSourceForCovers > 0)
                        paperSourceForCovers = SourceTrayId.AsInDocument;
                    if (paperSourceForAllAttachmentCover > 0)
                        paperSourceForAllAttachmentCover = SourceTrayId.AsInDocument;
                    if (paperSourceForAttachmentCover > 0)
                        paperSourceForAttachmentCover = SourceTrayId.AsInDocument;
                    if (paperSourceForFolderCover > 0)
                        paperSourceForFolderCover = SourceTrayId.AsInDocument;
                    if (paperSourceForReport > 0)
                        paperSourceForReport = SourceTrayId.AsInDocument;
                    
                    // A paper size is kept when the new printer lists the same RawKind. The
                    // PaperSizes read here refills the table just cleared, from the new printer.
                    // For example, a size id of 9 survives only if key 9 appears in the new table.
                    // If the refill fails, the table holds just the error entry under key 0, so
                    // any positive id is reset.
                    if (paperSizeID > 0 && !PaperSizes.ContainsKey((int)paperSizeID))
                        paperSizeID = PaperSizeId.AsInPrinter;
                    // Per-page tray values refer to trays of the old printer, so the whole map is
                    // emptied. colorModeForPages is left untouched.
                    this.trayIdForPages.Clear();
                }
            }
        }

        /// <summary>
        /// Raw printer settings data
        /// </summary>
        public byte[] Devmode { get; set; }

        #endregion

        #region Printer engines settings

        /// <summary>
        /// Empties every per-printer cache in one step. It is called when the printer name changes,
        /// both through the PrinterName setter and from Load.
        /// </summary>
        private void ClearCachedSettings()
        {
            // Devmode is reset as well. SaveTo then asks the printer for a fresh one instead of
            // storing the previous printer's bytes.
            this.Devmode = null;
            this._paperSources.Clear();
            this._paperSizes.Clear();
        }

        /// <summary>
        /// Lazy table of tray ids to display names, keyed by the same numbers stored in the
        /// SourceTrayId fields. It is built on first read and then reused until ClearCachedSettings
        /// empties it.
        /// </summary>
        public Dictionary<int, string> PaperSources
        {
            get
            {
                // An empty table triggers a fill. On failure a single error entry under key 0 is
                // added. The table is then no longer empty, so later reads return it without
                // retrying until the cache is cleared. A partial fill before the failure keeps the
                // entries it already added.
                if (_paperSources.IsEmpty())
                    if (!FillOutAllSettingsCollections())
                        _paperSources[0] = T._("Error during getting printer settings");
                // The live dictionary is returned, not a copy, so a caller that changes it changes
                // the cache.
                return _paperSources;
            }
        }

        /// <summary>
        /// Readonly only fixes the instance. Clear, the fill method and Clone's AddRange all change
        /// its contents.
        /// </summary>
        private readonly Dictionary<int, string> _paperSources = new Dictionary<int, string>();

        /// <summary>
        /// Lazy table of paper-size RawKind values to names. It works exactly like PaperSources,
        /// and its error entry also uses key 0.
        /// </summary>
        public Dictionary<int, string> PaperSizes
        {
            get
            {
                // The fill covers both tables in one try block. A failure while reading sources
                // also makes this getter add its error entry, even if the size table was not the
                // part that failed.
                if (_paperSizes.IsEmpty())
                    if (!FillOutAllSettingsCollections())
                        _paperSizes[0] = T._("Error during getting printer settings");
                return _paperSizes;
            }
        }
        /// <summary>
        /// Paired with _paperSources. Both are cleared together and copied together by Clone.
        /// </summary>
        private readonly Dictionary<int, string> _paperSizes = new Dictionary<int, string>();

        /// <summary>
        /// Fills each table only when it is empty, so one that is already filled is left alone.
        /// Logical choices go in first under negative keys, then the printer's own entries under
        /// their RawKind. Any exception is swallowed and reported as false, and whatever was added
        /// before the exception stays in the tables.
        /// </summary>
        public bool FillOutAllSettingsCollections()
        {
            try
            {
                // The check is per table. A call made after only one table was cleared refills
                // just that one.
                if (_paperSources.IsEmpty())
                {
                    // The negative keys are fixed logical choices shown before the printer's real
                    // trays. They are named through LocalizedEnums, so their text follows the UI
                    // language.
                    _paperSources[-1] = LocalizedEnums.GetNameOf_SourceTrayId(SourceTrayId.AsInPrinter    /*-1*/);
                    _paperSources[-2] = LocalizedEnums.GetNameOf_SourceTrayId(SourceTrayId.PageSizeBased  /*-2*/);
                    _paperSources[-3] = LocalizedEnums.GetNameOf_SourceTrayId(SourceTrayId.AsInDocument   /*-3*/);
                    // The indexer assignment means a RawKind that appears twice keeps the name of
                    // its last occurrence instead of throwing.
                    foreach (PaperSource paperSource in this.selectedPrinterSettings.PaperSources)
                        _paperSources[paperSource.RawKind] = paperSource.SourceName;
                }

                // The size table gets only two logical entries. There is no "as in document"
                // choice for paper size, unlike trays.
                if (_paperSizes.IsEmpty())
                {
                    _paperSizes[-1] = LocalizedEnums.GetNameOf_PaperSizeId(PaperSizeId.AsInPrinter);
                    _paperSizes[-2] = LocalizedEnums.GetNameOf_PaperSizeId(PaperSizeId.PageSizeBased);
                    // As with trays, a repeated RawKind overwrites the earlier name.
                    foreach (PaperSize paperSize in this.selectedPrinterSettings.PaperSizes)
                        _paperSizes[paperSize.RawKind] = paperSize.PaperName;
                }

                // Reached only when both tables, where needed, were filled without an exception.
                return true;
            }
            catch
            {
            }

            // Reached only after an exception inside the try. The getters turn this result into
            // their key-0 error entry.
            return false;
        }

        #endregion

        #region Print settings list
        

        /// <summary>
        /// The public fields below are the settings themselves. Their initial values match the
        /// fallbacks Load uses for a missing key, with the exception of excel_scaleMode.
        /// </summary>
        public PrintAttachments printAttachments = PrintAttachments.AfterMainDocument;
        public bool attachmentsInTheSamePrintJob = false;
        public PrinterColorMode colorMode = PrinterColorMode.PrinterDefault;
        /// <summary>
        /// The configuration window limits this value to between 1 and int.MaxValue. Load takes
        /// whatever integer is stored.
        /// </summary>
        public int copies = 1;
        /// <summary>
        /// Load falls back to the same -1 when the MaxCopiesPerJob key is missing. The window edits
        /// it through a dedicated dialog.
        /// </summary>
        public int maxCopiesPerJob = -1;
        /// <summary>
        /// Stored under the key "PrintListTimes". The window offers 1 or more, shown as "{0}
        /// time(s)".
        /// </summary>
        public int printListTimes = 1;
        public AutoRotation autoRotate = AutoRotation.Clockwise;
        public bool overprint = false;
        public bool printAsImage = false;
        public bool vectorizeText = false;
        public bool printCutMarks = false;
        public CollationMode collate = CollationMode.CollateDocuments;
        public DuplexMode duplexMode = DuplexMode.PrinterDefault;
        /// <summary>
        /// This is an instance field, not a constant. It is the fallback for the document tray in
        /// three places: the PrinterName setter, Load and the paper-source list in the window.
        /// </summary>
        public SourceTrayId Def_PaperSourceForDocument = SourceTrayId.PageSizeBased;
        /// <summary>
        /// Positive values are printer tray RawKinds; negative values are the logical choices
        /// listed in FillOutAllSettingsCollections.
        /// </summary>
        public SourceTrayId paperSourceForDocument = SourceTrayId.PageSizeBased;
        public SourceTrayId paperSourceForCovers = SourceTrayId.AsInDocument;
        public SourceTrayId paperSourceForAllAttachmentCover = SourceTrayId.AsInDocument;
        public SourceTrayId paperSourceForAttachmentCover = SourceTrayId.AsInDocument;
        public SourceTrayId paperSourceForFolderCover = SourceTrayId.AsInDocument;
        public SourceTrayId paperSourceForReport = SourceTrayId.AsInDocument;
        public PageOrientation pageOrientation = PageOrientation.AsInDocument;
        public PageRangeSelection pageRangeSelection = PageRangeSelection.All;
        /// <summary>
        /// Positive values are paper-size RawKinds of the selected printer. The PrinterName setter
        /// resets this to AsInPrinter when the new printer lacks the size.
        /// </summary>
        public PaperSizeId paperSizeID = PaperSizeId.AsInPrinter;
        public ReversePrintOrderMode reversePrintOrderMode = ReversePrintOrderMode.Direct;
        public PrinterResolution printerResolution = PrinterResolution.PrinterDefault;
        public ScaleMode scaleMode = ScaleMode.Shrink;
        /// <summary>
        /// Paired with scaleMode. Both are edited by one picker, which writes "ScaleMode" and
        /// "ZoomLevel".
        /// </summary>
        public int zoomPercent = 100;
        public Position horAlign = Position.sub;
        public Position verAlign = Position.sub;
        /// <summary>
        /// The offsets are whole points; the window's help text describes a point as 0.01 inch.
        /// Negative values are allowed.
        /// </summary>
        public int horOffset = 0;
        public int verOffset = 0;
        public bool ignoreHardMargins = false;

        /// <summary>
        /// The paper size for service pages. Load and SaveTo read and write it through its own ini
        /// methods, and Clone duplicates it, so copies do not share it.
        /// </summary>
        public PageSize additionalPaperSize = new PageSize();
        /// <summary>
        /// A name template, not a finished name. The braces hold placeholders that this class keeps
        /// as text and never expands.
        /// </summary>
        public const string Def_FilePrintJobName = "{SrcFileName}{sppgroup(\" - part {0} of {1}\")}.{SrcFileExt}";
        public string filePrintJobName = Def_FilePrintJobName;
        /// <summary>
        /// 0 is the fallback Load uses when the key is missing.
        /// </summary>
        public int printEveryNPagesAsNewPrintJob = 0;
        public bool singlePrintJob = false;
        public bool printExtraEmptyEvenPageInDuplex = true;
        public bool printServicePageOnFrontSide = false;
        /// <summary>
        /// The fallback for printJobName in Load. Set_Print_PIL also uses it when the caller gives
        /// no default name.
        /// </summary>
        public const string Def_SinglePrintJobName = "Single print job";
        public string printJobName = Def_SinglePrintJobName;
        
        /// <summary>
        /// Stored under the key "CoverPageMode". The window offers a per-copy or a per-document
        /// choice.
        /// </summary>
        public CoverPageMode coverPageMode = CoverPageMode.AddCoverPagesPerCopy;

        // Per-page settings
        public Dictionary<string, int> trayIdForPages = new Dictionary<string, int>();
        /// <summary>
        /// Keyed by a page-range string. The value is a colour mode number, as in the window's
        /// range/colour-mode pairs. It is read and written with ReadDictionary and WriteDictionary
        /// under "ColorModeForPages".
        /// </summary>
        public Dictionary<string, int> colorModeForPages = new Dictionary<string, int>();

        /// <summary>
        /// For each file type, the preferred engine and an enable flag. Load keeps only entries
        /// that differ from the format's first available engine or that are disabled.
        /// </summary>
        public Dictionary<FileType, Tuple<HelperId, bool>> helperPreferences = new Dictionary<FileType, Tuple<HelperId, bool>>();

        /// <summary>
        /// Read and written in its own "PagesCollage" section, whatever section name Load or SaveTo
        /// receives.
        /// </summary>
        public Tp_PagesCollage pagesCollage = new Tp_PagesCollage();

        #region ini file name: "Excel"

        /// <summary>
        /// Load and SaveTo keep this in the fixed "EXCEL" section, so all settings sharing one ini
        /// share it. Load falls back to FitAllColumnsOnOnePage, not AsIs, when the key is missing.
        /// </summary>
        public ScaleMode excel_scaleMode = ScaleMode.AsIs;
        
        /// <summary>
        /// Stored as "ZoomLevel" in the "EXCEL" section, separate from the general zoomPercent.
        /// </summary>
        public int excel_zoomPercent = 100;


        #endregion

        #region ini file name: "MSG"


        /// <summary>
        /// Lives in the fixed "MSG" section under "PageBreakAfterMessageHeader".
        /// </summary>
        public bool msg_pageBreakAfterMessageHeader = false;


        #endregion


        #region "PrinterSettings"

        /// <summary>
        /// The System.Drawing.Printing object behind PrinterName, CanDuplex and the tray and size
        /// lists. A freshly constructed instance starts with the system default printer name.
        /// </summary>
        public PrinterSettings selectedPrinterSettings = new PrinterSettings();

        #endregion

        /// <summary>
        /// Copy used so a job can change settings without touching the source. Dictionaries, PageSize,
        /// pagesCollage, PrinterSettings and the DEVMODE array get their own instances. The helper
        /// tuples are shared because Tuple is immutable.
        /// </summary>
        public PrintSettings Clone()
        {
            // Value fields are copied one by one in the object initializer. Reference-type members
            // get new instances, so a job that changes its copy leaves this instance alone.
            // Def_PaperSourceForDocument is not in the list.
            PrintSettings newCopy =
                new PrintSettings(tpp)
                {
                    printAttachments = this.printAttachments,
                    attachmentsInTheSamePrintJob = this.attachmentsInTheSamePrintJob,
                    colorMode = this.colorMode,
                    copies = this.copies,
                    maxCopiesPerJob = this.maxCopiesPerJob,
                    printListTimes = this.printListTimes,
                    autoRotate = this.autoRotate,
                    overprint = this.overprint,
                    printAsImage = this.printAsImage,
                    vectorizeText = this.vectorizeText,
                    printCutMarks = this.printCutMarks,
                    collate = this.collate,
                    duplexMode = this.duplexMode,
                    paperSourceForDocument = this.paperSourceForDocument,
                    paperSourceForCovers = this.paperSourceForCovers,
                    paperSourceForAllAttachmentCover = this.paperSourceForAllAttachmentCover,
                    paperSourceForAttachmentCover = this.paperSourceForAttachmentCover,
                    paperSourceForFolderCover = this.paperSourceForFolderCover,
                    paperSourceForReport = this.paperSourceForReport,
                    pageRangeSelection = this.pageRangeSelection,
                    pageOrientation = this.pageOrientation,
                    paperSizeID = this.paperSizeID,
                    reversePrintOrderMode = this.reversePrintOrderMode,
                    printerResolution = this.printerResolution,
                    scaleMode = this.scaleMode,
                    zoomPercent = this.zoomPercent,
                    horAlign = this.horAlign,
                    verAlign = this.verAlign,
                    horOffset = this.horOffset,
                    verOffset = this.verOffset,
                    ignoreHardMargins = this.ignoreHardMargins,
                    additionalPaperSize = this.additionalPaperSize.Clone(),
                    filePrintJobName = this.filePrintJobName,
                    printEveryNPagesAsNewPrintJob = this.printEveryNPagesAsNewPrintJob,
                    singlePrintJob = this.singlePrintJob,
                    printExtraEmptyEvenPageInDuplex = this.printExtraEmptyEvenPageInDuplex,
                    printServicePageOnFrontSide = this.printServicePageOnFrontSide,
                    printJobName = this.printJobName,
                    coverPageMode = this.coverPageMode,
                    trayIdForPages = new Dictionary<string, int>(this.trayIdForPages),
                    colorModeForPages = new Dictionary<string, int>(this.colorModeForPages),
                    helperPreferences = new Dictionary<FileType, Tuple<HelperId, bool>>(this.helperPreferences),
                    pagesCollage = this.pagesCollage.Clone(),
                    excel_scaleMode = this.excel_scaleMode,
                    excel_zoomPercent = this.excel_zoomPercent,
                    msg_pageBreakAfterMessageHeader = this.msg_pageBreakAfterMessageHeader,
                    selectedPrinterSettings = selectedPrinterSettings.Clone() as PrinterSettings
                };
            // A null DEVMODE stays null. Otherwise the copy gets its own array, so changing its
            // bytes cannot change this instance.
            newCopy.Devmode = this.Devmode == null ? null : (byte[])this.Devmode.Clone();
            // The cached tables are copied into the new, still empty dictionaries. The copy then
            // answers PaperSources and PaperSizes without querying the printer again.
            newCopy._paperSources.AddRange(_paperSources);
            newCopy._paperSizes.AddRange(_paperSizes);

            // The copy shares tpp with this instance but shares no mutable collection with it.
            return newCopy;
        }

        /// <summary>
        /// Overwrites every field from the given section, using the field's usual default when a
        /// key is missing. Enum values are cast from stored integers with no range check, so an
        /// unknown number is kept as it is. Order matters: the printer name is applied before the
        /// DEVMODE is read.
        /// </summary>
        internal void Load(IniFile ini, string section)
        {
            this.autoRotate = (AutoRotation)ini.GetInt(section, "AutoRotate", (int)AutoRotation.Clockwise);
            this.collate = (CollationMode)ini.GetInt(section, "Collate", (int)CollationMode.CollateDocuments);
            this.printAttachments = (PrintAttachments)ini.GetInt(section, "PrintAttachments", (int)PrintAttachments.AfterMainDocument);
            // GetBool is called without a default here, so a missing key gets whatever GetBool
            // itself returns. The same applies to the other GetBool calls without a third
            // argument.
            this.attachmentsInTheSamePrintJob = ini.GetBool(section, "AttachmentsInTheSamePrintJob");
            this.copies = ini.GetInt(section, "Copies", 1);
            this.maxCopiesPerJob = ini.GetInt(section, "MaxCopiesPerJob", -1);
            this.printListTimes = ini.GetInt(section, "PrintListTimes", 1);
            this.duplexMode = (DuplexMode)ini.GetInt(section, "DuplexMode", (int)DuplexMode.PrinterDefault);
            this.colorMode = (PrinterColorMode)ini.GetInt(section, "ColorMode", (int)PrinterColorMode.PrinterDefault);
            this.overprint = ini.GetBool(section, "Overprint");
            this.pageRangeSelection = (PageRangeSelection)ini.GetInt(section, "PageRangeSelection", (int)PageRangeSelection.All);
            this.pageOrientation = (PageOrientation)ini.GetInt(section, "PageOrientation", (int)PageOrientation.AsInDocument);
            this.paperSizeID = (PaperSizeId)ini.GetInt(section, "PaperSizeID", (int)PaperSizeId.AsInPrinter);
            this.printAsImage = ini.GetBool(section, "PrintAsImage");
            this.printCutMarks = ini.GetBool(section, "PrintCutMarks");
            this.reversePrintOrderMode = (ReversePrintOrderMode)ini.GetInt(section, "ReverseOrder", (int)ReversePrintOrderMode.Direct);
            this.printerResolution = (PrinterResolution)ini.GetInt(section, "ResolutionID", (int)PrinterResolution.PrinterDefault);
            this.scaleMode = (ScaleMode)ini.GetInt(section, "ScaleMode", (int)ScaleMode.Shrink);
            this.zoomPercent = ini.GetInt(section, "ZoomLevel", 100);
            this.coverPageMode = (CoverPageMode)ini.GetInt(section, "CoverPageMode", (int)CoverPageMode.AddCoverPagesPerCopy);
            // The document tray falls back to Def_PaperSourceForDocument, matching the reset done
            // in the PrinterName setter.
            this.paperSourceForDocument = (SourceTrayId)ini.GetInt(section, "SourceTrayID", (int)Def_PaperSourceForDocument);
            // The cover and report trays fall back to AsInDocument. This matches both the field
            // initializers and the literal -3 used in the paper-source list of the window.
            this.paperSourceForCovers = (SourceTrayId)ini.GetInt(section, "CoversTrayID", (int)SourceTrayId.AsInDocument);
            this.paperSourceForAllAttachmentCover = (SourceTrayId)ini.GetInt(section, "AllAttachmentCoverTrayID", (int)SourceTrayId.AsInDocument);
            this.paperSourceForAttachmentCover = (SourceTrayId)ini.GetInt(section, "AttachmentCoverTrayID", (int)SourceTrayId.AsInDocument);
            this.paperSourceForFolderCover = (SourceTrayId)ini.GetInt(section, "FolderCoverTrayID", (int)SourceTrayId.AsInDocument);
            this.paperSourceForReport = (SourceTrayId)ini.GetInt(section, "ReportTrayID", (int)SourceTrayId.AsInDocument);
            this.vectorizeText = ini.GetBool(section, "VectorizeText");
            this.horAlign = (Position)ini.GetInt(section, "HorAlign", (int)Position.sub);
            this.verAlign = (Position)ini.GetInt(section, "VerAlign", (int)Position.sub);
            this.horOffset = ini.GetInt(section, "HorOffset", 0);
            this.verOffset = ini.GetInt(section, "VerOffset", 0);
            this.ignoreHardMargins = ini.GetBool(section, "IgnoreHardMargins");

            // The PageSize object reads its own values under the "AdditionalPaperSize" key family
            // in the same section.
            this.additionalPaperSize.GetFromIni(ini, section, "AdditionalPaperSize");
            
            this.filePrintJobName = ini.GetString(section, "FilePrintJobName", Def_FilePrintJobName);
            this.printEveryNPagesAsNewPrintJob = ini.GetInt(section, "PrintEveryNPagesAsNewPrintJob", 0);
            this.singlePrintJob = ini.GetBool(section, "SinglePrintJob");

            // This is one of the few flags read with an explicit default of true, matching its
            // field initializer.
            this.printExtraEmptyEvenPageInDuplex = ini.GetBool(section, "PrintExtraEmptyEvenPageInDuplex", true);
            this.printServicePageOnFrontSide = ini.GetBool(section, "PrintServicePageOnFrontSide");
            this.printJobName = ini.GetString(section, "PrintJobName", Def_SinglePrintJobName);

            // Page-range maps are read into the existing dictionary instances, not into new ones.
            ini.ReadDictionary(section, "TrayIdForPages", this.trayIdForPages);
            ini.ReadDictionary(section, "ColorModeForPages", this.colorModeForPages);

            // Printer names are compared as stored; an empty string is used when the key is
            // missing.
            string printerName = ini.GetString(section, "PrinterName", "");
            // The name is set on selectedPrinterSettings directly, not through PrinterName. So
            // loaded tray, duplex and size values are not reset here, even when they were saved
            // for a different printer.
            if (selectedPrinterSettings.PrinterName != printerName)
            {
                selectedPrinterSettings.PrinterName = printerName;
                // This must run before Devmode is assigned below. Otherwise the freshly read
                // DEVMODE would be cleared again.
                ClearCachedSettings();
            }

            // A DEVMODE is kept only together with a printer name. With an empty name it is
            // dropped even if bytes are stored.
            Devmode = printerName.IsNullOrEmpty()
                ? null
                : ini.GetBytes(section, "PrinterRawDevmode");

            // Cleared first, so preferences from an earlier Load do not survive into this one.
            helperPreferences.Clear();
            // The "General" flag chooses between two filters. When the task launcher cannot be
            // used, every SetHelper_ key whose suffix resolves to a file type is kept. Otherwise
            // the type must also be an available format, and redundant preferences are dropped.
            if (!ini.GetBool("General", "CanUseTaskLauncher", true))
            {
                // Keys are matched by the "SetHelper_" prefix. The ?. lets a section with no such
                // keys skip the loop.
                ini.GetKeyNames(section, "SetHelper_")?.ForEach(name =>
                {
                    // "SetHelper_" is 10 characters, so at least 2 must follow it. The suffix is
                    // made into a dummy file name for extension lookup. For example,
                    // "SetHelper_XYZ" becomes "A.XYZ". Keys that do not resolve to a type are
                    // ignored.
                    if (name.Length >= 12 && tpp.fileInfo.GetFileType("A." + name.Substring(10), out var fileType, false) == RC.Ok)
                    {
                        // The key's text value is parsed as a HelperId, matching SaveTo, which
                        // writes the enum name as a string.
                        HelperId helperId = ini.GetEnum<HelperId>(section, name);
                        // The same key is read a second time as a bool with the extra argument 1.
                        // SaveTo writes the enable flag to the same key with that same argument,
                        // so the two calls form a pair.
                        bool enable = ini.GetBool(section, name, true, 1);
                        helperPreferences[fileType] = new Tuple<HelperId, bool>(helperId, enable);
                    }
                });
            }
            else
            {
                // Same key scan as above, with the added check that the file type has available
                // engines.
                ini.GetKeyNames(section, "SetHelper_")?.ForEach(name =>
                {
                    // All three conditions must hold: the name is long enough, the suffix resolves
                    // to a file type, and that type has an entry in AvailablePrintFormats.
                    if (name.Length >= 12 &&
                        tpp.fileInfo.GetFileType("A." + name.Substring(10), out var fileType, false) == RC.Ok &&
                        tpp.AvailablePrintFormats.ContainsKey(fileType))
                    {
                        HelperId helperId = ini.GetEnum<HelperId>(section, name);
                        bool enable = ini.GetBool(section, name, true, 1);
                        // An enabled preference with an Unknown engine carries no information and
                        // is skipped. A disabled one is kept whatever its engine.
                        if (!enable || helperId != HelperId.Unknown)
                        {
                            var helpers = tpp.AvailablePrintFormats[fileType];
                            // A null or empty engine list for the type means nothing is stored,
                            // even for a disabled preference.
                            if (helpers != null && helpers.Count > 0)
                            {
                                // An enabled choice equal to the first listed engine only repeats
                                // the default and is not stored. For example, with engines [H1,
                                // H2]: enabled H1 is dropped, enabled H2 is kept, and disabled H1
                                // is kept.
                                if (helperId != helpers[0] || !enable)
                                {
                                    helperPreferences[fileType] = new Tuple<HelperId, bool>(helperId, enable);
                                }
                            }
                        }
                    }
                });
            }

            // "SetHelpers" is the blob written by the engine sub-grid of
            // Set_PrinterAndEnginesSubGrid_PIL. When present, it replaces everything read from the
            // SetHelper_ keys.
            if (ini.GetBytes(section, "SetHelpers") is byte[] buf)
            {
                helperPreferences.Clear();
                // The bytes are decoded as UTF-16 text and parsed as a separate ini. A null parse
                // result skips the block, leaving helperPreferences empty.
                var subIni = IniFile.FromResource(Encoding.Unicode.GetString(buf));
                subIni?.GetKeyNames("Formats", "F_")?.ForEach(name =>
                {
                    // Keys look like "F_" plus a FileType name. The name is parsed
                    // case-insensitively, and only types with available engines are considered.
                    if (name.Length > 2 && Enum.TryParse(name.Substring(2), true, out FileType ft) &&
                        tpp.AvailablePrintFormats.ContainsKey(ft))
                    {
                        // A missing value counts as Unknown.
                        HelperId helperId = (HelperId) subIni.GetInt("Formats", name, (int)HelperId.Unknown);
                        // The enable flag is read the same way as in the SetHelper_ branch, from
                        // the same key with argument 1.
                        bool enable = subIni.GetBool("Formats", name, true, 1);
                        var helpers = tpp.AvailablePrintFormats[ft];
                        // An entry is stored if it is disabled, or if it names an engine other
                        // than the first listed one. Unlike the SetHelper_ branch, an enabled
                        // Unknown is stored here when the first engine is not Unknown.
                        if (!enable || (helpers != null && helpers.Count > 0 && helperId != helpers[0]))
                        {
                            helperPreferences[ft] = new Tuple<HelperId, bool>(helperId, enable);
                        }
                    }
                });
            }

            // Collage settings are read from the fixed "PagesCollage" section, not from the
            // section argument.
            pagesCollage.Get(ini, "PagesCollage", "");

            // The Excel fallback here differs from the field initializer, which is AsIs.
            this.excel_scaleMode = (ScaleMode)ini.GetInt("EXCEL", "ScaleMode", (int)ScaleMode.FitAllColumnsOnOnePage);
            this.excel_zoomPercent = ini.GetInt("EXCEL", "ZoomLevel", 100);

            // Read from the fixed "MSG" section, shared by every settings set in the ini.
            this.msg_pageBreakAfterMessageHeader = ini.GetBool("MSG", "PageBreakAfterMessageHeader");
        }

        /// <summary>
        /// Writes every field back under the keys Load reads. The printer name is always written;
        /// the DEVMODE only when rememberPrinterNameAndSettings is set. The "SetHelpers" blob is
        /// not written; preferences go out as individual SetHelper_ keys.
        /// </summary>
        internal void SaveTo(IniFile ini, string section, bool rememberPrinterNameAndSettings)
        {
            ini.SetString(section, "PrinterName", this.PrinterName);
            if (rememberPrinterNameAndSettings)
            {
                // A missing DEVMODE is fetched from the printer and kept in this instance, so
                // saving can change Devmode as a side effect.
                if (this.Devmode == null)
                {
                    this.Devmode = PrinterWrapper.GetDevmode(this.PrinterName);
                }
                // When no DEVMODE could be obtained, nothing is written and any PrinterRawDevmode
                // value already in the ini is left untouched.
                if (this.Devmode != null)
                {
                    ini.SetBytes(section, "PrinterRawDevmode", this.Devmode);
                }
            }

            ini.SetInt(section, "AutoRotate", (int)this.autoRotate);
            ini.SetInt(section, "PrintAttachments", (int)this.printAttachments);
            ini.SetBool(section, "AttachmentsInTheSamePrintJob", this.attachmentsInTheSamePrintJob);
            ini.SetInt(section, "Collate", (int)this.collate);
            ini.SetInt(section, "Copies", this.copies);
            ini.SetInt(section, "MaxCopiesPerJob", this.maxCopiesPerJob);
            ini.SetInt(section, "PrintListTimes", this.printListTimes);
            ini.SetInt(section, "DuplexMode", (int)this.duplexMode);
            ini.SetInt(section, "ColorMode", (int)this.colorMode);
            ini.SetInt(section, "PageRangeSelection", (int)this.pageRangeSelection);
            ini.SetInt(section, "PageOrientation", (int)this.pageOrientation);
            ini.SetInt(section, "ReverseOrder", (int)this.reversePrintOrderMode);
            ini.SetInt(section, "ResolutionID", (int)this.printerResolution);
            ini.SetInt(section, "ScaleMode", (int)this.scaleMode);
            ini.SetInt(section, "ZoomLevel", this.zoomPercent);
            ini.SetInt(section, "CoverPageMode", (int)this.coverPageMode);

            ini.SetInt(section, "HorAlign", (int)this.horAlign);
            ini.SetInt(section, "VerAlign", (int)this.verAlign);
            // Tray ids are saved as plain integers, negative logical choices included.
            ini.SetInt(section, "SourceTrayID", (int)this.paperSourceForDocument);
            ini.SetInt(section, "CoversTrayID", (int)this.paperSourceForCovers);
            ini.SetInt(section, "AllAttachmentCoverTrayID", (int)this.paperSourceForAllAttachmentCover);
            ini.SetInt(section, "AttachmentCoverTrayID", (int)this.paperSourceForAttachmentCover);
            ini.SetInt(section, "FolderCoverTrayID", (int)this.paperSourceForFolderCover);
            ini.SetInt(section, "ReportTrayID", (int)this.paperSourceForReport);
            ini.SetInt(section, "PaperSizeID", (int)this.paperSizeID);

            // Writes under the same "AdditionalPaperSize" key family that Load reads through
            // GetFromIni.
            this.additionalPaperSize.SetToIni(ini, section, "AdditionalPaperSize");

            ini.SetString(section, "FilePrintJobName", this.filePrintJobName);
            ini.SetInt(section, "PrintEveryNPagesAsNewPrintJob", this.printEveryNPagesAsNewPrintJob);
            

            ini.SetBool(section, "Overprint", this.overprint);
            ini.SetBool(section, "PrintAsImage", this.printAsImage);
            ini.SetBool(section, "PrintCutMarks", this.printCutMarks);
            ini.SetBool(section, "VectorizeText", this.vectorizeText);
            ini.SetInt(section, "HorOffset", this.horOffset);
            ini.SetInt(section, "VerOffset", this.verOffset);
            ini.SetBool(section, "IgnoreHardMargins", this.ignoreHardMargins);

            ini.SetBool(section, "SinglePrintJob", this.singlePrintJob);
            ini.SetBool(section, "PrintExtraEmptyEvenPageInDuplex", this.printExtraEmptyEvenPageInDuplex);
            ini.SetBool(section, "PrintServicePageOnFrontSide", this.printServicePageOnFrontSide);
            ini.SetString(section, "PrintJobName", this.printJobName);

            // Per-page maps are written with the key names Load passes to ReadDictionary.
            ini.WriteDictionary(section, "TrayIdForPages", this.trayIdForPages);
            ini.WriteDictionary(section, "ColorModeForPages", this.colorModeForPages);

            foreach (var kv in helperPreferences)
            {
                // The key suffix is the FileType name. Load maps it back through the dummy "A."
                // file name, so it only loads if that name resolves as an extension.
                ini.SetString(section, $"SetHelper_{kv.Key}", kv.Value.Item1.ToString());
                // Written to the same key as the engine name, with the extra argument 1 that Load
                // also passes when reading the flag.
                ini.SetBool(section, $"SetHelper_{kv.Key}", kv.Value.Item2, 1);
            }

            // Uses the fixed "PagesCollage" section, as Load does.
            pagesCollage.Set(ini, "PagesCollage", "");

            // The Excel and MSG values go to fixed sections, so saving one settings set overwrites
            // those values for any other set in the same ini.
            ini.SetInt("EXCEL", "ScaleMode", (int)this.excel_scaleMode);
            ini.SetInt("EXCEL", "ZoomLevel", this.excel_zoomPercent);

            ini.SetBool("MSG", "PageBreakAfterMessageHeader", this.msg_pageBreakAfterMessageHeader);
        }
        #endregion

        #region Config Window - Print settings

        /// <summary>
        /// Adds one property item per requested name, in the order given, under the given display
        /// group. Each item reads its current value from the "from" ini and carries a default.
        /// Items are tagged with section "Print", or "Interface" for DisablePrintingEmptyPages. A
        /// name not listed in the switch adds nothing.
        /// </summary>
        public void Set_PrintSection_PIL(PropertyItemList lst, in IniFile from, string group, params string[] entries)
        {
            // There is no default case, so a misspelled entry name is skipped without any error.
            foreach (var item in entries)
                switch (item)
                {
                // Shown as an enum picker with All as the default.
                case "PageRangeSelection":
                    lst.AddEnum(group, "Print", "PageRangeSelection", T._("Page range selection"),
                            (PageRangeSelection) from.GetInt("Print", "PageRangeSelection", (int) PageRangeSelection.All), PageRangeSelection.All)
                        .HelpTooltip = T._("Print all or odd or even pages only");
                    break;
                case "Copies":
                    // The numeric range is 1 to int.MaxValue with step 1. Zero or negative copies
                    // cannot be entered here.
                    lst.AddLongUpDown(group, "Print", "Copies", T._("Copies"), 
                            from.GetInt("Print", "Copies", 1), 1, 1, int.MaxValue, 1, null)
                        .HelpTooltip = T._("Set the number of copies for all items in the List of Documents");
                    break;
                case "MaxCopiesPerJob":
                    // The dialog data object reads its own values from "from". No initial value is
                    // passed here.
                    lst.AddCustomDialogPicker(group,
                            "Print", "MaxCopiesPerJob", T._("Max copies per job"), 
                            new MaxCopiesPerJob_CustomDialogData(from))
                        .HelpTooltip = T._("Split large print jobs containing docs with multiple copies " +
                                      "into smaller parts. It may help reduce the spool file size and make printing faster");
                    break;
                case "Collate":
                    // The list box stores the enum's integer value. Its labels come from
                    // LocalizedEnums, one per CollationMode member.
                    lst.AddListBox(group, "Print", "Collate", T._("Collate"),
                            from.GetInt("Print", "Collate", (int) CollationMode.CollateDocuments),
                            (int) CollationMode.CollateDocuments,
                            LocalizedEnums.NamesOf<CollationMode>(LocalizedEnums.GetNameOf_CollationMode))
                        .HelpTooltip = T._("Set the sorting of pages to page-by-page or document-by-document");
                    break;
                case "DuplexMode":
                    // Offers every DuplexMode member. The PrinterName setter still resets the
                    // choice when the printer cannot print both sides.
                    lst.AddListBox(group, "Print", "DuplexMode", T._("Duplex mode"),
                            from.GetInt("Print", "DuplexMode", (int) DuplexMode.PrinterDefault),
                            (int) DuplexMode.PrinterDefault,
                            LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode))
                        .HelpTooltip = T._("Enable duplex mode, i.e., printing on both sides of the paper. " +
                                      "Long-edge or short-edge binding can be selected");
                    break;
                case "ReverseOrder":
                    // The key "ReverseOrder" matches the one Load maps to reversePrintOrderMode.
                    lst.AddListBox(group, "Print", "ReverseOrder", T._("Page print order"),
                            from.GetInt("Print", "ReverseOrder", (int) ReversePrintOrderMode.Direct),
                            (int) ReversePrintOrderMode.Direct,
                            LocalizedEnums.NamesOf<ReversePrintOrderMode>(LocalizedEnums.GetNameOf_ReversePrintOrderMode))
                        .HelpTooltip = T._("Set the print order of pages to direct or reverse. " +
                                      "Selecting reverse order will print each multi-page document from the end to the beginning");
                    break;
                case "FilePrintJobName":
                    // Edits the name template as raw text; the placeholders stay unexpanded in the
                    // ini.
                    lst.AddString(group, "Print", "FilePrintJobName", T._("Print job name"),
                            from.GetString("Print", "FilePrintJobName", Def_FilePrintJobName), Def_FilePrintJobName)
                        .HelpTooltip = T._("Set a name for the print job to help you see what's being printed " +
                                      "on the printer display. By default, it is set to source file name – dot – source file extension");
                    break;
                case "PrintEveryNPagesAsNewPrintJob":
                    // The picker control reads and writes its own keys in the "Print" section.
                    lst.AddCustomDialogPicker(group, "Print", "PrintEveryNPagesAsNewPrintJob",
                            T._("Print every N page(s) as a new print job"),
                            new CustomDialogData<PrintEveryNPagesAsNewPrintJob_PickerControl>(from, "Print"))
                        .HelpTooltip =
                        T._("Create a separate print job containing the number of pages (N) as specified. " +
                        "Sometimes it is necessary to split documents into parts using a certain number of pages " +
                        "(for example, to staple them after printing). As a result, the print job will contain a user-specified number of pages.");
                    break;
                case "PrintListTimes":
                    // The value range is the same as Copies; the display format appends "time(s)".
                    lst.AddLongUpDown(group, "Print", "PrintListTimes", T._("Print the file list"),
                            from.GetInt("Print", "PrintListTimes", 1), 1, 1, int.MaxValue, 1, "{0} time(s)")
                        .HelpTooltip = T._("How many times to print the List of Documents entirely");
                    break;
                case "PaperSizeID":
                {
                    // The choices come from the printer currently selected in this object, not
                    // from any printer name in "from". Reading PaperSizes may trigger the lazy
                    // fill.
                    var list = PaperSizes.Dict2IniUIList();
                    lst.AddListBox(group, "Print", "PaperSizeID", T._("Paper size"),
                            from.GetInt("Print", "PaperSizeID", (int) PaperSizeId.AsInPrinter),
                            (int) PaperSizeId.AsInPrinter, list)
                        .HelpTooltip = T._("Set a specific paper size for your documents. " +
                                      "By default, it is set to \"As in printer\" – your selected printer controls the page format and size dimensions");
                    break;
                }
                case "PageOrientation":
                    // Offers every PageOrientation member, with AsInDocument as the default.
                    lst.AddListBox(group, "Print", "PageOrientation", T._("Page orientation"),
                            from.GetInt("Print", "PageOrientation", (int) PageOrientation.AsInDocument),
                            (int) PageOrientation.AsInDocument,
                            LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation))
                        .HelpTooltip = T._("Set orientation of pages to \"Portrait\" (vertical orientation), \"Landscape\" (horizontal orientation). " +
                                      "Or, keep it the same as in the source document or as in the printer properties");
                    break;
                case "AutoRotate":
                    // Shown as an enum picker with Clockwise as the default.
                    lst.AddEnum(group, "Print", "AutoRotate", T._("Auto rotate"),
                            (AutoRotation) from.GetInt("Print", "AutoRotate", (int) AutoRotation.Clockwise), AutoRotation.Clockwise)
                        .HelpTooltip = T._("Auto-rotate pages automatically – clockwise or counterclockwise. " +
                                      "The program will automatically detect the best page orientation for each document and rotate it to landscape or portrait");
                    break;
                case "ColorMode":
                    // Offers every PrinterColorMode member, with PrinterDefault as the default.
                    lst.AddListBox(group, "Print", "ColorMode", T._("Color mode"),
                            from.GetInt("Print", "ColorMode", (int) PrinterColorMode.PrinterDefault),
                            (int) PrinterColorMode.PrinterDefault,
                            LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode))
                        .HelpTooltip = T._("Set color or grayscale (black & white) printing. By default, it is set to \"As in printer\"");
                    break;
                case "ColorModeForPages":
                    // Edits a list of page-range and colour-mode pairs read with ReadTupleList.
                    // The default is an empty list. The same colour-mode labels are reused for the
                    // combo-box column.
                    lst.AddStringListMixedWithComboBox(group, "Print", "ColorModeForPages",
                            T._("Color mode for selected pages"),
                            T._("Page range"), T._("Color mode"),
                            from.ReadTupleList("Print", "ColorModeForPages"), new List<Tuple<string, int>>(),
                            LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode))
                        .HelpTooltip = T._("To set up printing from different color mode, " +
                                      "you can select different color modes for different page ranges");
                    break;
                case "ResolutionID":
                    // Offers every PrinterResolution member, with PrinterDefault as the default.
                    lst.AddListBox(group, "Print", "ResolutionID", T._("Printer resolution"),
                            from.GetInt("Print", "ResolutionID", (int) PrinterResolution.PrinterDefault),
                            (int) PrinterResolution.PrinterDefault,
                            LocalizedEnums.NamesOf<PrinterResolution>(LocalizedEnums.GetNameOf_PrinterResolution))
                        .HelpTooltip = T._("Change the print quality by selecting \"High\", \"Medium\", \"Low\", and \"Draft\" resolution modes " +
                                      "supported by most printer models. By default, it is set to \"As in printer\"");
                    break;
                case "ScaleMode":
                    // One picker covers two keys: "ScaleMode" and "ZoomLevel". Shrink is the
                    // default mode.
                    lst.AddCustomDialogPicker(group, "Print", "ScaleMode", T._("Scale mode"),
                            new ScaleMode_CustomDialogData(from, "Print", "ScaleMode", "ZoomLevel", ScaleMode.Shrink))
                        .HelpTooltip = T._("Control the size of your printouts by changing the scaling");
                    break;
                case "PrintAsImage":
                    lst.AddBool(group, "Print", "PrintAsImage", T._("Print as image"), from.GetBool("Print", "PrintAsImage"),
                            false)
                        .HelpTooltip = T._("Converts documents into a raster graphic (bitmap) image before printing. " +
                                      "This may take more time but can significantly improve the print quality");
                    break;
                case "PrintCutMarks":
                    lst.AddBool(group, "Print", "PrintCutMarks", T._("Print crop marks"), from.GetBool("Print", "PrintCutMarks"),
                            false)
                        .HelpTooltip = T._("Automatically add crop marks – thin lines printed in the corners of your document sheets of paper " +
                                      "to show where to trim the paper");
                    break;
                case "VectorizeText":
                    lst.AddBool(group, "Print", "VectorizeText", T._("Vectorize text"), from.GetBool("Print", "VectorizeText"),
                            false)
                        .HelpTooltip = T._("Turn text characters into outlines (curves) before printing. " +
                                      "When printing to a virtual printer, this will help you get a document with vectorized characters, " +
                                      "and the text will be non-searchable");
                    break;
                case "HorAlign":
                    // The alignment labels come from a dedicated horizontal list, not from
                    // NamesOf, so they can differ from the vertical ones.
                    lst.AddListBox(group, "Print", "HorAlign", T._("Horizontal alignment"),
                            from.GetInt("Print", "HorAlign", (int) Position.sub), (int) Position.sub,
                            LocalizedEnums.GetNamesOf_HorizontalPosition())
                        .HelpTooltip = T._("Change the position of a printed page or image horizontally with the \"Horizontal alignment\" setting. " +
                                      "Use \"Left\", \"Center\", \"Right\" options to adjust printouts' alignment on the sheet of paper");
                    break;
                case "VerAlign":
                    lst.AddListBox(group, "Print", "VerAlign", T._("Vertical alignment"),
                            from.GetInt("Print", "VerAlign", (int) Position.sub), (int) Position.sub,
                            LocalizedEnums.GetNamesOf_VerticalPosition())
                        .HelpTooltip = T._("Change the position of a printed page or image vertically with the \"Vertical alignment\" setting. " +
                                      "Use \"Top\", \"Center\", \"Bottom\" options to adjust printouts' alignment on the sheet of paper");
                    break;
                case "HorOffset":
                    // The editor accepts the full long range, while Load reads the value back with
                    // GetInt.
                    lst.AddLongUpDown(group, "Print", "HorOffset", T._("Horizontal offset"), from.GetInt("Print", "HorOffset", 0),
                            0, long.MinValue, long.MaxValue, 1, "{0} points")
                        .HelpTooltip =
                        T._(
                            "Use \"Horizontal offset\" and \"Vertical offset\" to shift the position of a printed page or image in relation to the starting point.\n" +
                            "The starting point is in the top left corner of a page or image. Points equal to 0.01 inch; you can use any value. E.g., Horizontal offset: 150 / Vertical offset: -50");
                    break;
                case "VerOffset":
                    lst.AddLongUpDown(group, "Print", "VerOffset", T._("Vertical offset"), from.GetInt("Print", "VerOffset", 0), 0,
                            long.MinValue, long.MaxValue, 1, "{0} points")
                        .HelpTooltip =
                        T._(
                            "Use \"Horizontal offset\" and \"Vertical offset\" to shift the position of a printed page or image in relation to the starting point.\n" +
                            "The starting point is in the top left corner of a page or image. Points equal to 0.01 inch; you can use any value. E.g., Horizontal offset: 150 / Vertical offset: -50");
                    break;
                case "IgnoreHardMargins":
                    lst.AddBool(group, "Print", "IgnoreHardMargins", T._("Ignore printable area of the page"),
                            from.GetBool("Print", "IgnoreHardMargins"), false)
                        .HelpTooltip = T._("Enable this option to ignore printable area defined by the printer " +
                                      "in order to reduce page margins");
                    break;
                case "DisablePrintingEmptyPages":
                    // This entry is stored in the "Interface" section, unlike the rest of this
                    // switch.
                    lst.AddBool(group, "Interface", "DisablePrintingEmptyPages", T._("Disable printing empty pages"),
                            from.GetBool("Interface", "DisablePrintingEmptyPages"), false)
                        .HelpTooltip = T._("Disable printing empty pages");
                    break;
                }
        }
        
        /// <summary>
        /// Builds the main print page, group by group and in a fixed order: document printing,
        /// list-of-documents, page layout, single print job, attachments and paper sources.
        /// </summary>
        public void Set_Print_PIL(PropertyItemList lst, in IniFile from, string defSinglePrintJobName)
        {
            Set_DocumentPrintingSettings_PIL(lst, from);

            string groupLOD = T._("List of Documents settings");
            // Only "PrintListTimes" goes into the list-of-documents group.
            Set_PrintSection_PIL(lst, from, groupLOD, "PrintListTimes");

            Set_PageLayout_PIL(lst, from);

            // A null name from the caller falls back to the class default.
            Set_SinglePrintJob_PIL(lst, from, defSinglePrintJobName ?? Def_SinglePrintJobName);

            Set_PrintAttachments_PIL(lst, from);

            Set_PaperSources_PIL(lst, from);
        }

        /// <summary>
        /// The Printer's own "PageRange" and "SkipRepeatedPages" items come first in the group,
        /// before this class's items.
        /// </summary>
        public void Set_DocumentPrintingSettings_PIL(PropertyItemList lst, in IniFile from)
        {
            string groupDocPrSetts = T._("Document printing settings");
            // General-section items come from tpp, which owns those keys.
            tpp.Set_GeneralSection_PIL(lst, from, groupDocPrSetts, "PageRange", "SkipRepeatedPages");

            Set_PrintSection_PIL(lst, from, groupDocPrSetts, 
                "PageRangeSelection", "Copies", "MaxCopiesPerJob", "Collate", "DuplexMode", 
                "ReverseOrder", "FilePrintJobName", "DisablePrintingEmptyPages");
        }

        /// <summary>
        /// Page layout is split into two calls so that the Printer's rasterization resolution item
        /// falls right after "PrintAsImage".
        /// </summary>
        public void Set_PageLayout_PIL(PropertyItemList lst, in IniFile from)
        {
            string groupPL = T._("Page layout");
            Set_PrintSection_PIL(lst, from, groupPL, 
                "PaperSizeID", "PageOrientation", "AutoRotate", "ColorMode", "ColorModeForPages",
                "ResolutionID", "ScaleMode", "PrintAsImage");

            // Inserted between the two batches, so its position in the group depends on this order
            // of calls.
            tpp.Set_GeneralSection_PIL(lst, from, groupPL, "RasterizationResolution");

            Set_PrintSection_PIL(lst, from, groupPL, 
                "PrintCutMarks", "VectorizeText", "HorAlign", "VerAlign", "HorOffset", "VerOffset", "IgnoreHardMargins");
        }

        /// <summary>
        /// The "Enabled" flag controls three dependent items. A caller can supply its own editor
        /// for the job name; when the delegate is null or returns null, a plain string item is
        /// used.
        /// </summary>
        public void Set_SinglePrintJob_PIL(PropertyItemList lst, in IniFile from, string jobName, Func<string, ItemBase> CustomSPJNameEdit = null)
        {
            string groupSingleJob = T._("Single print job mode");

            {
                // This item is kept in a variable because the items below register as its
                // dependents.
                var item = lst.AddBool(groupSingleJob, "Print", "SinglePrintJob", T._("Enabled"), from.GetBool("Print", "SinglePrintJob"), false);
                item.HelpTooltip = T._("Enable \"Single print job\" mode. This mode guarantees that your list of files will be printed in the exact " +
                                  "same order as you've sorted the files (and not get mixed by Windows spooler service)");

                ItemBase x;

                // The default true here matches Load and the field initializer.
                x = lst.AddBool(groupSingleJob, "Print", "PrintExtraEmptyEvenPageInDuplex", T._("Print extra blank even page in duplex mode"),
                        from.GetBool("Print", "PrintExtraEmptyEvenPageInDuplex", true), true);
                x.HelpTooltip = T._("When printing in \"Single print job\" mode & duplex mode simultaneously, " +
                                    "an extra blank page is added at the end of each document with an odd number of pages.\n" +
                                    "Disable this setting if you want to get the whole set of docs without blank pages in the middle");
                // Registering the item ties it to the "Enabled" flag above.
                item.AddDependencyItem(x);

                x = lst.AddBool(groupSingleJob, "Print", "PrintServicePageOnFrontSide", T._("Print cover page on front side of paper"),
                        from.GetBool("Print", "PrintServicePageOnFrontSide"), false);
                x.HelpTooltip = T._("When printing in \"Single print job\" mode & duplex mode simultaneously, " +
                                    "the cover page will always be printed on the front side of paper");
                item.AddDependencyItem(x);

                // The custom editor receives the group name. A null result falls through to the
                // default string item.
                var item2 = CustomSPJNameEdit?.Invoke(groupSingleJob);
                // jobName serves both as the fallback when the ini has no value and as the item's
                // default.
                x = item2 ?? lst.AddString(groupSingleJob, "Print", "PrintJobName", T._("Single print job name"),
                        from.GetString("Print", "PrintJobName", jobName), jobName);
                x.HelpTooltip = T._("Set a name for the print job in \"Single print job\" mode." +
                                    "\nIt may be convenient to see what's being printed on the printer display. Or, " +
                                    "if you're printing to a virtual printer, the output files' name usually matches the single print job's name");
                // The name editor, custom or default, also depends on the "Enabled" flag.
                item.AddDependencyItem(x);
            }
        }

        /// <summary>
        /// Builds the attachments group: placement, same-job flag, then the Printer's
        /// general-section attachment items.
        /// </summary>
        public void Set_PrintAttachments_PIL(PropertyItemList lst, in IniFile from)
        {
            string groupAttach = T._("Attachments");
            // Offers every PrintAttachments member, with AfterMainDocument as the default.
            lst.AddListBox(groupAttach, "Print", "PrintAttachments", T._("Print attachments"), 
                    from.GetInt("Print", "PrintAttachments", (int)PrintAttachments.AfterMainDocument), (int)PrintAttachments.AfterMainDocument,
                    LocalizedEnums.NamesOf<PrintAttachments>(LocalizedEnums.GetNameOf_PrintAttachments))
                .HelpTooltip = T._("Define how file attachments should be printed: after or before the main document, without the document, or ignored");

            lst.AddBool(groupAttach, "Print", "AttachmentsInTheSamePrintJob", T._("In the same print job with document"),
                    from.GetBool("Print", "AttachmentsInTheSamePrintJob"), false)
                .HelpTooltip = T._("Enable this setting if you want the attachments to be included in the same print job with the document. " +
                                   "Otherwise, docs and attachments will be processed as separate print jobs");

            // The remaining attachment keys come from tpp, which owns those keys.
            tpp.Set_GeneralSection_PIL(lst, from, groupAttach, "SortAttachments", "UnknownAttachmentAction", "PlaceholderPath",
                "ExtractIncludeMask", "ExtractExcludeMask");
        }

        /// <summary>
        /// Builds the tray choices. The document tray list is built with -3, the AsInDocument key,
        /// passed to Dict2IniUIList. Cover, report and per-page lists use the full table. Both
        /// lists come from the printer selected in this object.
        /// </summary>
        public void Set_PaperSources_PIL(PropertyItemList lst, in IniFile from)
        {
            string groupPSrc = T._("Paper sources");
            // Reading PaperSources here may run the lazy fill. On failure the list holds the error
            // entry under key 0.
            var list1 = PaperSources.Dict2IniUIList();
            var list2 = PaperSources.Dict2IniUIList(-3);
            // The default comes from Def_PaperSourceForDocument, as in Load.
            lst.AddListBox(groupPSrc, "Print", "SourceTrayID", T._("Paper source for documents"),
                    from.GetInt("Print", "SourceTrayID", (int) Def_PaperSourceForDocument), (int) Def_PaperSourceForDocument,
                    list2)
                .HelpTooltip =
                T._(
                    "Set the printer tray that will be used as a source for paper for all items in the List of Documents. " +
                    "For automatic selection based on paper format, select the \"Page size based\" option");

            // Page-range and tray pairs are read with ReadTupleList; the default is an empty list.
            lst.AddStringListMixedWithComboBox(groupPSrc, "Print", "TrayIdForPages",
                T._("Paper source for selected pages"), T._("Page range"), T._("Paper source"),
                from.ReadTupleList("Print", "TrayIdForPages"), new List<Tuple<string, int>>(), list1)
                .HelpTooltip =
                T._(
                    "To set up printing from different printer trays, you can select different paper sources for different page ranges");

            // -3 is the AsInDocument key, matching the field defaults for all cover and report
            // trays.
            lst.AddListBox(groupPSrc, "Print", "CoversTrayID", T._("Paper source for cover pages"),
                    from.GetInt("Print", "CoversTrayID", -3), -3,
                    list1)
                .HelpTooltip =
                T._("Select input printer tray (paper source) for cover pages. " +
                    "A cover page is an extra sheet of paper that is used to separate different documents or copies");

            lst.AddListBox(groupPSrc, "Print", "AllAttachmentCoverTrayID", T._("Paper source for cover page before all attachments"),
                    from.GetInt("Print", "AllAttachmentCoverTrayID", -3), -3,
                    list1)
                .HelpTooltip =
                T._("Select input printer tray (paper source) for cover page before all attachments. " +
                    "A cover page is an extra sheet of paper that is used to separate different documents or copies");

            lst.AddListBox(groupPSrc, "Print", "AttachmentCoverTrayID", T._("Paper source for cover page before each attachment"),
                    from.GetInt("Print", "AttachmentCoverTrayID", -3), -3,
                    list1)
                .HelpTooltip =
                T._("Select input printer tray (paper source) for cover page for attachments. " +
                    "A cover page is an extra sheet of paper that is used to separate different documents or copies");

            lst.AddListBox(groupPSrc, "Print", "FolderCoverTrayID", T._("Paper source for folder cover pages"),
                    from.GetInt("Print", "FolderCoverTrayID", -3), -3,
                    list1)
                .HelpTooltip =
                T._("Select input printer tray (paper source) for the folder cover page. " +
                    "A folder cover page is a cover page separating printed documents that are located in different folders");
            
            // Same pattern as the cover trays, for the report page key read by Load.
            lst.AddListBox(groupPSrc, "Print", "ReportTrayID", T._("Paper source for report page"),
                    from.GetInt("Print", "ReportTrayID", -3), -3,
                    list1)
                .HelpTooltip =
                T._("Select input printer tray (paper source) for the report page. " +
                    "The report page is an extra page with a summary of the total number of docs printed via Print Conductor " +
                    "in the current session and since the program's installation");
        }

        /// <summary>
        /// Builds the files-and-folders group. Items come partly from tpp and partly from the
        /// "Interface" section. The downloads-folder item is added only when a default folder is
        /// given.
        /// </summary>
        public void Set_PrintingFilesAndFolders_PIL(PropertyItemList lst, in IniFile from, string downloadsFolderDef, Func<string, string> ExpandDownloadsFolder, string default_excludeFilesByMask)
        {
            string GrandGroup = T._("Files and folders");

            // The recursion item belongs to the Printer's convert section.
            tpp.Set_ConvertSection_PIL(lst, from, GrandGroup, "RecurseSubfolders");

            #region Downloads folder

            // A null default means the caller has no downloads folder, so the item is left out
            // entirely.
            if (downloadsFolderDef != null)
            {
                // ExpandDownloadsFolder is passed to the picker, which uses it when it needs the
                // expanded path.
                lst.AddFolderPicker(GrandGroup, "Interface", "DownloadsFolder", T._("Downloads folder"),
                        from.GetString("Interface", "DownloadsFolder", downloadsFolderDef), downloadsFolderDef,
                        ExpandDownloadsFolder)
                    .HelpTooltip =
                    T._(
                        "The program can process files that are on the Internet or a network folder. For this it needs the \"Downloads\" folder. " +
                        "Besides, files from the last session can be saved in this folder to restore them");
            }

            #endregion

            #region Exclude files by mask

            // The mask list is edited as text. default_excludeFilesByMask is the default value.
            lst.AddTextEditorPicker(GrandGroup, "Interface", "SkipFilesMask", T._("Exclude files by mask"), from.GetStringList("Interface", "SkipFilesMask"), default_excludeFilesByMask, true)
                .HelpTooltip =
                T._(
                    "Exclude certain types of files that are not wanted in the List of Files. " +
                    "To rule out files with a specific file extension, add them in the dropdown list, each on a separate line (after ~$*.*, *.db, and desktop.ini). " +
                    "File extensions should be added this way: *.[file extension]");

            #endregion

            // The password, source-copy and temp-folder items come from tpp's general section.
            tpp.Set_GeneralSection_PIL(lst, from, GrandGroup, "SrcPwd", "UseCopyOfTheSourceFile", "TempFolderPath");
        }

        /// <summary>
        /// Adds two post-processing pickers, one for printed files and one for failed files. The
        /// bool passed to SrcFilesPostProcessAction tells them apart.
        /// </summary>
        public void Set_PrintingPostProcessing_PIL(PropertyItemList lst, in IniFile from)
        {
            string GrandGroup = T._("Post processing");

            // The key is empty: the dialog data object handles its own keys under
            // "PostProcessing".
            lst.AddCustomDialogPicker(GrandGroup, "PostProcessing", "", T._("Successfully printed files"),
                    new SrcFilesPostProcessAction(true, from))
                .HelpTooltip = T._("Select a post-processing action to be performed with successfully printed files " +
                                   "immediately after printing: do nothing, copy/move to another folder, or delete");

            lst.AddCustomDialogPicker(GrandGroup, "PostProcessing", "", T._("Files that failed to print"),
                    new SrcFilesPostProcessAction(false, from))
                .HelpTooltip = T._("Select a post-processing action to be performed with files that failed to print for some reason: " +
                                   "do nothing (none), copy/move to another folder, or delete");
        }

        /// <summary>
        /// Builds the service-pages group: cover page, ending cover, attachments cover, folder
        /// cover, report page, service-only mode and paper size, each block followed by a
        /// separator. The report-page item is handed back through printReportPage.
        /// </summary>
        public void Set_ServicePages_PIL(PropertyItemList lst, in IniFile from, out BoolItem printReportPage, string defaultCoverPageTemplate, string defaultFolderCoverPageTemplate, string defaultAttachmentsCoverPageTemplate, Window dialogParentWindow)
        {
            string groupSvPages = T._("Service pages");

            #region "Print Cover Page"

            #region General

            // The print flags for cover and service pages are in "Interface", while CoverPageMode
            // below is in "Print".
            lst.AddBool(groupSvPages, "Interface", "PrintCoverPage", T._("Print cover page"), from.GetBool("Interface", "PrintCoverPage"),
                    false)
                .HelpTooltip = T._("Enable printing a cover page between each document/copy. " +
                                   "A cover page is usually a blank sheet of paper that is used to separate documents after they are printed");

            lst.AddBool(groupSvPages, "Interface", "CoverInTheSamePrintJob", T._("In the same print job with document"),
                    from.GetBool("Interface", "CoverInTheSamePrintJob"), false)
                .HelpTooltip = T._("Print service pages in the same print job as the document. " +
                                   "Otherwise, service pages will be processed as separate print jobs");

            lst.AddListBox(groupSvPages, "Print", "CoverPageMode", T._("Cover page mode"),
                    from.GetInt("Print", "CoverPageMode", (int)CoverPageMode.AddCoverPagesPerCopy), (int)CoverPageMode.AddCoverPagesPerCopy,
                    LocalizedEnums.NamesOf<CoverPageMode>(LocalizedEnums.GetNameOf_CoverPageMode))
                .HelpTooltip = T._("Insert cover pages either between each document plus all its copies or between each copy");
            #endregion

            #region Cover page template

            // The template choices come from tpp.EnumCoverPages. A null result there gives a null
            // list.
            lst.AddCoverPageTemplate(
                    groupSvPages,
                    "Interface", "CoverPageTemplate", T._("Cover page template"),
                    from.GetString("Interface", "CoverPageTemplate", defaultCoverPageTemplate), 
                    defaultCoverPageTemplate,
                    tpp.EnumCoverPages()?.ToList(), dialogParentWindow)
                .HelpTooltip = T._("Set a cover page template with various page layouts, " +
                                   "or select your file to be used as a cover page");
            #endregion

            lst.AddSeparator(groupSvPages);
            #endregion

            #region "Print Ending Cover Page"

            #region General

            // The ending cover page reuses the default cover template as its fallback.
            lst.AddBool(groupSvPages, "Interface", "PrintEndCoverPage", T._("Print ending cover page"),
                    from.GetBool("Interface", "PrintEndCoverPage"), false)
                .HelpTooltip = T._("Enable printing an ending cover page between each document/copy. " +
                                   "An ending cover page is usually a blank sheet of paper that is used to separate documents after they are printed");
            #endregion

            #region Cover page template

            lst.AddCoverPageTemplate(
                    groupSvPages,
                    "Interface", "EndCoverPageTemplate", T._("Ending cover page template"),
                    from.GetString("Interface", "EndCoverPageTemplate", defaultCoverPageTemplate),
                    defaultCoverPageTemplate,
                    tpp.EnumCoverPages()?.ToList(), dialogParentWindow)
                .HelpTooltip = T._("Set an ending cover page template with various page layouts, " +
                                   "or select your file to be used as an ending cover page");
            #endregion

            lst.AddSeparator(groupSvPages);
            #endregion

            #region "Print Cover Page Before Attachments"

            #region General

            // Same layout as the cover page block, with its own flag and template keys.
            lst.AddBool(groupSvPages, "Interface", "PrintCoverPageBeforeAttachments", 
                    T._("Print cover page before all attachments"),
                    from.GetBool("Interface", "PrintCoverPageBeforeAttachments"), false)
                .HelpTooltip = T._("Insert a cover page after the document and before all its attachments (if there are any). " +
                                   "A cover page is usually a blank sheet of paper that is used to separate printed documents");
            #endregion

            #region Cover page template

            lst.AddCoverPageTemplate(
                    groupSvPages,
                    "Interface", "AttachmentsCoverPagePageTemplate", T._("Cover page before all attachments template"),
                    from.GetString("Interface", "AttachmentsCoverPagePageTemplate", 
                            defaultAttachmentsCoverPageTemplate),
                    defaultAttachmentsCoverPageTemplate,
                    tpp.EnumCoverPages()?.ToList(), dialogParentWindow)
                .HelpTooltip = T._("Set a cover page before all attachments template with various page layouts, " +
                                   "or select your file to be used as a cover page");
            #endregion

            lst.AddSeparator(groupSvPages);
            #endregion

            #region "Print Folder Cover Page"

            #region General

            // The second flag below extends folder covers to folders with no printed files.
            lst.AddBool(groupSvPages, "Interface", "PrintFolderCoverPage", T._("Print folder cover page"),
                    from.GetBool("Interface", "PrintFolderCoverPage"), false)
                .HelpTooltip = T._("Enable a folder cover page separating printed files located in different folders");

            lst.AddBool(groupSvPages, "Interface", "PrintFolderCoverForEmptyFolders", T._("Print folder cover page also for empty folders"),
                    from.GetBool("Interface", "PrintFolderCoverForEmptyFolders"), false);
            #endregion

            #region Cover page template

            // The template list uses defaultFolderCoverPageTemplate, not the general cover
            // default.
            lst.AddCoverPageTemplate(
                    groupSvPages,
                    "Interface", "FolderCoverPageTemplate", T._("Folder cover page template"),
                    from.GetString("Interface", "FolderCoverPageTemplate", defaultFolderCoverPageTemplate),
                    defaultFolderCoverPageTemplate,
                    tpp.EnumCoverPages().ToList(), dialogParentWindow)
                .HelpTooltip = T._("Set a folder cover page template with various page layouts, " +
                                   "or select your file to be used as a cover page");
            #endregion

            lst.AddSeparator(groupSvPages);
            #endregion

            #region "Print Report Page"


            #region General

            // Kept in the out parameter so the caller can work with this item after the list is
            // built.
            printReportPage = lst.AddBool(groupSvPages, "Interface", "PrintReportPage", T._("Print report page"),
                    from.GetBool("Interface", "PrintReportPage"), false);
            printReportPage.HelpTooltip = T._("Print an extra page with a summary statistics report after all " +
                                         "documents from the List of Documents are printed");
            #endregion


            lst.AddSeparator(groupSvPages);
            #endregion

            // The picker control reads and writes its own "Interface" keys.
            lst.AddCustomDialogPicker(groupSvPages, "Interface", "PrintServicePagesOnly", T._("Print service pages only"),
                    new CustomDialogData<PrintServicePagesOnly_PickerControl>(from, "Interface"))
                .HelpTooltip = T._("Print only cover pages and/or report pages without the documents");

            // Service page size is edited in inches. An empty PageSize serves as the default.
            lst.AddPaperSizePicker(groupSvPages, "Print", "AdditionalPaperSize", T._("Service pages paper size"),
                    PageSize.FromIni(from, "Print", "AdditionalPaperSize"), new PageSize(), 
                    Measurement.LengthUnit.Inch, true)
                .HelpTooltip = T._("Change the paper size for service pages (cover and/or report pages)");

            // Ends the group with a separator, like each service-page block above.
            lst.AddSeparator(groupSvPages);
        }

        /// <summary>
        /// Adds a printer group: an editable printer name, a read-only DEVMODE marker, and a
        /// sub-grid with one engine list per available file type. The sub-grid is stored as the
        /// "SetHelpers" blob that Load parses. The group title is the translated section name.
        /// </summary>
        public void Set_PrinterAndEnginesSubGrid_PIL(PropertyItemList lst, in IniFile from, string section = "Printer", bool addPrinterName = true)
        {
            string T_SectionPrinter = T._(section);
            if (addPrinterName)
            {
                lst.AddString(T_SectionPrinter, "Print", "PrinterName", T._("Printer name"), from.GetString("Print", "PrinterName", ""), null);
                // The DEVMODE row only signals that stored bytes exist. It shows fixed text and is
                // disabled, so the bytes cannot be edited here.
                if (from.HasValue("Print", "PrinterRawDevmode"))
                {
                    lst.AddString(T_SectionPrinter, "Print", "PrinterRawDevmode", T._("Printer raw DEVMODE"), "Non editable item", null);
                    // Last() is the item just added, so only the DEVMODE row is disabled.
                    lst.Last().Enabled = false;
                }
            }

            // A separate list that becomes the sub-grid's content. Its items use the "Formats"
            // section and "F_" keys that Load expects inside the blob.
            var eng = new PropertyItemList();
            foreach (KeyValuePair<FileType, List<HelperId>> kv in tpp.AvailablePrintFormats)
            {
                List<HelperId> helpers = kv.Value;
                // The current selection comes from this object's helperPreferences, not from
                // "from".
                if (helperPreferences.ContainsKey(kv.Key))
                {
                    var prefHelperId = helperPreferences[kv.Key].Item1;
                    int currentIndex = helpers.IndexOf(prefHelperId);
                    // A preferred engine missing from the list, or already first, leaves the order
                    // unchanged.
                    if (currentIndex != -1 && currentIndex != 0)
                    {
                        // Swapping happens on a copy, so the list owned by
                        // tpp.AvailablePrintFormats keeps its order and kv.Value[0] stays the
                        // default. For example, [H1, H2, H3] with H3 preferred shows as [H3, H2,
                        // H1].
                        helpers = helpers.ToList();
                        helpers.Swap(0, currentIndex);
                    }
                }
                List<Tuple<string, int, bool>> choices = new List<Tuple<string, int, bool>>();
                // Each engine becomes a selectable choice whose value is its HelperId number.
                helpers.ForEach(x => choices.Add(new Tuple<string, int, bool>(x.ToString(), (int) x, true)));

                // Formats that need missing or unsupported apps get extra greyed-out notes after
                // the real engines.
                if (tpp.NeedInstallApps.ContainsKey(kv.Key))
                {
                    // Distinct removes repeated app entries so each is noted once. The query runs
                    // again for every loop below.
                    var usedApps = tpp.NeedInstallApps[kv.Key].Distinct();
                    int nMissing = 0, nWrongVersion = 0;
                    foreach (var app in usedApps)
                    {
                        // Anything not NotInstalled counts toward nWrongVersion, but only
                        // WrongVersion entries are listed by the second loop.
                        if (app.Item2 == AppStatus.NotInstalled)
                            nMissing++;
                        else
                            nWrongVersion++;
                    }
                    // Missing apps are listed before apps with unsupported versions. These entries
                    // have value 0 and are not selectable.
                    if (nMissing > 0)
                        foreach (var app in usedApps)
                            if (app.Item2 == AppStatus.NotInstalled)
                                choices.Add(new Tuple<string, int, bool>(string.Format("{0} not installed", app.Item1), 0, false));
                    if (nWrongVersion > 0)
                        foreach (var app in usedApps)
                            if (app.Item2 == AppStatus.WrongVersion)
                                choices.Add(new Tuple<string, int, bool>(string.Format("{0} unsupported version", app.Item1), 0, false));
                }
                // The selected value is the front engine after the swap. The default is the first
                // engine in the unswapped list. The checkbox uses the same "SetHelper_" key and
                // argument 1 as Load and SaveTo.
                eng.AddListBoxWithCheckBox(
                    null,
                    "Formats", "F_" + kv.Key, kv.Key.ToString().ToUpperInvariant(),
                    (int) helpers[0],
                    (int) kv.Value[0],
                    choices,
                    T._("Auto-select most suitable engine"), 
                    from.GetBool("Print", "SetHelper_" + kv.Key, true, 1), true
                );
            }
            // The sub-grid starts from an empty IniFile and uses GetTitle to summarise its
            // contents in the row.
            lst.AddSubGrid(T_SectionPrinter, "Print", "SetHelpers", T._("Print engine"), eng,
                    new IniFile(), GetTitle);

            // Builds a one-line summary such as "DOC=H1, XLS=H2" from the "F_" keys. Once the text
            // passes 300 characters it appends "..." and stops.
            string GetTitle(IniFile iniData)
            {
                string rslt = "";
                // A null key list gives an empty title.
                var entries = iniData.GetKeyNames("Formats", "F_");
                if (entries != null)
                    foreach (var entry in entries)
                    {
                        // A key with no number shows as Unknown.
                        HelperId engine = (HelperId) iniData.GetInt("Formats", entry, (int)HelperId.Unknown);
                        // The "F_" prefix is removed and the format name is uppercased.
                        rslt += entry.Substring(2).ToUpperInvariant() + "=" + engine;
                        // The comma is skipped after the last key, so the list has no trailing
                        // separator.
                        if (entry != entries.Last()) rslt += ", ";
                        // The length is checked after each entry, so the text can run past 300
                        // characters by one entry before "..." is added.
                        if (rslt.Length > 300)
                        {
                            rslt += "...";
                            break;
                        }
                    }
                // An empty string comes back when there are no entries.
                return rslt;
            }
        }

        #endregion
    }
}
