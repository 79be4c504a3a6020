/*
 * Wraps a printing plugin behind TaskInvoker. Each public operation builds an IniFile query with a
 * Verb and the current settings, sends it through SendCommand, and reads the plugin's answer back
 * from the Result section of the same IniFile. Single files go through PrintFile, which first
 * tries a SinglePrintJob when cover pages or attachments must share one print job; file lists go
 * through PrintFileList or PrintFileListAsCollage, which split the results into printed and failed
 * statistics. Supported formats and missing applications are fetched once and cached behind lazy
 * properties. Cover, report and folder-cover pages are printed by swapping printer settings with a
 * SetSettingsFor... method and putting them back with RestoreSettings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Utils;
using System.IO;
using System.Printing;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Xps;

namespace TaskProcessor.Communicator
{
    // Печать
    public class Printer : TaskInvoker
    {
        /// <summary>
        /// Passed on to ps.SaveTo by PrintFile, the list verbs and SavePrintSetting.
        /// GetResolvedPrintSettingsForFile always passes false instead.
        /// </summary>
        public bool RememberPrinterNameAndSettings { get; set; } = true;
        /// <summary>
        /// Only loaded from and saved to the Interface section; nothing else in this class reads
        /// it.
        /// </summary>
        public bool RestorePrinterPropertiesOnExit { get; set; } = true;
        /// <summary>
        /// Sent to the plugin as Query/DisablePrintingEmptyPages by PrintFile only; the list verbs
        /// do not pass it.
        /// </summary>
        public bool DisablePrintingEmptyPages { get; set; }

        /// <summary>
        /// Printer settings object. Every query writes it through SaveTo, and the cover and report
        /// helpers temporarily replace its contents by reloading it.
        /// </summary>
        public PrintSettings ps;


        /// <summary>
        /// Cache mapping each file type to the helper engines that can print it, filled by
        /// FillPrintFormatsList. Once it is non-empty it is not queried again.
        /// </summary>
        private Dictionary<FileType, List<HelperId>>
                _availablePrintFormats = new Dictionary<FileType, List<HelperId>>();

        /// <summary>
        /// File types that could be printed only after an application is installed or changed. Each
        /// type is paired with the application and its status; this is filled together with the
        /// formats cache.
        /// </summary>
        private Dictionary<FileType, List<System.Tuple<AppId, AppStatus>>>
                _needInstallApps = new Dictionary<FileType, List<System.Tuple<AppId, AppStatus>>>();

        /// <summary>
        /// Every application the plugin reported as useful, replaced on each successful fill; the
        /// code allows for it being null afterwards.
        /// </summary>
        private List<AppId> _allPossibleApps = new List<AppId>();


        // Настройки попутно возвращаемые из плагина
        public Tp_PrintServicePagesOnly PrintServicePagesOnly { get; protected set; } = new Tp_PrintServicePagesOnly();


        /// <summary>
        /// Defaults used by LoadAdditionalSettings when the Interface keys are absent. The first is
        /// also the default for the end cover template.
        /// </summary>
        public string Def_CoverPageTemplate                    = "Filename with Print Conductor logo";
        public string Def_AttachmentsCoverPagePageTemplate     = "Blank";

        /// <summary>
        /// User-chosen template names, persisted in the Interface section. PrintFile does not send
        /// them; the single-job path reads its templates from pfp.additionalIni.
        /// </summary>
        public string CoverPageTemplate                        { get; set; } = "";
        public string EndCoverPageTemplate                     { get; set; } = "";
        public string FolderCoverPageTemplate                  { get; set; } = "";
        public string AttachmentsCoverPagePageTemplate         { get; set; } = "";

        /// <summary>
        /// Extra source passwords, appended after srcPwd under the same SrcPwd key in the PrintFile
        /// query.
        /// </summary>
        public List<string> additionalSrcPwd;


        /// <summary>
        /// Two-way parameter bag for PrintFile: callers pass extra query keys in, and the list of
        /// printed files comes back out.
        /// </summary>
        public class PrintFileParam
        {
            /// <summary>
            /// Extra keys merged into the PrintFile query. Setting Query/ThisIsAdditionalPage to
            /// true disables the single-job route, the service-pages option and the EditOper merge.
            /// Its Query and MacrosInfo sections also feed the SinglePrintJob.
            /// </summary>
            public IniFile additionalIni;
            /// <summary>
            /// Created on first use and only ever appended to, so repeated calls accumulate
            /// entries. Each entry holds a path, a file type and a page count.
            /// </summary>
            public List<Tuple<string, FileType, int /*pages*/>> printedFiles;
        }



        // Конструктор
        public Printer()
        {
            // A field initializer cannot reference this, and PrintSettings needs its owning
            // Printer, so ps is created here.
            ps = new PrintSettings(this);
        }

        //-----------------------------
        // Печать файла
        // pfp - необязательные доп. параметры, сюда записывается возвращаемый доп. информации (т.к. он может вызываться в конвертере как дочерний) или передаётся некоторая доп. информация
        public virtual RC PrintFile(FileSource fs, PrintFileParam pfp = null)
        {
            // Если уже что-то делаем
            if(executorDoing)
                return RC.ProcessBusy;


            // Additional pages always take the ordinary path. Otherwise, when
            // TryPrintWithSinglePrintJob takes over, its rc is returned as is, even when that rc
            // is an error.
            if(!((pfp?.additionalIni?.GetBool("Query", "ThisIsAdditionalPage", false) ?? false))
                && TryPrintWithSinglePrintJob(fs, pfp, out var rcFlj))
                return rcFlj;


            // The file size only decorates the log title. A size of 0 drops the size part and
            // gives Print "path" to "printer".
            long fileLength = FSExtensions.GetFileSize(fs.filepath);
            string title = fileLength == 0 ?
                    "Print \"" + fs.filepath.ToTempVariablePath() + "\" to \"" + ps.PrinterName + "\""
                    : "Print " + Func.ByteSize2ShortString(fileLength) + " \"" + fs.filepath.ToTempVariablePath() + "\" to \"" + ps.PrinterName + "\"";
            // Stays UndefinedError if anything throws before SendCommand returns, and the finally
            // block then records that value.
            RC rc             = RC.UndefinedError;
            
            // The entry starts with status ? and gets its final status in the finally block.
            var rec = log?.PushEntry(log?.NewEntry(title, "?"));

            try
            {
                var ini = new IniFile();

                // Verb selects the plugin operation; the other Query keys are its parameters.
                ini.SetString("Query", "Verb", "PrintFile");


                // Параметры конвертера
                ini.SetString("Query", "Filepath", fs.filepath);

                // The archive path is written as the first value of the Archive key and the
                // duplicate index as value 1 of the same key. This only happens when an archive is
                // set.
                if(!fs.archive.IsNullOrEmpty())
                {
                    ini.SetString("Query", "Archive", fs.archive);
                    ini.SetInt("Query", "Archive", fs.archiveDuplicateIndex, 1);
                }

                // Filepath and OriginalFilepath start out equal in this query.
                ini.SetString("Query", "OriginalFilepath", fs.filepath);
                ini.SetInt("Query", "RasterizationResolution", rasterizationResolution);
                // A blank or whitespace-only page range is sent as all.
                ini.SetString("Query", "PageRange", string.IsNullOrWhiteSpace(pageRange) ? "all" : pageRange);

                ini.SetBool("Query", "PrintCoverPage", PrintCoverPage);
                ini.SetBool("Query", "PrintEndCoverPage", PrintEndCoverPage);
                ini.SetBool("Query", "CoverInTheSamePrintJob", CoverInTheSamePrintJob);
                ini.SetBool("Query", "PrintCoverPageBeforeAttachments", PrintCoverPageBeforeAttachments);

                // The RememberPrinterNameAndSettings flag is handed to SaveTo, which decides what
                // it writes.
                ps.SaveTo(ini, "Query", RememberPrinterNameAndSettings);
                    
                
                // srcPwd is written first, then additionalSrcPwd is appended to the same list key.
                ini.SetStringList("Query", "SrcPwd", srcPwd);
                ini.AppendStringList("Query", "SrcPwd", additionalSrcPwd);

                ini.SetStringList("Query", "ExtractIncludeMask", extractIncludeMask);
                ini.SetStringList("Query", "ExtractExcludeMask", extractExcludeMask);
                ini.SetInt("Query", "SortAttachments", (int)sortAttachments);
                ini.SetInt("Query", "UnknownAttachmentAction", (int)unknownAttachmentAction);
                ini.SetString("Query", "PlaceholderPath", placeholderPath);

                ini.SetBool("Query", "DisablePrintingEmptyPages", DisablePrintingEmptyPages);

                ini.SetBool("Query", "UseInternalEnginesWheneverPossible", useInternalEnginesWheneverPossible);

                // File-type detection settings go to their own FileInfo section.
                SaveFileInfoSetting(ini, "FileInfo");

                // Caller-supplied keys are merged last, after every standard key has been written.
                if((pfp != null) && (pfp.additionalIni != null))
                    ini.MergeFrom(pfp.additionalIni);


                // Only for main documents: additional pages skip the service-pages option and the
                // EditOper sections.
                if(!(pfp?.additionalIni?.GetBool("Query", "ThisIsAdditionalPage", false) ?? false))
                {
                    PrintServicePagesOnly.Set(ini, "Query", "");
                    // A null EditOperSettings makes the null-conditional chain null, so ?? false
                    // skips the merge. Otherwise the merge happens only when at least one
                    // EditOper_ section exists.
                    if(!EditOperSettings?.GetSectionNames("EditOper_").IsNullOrEmpty() ?? false)
                        ini.MergeFrom(EditOperSettings.CloneFiltered("EditOper_"));
                }

                // After SendCommand returns, the same ini also holds the Result section that is
                // read below.
                rc = SendCommand(ini);

                // The plugin's textual log is attached to the record whatever the result.
                rec?.AddRawXml(logTL_Filepath);

                if(rc == RC.Ok)
                {
                    log?.Ok("Print Ok");

                    if(pfp != null)
                    {
                        // For this verb, printed files come back as sections F_0..F_{n-1} with
                        // Path, Type and Pages keys. For example, PrintedFiles=2 reads F_0 and
                        // F_1. They are collected only when the caller passed pfp.
                        var pages = ini.GetInt("Result", "PrintedFiles", 0);
                        for(int i = 0; i < pages; i++)
                        {
                            string s  = "F_" + i;
                            string p  = ini.GetString(s, "Path", "");
                            FileType t = (FileType)ini.GetInt(s, "Type", (int)FileType.Unknown);
                            int n     = ini.GetInt(s, "Pages", 0);
                            pfp.printedFiles ??= new List<Tuple<string, FileType, int>>();
                            pfp.printedFiles.Add(new Tuple<string, FileType, int>(p, t, n));
                        }
                    }
                }
                else
                {
                    // Only after a crash or a timeout is the plugin's own log attached to the
                    // record and then deleted.
                    if((rc == RC.PluginTerminatedUnexpectedly) || (rc == RC.PluginTimeout))
                    {
                        // Добавляем лог 
                        rec?.AddRawXml(logTP_Filepath, "Crash log:");

                        // Удаляем уже не нужный файл лога плагина
                        FSExtensions.TryDeleteFile(logTP_Filepath);
                    }

                    log?.Error("Error: \"" + rc.GetDescription() + "\"");
                }

                // Удаляем уже не нужный файл лога
                FSExtensions.TryDeleteFile(logTL_Filepath);

            }
            finally
            {
                // SetStatusWithData runs in finally, so the log record gets the final rc even when an
                // exception leaves the method.
                log?.PopEntry(rec?.SetStatusWithData((Logging.ErrorCode)rc));
            }

            return rc;
        }

        //-----------------------------
        // Печать списка файлов
        public virtual RC PrintFileList(IniFile flist, List<StatisticPrnItem> printedFiles, List<StatisticPrnItem> failedFiles)
        {
            // Если уже что-то делаем
            if(executorDoing)
                return RC.ProcessBusy;

            // Stays UndefinedError if an exception escapes before SendCommand returns.
            RC rc = RC.UndefinedError;

            // The entry title names only the printer, since the list holds many files.
            var rec = log?.PushEntry(log?.NewEntry("Single-print-job: Print file list to \"" + ps.PrinterName + "\"", "?"));

            try
            {
                var ini = new IniFile();

                // The list verbs also send PrintJobName, which PrintFile does not.
                ini.SetString("Query", "Verb", "PrintFileList");

                ini.SetInt("Query", "RasterizationResolution", rasterizationResolution);

                ini.SetString("Query", "PrintJobName", ps.printJobName);
                ps.SaveTo(ini, "Query", RememberPrinterNameAndSettings);

                {
                    // flist is merged whole. Its F_i sections are read again below to recover each
                    // source path.
                    ini.MergeFrom(flist);
                    if(!EditOperSettings?.GetSectionNames("EditOper_").IsNullOrEmpty() ?? false)
                        ini.MergeFrom(EditOperSettings.CloneFiltered("EditOper_"));
                }

                rc = SendCommand(ini);

                rec?.AddRawXml(logTL_Filepath);
                // The status is set from rc here. It is later overridden to w when some files
                // failed.
                rec?.SetStatus((Logging.ErrorCode)rc);

                // Удаляем уже не нужный файл лога
                FSExtensions.TryDeleteFile(logTL_Filepath);

                if(rc == RC.Ok)
                {
                    // Result/Files gives the entry count. Each Result/F_i key holds several values
                    // chosen by the trailing index: 0 printed path, 1 type (default Pdf), 2 pages,
                    // 3 result code (default PrintError), 4 index into flist.
                    int pages = ini.GetInt("Result", "Files", 0);
                    for(int i = 0; i < pages; i++)
                    {
                        // srcListIdx - указывает на соответствующую исходному файлу запись в flist
                        string s        = "F_" + i;
                        string pdfpath  = ini.GetString("Result", s, "");
                        FileType ftype  = (FileType)ini.GetInt("Result", s, (int)FileType.Pdf, 1);
                        int n           = ini.GetInt("Result", s, 0, 2);
                        RC rc1          = (RC)ini.GetInt("Result", s, (int)RC.PrintError, 3);
                        int n1          = ini.GetInt("Result", s, 0, 4);

                        // The source path comes from flist section F_i and falls back to the
                        // printed path when that key is missing.
                        var item = new StatisticPrnItem()
                        {
                            srcFilepath  = flist.GetString(s, "SrcFilepath", pdfpath),         // тут не pdf, а src, т.к. тот файл исчезает. Я так и не узнал - по какой причине
                            filepath = flist.GetString(s, "SrcFilepath", pdfpath),         // тут не pdf, а src, т.к. тот файл исчезает. Я так и не узнал - по какой причине
                            pdfFilepath  = pdfpath,
                            srcf         = ftype,
                            printedPages = n,
                            rc           = rc1,
                            srcListIdx   = n1,                                          // Чтобы определять какие файлы были отпечатаны по этому индексу
                        };

                        // Items are sorted by their own rc, not the overall one; a null target
                        // list simply drops them.
                        if(rc1 == RC.Ok)
                             printedFiles?.Add(item);
                        else failedFiles?.Add(item);
                    }

                    // Any failure turns the record into a warning. The counts cover the whole
                    // lists, including items they held before this call: 5 printed and 2 failed
                    // logs "5 file(s) printed sucessfully, 2 failed".
                    if((failedFiles?.Count ?? 0) > 0)
                    {
                        log?.Warning(string.Format("{0} file(s) printed sucessfully, {1} failed", printedFiles?.Count ?? 0, failedFiles.Count));
                        if(rec != null) rec.Code = "w";
                    }
                    else
                        log?.Ok("Ok");
                }
                else
                    log?.Error("Print file list error: " + rc.GetDescription());

            }
            finally
            {
                // The record is popped without a new status, because it was already set after
                // SendCommand; after an exception it keeps ?.
                log?.PopEntry(rec);
            }

            return rc;
        }

        //-----------------------------
        // Печать файлов списком . список картинок соберётся в pdf по страницам
        public virtual RC PrintFileListAsCollage(IniFile flist, List<StatisticPrnItem> printedFiles, List<StatisticPrnItem> failedFiles)
        {
            // Если уже что-то делаем
            if(executorDoing)
                return RC.ProcessBusy;

            // Same flow as PrintFileList; the verb and title differ, and so does the fallback
            // source path.
            RC rc = RC.UndefinedError;

            var rec = log?.PushEntry(log?.NewEntry("Single-print-job: Print file list as collage to \"" + ps.PrinterName + "\"", "?"));

            try
            {
                var ini = new IniFile();

                // With this verb the plugin combines the listed images into PDF pages before
                // printing.
                ini.SetString("Query", "Verb", "PrintFileListAsCollage");

                ini.SetInt("Query", "RasterizationResolution", rasterizationResolution);

                ini.SetString("Query", "PrintJobName", ps.printJobName);
                ps.SaveTo(ini, "Query", RememberPrinterNameAndSettings);

                {
                    ini.MergeFrom(flist);
                    if(!EditOperSettings?.GetSectionNames("EditOper_").IsNullOrEmpty() ?? false)
                        ini.MergeFrom(EditOperSettings.CloneFiltered("EditOper_"));
                }

                rc = SendCommand(ini);

                rec?.AddRawXml(logTL_Filepath);
                rec?.SetStatus((Logging.ErrorCode)rc);

                // Удаляем уже не нужный файл лога
                FSExtensions.TryDeleteFile(logTL_Filepath);

                if(rc == RC.Ok)
                {
                    // Result layout matches PrintFileList: Files count, then F_i values 0 path, 1
                    // type, 2 pages, 3 result code, 4 flist index.
                    int pages = ini.GetInt("Result", "Files", 0);
                    for(int i = 0; i < pages; i++)
                    {
                        // srcListIdx - указывает на соответствующую исходному файлу запись в flist
                        string s        = "F_" + i;
                        string pdfpath  = ini.GetString("Result", s, "");
                        FileType ftype  = (FileType)ini.GetInt("Result", s, (int)FileType.Pdf, 1);
                        int n           = ini.GetInt("Result", s, 0, 2);
                        RC rc1        = (RC)ini.GetInt("Result", s, (int)RC.PrintError, 3);
                        int n1          = ini.GetInt("Result", s, 0, 4);

                        // Unlike PrintFileList, a missing SrcFilepath in flist gives an empty
                        // source path here, not the printed path.
                        var item = new StatisticPrnItem()
                        {
                            srcFilepath  = flist.GetString(s, "SrcFilepath", ""),         // тут не pdf, а src, т.к. тот файл исчезает. Я так и не узнал - по какой причине
                            filepath = flist.GetString(s, "SrcFilepath", ""),         // тут не pdf, а src, т.к. тот файл исчезает. Я так и не узнал - по какой причине
                            pdfFilepath  = pdfpath,
                            srcf         = ftype,
                            printedPages = n,
                            rc           = rc1,
                            srcListIdx   = n1,                                          // Чтобы определять какие файлы были отпечатаны по этому индексу
                        };

                        if(rc1 == RC.Ok)
                             printedFiles?.Add(item);
                        else failedFiles?.Add(item);
                    }

                    // Any failed item marks the record w, with counts taken from the whole lists.
                    if((failedFiles?.Count ?? 0) > 0)
                    {
                        log?.Warning(string.Format("{0} file(s) printed sucessfully, {1} failed", printedFiles?.Count ?? 0, failedFiles.Count));
                        if(rec != null) rec.Code = "w";
                    }
                    else
                        log?.Ok("Ok");
                }
                else
                    log?.Error("Print file list as collage error: " + rc.GetDescription());

            }
            finally
            {
                // The status was already set after SendCommand, so the record is only popped here.
                log?.PopEntry(rec);
            }

            return rc;
        }


        // Запрашиваем, какой движок будет использован для печати файла с заданными параметрами
        public virtual RC GetResolvedPrintSettingsForFile(string filepath, out HelperId hid, out bool autoSelectMostSuitableEngine)
        {
            // The out values get their defaults before the Busy check, so they are set even when
            // the call returns ProcessBusy or fails.
            hid = HelperId.Unknown;
            autoSelectMostSuitableEngine = true;

            // Если уже что-то делаем
            if(Busy)
                return RC.ProcessBusy;


            RC rc = RC.UndefinedError;

            var rec = CreateLogRecord("Get resolved print settings for file");

            try
            {
                var ini = new IniFile();
                ini.SetString("Query", "Filepath", filepath);
                ini.SetString("Query", "Verb", "GetResolvedPrintSettingsForFile");
                // SaveTo gets false here whatever RememberPrinterNameAndSettings holds.
                ps.SaveTo(ini, "Query", false);


                // The timestamp taken before the call is handed to AttachLogFromTL together with
                // rc.
                var prepareTime = DateTime.Now;

                rc = SendCommand(ini);

                AttachLogFromTL(rec, rc, prepareTime);

                if(rc == RC.Ok)
                {
                    // The HelperId key carries the engine as value 0 and the auto-select flag as
                    // value 1; the flag defaults to true.
                    hid = (HelperId)ini.GetInt("Result", "HelperId", (int)HelperId.Unknown);
                    autoSelectMostSuitableEngine = ini.GetBool("Result", "HelperId", true, 1);
                }
                else
                    log?.Error("File: \"" + filepath + "\"");
            }
            finally
            {
                CloseLogRecord(rec, rc);
            }

            return rc;
        }


        //-----------------------------
        bool TryPrintWithSinglePrintJob(FileSource fs, PrintFileParam pfp, out RC rc)
        {
            // Returns false only when no single job is needed, so the caller prints normally. Once
            // a job is attempted it returns true and the outcome is in rc.
            rc = RC.UndefinedError;

            // For example, PrintCoverPage on with CoverInTheSamePrintJob off gives false here.
            bool needFormSinglePrintJob = (PrintCoverPage || PrintEndCoverPage) && CoverInTheSamePrintJob;

            bool needAttachmentsInTheSamePrintJob = false;
            // Attachments count only when printAttachments is not PrintTemplate,
            // attachmentsInTheSamePrintJob is on, and the detected file type can carry
            // attachments.
            if((ps.printAttachments != PrintAttachments.PrintTemplate) && ps.attachmentsInTheSamePrintJob)
            {
                fileInfo.GetFileType(fs.filepath, out var ftype, false);
                if(FilesInfo.CanHasAttachments(ftype))
                    needAttachmentsInTheSamePrintJob = true;
            }

            if(!needFormSinglePrintJob && !needAttachmentsInTheSamePrintJob)
                return false;



            // Declared outside try so that finally can call Cleanup on it even if a later step
            // throws.
            SinglePrintJob spj = null;

            var rec = log?.PushEntry(log?.NewEntry("Print \"" + fs.filepath.ToTempVariablePath() + "\" to \"" + ps.PrinterName + "\"", "?"));

            try
            {
                log?.Warning(string.Format("Print as single print job due to: cover={0}, attachments={1}", needFormSinglePrintJob, needAttachmentsInTheSamePrintJob));

                spj = new SinglePrintJob(this);

                string coverPageTemplate = "";
                string endCoverPageTemplate = "";
                string attachmentsPageTemplate = "";
                IniFile spjInfo = null;
                IniFile spjMacrosInfo = null;


                // Templates arrive as Unicode bytes in additionalIni; a missing key yields an
                // empty string.
                if(pfp?.additionalIni != null)
                {
                    coverPageTemplate            = pfp.additionalIni.GetBytes("Query", "CoverPageTemplate")?.FromUnicodeBytes("") ?? "";
                    endCoverPageTemplate         = pfp.additionalIni.GetBytes("Query", "EndCoverPageTemplate")?.FromUnicodeBytes("") ?? "";
                    attachmentsPageTemplate      = pfp.additionalIni.GetBytes("Query", "AttachmentsCoverPagePageTemplate")?.FromUnicodeBytes("") ?? "";

                    // The Query and MacrosInfo sections are cloned, then OriginalFilepath is
                    // copied from Query into the MacrosInfo copy.
                    spjInfo = pfp.additionalIni.CloneFiltered("Query");
                    spjMacrosInfo = pfp.additionalIni.CloneFiltered("MacrosInfo");
                    spjMacrosInfo.CopyKeyToSection(pfp.additionalIni, "Query", "MacrosInfo", "OriginalFilepath");
                }



                rc = spj.AddFile(fs.filepath, fs.archive, coverPageTemplate, endCoverPageTemplate, attachmentsPageTemplate, spjInfo, spjMacrosInfo);

                if(rc == RC.Ok)
                {
                    bool allRequiredJobsWasBeCreated = true;
                    var printedFiles = new List<StatisticPrnItem>();
                    var failedFiles = new List<StatisticPrnItem>();

                    // The job is named after the file and printed once. Both settings are put back
                    // as soon as Print returns.
                    string printJobName_old = ps.printJobName;
                    ps.printJobName = LongPath.GetFileNameOnly(fs.filepath);

                    int ppl = ps.printListTimes;
                    ps.printListTimes = 1;
                    rc = spj.Print(printedFiles, failedFiles, ref allRequiredJobsWasBeCreated);
                    ps.printJobName = printJobName_old;
                    ps.printListTimes = ppl;

                    // Only printed files are reported to pfp; failed ones are not passed back.
                    if((rc == RC.Ok) && (pfp != null))
                    {
                        foreach(var pr in printedFiles)
                        {
                            pfp.printedFiles ??= new List<Tuple<string, FileType, int>>();
                            pfp.printedFiles.Add(new Tuple<string, FileType, int>(pr.srcFilepath, pr.srcf, pr.printedPages));
                        }
                    }
                }

            }
            finally
            {
                // The record is closed with the final rc, then spj.Cleanup runs, also when AddFile
                // or Print threw.
                log?.PopEntry(rec?.SetStatusWithData((Logging.ErrorCode)rc));

                spj?.Cleanup();
            }

            return true;
        }



        //-----------------------------
        public override void LoadCommunicatorSetting(IniFile ini, string section, bool iniFileReadenOk)
        {
            // Only delegates to the base implementation.
            base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);
        }

        public void LoadPrintSetting(IniFile ini, string section)
        {
            ps.Load(ini, section);
        }


        public void SavePrintSetting(IniFile ini, string section)
        {
            ps.SaveTo(ini, section, RememberPrinterNameAndSettings);
        }


        protected override void OnFillLoadingSettings(IniFile ini)
        {
            base.OnFillLoadingSettings(ini);

            // Adds the MSG page-break option from ps after the base has filled LoadingSettings.
            ini.SetBool("LoadingSettings", "MSG.PageBreakAfterMessageHeader", ps.msg_pageBreakAfterMessageHeader);
        }

        //-----------------------------
        public override void LoadAdditionalSettings(IniFile ini)
        {
            base.LoadAdditionalSettings(ini);

            // Every key has a default. A missing Interface section leaves remember and restore on,
            // all cover and report flags off, and the default template names in place.
            RememberPrinterNameAndSettings = ini.GetBool("Interface", "RememberPrinterNameAndSettings", true);
            RestorePrinterPropertiesOnExit = ini.GetBool("Interface", "RestorePrinterPropertiesOnExit", true);

            DisablePrintingEmptyPages = ini.GetBool("Interface", "DisablePrintingEmptyPages", false);

            PrintCoverPage              = ini.GetBool("Interface", "PrintCoverPage", false);
            CoverInTheSamePrintJob      = ini.GetBool("Interface", "CoverInTheSamePrintJob", false);

            CoverPageTemplate           = ini.GetString("Interface", "CoverPageTemplate", Def_CoverPageTemplate);

            PrintEndCoverPage           = ini.GetBool("Interface", "PrintEndCoverPage", false);
            EndCoverPageTemplate        = ini.GetString("Interface", "EndCoverPageTemplate", Def_CoverPageTemplate);

            PrintCoverPageBeforeAttachments  = ini.GetBool("Interface", "PrintCoverPageBeforeAttachments", false);
            AttachmentsCoverPagePageTemplate = ini.GetString("Interface", "AttachmentsCoverPagePageTemplate", Def_AttachmentsCoverPagePageTemplate);


            PrintFolderCoverPage        = ini.GetBool("Interface", "PrintFolderCoverPage", false);
            PrintFolderCoverForEmptyFolders = ini.GetBool("Interface", "PrintFolderCoverForEmptyFolders", false);
            // The folder cover default is a literal, not one of the Def_ fields.
            FolderCoverPageTemplate     = ini.GetString("Interface", "FolderCoverPageTemplate", "Cover - folder name");


            PrintReportPage             = ini.GetBool("Interface", "PrintReportPage", false);

            // Reads the service-pages option from Interface; PrintFile later writes it into Query.
            PrintServicePagesOnly.Get(ini, "Interface", "");
        }

        public override void SaveAdditionalSettings(IniFile ini)
        {
            base.SaveAdditionalSettings(ini);

            // Writes the same Interface keys that LoadAdditionalSettings reads, so the settings
            // round-trip.
            ini.SetBool("Interface", "RememberPrinterNameAndSettings", RememberPrinterNameAndSettings);
            ini.SetBool("Interface", "RestorePrinterPropertiesOnExit", RestorePrinterPropertiesOnExit);
            ini.SetBool("Interface", "DisablePrintingEmptyPages", DisablePrintingEmptyPages);

            ini.SetBool("Interface", "PrintCoverPage", PrintCoverPage);
            ini.SetBool("Interface", "PrintEndCoverPage", PrintEndCoverPage);
            ini.SetBool("Interface", "CoverInTheSamePrintJob", CoverInTheSamePrintJob);
            ini.SetBool("Interface", "PrintCoverPageBeforeAttachments", PrintCoverPageBeforeAttachments);

            ini.SetBool("Interface", "PrintFolderCoverPage", PrintFolderCoverPage);
            ini.SetBool("Interface", "PrintFolderCoverForEmptyFolders", PrintFolderCoverForEmptyFolders);

            ini.SetString("Interface", "CoverPageTemplate", CoverPageTemplate);
            ini.SetString("Interface", "EndCoverPageTemplate", EndCoverPageTemplate);
            ini.SetString("Interface", "AttachmentsCoverPagePageTemplate", AttachmentsCoverPagePageTemplate);
            ini.SetString("Interface", "FolderCoverPageTemplate", FolderCoverPageTemplate);
            ini.SetBool("Interface", "PrintReportPage", PrintReportPage);

            PrintServicePagesOnly.Set(ini, "Interface", "");
        }


        //-----------------------------
        // Сохраняем глобальные настройки в секцию "Settings" для передачи плагину
        protected override void OnFillGlobalSettings(IniFile ini)
        {
            // SHX font options for CAD files go into the Settings section after the base has
            // filled it.
            base.OnFillGlobalSettings(ini);

            ini.SetBool("Settings", "TryUseSHXFonts", cad_tryUseSHXFonts);
            ini.SetStringList("Settings", "SHXFontFolders", cad_SHXFontFolders);
        }


        // Получить список поддерживаемых печатающим плагином форматов
        public Dictionary<FileType, List<HelperId>> AvailablePrintFormats {
            // Each of these getters calls FillPrintFormatsList first. It queries the plugin only
            // while the formats cache is empty.
            get {
                FillPrintFormatsList();
                return _availablePrintFormats;
            }
        }

        // Получить список форматов, которые нельзя печатать из-за того, что не установлено необходимое для этого ПО
        public Dictionary<FileType, List<System.Tuple<AppId, AppStatus>>> NeedInstallApps {
            get {
                FillPrintFormatsList();
                return _needInstallApps;
            }
        }

        // Получить список всех программ, которые могут пригодится для конвертации
        public List<AppId> AllPossibleApps {
            get {
                FillPrintFormatsList();
                return _allPossibleApps;
            }
        }


        // Возвращает список поддерживаемых печатающим плагином форматов
        public RC FillPrintFormatsList()
        {
            // The guard checks only _availablePrintFormats. After a failure the cache holds
            // Unknown -> [Unknown], so later calls return Ok without querying again.
            if(!_availablePrintFormats.IsNullOrEmpty())
                return RC.Ok;

            var ini = new IniFile();
            ini.SetString("Query", "Verb", "GetPrintFormats");
            var rc = SendCommand(ini);

            if(rc != RC.Ok)
            {
                log?.Error("FillPrintFormatsList(): rc=" + rc.GetDescription() + "\n\n");
                _availablePrintFormats[FileType.Unknown] = new List<HelperId>() { HelperId.Unknown };
                return rc;
            }

            // Result keys look like F_<type>. For example, F_Pdf is parsed case-insensitively to
            // FileType.Pdf and mapped to its helper list; keys whose suffix does not parse are
            // skipped.
            var fs = ini.GetKeyNames("Result", "F_");
            if(fs.IsNullOrEmpty())
            {
                _availablePrintFormats[FileType.Unknown] = new List<HelperId>() { HelperId.Unknown };
                return RC.InternalError;
            }

            foreach(var s in fs)
            {
                if((s.Length > 2) && Enum.TryParse(s.Substring(2), true, out FileType ftype))
                    _availablePrintFormats[ftype] = ini.GetEnumList<HelperId>("Result", s);
            }

            _allPossibleApps = ini.GetEnumList<AppId>("Result", "AllPossibleApps")?.ToList();
            if(_allPossibleApps != null)
            {
                // For each known application whose status is not CanUsed, every extension in its
                // ;-separated exts list is resolved to a file type. The application and its status
                // are then recorded under that type.
                foreach(var ap in _allPossibleApps)
                {
                    var aii = appInfo.GetAppInfo(ap);
                    if((aii != null) && (aii.status != AppStatus.CanUsed))
                    {
                        foreach(var ext in aii.exts.Split(new char[] { ';' }))
                        {
                            if(fileInfo.GetFileType(ext, out var fileType) == RC.Ok)
                            {
                                if(!_needInstallApps.ContainsKey(fileType))
                                    _needInstallApps.Add(fileType, new List<Tuple<AppId, AppStatus>>());
                                _needInstallApps[fileType].Add(new Tuple<AppId, AppStatus>(ap, aii.status));
                            }
                        }
                    }
                }
            }

            return RC.Ok;
        }



        // Возвращает true, если файл будет печататься (поддерживастя тип файла и установлено необходимое для этого ПО)
        public bool CanPrintFile(string filepath, out FileType fileType, out AppId needApp, out RC rc)
        {
            // The defaults mean unsupported type and no application needed.
            needApp = AppId.Unknown;
            rc = RC.UnsupportedFileType;

            if(GetFileType(filepath, fileInfo, out fileType) == RC.Ok)
            {
                // A supported format wins: a type with an engine is printable even if it also
                // appears in NeedInstallApps.
                if(AvailablePrintFormats.ContainsKey(fileType))
                {
                    rc = RC.Ok;
                    return true;
                }

                if(NeedInstallApps.ContainsKey(fileType))
                {
                    // Only the first application listed for the type is reported. WrongVersion
                    // maps to IncompatibleAppVersion, and any other status maps to
                    // ApplicationIsNotInstalled.
                    foreach(var ap in NeedInstallApps[fileType])
                    {
                        needApp = ap.Item1;
                        rc = (ap.Item2 == AppStatus.WrongVersion) ? RC.IncompatibleAppVersion : RC.ApplicationIsNotInstalled;
                        break;
                    }
                }
            }

            return false;
        }


        // Возвращает true, если файл можно распечатать с помощью Direct Print Helper
        public bool CanPrintViaDirectPrintHelper(string filepath, out FileType srcf)
        {
            // A failed type detection yields false without checking the type list.
            if(fileInfo.GetFileType(filepath, out srcf, false) != RC.Ok)
                return false;

            return CanPrintViaDirectPrintHelper(srcf);
        }

        /// <summary>
        /// Exactly six types qualify: Pdf, Text, Ps, Pcl, Prn and Zpl.
        /// </summary>
        public static bool CanPrintViaDirectPrintHelper(FileType ftype)
        {
            switch(ftype)
            {
                case FileType.Pdf:
                case FileType.Text:
                case FileType.Ps:
                case FileType.Pcl:
                case FileType.Prn:
                case FileType.Zpl:
                    return true;
            }
            return false;
        }


        //-----------------------------
        public bool PrintReportPage { get; set; }
        public bool PrintCoverPage { get; set; }
        public bool PrintEndCoverPage { get; set; }
        public bool PrintFolderCoverPage { get; set; }
        public bool PrintFolderCoverForEmptyFolders { get; set; }
        public bool PrintCoverPageBeforeAttachments { get; set; }
        /// <summary>
        /// When either cover flag is on together with CoverInTheSamePrintJob, PrintFile takes the
        /// single-print-job route.
        /// </summary>
        public bool CoverInTheSamePrintJob { get; set; }


        /// <summary>
        /// Saves the current communicator and print settings to C_Save and P_Save and returns them.
        /// The caller must pass the result to RestoreSettings once the report page is printed.
        /// </summary>
        public IniFile SetSettingsForReportPage()
        {
            var oldSettings = new IniFile();
            SaveCommunicatorSetting(oldSettings, "C_Save");
            SavePrintSetting(oldSettings, "P_Save");

            // Only the printer name, raw devmode and additional paper size are carried over; the
            // tray and duplex mode are set explicitly.
            var newSettings = new IniFile();
            newSettings.CopyKey(oldSettings, "P_Save", nameof(ps.PrinterName));
            newSettings.CopyKey(oldSettings, "P_Save", "PrinterRawDevmode");
            newSettings.CopyKey(oldSettings, "P_Save", "AdditionalPaperSize");

            // AsInDocument means reuse the document tray: with paperSourceForReport set to
            // AsInDocument, paperSourceForDocument is written as SourceTrayID.
            if(ps.paperSourceForReport == SourceTrayId.AsInDocument)
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForDocument);
            else
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForReport);

            // The report page is always printed simplex.
            newSettings.SetInt("P_Save", "DuplexMode", (int)DuplexMode.Simplex);

            // Loading these reduced sections applies the report settings to this Printer and to
            // ps.
            LoadCommunicatorSetting(newSettings, "C_Save", true);
            LoadPrintSetting(newSettings, "P_Save");


            return oldSettings;
        }


        /// <summary>
        /// Same steps as the report variant, but uses paperSourceForCovers and does not set a
        /// duplex mode.
        /// </summary>
        public IniFile SetSettingsForCoverPage()
        {
            var oldSettings = new IniFile();
            SaveCommunicatorSetting(oldSettings, "C_Save");
            SavePrintSetting(oldSettings, "P_Save");

            var newSettings = new IniFile();
            newSettings.CopyKey(oldSettings, "P_Save", nameof(ps.PrinterName));
            newSettings.CopyKey(oldSettings, "P_Save", "PrinterRawDevmode");
            newSettings.CopyKey(oldSettings, "P_Save", "AdditionalPaperSize");

            if(ps.paperSourceForCovers == SourceTrayId.AsInDocument)
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForDocument);
            else
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForCovers);
            
            LoadCommunicatorSetting(newSettings, "C_Save", true);
            LoadPrintSetting(newSettings, "P_Save");


            return oldSettings;
        }


        /// <summary>
        /// Same steps again, with paperSourceForFolderCover choosing the tray; duplex is not set.
        /// </summary>
        public IniFile SetSettingsForFolderCoverPage()
        {
            var oldSettings = new IniFile();
            SaveCommunicatorSetting(oldSettings, "C_Save");
            SavePrintSetting(oldSettings, "P_Save");

            var newSettings = new IniFile();
            newSettings.CopyKey(oldSettings, "P_Save", nameof(ps.PrinterName));
            newSettings.CopyKey(oldSettings, "P_Save", "PrinterRawDevmode");
            newSettings.CopyKey(oldSettings, "P_Save", "AdditionalPaperSize");

            if(ps.paperSourceForFolderCover == SourceTrayId.AsInDocument)
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForDocument);
            else
                newSettings.SetInt("P_Save", "SourceTrayID", (int)ps.paperSourceForFolderCover);

            LoadCommunicatorSetting(newSettings, "C_Save", true);
            LoadPrintSetting(newSettings, "P_Save");


            return oldSettings;
        }


        /// <summary>
        /// Reloads both sections saved by a SetSettingsFor... call, in the same order they were
        /// saved.
        /// </summary>
        public void RestoreSettings(IniFile from)
        {
            LoadCommunicatorSetting(from, "C_Save", true);
            LoadPrintSetting(from, "P_Save");
        }


        public string[] EnumCoverPages()
        {
            try
            {
                // Looks only at the top level of the coverpages folder next to the executing
                // assembly. Names from *.cover files come first, then names from *.htm* files.
                var fs1 = LongDirectory.ListFiles(LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + "\\coverpages", "*.cover", SearchOption.TopDirectoryOnly);
                // Each path is reduced to its file stem with the first letter capitalized.
                for(int i = 0; i < fs1.Length; i++)
                    fs1[i] = LongPath.GetFileStem(fs1[i]).CapitalizeFirst();


                var fs2 = LongDirectory.ListFiles(LongPath.GetParentDirectory(Assembly.GetExecutingAssembly().Location) + "\\coverpages", "*.htm*", SearchOption.TopDirectoryOnly);
                for(int i = 0; i < fs2.Length; i++)
                    fs2[i] = LongPath.GetFileStem(fs2[i]).CapitalizeFirst();

                return fs1.Concat(fs2).ToArray();
            }
            catch { }

            // Any exception while listing returns null rather than an empty array.
            return null;
        }


        /// <summary>
        /// Builds a generated cover's file name from its kind, after stripping leading dots from
        /// ext. For example, name Report, Cover and .pdf give Report.cover.pdf, and FolderCover
        /// gives folder.Report.cover.pdf.
        /// </summary>
        public static string MakeCoverFilename(string name, CoverPageType type, string ext)
        {
            ext = ext.TrimStart(new char[] { '.' });

            string filename;
            switch(type)
            {
                case CoverPageType.Cover:
                case CoverPageType.AttachmentCover:
                    filename = name + ".cover." + ext;
                    break;

                case CoverPageType.EndCover:
                case CoverPageType.AttachmentEndCover:
                    filename = name + ".end-cover." + ext;
                    break;

                // The attachments slip sheet ignores name, so all such files share one name per
                // extension.
                case CoverPageType.AllAttachments:
                    filename = "attachments-slip-sheet." + ext;
                    break;

                case CoverPageType.FolderCover:
                    filename = "folder." + name + ".cover." + ext;
                    break;

                // Any other kind gets an .unknown. infix, e.g. Report.unknown.pdf.
                default:
                    filename = name + ".unknown." + ext;
                    break;
            }

            return filename;
        }
    }
}
