/*
 * Converts one file, and depending on settings its attachments, into a requested output format by
 * running chains of helper codecs through the TaskProcessor. The constructor asks each enabled
 * helper which types it reads and writes and keeps one Codec per usable helper. BuildCodecChain1
 * picks ordered candidate codecs for a source/destination pair, routing through an intermediate
 * PDF, TIFF or RTF step where needed, and BuildCodecChain appends OCR, save and append links.
 * Convert prepares the job ini, runs Convert1 on the main document and hands attachments to
 * ConvertAttachments, which extracts them and runs Convert1 on each one. Convert1 pushes files
 * link by link through a chain, tries each codec of a link until one succeeds, and collects the
 * final outputs. The fields mainDocFilepath and metadataList carry state from Convert and Convert1
 * into the nested Codec, which reads them through tlc.Cfw.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using static CaldaZa.ITaskProc;
using TaskProcessor.Communicator;
using Utils;
using static Utils.Archive;
using OCRLanguage = CaldaZa.ITaskProc.OCRLanguage;

namespace TaskLauncher
{
    public partial class ConvertFileWrapper
    {
        /// <summary>
        /// Shared TLCore singleton; it supplies the logger, console, TaskProcessor implementation,
        /// file type detection and temp folder used throughout this class.
        /// </summary>
        private readonly TLCore tlc = TLCore.Instance;
        private readonly TPLog log;
        private readonly ConsoleBase con;

        /// <summary>
        /// Registry of one Codec per helper that reported a non-empty source list and a non-null
        /// destination list in the constructor. AddCodec, GetConvertHelpers, HasConversion and
        /// GetConversionsForFormat search only this list, so a helper missing here cannot appear in
        /// any chain.
        /// </summary>
        internal List<Codec> codecs = new List<Codec>();
        /// <summary>
        /// Ordered helper IDs per (source, destination) type pair, filled by SetConvertSettings.
        /// BuildCodecChain1 moves the listed helpers to the front of a matching link and drops the
        /// others; a pair with no entry keeps the order the link was built in.
        /// </summary>
        internal Dictionary<Tuple<FileType, FileType>, List<EHelperID>> userPreferences = new Dictionary<Tuple<FileType, FileType>, List<EHelperID>>(); // srcf+dstf=>helpers

        /// <summary>
        /// Compared with OSVersionInfo.Release in BuildCodecChain1 to decide whether Heif sources
        /// may use the GDIImage helper or a chain via TIFF.
        /// </summary>
        private const int MinOSVersionForSystemImaging = 19;

        /// <summary>
        /// Builds the codecs registry by querying every helper ID. A helper that throws or answers
        /// with an error is only reported on the console, so construction always finishes with
        /// whatever helpers answered usefully.
        /// </summary>
        public ConvertFileWrapper()
        {
            log = tlc.log;
            con = tlc.con;

            //  Query Helpers
            String FilesList2Str(List<EFileType> flist)
            {
                // Renders a type list for the warning below: null gives "null", an empty list
                // gives "empty", and a list holding Pdf and Tiff gives "(Pdf,Tiff)".
                if (flist == null) { return "null"; }
                if (flist.Count == 0) { return "empty"; }
                String str = "(";
                foreach (EFileType ft in flist)
                {
                    str += ft.ToString();
                    if (ft != flist.Last()) { str += ","; }
                }
                str += ")";
                return str;
            }

            // One CHelperInfo object is reused for every helper; procedureID is reset at the top
            // of each try because the OCR retry below may have changed it for the previous helper.
            CHelperInfo hi_1 = new CHelperInfo();

            hi_1.procedureID = EProcID.ConvertFile;
            foreach (EHelperID hid in Enum.GetValues(typeof(EHelperID)))
            {
                // Unknown is skipped because it is the enum's placeholder value, and helpers in
                // tlc.disabledHelpers are skipped so no chain can ever pick them.
                if (hid == EHelperID.Unknown || tlc.disabledHelpers.Contains(hid))
                { continue; }

                RC rcRes = RC.BadData;
                try
                {
                    hi_1.procedureID = EProcID.ConvertFile;
                    rcRes = tlc.tpImpl.GetHelperInfo(hid, ref hi_1);
                    if (rcRes == RC.UndefinedAction || rcRes == RC.InvalidOperation) // the OCR helper's answer for another procedure
                    {
                        // Asking again with EProcID.OCR lets a helper that only serves OCR
                        // register a codec too; its srcFilesList and dstFilesList are read below
                        // exactly as for a converter.
                        hi_1.procedureID = EProcID.OCR;
                        rcRes = tlc.tpImpl.GetHelperInfo(hid, ref hi_1);
                    }
                }
                catch (Exception ex)
                {
                    // An exception from one helper is reported and that helper is skipped; the
                    // remaining helper IDs are still queried.
                    con.Error(String.Format("Helper {0} failed; {1}\n", hid, ex.Message));
                    continue;
                }

                if (rcRes == RC.Ok)
                {
                    // A helper that answered Ok is usable only with at least one source type and a
                    // non-null destination list; otherwise a warning shows both lists and no codec
                    // is added.
                    if (!hi_1.srcFilesList.IsNullOrEmpty() && hi_1.dstFilesList != null)
                    {
                        codecs.Add(new Codec(hi_1.srcFilesList, hi_1.dstFilesList, hid));
                    }
                    else
                    {
                        con.Warning(String.Format("Helper \"{0}\": src={1}, dst={2}\n", hid, FilesList2Str(hi_1.srcFilesList), FilesList2Str(hi_1.dstFilesList)));
                    }
                }
                else
                {
                    con.Warning(String.Format("Helper \"{0}\": rc={1}\n", hid, rcRes.GetDescription()));
                }
            }
        }

        /// <summary>
        /// Extracts the attachments of filepath, including nested archive content, into a new temp
        /// folder and runs Convert1 on each one, adding outputs to commonOutFilesList. In Combine
        /// modes each attachment is merged into combineFile, the main document's first output.
        /// Returns Ok without converting when extraction reports ArchiveFileError or yields
        /// nothing. p_extractedFiles is set only when the loop completes, and the temp folder is
        /// removed on every path, including the early returns.
        /// </summary>
        public RC ConvertAttachments(IniFile ini,
            string filepath, string combineFile, FileType srcf, TreatAttachments ta, int attCount,
            List<string> commonOutFilesList, ref string errorDetails, out List<Entry> p_extractedFiles)
        {
            log.Info(String.Format("Found {0} attachment(s), Action=\"{1}\". Try to convert:\n", attCount, ta));
            p_extractedFiles = null;

            // True only when the job asks to overwrite existing output; used below to let the
            // first attachment overwrite in ConvertOnlyAttachments mode.
            bool existingFileActions = ini.GetInt("Query", "ExistingFileActions", 0) == (int)ExistingFileActions.Overwrite;
            // Output type comes from Query.OutFormat, Unknown when unreadable; section names the
            // per-format settings, for example OutFormat_Pdf.
            FileType dstf = Func.GetFileType(ini, "Query", "OutFormat", this.tlc.fileInfo, 0, FileType.Unknown);
            String section = "OutFormat_" + dstf.ToString();
            // extraCondition marks runs where several results go into one file: PDF or TIFF output
            // whose OutFormat section asks for Append (default 2 when the key is absent), or
            // either Combine mode. Example: Tiff output with MultipageType set to Append gives
            // true even when attachments are treated as Separate.
            bool extraCondition = false;
            if (dstf == FileType.Pdf || dstf == FileType.Tiff)
            {
                extraCondition = ini.GetInt(section, "MultipageType", 2) == (int)EMultipageMode.Append;
            }

            if (ta == TreatAttachments.Combine || ta == TreatAttachments.Combine_BeforeMainDocument)
            {
                extraCondition = true;
            }

            // Get attachments (directly) into folder
            string folder = FSExtensions.GetUniqueFolderName(tlc.tempFolderPath, "att", true);

            // rc is what the finally block and the final return see; paths that return early
            // inside try still pass through finally.
            RC rc = RC.Ok;
            try
            {
                // A new ini carries only the extraction keys, so the job's conversion settings do
                // not reach ExtractContent; nested archives and attachments are both unpacked
                // here.
                IniFile iniExtr = new IniFile();
                iniExtr.SetString("Query", "Filepath", filepath);
                iniExtr.SetString("Query", "OutFolder", folder);
                iniExtr.CopyKey(ini, "Query", "ExtractIncludeMask");
                iniExtr.CopyKey(ini, "Query", "ExtractExcludeMask");
                iniExtr.CopyKey(ini, "Query", "SrcPwd");
                iniExtr.CopyKey(ini, "Query", "SortAttachments");
                iniExtr.CopyKey(ini, "Query", "PutMainDocFilenameBeforeItsAttachmentsInList");
                iniExtr.SetBool("Query", "ExtractNestedArchives", true);
                iniExtr.SetBool("Query", "ExtractAttachments", true);

                List<Entry> extractedFiles;
                rc = tlc.ExtractContent(iniExtr, out extractedFiles);
                // ArchiveFileError is not passed on: the method reports Ok with nothing converted,
                // so the main document's result stays in place.
                if (rc == RC.ArchiveFileError)
                {
                    return (RC.Ok);
                }

                if (rc != RC.Ok)
                {
                    return (rc);
                }

                if (extractedFiles.IsNullOrEmpty())
                {
                    // Nothing extracted from the attachments
                    return (RC.Ok);
                }

                UnknownAttachmentAction uaa = (UnknownAttachmentAction)ini.GetInt("Query", "UnknownAttachmentAction", 0); // 0='Ignore', 1='Replace with placeholders', 2='Try to process'
                // For TryToProcess no filtering is done, so unknown attachments reach
                // Convert1 and are tried there.
                if (uaa != UnknownAttachmentAction.TryToProcess)
                {
                    // f collects what will be converted: convertible attachments, possibly
                    // renamed, and placeholder PDFs; anything else is left out with a warning.
                    List<Entry> f = new List<Entry>();
                    // Processing Unknown file types
                    foreach (Entry e in extractedFiles)
                    {
                        String noExtFmtStr;
                        // tlc.CanConvert decides from the path and dstf; a non-empty noExtFmtStr
                        // is an extension to add, so the file is renamed on disk and the entry's
                        // path updated. A failed rename aborts the whole attachment run with
                        // FileIOError.
                        if (tlc.CanConvert(e.path, dstf, out noExtFmtStr))
                        {
                            if (String.IsNullOrEmpty(noExtFmtStr) == false)
                            {
                                // The file has no known extension, add the detected one
                                String addExt = e.path + "." + noExtFmtStr;
                                if (!(FSExtensions.RenameFileLogged(e.path, addExt, Logging.RenameCollisionMode.Overwrite, log)))
                                {
                                    return RC.FileIOError;
                                }
                                e.path = addExt;
                            }
                            f.Add(e);
                            continue;
                        }

                        // Unconvertible attachment with placeholders requested; when
                        // PlaceholderPath is empty nothing is added and only the warning below is
                        // logged.
                        if (uaa == UnknownAttachmentAction.ReplaceWithPlaceholder)
                        {
                            String placeholder_filepath = ini.GetString("Query", "PlaceholderPath", "");
                            if (!String.IsNullOrEmpty(placeholder_filepath))
                            {
                                // A leading '*' marks an explicit path, used as given after the
                                // star. Otherwise the value is a name under AttachmentPlaceholders
                                // beside the executing assembly; for example "Default" becomes
                                // <assembly folder>\AttachmentPlaceholders\Default.placeholder.
                                if (placeholder_filepath.StartsWith("*"))
                                {
                                    placeholder_filepath = placeholder_filepath.Substring(1);
                                }
                                else
                                {
                                    placeholder_filepath = LongPath.GetParentDirectory(System.Reflection.Assembly.GetExecutingAssembly().Location) +
                                        "\\AttachmentPlaceholders\\" + placeholder_filepath + ".placeholder";
                                }

                                String placeholderPdfFilepath;
                                // The placeholder PDF is written into the attachment's own folder
                                // inside the extraction folder, so it is converted in the loop
                                // below and removed with that folder; any failure ends the run
                                // with that rc.
                                rc = CreatePlaceholderThatReplacesAttachment(e.path, placeholder_filepath, out placeholderPdfFilepath, ref errorDetails);
                                if (rc == RC.Ok)
                                {
                                    f.Add(new Entry() { path = placeholderPdfFilepath });
                                }
                                else
                                {
                                    return rc;
                                }
                            }

                            log.Warning("\"" + e.path.ToTempVariablePath() + "\" unknown file format attachment will be replaced with placeholder");
                        }
                        else
                        {
                            log.Warning("\"" + e.path.ToTempVariablePath() + "\" was ignored as unknown file format");
                        }
                    }

                    // When no attachment survived filtering nothing is converted; rc is Ok at this
                    // point because every failing path above has already returned.
                    if (f.IsEmpty()) { return rc; }
                    extractedFiles = f;
                }

                // Next convert attachements
                int attBasePagesCount = -1;
                // For Combine_BeforeMainDocument the page count of combineFile is taken once,
                // before any attachment is added, and serves as the base for insert positions; -1
                // means the count was not available.
                if (ta == TreatAttachments.Combine_BeforeMainDocument)
                {
                    attBasePagesCount = tlc.Fiwr.FastGetPagesCount(combineFile);
                }

                // attNo numbers attachments from 1 and reaches output name macros as
                // MacrosInfo.AttNo.
                int attNo = 1;
                foreach (Entry fi in extractedFiles)
                {
                    // Each attachment gets its own ini from CloneFiltered; every key set below is
                    // written to that copy, with Filepath pointing at the extracted file.
                    IniFile iniConvert = ini.CloneFiltered();
                    iniConvert.SetString("Query", "Filepath", fi.path);
                    if (extraCondition)
                    {
                        // We combine multiple convert results in single file
                        // We also reuse combineFile over and over adding pages to it
                        // That is why we have to disable the original file action setting
                        iniConvert.SetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);
                    }

                    // Combine modes force Append in the OutFormat section and name combineFile,
                    // file name only, as the target; PrepareIniForConvert then copies these
                    // section keys into Query where the codecs read them.
                    if (ta == TreatAttachments.Combine || ta == TreatAttachments.Combine_BeforeMainDocument)
                    {
                        iniConvert.SetInt(section, "MultipageType", (int)EMultipageMode.Append);
                        iniConvert.SetString(section, "CombineFile", LongPath.GetFileNameOnly(combineFile));
                        // Before-main-document mode inserts pages instead of appending. The first
                        // attachment goes to position 0 and each later one after the attachment
                        // pages already inserted. Example: the main output has 10 pages, so
                        // attBasePagesCount is 10; after a 3-page first attachment the file has 13
                        // pages and the second attachment gets InsertTo 13 - 10 = 3. If either
                        // count is -1, InsertTo stays 0.
                        if (ta == TreatAttachments.Combine_BeforeMainDocument)
                        {
                            iniConvert.SetInt(section, "InsertTo", 0);
                            // Compared by reference with the first entry of the list.
                            if (fi != extractedFiles.First())
                            {
                                if (attBasePagesCount != -1)
                                {
                                    int l = tlc.Fiwr.FastGetPagesCount(combineFile);
                                    if (l != -1)
                                    {
                                        iniConvert.SetInt(section, "InsertTo", l - attBasePagesCount);
                                    }
                                }
                            }
                        }

                        PrepareIniForConvert(iniConvert);
                    }

                    // ConvertOnlyAttachments has no main output to combine with, so with overwrite
                    // requested and multi-result output only the first attachment's ini gets
                    // Overwrite; later attachments keep the CreateNewFile set above.
                    bool overwriteFirst = attNo == 1 && existingFileActions == true && extraCondition == true && ta == TreatAttachments.ConvertOnlyAttachments;
                    if (overwriteFirst)
                    {
                        iniConvert.SetInt("Query", "ExistingFileActions", (int)ExistingFileActions.Overwrite);
                    }
                    iniConvert.SetInt("MacrosInfo", "AttNo", attNo++);

                    List<String> outFilesList = new List<String>();
                    // Each attachment runs the full Convert1 pipeline with its own ini; the first
                    // failing attachment ends the loop and its rc is returned, with earlier
                    // outputs left in commonOutFilesList.
                    rc = this.Convert1(iniConvert, fi.path, ref errorDetails, outFilesList);

                    if (rc != RC.Ok)
                    {
                        return rc;
                    }

                    if (overwriteFirst)
                    {
                        iniConvert.SetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);
                    }

                    commonOutFilesList.AddRange(outFilesList);
                }

                // When attachments go into one file, successive Convert1 calls can report the same
                // path again; Distinct removes repeats keeping first-seen order, and the caller's
                // list object is refilled in place.
                List<String> commonOutFilesListDist = commonOutFilesList.Distinct().ToList();
                commonOutFilesList.Clear();
                commonOutFilesList.AddRange(commonOutFilesListDist);

                p_extractedFiles = extractedFiles;
            }
            catch (Exception ex)
            {
                // The failure is logged and reported to the caller
                log.Error(ex.ToString());
                // The exception text is added to errorDetails for the caller and rc becomes
                // InternalError.
                errorDetails += "\n" + ex.Message;
                rc = RC.InternalError;
            }
            finally
            {
                // Runs after the early returns in try as well, so the extraction folder and
                // everything written into it, such as placeholder PDFs, is removed.
                if (String.IsNullOrEmpty(folder) == false)
                {
                    log.Trace("TL.Delete temp folder: \"" + FSExtensions.ToTempVariablePath(folder) + "\"");
                    FSExtensions.TryDeleteDirectory(folder);
                }
            }

            return (rc);
        }

        /// <summary>
        /// Extracts all top-level attachments and contained files of filepath into outFolder
        /// without unpacking nested archives; Codec.Fill_FormatSaveSettings uses it to reattach a
        /// non-PDF main document's attachments to its PDF output. Types that cannot hold
        /// attachments return Ok with extractedFiles null. ArchiveFileError becomes Ok, and an
        /// exception is only logged before the rc reached so far is returned, so callers check the
        /// list for null or empty.
        /// </summary>
        internal RC ExtractAllTopContentToFolder(IniFile ini, String filepath, FileType srcf, String outFolder,
            out List<Entry> extractedFiles)
        {
            extractedFiles = null;
            if (!FilesInfo.CanHasAttachments(srcf)) { return RC.Ok; }

            // GET ALL ATTACHMENTS AND CONTAINED FILES
            RC rc = RC.Ok;
            try
            {
                IniFile iniExtr = new IniFile();
                iniExtr.SetString("Query", "Filepath", filepath);
                iniExtr.SetString("Query", "OutFolder", outFolder);

                // The include mask *.* takes every contained file, whatever include and exclude
                // masks the job has.
                iniExtr.SetString("Query", "ExtractIncludeMask", "*.*");
                iniExtr.CopyKey(ini, "Query", "SrcPwd");
                iniExtr.CopyKey(ini, "Query", "SortAttachments");
                iniExtr.CopyKey(ini, "Query", "PutMainDocFilenameBeforeItsAttachmentsInList");

                iniExtr.SetBool("Query", "ExtractNestedArchives", false);
                iniExtr.SetBool("Query", "ExtractAttachments", true);

                rc = this.tlc.ExtractContent(iniExtr, out extractedFiles);
                if (rc == RC.ArchiveFileError)
                {
                    return (RC.Ok);
                }
            }
            catch (Exception e)
            {
                log.Error(e.ToString());
            }

            return rc;
        }

        /// <summary>
        /// Rearranges the job ini before chain building: rebuilds FileReducingSettings, moves the
        /// output password into it, brings per-format keys from the OutFormat section into Query,
        /// and for multipage outputs moves a non-default page range and multipage mode into it. A
        /// non-empty FileReducingSettings later makes BuildCodecChain add a closing save link with
        /// applyEditOpers set, and only that link applies those values.
        /// </summary>
        private void PrepareIniForConvert(IniFile ini)
        {
            // The section is rebuilt on every call, including the second pass ConvertAttachments
            // makes over each cloned attachment ini.
            ini.RemoveSection(sn_FileReducingSettings);

            string dp = ini.GetString("Query", "DstPwd", "");
            // The output password leaves Query and is kept only in FileReducingSettings, where
            // Fill_FormatSaveSettings hands it to the applyEditOpers save step; it is also
            // appended to SrcPwd, which Fill_Convert and Fill_OCR load into saPassword for every
            // step.
            if (!dp.IsNullOrEmpty())
            {
                ini.SetString(sn_FileReducingSettings, "DstPwd", dp);
                ini.RemoveKey("Query", "DstPwd");
                ini.AppendStringList("Query", "SrcPwd", new List<string>(1) { dp });
            }

            FileType dstf = Func.GetFileType(ini, "Query", "OutFormat", this.tlc.fileInfo, 0, FileType.Unknown);
            String dstFileExtSection = "OutFormat_" + dstf.ToString();
            // Copies the per-format keys set in the OutFormat section, for instance by
            // ConvertAttachments, into Query, where BuildCodecChain and Fill_FormatSaveSettings
            // read them. Example: a Pdf job takes its Ocr, MultipageType, SplitStep, CombineFile
            // and InsertTo from OutFormat_Pdf.
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "Ocr");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "MultipageType");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "SplitMode");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "SplitStep");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "BookmarkForSplit");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "InsertTo");
            ini.CopyKeyToSection(ini, dstFileExtSection, "Query", "CombineFile");

            // Multipage target formats get page range and multipage mode from the file reducing settings
            if (FilesInfo.CanBeMultipage(dstf))
            {
                // A range other than "all" is taken out of Query, so conversion steps keep all
                // pages and only the closing save step cuts them; "all" stays in Query and needs
                // no extra step.
                string pageRange = ini.GetString("Query", "PageRange", "all");
                if (pageRange != "all")
                {
                    ini.SetString(sn_FileReducingSettings, "PageRange", pageRange);
                    ini.RemoveKey("Query", "PageRange");
                }
                // MultipageType defaults to 2 when absent; any mode other than AsIs is moved the
                // same way so only the closing save step applies it.
                EMultipageMode dstf_mmt = (EMultipageMode)ini.GetInt("Query", "MultipageType", 2);
                if (dstf_mmt != EMultipageMode.AsIs)
                {
                    ini.SetInt(sn_FileReducingSettings, "MultipageType", (int)dstf_mmt);
                    ini.RemoveKey("Query", "MultipageType");
                }
            }
        }

        /// <summary>
        /// Runs one job: prepares the ini, converts the main document unless only attachments are
        /// wanted, then converts attachments according to ConvertAttachments (default 1). Outputs
        /// collect in commonOutFilesList. On failure with KeepOutputFilesOnAnyError set to false,
        /// every output collected so far is deleted and the list cleared.
        /// </summary>
        public RC Convert(IniFile ini, String filepath, ref string errorDetails, List<String> commonOutFilesList, out List<Entry> extractedFiles)
        {
            extractedFiles = null;
            RC rc = RC.BadData;
            try
            {
                PrepareIniForConvert(ini);

                // Kept for ConsiderAttachmentsWhenSaving, Convert1's container-name macro and
                // Codec.Fill_FormatSaveSettings; it stays the main document's path while its
                // attachments are converted.
                mainDocFilepath = filepath;

                TreatAttachments ta = (TreatAttachments)ini.GetInt("Query", "ConvertAttachments", 1);
                FileType dstf = Func.GetFileType(ini, "Query", "OutFormat", this.tlc.fileInfo, 0, FileType.Unknown);

                string combineFile = "";
                // Without a main conversion the combine target is derived from the source: its
                // stem, a dot and the enum name of dstf, so a Pdf job gives a name ending in
                // ".Pdf".
                if (ta == TreatAttachments.ConvertOnlyAttachments)
                {
                    combineFile = LongPath.GetFileStem(filepath) + "." + dstf.ToString();
                    rc = RC.Ok;
                }
                else
                {
                    // ThisIsMainDocument is set only around the main Convert1 call, so the PDF
                    // attachment handling in ConsiderAttachmentsWhenSaving and
                    // Fill_FormatSaveSettings applies to the main document and not to attachments.
                    ini.SetBool("Query", "ThisIsMainDocument", true);
                    rc = Convert1(ini, filepath, ref errorDetails, commonOutFilesList);
                    ini.RemoveKey("Query", "ThisIsMainDocument");
                    if (rc != RC.Ok) { return rc; }

                    // The main document's first output becomes the file that Combine modes merge
                    // attachments into.
                    combineFile = commonOutFilesList[0];
                }

                // Allow converting main content of a file and ignoring its attachments
                if (ta == TreatAttachments.Ignore)
                {
                    return (RC.Ok);
                }

                // Attachments can be put inside one output file only for a single multipage output
                if (ta == TreatAttachments.Combine || ta == TreatAttachments.Combine_BeforeMainDocument)
                {
                    // Combining needs a single PDF or TIFF output; if the main document produced
                    // several files or the output is another type, attachments fall back to
                    // Separate. Example: a DocX job with Combine is treated as Separate.
                    if (commonOutFilesList.Count > 1 || (dstf != FileType.Pdf && dstf != FileType.Tiff))
                    {
                        ta = TreatAttachments.Separate;
                    }
                }

                FileType srcf;
                // The source type is looked up with bySignature set to false before deciding
                // whether attachments are possible.
                tlc.fileInfo.GetFileType(filepath, out srcf, bySignature: false);

                int attCount = 0;
                if (FilesInfo.CanHasAttachments(srcf))
                {
                    // Attachments are converted only when the source type can hold them and the
                    // count is positive; otherwise rc keeps the main conversion's Ok.
                    attCount = tlc.Fiwr.GetAttachmentsCount(filepath, ini);
                    if (attCount > 0)
                    {
                        rc = ConvertAttachments(ini, filepath, combineFile, srcf, ta, attCount, commonOutFilesList, ref errorDetails, out extractedFiles);
                    }
                }

                // KeepOriginalDateTime is read first as a switch and then as a date; when a date
                // is present every output file in the list gets it as its last-write time.
                if (rc == RC.Ok && ini.GetBool("Query", "KeepOriginalDateTime", false))
                {
                    DateTime? dateTime = ini.GetNullableDateTime("Query", "KeepOriginalDateTime", null, 1);
                    if (dateTime.HasValue)
                    {
                        foreach (string filePath in commonOutFilesList)
                        {
                            LongFile.TrySetLastWriteTime(filePath, dateTime.Value);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error(ex.ToString() + "\n");
                errorDetails += "\n" + ex.Message;
                rc = RC.InternalError;
            }
            finally
            {
                // Output removal happens only when the job sets KeepOutputFilesOnAnyError to
                // false; it also removes the main document's outputs when an attachment failed.
                if (rc != RC.Ok && !ini.GetBool("Query", "KeepOutputFilesOnAnyError", true)
                    && !commonOutFilesList.IsEmpty())
                {
                    commonOutFilesList.ForEach(f => FSExtensions.TryDeleteFile(f));
                    commonOutFilesList.Clear();
                    log.Warning("All output files removed");
                }
            }

            return rc;
        }

        /// <summary>
        /// Converts one file, main document or attachment: detects source and destination types,
        /// optionally keeps metadata, optionally drops blank pages, builds the chains, runs them
        /// and on success appends the final files to commonOutFilesList. Temp folders of every
        /// codec that ran are freed before returning.
        /// </summary>
        public RC Convert1(IniFile ini, String filepath, ref string errorDetails, List<String> commonOutFilesList)
        {
            RC rc;

            FileType srcf;
            // A source type that cannot be detected ends the conversion with that rc.
            rc = tlc.fileInfo.GetFileType(filepath, out srcf, bySignature: false);
            if (rc != RC.Ok)
            {
                return rc;
            }

            FileType dstf = Func.GetFileType(ini, "Query", "OutFormat", this.tlc.fileInfo, 0, FileType.Unknown);
            // A dstf whose integer value is -1 is rejected as BadData before any work.
            if ((int)dstf == -1)
            {
                return (RC.BadData);
            }

            //  Metadata/prop saving
            metadataList = null;

            // SaveMetadata holds integer metadata types; when the key is missing ?. gives null, so
            // only the ICC switch can start metadata reading.
            List<MetadataType> metadataTypesList = ini.GetIntList("Query", "SaveMetadata")?.Cast<MetadataType>().ToList();
            bool saveIcc = ini.GetBool("Query", "SaveIccProfile", false);

            if (!metadataTypesList.IsNullOrEmpty() || saveIcc)
            {
                // Metadata is read only when both formats can carry it, and each unwanted kind is
                // then removed. With metadataTypesList null every ?.Contains check is not true, so
                // Exif, Iptc and Xmp are all dropped and only ICC may remain.
                if (FilesInfo.CanHasMetadata(srcf) && FilesInfo.CanHasMetadata(dstf))
                {
                    List<FileMetadataBase> props;
                    rc = this.tlc.GetFileMetadata(ini, out props, ref errorDetails);
                    if (rc == RC.Ok)
                    {
                        if (!props.IsNullOrEmpty())
                        {
                            if (metadataTypesList?.Contains(MetadataType.Exif) != true)
                            {
                                FileMetadataBase m;
                                // Find and Remove take out only the first entry of that metadata
                                // class.
                                if ((m = props.Find(x => x is FileMetadataExif)) != null)
                                {
                                    props.Remove(m); // Exif not required
                                }
                            }

                            if (metadataTypesList?.Contains(MetadataType.Iptc) != true)
                            {
                                FileMetadataBase m;
                                if ((m = props.Find(x => x is FileMetadataIptc)) != null)
                                {
                                    props.Remove(m); // Iptc not required
                                }
                            }

                            if (metadataTypesList?.Contains(MetadataType.Xmp) != true)
                            {
                                FileMetadataBase m;
                                if ((m = props.Find(x => x is FileMetadataXmp)) != null)
                                {
                                    props.Remove(m); // Xmp not required
                                }
                            }

                            if (saveIcc == false)
                            {
                                FileMetadataBase m;
                                if ((m = props.Find(x => x is FileMetadataIcc)) != null)
                                {
                                    props.Remove(m); // Icc not required
                                }
                            }

                            // metadataList stays null unless something is left to save;
                            // Fill_FormatSaveSettings copies it into each step's save settings
                            // through tlc.Cfw.
                            if (!props.IsNullOrEmpty())
                            {
                                metadataList = props;
                            }
                        }
                    }
                }
            }

            //  Data cleanup
            if (ini.GetBool("Query", "RemoveBlankPages", false) && FilesInfo.CanBeMultipage(srcf))
            {
                string pageRange, page_range;
                // A page range already moved into FileReducingSettings by PrepareIniForConvert
                // wins over one still in Query, so blank-page detection looks only at pages that
                // will be kept.
                if (ini.HasValue(sn_FileReducingSettings, "PageRange"))
                {
                    page_range = ini.GetString(sn_FileReducingSettings, "PageRange", "all");
                }
                else
                {
                    page_range = ini.GetString("Query", "PageRange", "all");
                }

                // Defaults 0.5 and 4 apply when the FileInfo section lacks the thresholds.
                decimal threshold_pixels = ini.GetDecimal("FileInfo", "EmptyPage_PixelThreshold", 0.5M);
                decimal threshold_channel = ini.GetDecimal("FileInfo", "EmptyPage_ChannelThreshold", 4);
                // GetNotEmptyPages turns the chosen range into a range of non-blank pages. On
                // success a real range goes into FileReducingSettings, which also makes
                // BuildCodecChain add the save step that cuts pages; an empty or "all" result
                // changes nothing; a failure stops the conversion with that rc.
                rc = tlc.Fiwr.GetNotEmptyPages(filepath, page_range, threshold_channel, threshold_pixels, null, out pageRange, out _);
                if (rc == RC.Ok)
                {
                    if (!pageRange.IsNullOrEmpty() && pageRange != "all")
                    {
                        ini.SetString(sn_FileReducingSettings, "PageRange", pageRange);
                        ini.RemoveKey("Query", "PageRange");
                    }
                }
                else
                {
                    log.Error("GetNotEmptyPages() failed");
                    return rc;
                }
            }

            //  Enum codechain
            List<List<List<Codec>>> chainList = new List<List<List<Codec>>>();

            // chainList holds alternative chains; each chain is a sequence of links and each link
            // a list of interchangeable codecs tried in order. Example: Msg to DocX gives one
            // chain with two links, Rebex for Msg->Rtf, then AsposeWords for Rtf->DocX, when both
            // helpers registered those conversions.
            rc = BuildCodecChain(ini, chainList, srcf, dstf);
            if (rc != RC.Ok)
            {
                return rc;
            }

            //  Codec chaining
            List<Codec> tempFolders = new List<Codec>();
            // currFiles carries each link's outputs into the next link and, after the loops, holds
            // the final files.
            List<CFileData> currFiles = null;
            // Starts as Error so a run that never reaches a codec does not count as success.
            rc = RC.Error;
            try
            {
                // m1 names intermediate files with a fixed template, ignoring the user's
                // OutFileNameTemplate; OriginalFilepath, when set, replaces the source path its
                // macros use.
                MacrosWrapper m1 = new MacrosWrapper()
                {
                    srcFilepath = filepath,
                    outFileNameTemplate = "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}",
                };

                if (ini.HasValue("Query", "OriginalFilepath"))
                {
                    m1.srcFilepath = ini.GetString("Query", "OriginalFilepath", "");
                }

                // m2 is the naming context of the last step: the user's template, the main
                // document's stem as container name, and the ListItemNo and AttNo counters, -1
                // when absent.
                MacrosWrapper m2 = new MacrosWrapper()
                {
                    srcFilepath = filepath,
                    containerName = LongPath.GetFileStem(mainDocFilepath),
                    outFileNameTemplate = ini.GetString("Query", "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}"),
                    listItemNo = ini.GetInt("MacrosInfo", "ListItemNo", -1),
                    attNo = ini.GetInt("MacrosInfo", "AttNo", -1),
                };

                // When the first kept metadata entry is MSG metadata, its sender, recipient,
                // subject and delivery time are copied into m2 so output names can use them; other
                // keys are ignored.
                if (!metadataList.IsNullOrEmpty())
                {
                    var mm = metadataList[0] as FileMetadataMSG;
                    if (mm != null && !mm.info.IsNullOrEmpty())
                    {
                        foreach (KeyValuePair<string, string> kvp in mm.info)
                        {
                            switch (kvp.Key)
                            {
                                case "MSG.MessageDeliveryTime": m2.msgDeliveryTime = kvp.Value; break;
                                case "MSG.FromAddress": m2.msgFromAddress = kvp.Value; break;
                                case "MSG.FromName": m2.msgFromName = kvp.Value; break;
                                case "MSG.ToAddress": m2.msgToAddress = kvp.Value; break;
                                case "MSG.ToName": m2.msgToName = kvp.Value; break;
                                case "MSG.Subject": m2.msgSubject = kvp.Value; break;
                            }
                        }
                    }
                }

                // mw_ExtraInfo keeps the naming contexts of files produced by a step that split
                // one input into several, so the last step can name each output after its own page
                // or worksheet.
                List<MacrosWrapper> mw_ExtraInfo = new List<MacrosWrapper>();
                // failed is set when no codec of a link handled some file; it ends both the link
                // loop and the chain loop.
                bool failed = false;
                foreach (List<List<Codec>> chains in chainList)
                {
                    foreach (List<Codec> codecChain in chains)
                    {
                        // Links are compared by reference, so the first and last links are
                        // identified by position in the chain.
                        Boolean lastStepInChain = codecChain == chains.Last();
                        List<CFileData> prevFiles;
                        // The first link starts from the source file; every later link consumes
                        // the previous link's outputs.
                        if (codecChain != chains.First())
                        {
                            prevFiles = currFiles;
                        }
                        else
                        {
                            prevFiles = new List<CFileData>();
                            prevFiles.Add(new CFileData() { m_sFileName = filepath });
                        }

                        currFiles = new List<CFileData>();
                        int extraInfoInd = -1;
                        // Each input file of the link is processed on its own; extraInfoInd is its
                        // index, used to pick its saved naming context.
                        foreach (CFileData fd in prevFiles)
                        {
                            extraInfoInd++;
                            // Prepare codec
                            if (lastStepInChain)
                            {
                                // Last-step files get a copy of m2. When the number of inputs
                                // matches the saved contexts, the index restores that file's own
                                // source path and page numbers. Example: a 3-page split gives 3
                                // files and 3 contexts, so file 2 is named with context 2's page
                                // data.
                                fd.m_MacrosWrapper = m2.Clone();

                                // Restore extra info if exists
                                if (prevFiles.Count == mw_ExtraInfo.Count)
                                {
                                    fd.m_MacrosWrapper.srcFilepath = mw_ExtraInfo[extraInfoInd].srcFilepath;
                                    fd.m_MacrosWrapper.srcFilePage = mw_ExtraInfo[extraInfoInd].srcFilePage;
                                    fd.m_MacrosWrapper.srcFilePages = mw_ExtraInfo[extraInfoInd].srcFilePages;
                                }
                            }
                            else
                            {
                                // Intermediate files get a copy of m1, so temporary names follow
                                // the fixed template.
                                fd.m_MacrosWrapper = m1.Clone();
                            }

                            // Try the codecs of this chain link until one succeeds
                            for (int index = 0; index < codecChain.Count; index++)
                            {
                                Codec codec = codecChain[index];

                                // Fill_DE builds the exchange object for this codec's procedure
                                // from the file and the job ini; on failure the next codec of the
                                // link is tried.
                                rc = codec.Fill_DE(fd, ini, lastStepInChain);
                                if (rc != RC.Ok)
                                {
                                    con.Error("Fill_DE error: " + rc.GetDescription() + "\n");
                                    continue;
                                }

                                // The last step writes to the job's OutFolder; earlier steps get a
                                // unique temp folder that lives until FreeResources in the finally
                                // block, because the next link reads its inputs from there.
                                rc = codec.SetOutput(tlc.tempFolderPath, ini.GetString("Query", "OutFolder", ""), lastStepInChain);
                                if (rc != RC.Ok)
                                {
                                    con.Error("SetOutput error: " + rc.GetDescription());
                                    continue;
                                }

                                // Log before conversion
                                if (!String.IsNullOrEmpty(codec.convertDescription))
                                {
                                    log.Info(string.Format("Start {0}: Helper: {1}, {2}", codec.procId, codec.helperId, codec.convertDescription));
                                }
                                else
                                {
                                    log.Info(string.Format("Start {0}: Helper={1}", codec.procId, codec.helperId));
                                }

                                // Console callback setup and cleanup surround only the helper
                                // call; the helper log is cleared first so lines appended
                                // afterwards belong to this call alone.
                                this.tlc.SetupConsoleCallback();
                                log.ClearTPHelperLog();

                                // Convert
                                rc = codec.ProcessFile(currFiles);
                                // Every codec that ran is remembered, successful or not, so its
                                // temp folders are freed in finally.
                                tempFolders.Add(codec); // temp folder must be deleted

                                this.tlc.CleanupConsoleCallback();

                                // Log conversion success
                                if (rc == RC.Ok)
                                {
                                    log.TryAppendFromTPHelperLog_IfVerbose(rc, false);

                                    // Log brief info
                                    if (codec.helperId == EHelperID.Unknown)
                                    {
                                        log.Info(string.Format("{0}: Ok", codec.procId));
                                    }
                                    else
                                    {
                                        log.Info(string.Format("{0}: Helper={1} Ok", codec.procId, codec.helperId));
                                    }

                                    // More outputs than inputs means the step split its input; the
                                    // saved contexts are replaced by the new files' contexts, and
                                    // break ends the codec loop as a success.
                                    if (currFiles.Count > prevFiles.Count)
                                    {
                                        mw_ExtraInfo.Clear();

                                        // For worksheet sources not in Split mode, each output's
                                        // own file name becomes its source path, so later naming
                                        // refers to the produced file rather than the original
                                        // workbook.
                                        if (FilesInfo.CanHasWorksheets(srcf))
                                        {
                                            CMultipageSaveSettings cms = codec.cde.SaveSettings as CMultipageSaveSettings;
                                            if (cms != null && cms.nMultipageMode != EMultipageMode.Split)
                                            {
                                                currFiles.ForEach(x =>
                                                {
                                                    x.m_MacrosWrapper.srcFilepath = x.m_sFileName; mw_ExtraInfo.Add(x.m_MacrosWrapper);
                                                });
                                                break;
                                            }
                                        }

                                        currFiles.ForEach(x => mw_ExtraInfo.Add(x.m_MacrosWrapper));
                                        break;
                                    }

                                    // A single output with its own context either seeds the saved
                                    // contexts or, when it spans more than one source page,
                                    // updates the first saved context's page count.
                                    if (currFiles.Count == 1 && currFiles[0].m_MacrosWrapper != null)
                                    {
                                        if (mw_ExtraInfo.IsEmpty())
                                        {
                                            mw_ExtraInfo.Add(currFiles[0].m_MacrosWrapper);
                                        }

                                        if (currFiles[0].m_MacrosWrapper.srcFilePages > 1)
                                        {
                                            mw_ExtraInfo[0].srcFilePages = currFiles[0].m_MacrosWrapper.srcFilePages;
                                        }
                                    }

                                    // The first codec that succeeds ends the codec loop for this
                                    // file.
                                    break;
                                }
                                else
                                {
                                    // The helper log of the failed attempt is appended before the
                                    // next codec is tried.
                                    log.TryAppendFromTPHelperLog(rc, true, null);
                                }

                                // Logging failure
                                {
                                    // The message gives the codec's place in the link, such as
                                    // "Codec 2 of 3"; only the last codec's failure is an error,
                                    // earlier ones are warnings because another codec follows.
                                    string str = string.Format("{0}: Codec {1} of {2}, Helper=\"{3}\" rc={4}", codec.procId, index + 1, codecChain.Count, codec.helperId, rc.GetDescription());
                                    if (codec == codecChain.Last())
                                    {
                                        log.Error(str);
                                    }
                                    else
                                    {
                                        log.Warning(str);
                                    }
                                }
                                {
                                    // A helper's lastError is added to errorDetails and then
                                    // cleared from the exchange object.
                                    if (codec.cde != null && !codec.cde.lastError.IsNullOrEmpty())
                                    {
                                        errorDetails += "\n" + codec.cde.lastError;
                                        codec.cde.lastError = null; // we log it as error so remove it as warning
                                    }
                                }
                            }

                            // After the codec loop rc is the last codec's result; anything but Ok
                            // means no codec of the link handled this file.
                            if (rc != RC.Ok)
                            {
                                failed = true;
                                break;
                            }
                        }

                        if (failed)
                        {
                            break;
                        }
                    }

                    // The chain loop stops as soon as a chain has succeeded or failed.
                    if (failed || rc == RC.Ok)
                    {
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions from codecs become InternalError, with the message in errorDetails
                // and the helper log appended.
                errorDetails += "\n" + ex.Message;
                rc = RC.InternalError;
                log.TryAppendFromTPHelperLog(rc, true, "TP exception log:");
            }
            finally
            {
                // Runs on every path so folders created for intermediate steps are deleted even
                // after a failure or exception.
                tempFolders.ForEach(codec => codec.FreeResources());
            }

            //  Finishing on successful conversion
            if (rc == RC.Ok)
            {
                // Only the last link's files are reported; intermediate outputs were in temp
                // folders that finally has already removed.
                currFiles.ForEach(x => { commonOutFilesList.Add(x.m_sFileName); });
            }

            return rc;
        }

        /// <summary>
        /// Builds the base chains with BuildCodecChain1, then adapts them to the job: prefers an
        /// internal-engine chain when asked, adds an OCR link for PDF output, adds a closing save
        /// link when edit operations, reducing settings or attachment handling need one, and adds
        /// an append link when output goes into an existing PDF or TIFF.
        /// </summary>
        private RC BuildCodecChain(IniFile ini, List<List<List<Codec>>> chainList, FileType src, FileType dst)
        {
            RC rc = BuildCodecChain1(ini, chainList, src, dst, logDetails: true);
            if (rc != RC.Ok)
            {
                return rc;
            }

            // Move aspose chain to the front
            if (ini.GetBool("Query", "UseInternalEnginesWheneverPossible", false) && !TLCore.IsAspose(chainList[0][0][0].helperId))
            {
                // When the first chain does not start with a TLCore.IsAspose helper, the first
                // later chain that does is moved to index 0 and the others keep their order.
                // Example: chains [A, B, C] with only C qualifying become [C, A, B].
                for (int i = 1; i < chainList.Count; i++)
                {
                    if (TLCore.IsAspose(chainList[i][0][0].helperId))
                    {
                        // Move it to the front
                        List<List<Codec>> temp = chainList[i];
                        chainList.RemoveAt(i);
                        chainList.Insert(0, temp);
                        break;
                    }
                }
            }

            // Add OCR step if requested for PDF output
            if (dst == FileType.Pdf && ini.GetBool("Query", "Ocr", false))
            {
                // Every chain gets the OCR link at its end, after its conversion links; when no
                // OCR codec can be added the chains stay without one.
                chainList.ForEach(lst => { AddOCRStep(lst); });
            }

            // Additional save stuff
            List<string> wmrcs = ini.GetSectionNames("EditOper_");
            // GetSectionNames gives null when no EditOper_ section exists; any of the three
            // conditions calls for a closing link that applies edit operations and reducing
            // settings.
            if (wmrcs != null || ini.HasSection(sn_FileReducingSettings) || ConsiderAttachmentsWhenSaving(ini, dst))
            {
                List<Codec> clist = new List<Codec>();
                switch (dst)
                {
                    case FileType.Xps:
                    case FileType.DocX:
                    case FileType.Rtf:
                    case FileType.Text:
                    case FileType.Dxf:
                        // These formats get no save codec; instead, with a single chain,
                        // FileReducingSettings is merged back into Query and removed, so the
                        // conversion step itself reads page range and multipage mode.
                        if (chainList.Count == 1 && ini.HasSection(sn_FileReducingSettings))
                        {
                            IniFile ifrs = ini.CloneFiltered(sn_FileReducingSettings);
                            ifrs.RenameSection(sn_FileReducingSettings, "Query");
                            ini.MergeFrom(ifrs, true);
                            ini.RemoveSection(sn_FileReducingSettings);
                        }
                        break;

                    case FileType.Pdf:
                        // Process watermarks
                        EHelperID pr;
                        // The save helper comes from the loading setting PDF.PdfPageResizeHelperId
                        // when it holds an EHelperID, otherwise ABCPDF; with m_bUseABC off it
                        // becomes PatagamesPdfium.
                        object value = tlc.tpImpl.LoadingSettings.GetValue("PDF.PdfPageResizeHelperId");
                        if (value is EHelperID) pr = (EHelperID)value; else pr = EHelperID.ABCPDF;

                        if (!tlc.globalSettings.m_bUseABC)
                            pr = EHelperID.PatagamesPdfium;

                        // ABCPDF does the save only when it is the chosen helper and every
                        // EditOper_ section is an image watermark; all other cases use
                        // PatagamesPdfium. Example: two sections, both AddImageWatermark, give
                        // rccc 2 equal to Count and select ABCPDF; adding a text watermark section
                        // gives 2 of 3 and selects PatagamesPdfium.
                        if (wmrcs != null && pr == EHelperID.ABCPDF)
                        {
                            int rccc = 0;
                            foreach (string wmrc in wmrcs)
                            {
                                ProcId pid;
                                if (EditOperationsHelper.TryGetProcId(wmrc, out pid) && pid == ProcId.AddImageWatermark)
                                {
                                    rccc++;
                                }
                            }
                            if (wmrcs.Count == rccc)
                            {
                                AddCodec(clist, EHelperID.ABCPDF, FileType.Pdf, FileType.Pdf);
                            }
                            else
                            {
                                AddCodec(clist, EHelperID.PatagamesPdfium, FileType.Pdf, FileType.Pdf);
                            }
                        }
                        else
                        {
                            AddCodec(clist, EHelperID.PatagamesPdfium, FileType.Pdf, FileType.Pdf);
                        }
                        break;

                    case FileType.Jpeg:
                    case FileType.Tiff:
                    case FileType.Png:
                    case FileType.Gif:
                    case FileType.Bmp:
                        // Raster outputs are saved again by GDIImage from the output type to
                        // itself.
                        AddCodec(clist, EHelperID.GDIImage, dst, dst);
                        break;
                }

                // The save link gets applyEditOpers so Fill_Convert adds edit operations and
                // Fill_FormatSaveSettings uses the FileReducingSettings values; the same list
                // object is appended to every chain.
                if (!clist.IsNullOrEmpty())
                {
                    clist.ForEach(x => x.applyEditOpers = true);
                    chainList.ForEach(lst => { lst.Add(clist); });
                }
            }

            // Combine the result with an existing file
            if (ini.GetInt("Query", "MultipageType", 2) == (int)EMultipageMode.Append)
            {
                // Append mode ends each chain with a same-type link, PatagamesPdfium for PDF and
                // GDIImage for TIFF; Fill_FormatSaveSettings keeps Append only on last steps, so
                // this link does the merging.
                if (dst == FileType.Pdf || dst == FileType.Tiff)
                {
                    List<Codec> clist = new List<Codec>();

                    switch (dst)
                    {
                        case FileType.Pdf: AddCodec(clist, EHelperID.PatagamesPdfium, FileType.Pdf, FileType.Pdf); break;
                        case FileType.Tiff: AddCodec(clist, EHelperID.GDIImage, FileType.Tiff, FileType.Tiff); break;
                    }

                    if (!clist.IsNullOrEmpty())
                    {
                        chainList.ForEach(lst => { lst.Add(clist); });
                    }
                }
            }

            return (RC.Ok);
        }

        /// <summary>
        /// Fills chainList for a src to dst conversion. Direct cases put candidate codecs, in order
        /// of preference, into one link that becomes a new one-link chain. Indirect cases recurse
        /// to build a src to intermediate chain and append an intermediate to dst link to it, and
        /// some also add a direct alternative chain first. ini may be null, as CanConvert passes,
        /// so ini reads here use ?. with defaults. Returns FileFormatNotSupported for an unhandled
        /// dst, InvalidConversion when nothing was found, otherwise Ok.
        /// </summary>
        private RC BuildCodecChain1(IniFile ini, List<List<List<Codec>>> chainList, FileType src, FileType dst, bool logDetails)
        {
            // Build simple chain (no OCR codecs and others)
            List<List<Codec>> elist = new List<List<Codec>>();
            // clist is the one link built by direct cases; it stays empty in cases that only
            // recurse.
            List<Codec> clist = new List<Codec>();
            List<EHelperID> missingCodecs = new List<EHelperID>(); // Helpers(codecs) not present in codecs list for logging
            // Stays InvalidConversion unless a recursive call replaces it, which lets the end of
            // the method tell a failed direct case from a finished indirect one.
            RC rc = RC.InvalidConversion; // no path

            // Adds the helper's codec to the current chain link or remembers it as missing
            bool AddOrMissing(EHelperID hid, FileType src1, FileType dst1)
            {
                // AddCodec returns false both when the helper has no registered codec and when its
                // codec lacks this conversion, so either case puts the helper into missingCodecs
                // for the install hint.
                bool added = AddCodec(clist, hid, src1, dst1);
                if (!added)
                {
                    missingCodecs.Add(hid);
                }
                return added;
            }

            // Plain copy of the source file
            void AddCopyCodec()
            {
                // A CopyFile codec needs no helper: its helperId is Unknown and Codec.Copy copies
                // the file into the output folder.
                clist.Add(new Codec(EProcID.CopyFile));
            }

            // Adds a separate one-link chain built from the given helpers
            void AddAlternativeChain(FileType src1, FileType dst1, params EHelperID[] hids)
            {
                // An alternative chain goes into chainList at once, ahead of any chain the same
                // case adds later, and is skipped when none of its helpers can do the conversion.
                List<Codec> alternative = new List<Codec>();
                foreach (EHelperID altHid in hids)
                {
                    AddCodec(alternative, altHid, src1, dst1);
                }
                if (!alternative.IsNullOrEmpty())
                {
                    chainList.Add(new List<List<Codec>>(1) { alternative });
                }
            }

            // Appends a link to the last built chain
            void AppendToLastChain(params Tuple<EHelperID, FileType, FileType>[] cnvs)
            {
                // The link is attached to the chain most recently added to chainList, which is the
                // one the preceding recursive call built; an empty link is not added.
                List<Codec> link = new List<Codec>();
                foreach (Tuple<EHelperID, FileType, FileType> cnv in cnvs)
                {
                    AddCodec(link, cnv.Item1, cnv.Item2, cnv.Item3);
                }
                if (link.Count > 0)
                {
                    chainList.Last().Add(link);
                }
            }

            // Collects the names of the applications the helper needs
            void GetHelperAppNames(EHelperID hid, ref string str)
            {
                try
                {
                    // checkInstalledApps is false so the helper reports the external applications
                    // it needs even when they are absent; names are joined with " or ", and an
                    // exception only ends the lookup for that helper.
                    CHelperInfo helperInfo = new CHelperInfo();
                    helperInfo.procedureID = EProcID.ConvertFile;
                    helperInfo.checkInstalledApps = false;
                    if (tlc.tpImpl.GetHelperInfo(hid, ref helperInfo) == RC.Ok && !helperInfo.externalAppsIDs.IsNullOrEmpty())
                    {
                        foreach (AppId appId in helperInfo.externalAppsIDs)
                        {
                            AppsInfo.AppItemInfo appInfo = tlc.appInfo.GetAppInfo(appId);
                            if (appInfo != null)
                            {
                                if (!str.IsEmpty())
                                {
                                    str += " or ";
                                }
                                str += "\"" + appInfo.fullname + "\"";
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            // The outer switch picks the destination type and the inner switch the source type;
            // the call order inside a case is the order in which codecs are tried.
            switch (dst)
            {
                case FileType.DocX:
                    switch (src)
                    {
                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Html:
                        case FileType.Mht:
                        case FileType.Xml:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                        case FileType.Msg:
                            // Via RTF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Rtf, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            // Appends the Rtf->DocX link to the chain the recursion just built;
                            // clist stays empty here, so the method ends by returning the
                            // recursion's Ok without logging.
                            AppendToLastChain(Tuple.Create(EHelperID.AsposeWords, FileType.Rtf, dst));
                            break;

                        case FileType.One:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Wpd:
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                        case FileType.Pdf:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Rtf:
                        case FileType.Text:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;
                    }
                    break;

                case FileType.Rtf:
                    switch (src)
                    {
                        case FileType.Msg:
                            AddOrMissing(EHelperID.Rebex, src, dst);
                            break;

                        case FileType.Odt:
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            break;
                    }
                    break;

                case FileType.Pdf:
                    switch (src)
                    {
                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Rtf:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Text:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.TEXT, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                        case FileType.Csv:
                            AddOrMissing(EHelperID.Excel, src, dst);
                            AddOrMissing(EHelperID.AsposeCells, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Xls:
                        case FileType.XlsX:
                        case FileType.Ods:
                            AddOrMissing(EHelperID.Excel, src, dst);
                            AddOrMissing(EHelperID.AsposeCells, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Ppt:
                        case FileType.PptX:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Pdf:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.PatagamesPdfium, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Svg:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.PatagamesPdfium, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            break;

                        case FileType.Dwg:
                        case FileType.Dxf:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.CCadLibHelper, src, dst);
                            break;

                        case FileType.Html:
                            AddOrMissing(EHelperID.ChromeHelper, src, dst);
                            AddOrMissing(EHelperID.WBHelper, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Ps:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Xps:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.XPSHelper, src, dst);
                            break;

                        case FileType.J2k:
                            // J2k to PDF gets two chains: a direct ABCPDF chain added first, then
                            // a chain via TIFF whose last link tries PatagamesPdfium, then
                            // Unknown, then OpenOffice.
                            AddAlternativeChain(src, dst, EHelperID.ABCPDF);
                            // Via TIFF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(
                                Tuple.Create(EHelperID.PatagamesPdfium, FileType.Tiff, dst),
                                Tuple.Create(EHelperID.Unknown, FileType.Tiff, dst),
                                Tuple.Create(EHelperID.OpenOffice, FileType.Tiff, dst));
                            break;

                        case FileType.Zip:
                        case FileType.Rar:
                        case FileType.SevenZip:
                            AddOrMissing(EHelperID.SharpCompress, src, dst);
                            break;

                        case FileType.One:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Eml:
                            AddOrMissing(EHelperID.Rebex, src, dst);
                            break;

                        case FileType.Xml:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                        case FileType.Dgn:
                        case FileType.Dwf:
                        case FileType.Dwfx:
                        case FileType.Stl:
                        case FileType.Hpgl:
                        case FileType.Stp:
                        case FileType.Cgm:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.CCadLibHelper, src, dst);
                            break;

                        case (FileType)EFileType.Epub:
                            AddOrMissing(EHelperID.ChromeHelper, src, dst);
                            AddOrMissing(EHelperID.OpenOffice, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Psd:
                        case FileType.Tga:
                            // A direct OpenOffice chain is added first, then a chain via TIFF
                            // finished by PatagamesPdfium.
                            AddAlternativeChain(src, dst, EHelperID.OpenOffice);
                            // Via TIFF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(Tuple.Create(EHelperID.PatagamesPdfium, FileType.Tiff, dst));
                            break;

                        // Wmf and Pcx reach PDF only via TIFF, finished by PatagamesPdfium.
                        case FileType.Wmf:
                        case FileType.Pcx:
                            // Via TIFF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(Tuple.Create(EHelperID.PatagamesPdfium, FileType.Tiff, dst));
                            break;

                        case (FileType)EFileType.Heif:
                            // At or above MinOSVersionForSystemImaging a chain via TIFF comes
                            // first and a direct chain with EHelperID.Unknown second; below it
                            // only the direct Unknown codec is tried.
                            if ((int)OSVersionInfo.Release >= MinOSVersionForSystemImaging)
                            {
                                // Via TIFF
                                rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff, logDetails);
                                if (rc != RC.Ok)
                                {
                                    return rc;
                                }
                                AppendToLastChain(Tuple.Create(EHelperID.PatagamesPdfium, FileType.Tiff, dst));
                                AddAlternativeChain(src, dst, EHelperID.Unknown);
                            }
                            else
                            {
                                AddOrMissing(EHelperID.Unknown, src, dst);
                            }
                            break;

                        case FileType.Mpp:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Msg:
                            AddOrMissing(EHelperID.Rebex, src, dst);
                            break;

                        case FileType.Vsd:
                        case FileType.VsdX:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Mht:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.Word, src, dst);
                            AddOrMissing(EHelperID.TEXT, src, dst);
                            break;

                        case FileType.Wpd:
                            AddOrMissing(EHelperID.Word, src, dst);
                            break;

                    }
                    break;

                // Text extraction
                case FileType.Text:
                    // Text from OCR jobs or raster sources goes src->Pdf, then an OCR link on that
                    // PDF, then PatagamesPdfium PDF->Text; if no OCR codec can be added the case
                    // fails with InvalidConversion.
                    if (ini?.GetBool("Query", "Ocr", false) == true || FilesInfo.IsRaster(src))
                    {
                        // Text recognition on PDF
                        rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf, logDetails);
                        if (rc != RC.Ok)
                        {
                            return rc;
                        }
                        rc = AddOCRStep(chainList.Last());
                        if (rc != RC.Ok)
                        {
                            return rc;
                        }
                        AppendToLastChain(Tuple.Create(EHelperID.PatagamesPdfium, FileType.Pdf, dst));
                    }
                    else
                    {
                        switch (src)
                        {
                            case FileType.Doc:
                            case FileType.DocX:
                            case FileType.Odt:
                            case FileType.Rtf:
                                AddOrMissing(EHelperID.AsposeWords, src, dst);
                                AddOrMissing(EHelperID.OpenOffice, src, dst);
                                AddOrMissing(EHelperID.ABCPDF, src, dst);
                                break;

                            case FileType.Pdf:
                                AddOrMissing(EHelperID.ABCPDF, src, dst);
                                AddOrMissing(EHelperID.PatagamesPdfium, src, dst);
                                break;

                            case FileType.Mht:
                                AddOrMissing(EHelperID.Unknown, src, dst);
                                AddOrMissing(EHelperID.AsposeWords, src, dst);
                                AddOrMissing(EHelperID.Word, src, dst);
                                break;

                            case FileType.Wpd:
                                AddOrMissing(EHelperID.Word, src, dst);
                                break;

                            case FileType.Xps:
                                // XPS to text: a direct ABCPDF chain first, then a chain via PDF
                                // whose last link tries ABCPDF before PatagamesPdfium.
                                AddAlternativeChain(src, dst, EHelperID.ABCPDF);
                                // Via PDF
                                rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf, logDetails);
                                if (rc != RC.Ok)
                                {
                                    return rc;
                                }
                                AppendToLastChain(
                                    Tuple.Create(EHelperID.ABCPDF, FileType.Pdf, dst),
                                    Tuple.Create(EHelperID.PatagamesPdfium, FileType.Pdf, dst));
                                break;

                            case FileType.Msg:
                                AddOrMissing(EHelperID.Rebex, src, dst);
                                break;

                            case FileType.Html:
                            case FileType.Xml:
                                AddOrMissing(EHelperID.AsposeWords, src, dst);
                                AddOrMissing(EHelperID.ABCPDF, src, dst);
                                break;

                            case FileType.Text:
                                // Text to text: Split mode in FileReducingSettings (default 2,
                                // also when ini is null) needs the TEXT helper; any other mode is
                                // a plain copy.
                                if ((ini?.GetInt(sn_FileReducingSettings, "MultipageType", 2) ?? 2) == (int)EMultipageMode.Split)
                                {
                                    AddOrMissing(EHelperID.TEXT, src, dst);
                                }
                                else
                                {
                                    AddCopyCodec();
                                }
                                break;

                            // These sources reach text only through PDF: the recursion builds
                            // src->Pdf and the appended link extracts the text.
                            case FileType.Xls:
                            case FileType.Ppt:
                            case FileType.One:
                            case FileType.XlsX:
                            case FileType.PptX:
                            case FileType.Ods:
                            case FileType.Odp:
                            case FileType.Odg:
                            case FileType.Odf:
                            case FileType.Dwg:
                            case FileType.Dxf:
                            case FileType.Hpgl:
                            case (FileType)EFileType.Epub:
                            case FileType.Svg:
                            case FileType.Eml:
                                // Via PDF
                                rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf, logDetails);
                                if (rc != RC.Ok)
                                {
                                    return rc;
                                }
                                AppendToLastChain(
                                    Tuple.Create(EHelperID.ABCPDF, FileType.Pdf, dst),
                                    Tuple.Create(EHelperID.PatagamesPdfium, FileType.Pdf, dst));
                                break;
                        }
                    }
                    break;

                case FileType.Xps:
                    switch (src)
                    {
                        case FileType.Wmf:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Mht:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            break;

                        case FileType.Doc:
                        case FileType.DocX:
                        case FileType.Odt:
                        case FileType.Html:
                        case FileType.Xml:
                        case FileType.Rtf:
                        case FileType.Text:
                            AddOrMissing(EHelperID.AsposeWords, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Xls:
                        case FileType.XlsX:
                        case FileType.Ods:
                        case FileType.Csv:
                            AddOrMissing(EHelperID.AsposeCells, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Ppt:
                        case FileType.PptX:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Msg:
                            AddOrMissing(EHelperID.Rebex, src, dst);
                            break;

                        case FileType.One:
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        // XPS to XPS is a plain copy.
                        case FileType.Xps:
                            AddCopyCodec();
                            break;

                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                        case FileType.Pdf:
                        case FileType.Svg:
                        case FileType.J2k:
                        case FileType.Ps:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;
                    }
                    break;

                case FileType.Gif:
                case FileType.Bmp:
                    switch (src)
                    {
                        case FileType.Wmf:
                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddOrMissing(EHelperID.GDIImage, src, dst);
                            break;

                        // Heif to GIF or BMP: GDIImage is a candidate only at or above
                        // MinOSVersionForSystemImaging, and the Unknown codec is added after it in
                        // both cases.
                        case (FileType)EFileType.Heif:
                            if ((int)OSVersionInfo.Release >= MinOSVersionForSystemImaging)
                            {
                                AddOrMissing(EHelperID.GDIImage, src, dst);
                            }
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        // Any other source reaches GIF or BMP via TIFF; if the src->Tiff recursion
                        // fails, its rc is returned.
                        default:
                            // Via TIFF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Tiff, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(Tuple.Create(EHelperID.GDIImage, FileType.Tiff, dst));
                            break;
                    }
                    break;

                case FileType.Jpeg:
                case FileType.Tiff:
                case FileType.Png:
                    switch (src)
                    {
                        case FileType.Doc:
                        case FileType.Xls:
                        case FileType.Ppt:
                        case FileType.DocX:
                        case FileType.XlsX:
                        case FileType.PptX:
                        case FileType.Odt:
                        case FileType.Ods:
                        case FileType.Odp:
                        case FileType.Odg:
                        case FileType.Odf:
                        case FileType.Html:
                        case FileType.Xml:
                        case FileType.Rtf:
                        case FileType.Text:
                        case FileType.Csv:
                        case FileType.Svg:
                        case FileType.Ps:
                            // Document types to JPEG, TIFF or PNG: a direct ABCPDF chain first,
                            // then a chain via PDF rasterised by ABCPDF or PatagamesPdfium.
                            AddAlternativeChain(src, dst, EHelperID.ABCPDF);
                            // Via PDF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(
                                Tuple.Create(EHelperID.ABCPDF, FileType.Pdf, dst),
                                Tuple.Create(EHelperID.PatagamesPdfium, FileType.Pdf, dst));
                            break;

                        case FileType.Xps:
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.XPSHelper, src, dst);
                            break;

                        case FileType.Pdf:
                            AddOrMissing(EHelperID.PatagamesPdfium, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        case FileType.Jpeg:
                        case FileType.Tiff:
                        case FileType.Png:
                        case FileType.Gif:
                        case FileType.Bmp:
                            AddOrMissing(EHelperID.GDIImage, src, dst);
                            AddOrMissing(EHelperID.GPHelper, src, dst);
                            AddOrMissing(EHelperID.PatagamesPdfium, src, dst);
                            AddOrMissing(EHelperID.ABCPDF, src, dst);
                            break;

                        case FileType.Wmf:
                        case FileType.Psd:
                        case FileType.Tga:
                        case FileType.Pcx:
                            AddOrMissing(EHelperID.GDIImage, src, dst);
                            break;

                        case (FileType)EFileType.Heif:
                            if ((int)OSVersionInfo.Release >= MinOSVersionForSystemImaging)
                            {
                                AddOrMissing(EHelperID.GDIImage, src, dst);
                            }
                            AddOrMissing(EHelperID.Unknown, src, dst);
                            break;

                        // GDIImage goes into this call's link while ABCPDF becomes its own chain;
                        // that alternative is added immediately and so precedes the link chain
                        // added at the end.
                        case FileType.J2k:
                            AddOrMissing(EHelperID.GDIImage, src, dst);
                            AddAlternativeChain(src, dst, EHelperID.ABCPDF);
                            break;

                        // These sources are rasterised from an intermediate PDF; here
                        // PatagamesPdfium is tried before ABCPDF, the reverse of the document case
                        // above.
                        case FileType.Msg:
                        case FileType.Vsd:
                        case FileType.One:
                        case FileType.VsdX:
                        case FileType.Mht:
                        case FileType.Wpd:
                        case FileType.Dwg:
                        case FileType.Dxf:
                        case FileType.Hpgl:
                        case (FileType)EFileType.Epub:
                        case FileType.Eml:
                            // Via PDF
                            rc = BuildCodecChain1(ini, chainList, src, FileType.Pdf, logDetails);
                            if (rc != RC.Ok)
                            {
                                return rc;
                            }
                            AppendToLastChain(
                                Tuple.Create(EHelperID.PatagamesPdfium, FileType.Pdf, dst),
                                Tuple.Create(EHelperID.ABCPDF, FileType.Pdf, dst));
                            break;

                    }
                    break;

                case FileType.XlsX:
                    switch (src)
                    {
                        case FileType.Xls:
                            AddOrMissing(EHelperID.AsposeCells, src, dst);
                            AddOrMissing(EHelperID.Excel, src, dst);
                            break;

                        case FileType.XlsX:
                        case FileType.Ods:
                            AddOrMissing(EHelperID.Excel, src, dst);
                            break;

                        case FileType.Csv:
                            AddOrMissing(EHelperID.Excel, src, dst);
                            AddOrMissing(EHelperID.AsposeCells, src, dst);
                            break;
                    }
                    break;

                case FileType.Ods:
                case FileType.Csv:
                    switch (src)
                    {
                        case FileType.Xls:
                        case FileType.XlsX:
                        case FileType.Ods:
                        case FileType.Csv:
                            AddOrMissing(EHelperID.Excel, src, dst);
                            break;
                    }
                    break;

                // Only DWG converts to DXF.
                case FileType.Dxf:
                    if (src == FileType.Dwg)
                    {
                        AddOrMissing(EHelperID.Unknown, src, dst);
                    }
                    break;

                // Unlisted destinations return at once, before the logging below.
                default:
                    return (RC.FileFormatNotSupported);
            }

            //  Build chain
            if (clist.Count > 0)
            {
                // Move aspose codec to the front
                if (ini?.GetBool("Query", "UseInternalEnginesWheneverPossible", false) == true)
                {
                    // The internal-engine preference is not applied to HTML->PDF or to XlsX
                    // output; otherwise the first codec after index 0 that passes TLCore.IsAspose
                    // moves to the front. Example: with only Y passing in [X, Y, Z] the link
                    // becomes [Y, X, Z].
                    if (src != FileType.Html || dst != FileType.Pdf)
                    {
                        if (dst != FileType.XlsX)
                        {
                            for (int i = 1; i < clist.Count; i++)
                            {
                                if (TLCore.IsAspose(clist[i].helperId))
                                {
                                    // Move it to the front
                                    Codec temp = clist[i];
                                    clist.RemoveAt(i);
                                    clist.Insert(0, temp);
                                    break;
                                }
                            }
                        }
                    }
                }

                // Move helpers preferred by user to the front and drop the others
                {
                    // Preferences are keyed by the first codec's srcf and dstf, which AddCodec
                    // sets to this call's src and dst. Each listed helper found in the link moves
                    // to position L in preference order, and if any was found the rest is cut.
                    // Example: link [A, B, C] with preferences [C, X, A] gives [C, A, B] with L =
                    // 2, then [C, A]; when no listed helper is present the link stays as built.
                    Tuple<FileType, FileType> p = new Tuple<FileType, FileType>(clist[0].srcf, clist[0].dstf);
                    if (userPreferences.ContainsKey(p))
                    {
                        List<EHelperID> preferred = userPreferences[p];
                        int L = 0;
                        foreach (EHelperID preferredHid in preferred)
                        {
                            Codec found = clist.Find(delegate(Codec x) { return x.helperId == preferredHid; });
                            if (found != null)
                            {
                                clist.Remove(found);
                                clist.Insert(L++, found);
                            }
                        }
                        if (L > 0) // Remove other codecs
                        {
                            clist.RemoveRange(L, clist.Count - L);
                        }
                    }
                }

                // Add current chainlink
                elist.Add(clist);
                // The link becomes a new one-link chain, after any alternative chains this call
                // added.
                chainList.Add(elist);
                return (RC.Ok);
            }

            // Logging happens only when nothing was found, rc still being InvalidConversion, and
            // the caller wants details; CanConvert probes every type pair with logDetails false
            // and stays silent.
            if (rc == RC.InvalidConversion && logDetails)
            {
                if (missingCodecs.IsNullOrEmpty())
                {
                    log.Error("Conversion from " + src.ToString().ToUpperInvariant() + " to " + dst.ToString().ToUpperInvariant() + " is not supported");
                    log.Warning("Please contact support for assistance");
                }
                else
                {
                    // Each missing helper adds the applications it needs to one hint string shown
                    // as the install advice.
                    string appNames = "";
                    foreach (EHelperID missingHid in missingCodecs)
                    {
                        GetHelperAppNames(missingHid, ref appNames);
                    }

                    log.Error("Conversion from " + src.ToString().ToUpperInvariant() + " to " + dst.ToString().ToUpperInvariant() + " failed");
                    log.Warning("You need to install: " + appNames);
                }
            }

            return rc;
        }

        /// <summary>
        /// Takes the first registered codec of helper hid and, when its type lists cover src and
        /// dst, appends a new copy bound to this step with a description such as "Doc -&gt; Pdf".
        /// The copy shares the registry codec's type lists but starts with no exchange objects or
        /// temp folders. Returns false otherwise, with a debug line when the helper exists but
        /// lacks the conversion.
        /// </summary>
        private bool AddCodec(List<Codec> clist, EHelperID hid, FileType src, FileType dst)
        {
            Codec found = codecs.Find(delegate(Codec x) { return x.helperId == hid; });
            if (found != null)
            {
                if (found.HasConversion(src, dst))
                {
                    clist.Add(new Codec(found) { srcf = src, dstf = dst, convertDescription = string.Format("{0} -> {1}", src, dst) });
                    return true;
                }
                else
                {
                    con.Debug(string.Format("{0}->{1}: Invalid conversion for helper {2}\n", src, dst, found.helperId));
                }
            }

            return false;
        }

        /// <summary>
        /// Appends a one-codec OCR link, PDF to PDF, to the given chain. The helper defaults to
        /// PatagamesOCR; a configured OcrHelperId of Unknown selects EHelperID.Unknown only when
        /// tlc reports that helper present for ConvertFile, and any other configured value leaves
        /// the default. The codec's procId becomes OCR so Fill_DE and ProcessFile take the OCR
        /// path. Returns InvalidConversion when the chosen helper has no PDF to PDF codec.
        /// </summary>
        private RC AddOCRStep(List<List<Codec>> chain)
        {
            List<Codec> l = new List<Codec>();

            // OCR Helper
            EHelperID EHelperID_OcrDefault = EHelperID.PatagamesOCR;
            object value = tlc.tpImpl.LoadingSettings.GetValue("OcrHelperId");
            if (value is EHelperID)
            {
                EHelperID OEHelperID_OcrDefault_iniDefined = (EHelperID)value;
                if (OEHelperID_OcrDefault_iniDefined == EHelperID.PatagamesOCR || OEHelperID_OcrDefault_iniDefined == EHelperID.Unknown)
                {
                    EHelperID_OcrDefault = tlc.IsHelperPresent(EProcID.ConvertFile, EHelperID.Unknown) && OEHelperID_OcrDefault_iniDefined == EHelperID.Unknown ?
                        EHelperID.Unknown : EHelperID.PatagamesOCR;
                }
            }

            if (AddCodec(l, EHelperID_OcrDefault, FileType.Pdf, FileType.Pdf))
            {
                l.ForEach(x => x.procId = EProcID.OCR);
                chain.Add(l);
            }

            return l.Count > 0 ? RC.Ok : RC.InvalidConversion;
        }

        /// <summary>
        /// Lists helpers whose codec converts src to dst in one step; routes with intermediate
        /// steps are not considered.
        /// </summary>
        public List<EHelperID> GetConvertHelpers(FileType src, FileType dst)
        {
            List<EHelperID> l = new List<EHelperID>();
            foreach (Codec codec in codecs)
            {
                if (codec.HasConversion(src, dst))
                {
                    l.Add(codec.helperId);
                }
            }
            return l;
        }

        /// <summary>
        /// True when any registered codec converts src to dst in one step.
        /// </summary>
        public bool HasConversion(FileType src, FileType dst)
        {
            foreach (Codec codec in codecs)
            {
                if (codec.HasConversion(src, dst))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Probes whether BuildCodecChain1 can route src to dst with a null ini and no logging, and
        /// returns the chains it built. With ini null, options such as OCR or the internal-engine
        /// preference count as off, while userPreferences still reorder links.
        /// </summary>
        public bool CanConvert(FileType src, FileType dst, out List<List<List<Codec>>> chainList)
        {
            chainList = new List<List<List<Codec>>>();
            RC rc = BuildCodecChain1(null, chainList, src, dst, false);
            if (rc == RC.Ok) { return true; }

            return false;
        }

        /// <summary>
        /// For each destination, tries every FileType value as source through CanConvert.
        /// srcFormats gets one list per destination in the same order, even when empty, so
        /// NotImplemented is returned only for an empty dstFormats.
        /// </summary>
        public RC GetConversionsForFormatList(List<FileType> dstFormats, out List<List<FileType>> srcFormats)
        {
            srcFormats = new List<List<FileType>>(); // List of srcFormats for each output format

            foreach (FileType dstFormat in dstFormats)
            {
                List<FileType> fmts = new List<FileType>();
                srcFormats.Add(fmts);

                foreach (FileType srcFormat in Enum.GetValues(typeof(FileType)))
                {
                    List<List<List<Codec>>> chains;
                    if (CanConvert(srcFormat, dstFormat, out chains))
                    {
                        fmts.Add(srcFormat);
                    }
                }
            }

            if (!srcFormats.IsEmpty()) { return (RC.Ok); }
            return (RC.NotImplemented);
        }


        /// <summary>
        /// One-step variant: for every FileType value collects the helpers with a direct codec to
        /// dst; types without a helper are left out, and no match at all leaves srcFormats null
        /// with NotImplemented.
        /// </summary>
        public RC GetConversionsForFormat(FileType dst, out List<Tuple<FileType, List<EHelperID>>> srcFormats)
        {
            srcFormats = null;

            foreach (FileType fmt in Enum.GetValues(typeof(FileType)))
            {
                List<EHelperID> helpers = new List<EHelperID>();

                foreach (Codec codec in codecs)
                {
                    if (codec.HasConversion(fmt, dst))
                    {
                        helpers.Add(codec.helperId);
                    }
                }

                if (helpers.Count > 0)
                {
                    if (srcFormats == null) { srcFormats = new List<Tuple<FileType, List<EHelperID>>>(); }
                    srcFormats.Add(new Tuple<FileType, List<EHelperID>>(fmt, helpers));
                }
            }

            if (srcFormats != null) { return (RC.Ok); }
            return (RC.NotImplemented);
        }

        /// <summary>
        /// Chain variant: records each source type CanConvert can route to dst together with its
        /// chains; null and NotImplemented when there is none.
        /// </summary>
        public RC GetConversionsForFormat(out List<Tuple<FileType, List<List<List<Codec>>>>> cnv, FileType dst)
        {
            cnv = null;

            foreach (FileType fmt in Enum.GetValues(typeof(FileType)))
            {
                List<List<List<Codec>>> chainsListForSF;
                if (CanConvert(fmt, dst, out chainsListForSF))
                {
                    if (cnv == null) { cnv = new List<Tuple<FileType, List<List<List<Codec>>>>>(); }
                    cnv.Add(new Tuple<FileType, List<List<List<Codec>>>>(fmt, chainsListForSF));
                }
            }

            if (cnv != null) { return (RC.Ok); }
            return (RC.NotImplemented);
        }


        /// <summary>
        /// Rebuilds userPreferences from ConvertSettings keys starting with SetHelper_. The part
        /// after the prefix must be longer than 3 characters and split by '_' into at least two
        /// type names; further parts are ignored. Example: SetHelper_DOC_PDF gives "DOC_PDF", with
        /// types detected from "A.DOC" and "A.PDF". Unparsable helper names are skipped and a pair
        /// seen twice keeps its first list.
        /// </summary>
        internal void SetConvertSettings(IniFile ini, ref string result, ref string errorDetails)
        {
            // Helper preferences per conversion:
            //  ConvertSettings | SetHelper_[SRCTYPE]_[DSTTYPE] = list of helper IDs
            userPreferences.Clear();
            var a = ini.GetKeyNames("ConvertSettings", "SetHelper_");
            if (a != null)
            {
                foreach (String key in a)
                {
                    if (key.Length > "SetHelper_".Length + 3)
                    {
                        String[] strs = key.Substring("SetHelper_".Length).Split('_');
                        if (strs.Length >= 2)
                        {
                            FileType src, dst;
                            // Types are detected from a dummy file name with bySignature false, so
                            // each part must work as a known file extension.
                            if (tlc.fileInfo.GetFileType("A." + strs[0], out src, false) == RC.Ok &&
                                tlc.fileInfo.GetFileType("A." + strs[1], out dst, false) == RC.Ok)
                            {
                                List<EHelperID> helpers = new List<EHelperID>();
                                int L = 0;
                                // Values are read by increasing index until an empty one comes
                                // back; for example values AsposeWords, Foo, Word yield
                                // [AsposeWords, Word] when Foo does not parse to a helper ID.
                                while (true)
                                {
                                    String val = ini.GetString("ConvertSettings", key, "", L);
                                    if (String.IsNullOrEmpty(val)) { break; }
                                    EHelperID hid = val.ToEnumOrDefault(EHelperID.Unknown, true);
                                    if (hid != EHelperID.Unknown) { helpers.Add(hid); }
                                    L++;
                                }
                                if (helpers.Count > 0)
                                {
                                    var k = new Tuple<FileType, FileType>(src, dst);
                                    if (!userPreferences.ContainsKey(k))
                                    {
                                        userPreferences.Add(k, helpers);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds a PDF that stands in for an unconvertible attachment. A template ini marked as
        /// cover page or placeholder supplies edit operations, its text watermarks get the
        /// attachment's macros expanded, and a nested tlc.ConvertFile run applies them to a blank
        /// page written from Utils.Const.BlankA4_PDF. The result lands in the attachment's folder
        /// and its path is returned; the temporary blank page is deleted in every case.
        /// </summary>
        private RC CreatePlaceholderThatReplacesAttachment(String attachmentFilepath,
            String placeholderTemplateFilepath, out String placeholderPdfFilepath, ref string errorDetails)
        {
            placeholderPdfFilepath = null;
            string placeholderPdfTempFilepath = null;

            RC rc = RC.BadData;
            try
            {
                // Read ini (so that we use built-in ini integrity checks)
                IniFile placeholder = IniFile.FromFile(placeholderTemplateFilepath);

                // A null ini is reported as FileNotFound when the file is absent and as
                // InvalidParameter otherwise.
                if (placeholder == null)
                {
                    if (!FSExtensions.FileExists(placeholderTemplateFilepath))
                    {
                        errorDetails += ("Placeholder file not found");
                        return (RC.FileNotFound);
                    }
                    else
                    {
                        errorDetails += ("Placeholder file is not in the correct format");
                        return (RC.InvalidParameter);
                    }
                }

                // A readable ini is accepted only when its General section marks it as CoverPage
                // or Placeholder.
                if (placeholder.GetBool("General", "CoverPage", false) == false &&
                    placeholder.GetBool("General", "Placeholder", false) == false)
                {
                    errorDetails += ("Placeholder file is not in the correct format");
                    return (RC.InvalidParameter);
                }

                MacrosWrapper mw = new MacrosWrapper()
                {
                    srcFilepath = attachmentFilepath,
                };

                //  Expand macros in template
                EditOperationsHelper.EnumAllEditOperations(placeholder, (pid, sect, idx, baseWmrk) =>
                {
                    // Only text watermarks change: Template is expanded now with the attachment as
                    // source, so its macros describe the attachment and not the blank PDF
                    // converted later, and ForPrinting is turned off.
                    if (pid == ProcId.AddTextWatermark)
                    {
                        placeholder.SetBool(sect, "ForPrinting", false);
                        placeholder.SetString(sect, "Template", mw.Expand(placeholder.GetString(sect, "Template", ""), null));
                    }
                }, false);

                // The template is merged into a new ini that also receives the Query keys set
                // below.
                IniFile wmrc = new IniFile();
                wmrc.MergeFrom(placeholder, true);

                // Craft output folder
                string outFolder = LongPath.GetParentDirectory(attachmentFilepath);

                // Blank PDF named after the attachment, the placeholder template is applied to it
                placeholderPdfTempFilepath = LongPath.CombineTwo(this.tlc.tempFolderPath, LongPath.GetFileStem(attachmentFilepath) + ".pdf");
                // The blank page is named after the attachment's stem inside the temp folder; the
                // finally block deletes it.
                LongFile.WriteBytes(placeholderPdfTempFilepath, Utils.Const.BlankA4_PDF);

                wmrc.SetString("Query", "Verb", "ConvertFile");
                wmrc.SetString("Query", "Filepath", placeholderPdfTempFilepath);
                wmrc.SetString("Query", "OutFolder", outFolder);
                Func.SetFileType(wmrc, "Query", "OutFormat", this.tlc.fileInfo, FileType.Pdf, 0);
                wmrc.SetInt("Query", "ExistingFileActions", (int)ExistingFileActions.CreateNewFile);
                wmrc.SetInt("Query", "RasterizationResolution", 54);
                wmrc.SetInt("Query", "MultipageType", (int)EMultipageMode.AsIs); // Avoid adding these files to existing multipage files
                wmrc.SetInt("Query", "ConvertAttachments", (int)TreatAttachments.Ignore);
                wmrc.SetBool("Query", "ExtractNestedArchives", false);
                wmrc.SetBool("Query", "ExtractAttachments", false);

                log.Info("Placeholder-Cnv2PDF \"" + attachmentFilepath.ToTempVariablePath() + "\", out folder: \"" + outFolder.ToTempVariablePath() + "\"");

                List<String> placeholderPdfFiles = new List<string>();
                List<Entry> f;
                // The nested conversion must report at least one file; Ok with an empty list
                // becomes InternalError, otherwise the first file is the placeholder.
                rc = this.tlc.ConvertFile(wmrc, placeholderPdfFiles, ref errorDetails, out f);
                if (rc == RC.Ok && placeholderPdfFiles.IsNullOrEmpty())
                {
                    rc = RC.InternalError;
                }

                if (rc == RC.Ok)
                {
                    placeholderPdfFilepath = placeholderPdfFiles[0];
                }
            }
            catch (Exception ex)
            {
                // An exception adds its full text to errorDetails and the method returns Error.
                errorDetails += String.Format("{0}\n", ex);
                rc = RC.Error;
            }
            finally
            {
                FSExtensions.TryDeleteFile(placeholderPdfTempFilepath);
            }

            return rc;
        }

        /// <summary>
        /// Save settings for CopyFile codecs; Codec.Copy casts to this type to read the output
        /// folder and overwrite mode.
        /// </summary>
        private class CCopySettings : CSaveSettings
        {
        }

        /// <summary>
        /// Decides whether a PDF output of the main document needs the closing save link for
        /// attachments. DeleteAll never does and Keep always does; Ignore does only for a non-PDF
        /// main document that can hold attachments and has at least one, the same test
        /// Fill_FormatSaveSettings uses before extracting them for attaching.
        /// </summary>
        private bool ConsiderAttachmentsWhenSaving(IniFile ini, FileType dstf)
        {
            if (dstf == FileType.Pdf && ini.GetBool("Query", "ThisIsMainDocument", false))
            {
                Tp_WhatToDoWithExistingAttachments waToDoWithOriginalAttachments = FormatSaveSettings.FromIni<Pdf_SaveSettings>(ini).whatToDoWithExistingAttachments;

                switch (waToDoWithOriginalAttachments.action)
                {
                    case Tp_WhatToDoWithExistingAttachments.Action.DeleteAll:
                        break;
                    case Tp_WhatToDoWithExistingAttachments.Action.Ignore:
                        FileType srcf;
                        if (tlc.fileInfo.GetFileType(this.mainDocFilepath, out srcf, bySignature: false) == RC.Ok &&
                            srcf != FileType.Pdf && FilesInfo.CanHasAttachments(srcf) && tlc.Fiwr.GetAttachmentsCount(this.mainDocFilepath, ini) > 0)
                        {
                            return true;
                        }
                        break;
                    case Tp_WhatToDoWithExistingAttachments.Action.Keep:
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Main document path set by Convert; read by ConsiderAttachmentsWhenSaving and, through
        /// tlc.Cfw, by Codec when a PDF step gathers the main document's attachments.
        /// </summary>
        private String mainDocFilepath; // Convert or Extract;
        /// <summary>
        /// Name of the section holding page range, multipage mode and output password that only the
        /// applyEditOpers save link applies.
        /// </summary>
        private const string sn_FileReducingSettings = "FileReducingSettings";
        /// <summary>
        /// Metadata kept from the latest Convert1 call; reset there on each call and read by Codec
        /// through tlc.Cfw.
        /// </summary>
        private List<FileMetadataBase> metadataList;

        public partial class Codec
        {
            /// <summary>
            /// Types the helper reads and writes; HasConversion checks pairs against them, and
            /// copies made by the copy constructor share these lists.
            /// </summary>
            private List<FileType> src;
            private List<FileType> dst;
            /// <summary>
            /// The single step this codec performs, set by AddCodec; dstf also selects the save
            /// settings type.
            /// </summary>
            public FileType srcf;
            public FileType dstf;
            public EHelperID helperId;
            /// <summary>
            /// Set on closing save links by BuildCodecChain; makes Fill_Convert add edit operations
            /// and lets FileReducingSettings values apply.
            /// </summary>
            public bool applyEditOpers;
            /// <summary>
            /// Temp output folder of the latest intermediate run; FreeResources deletes it and
            /// clears the field.
            /// </summary>
            private string _tempFolder;
            /// <summary>
            /// Folders made for extracting the main document's attachments; FreeResources deletes
            /// them.
            /// </summary>
            private List<string> _additionalTempFolders;
            public string convertDescription;
            /// <summary>
            /// Job ini of the latest Fill_DE call, read by the Fill_ methods.
            /// </summary>
            private IniFile cini;
            /// <summary>
            /// Exchange objects passed to the TaskProcessor: cde for convert and copy, ocr for OCR;
            /// each Fill_ call builds a new one.
            /// </summary>
            public Convert_DataExchange cde;
            public OCR_DataExchange ocr;
            private readonly TLCore tlc = TLCore.Instance;
            /// <summary>
            /// Defaults to ConvertFile; AddOCRStep and the CopyFile constructor change it, and it
            /// selects the branch in Fill_DE, ProcessFile and SetOutput.
            /// </summary>
            public EProcID procId = EProcID.ConvertFile;

            /// <summary>
            /// Per-file trace output in Convert and OCR appears only at this log level or above.
            /// </summary>
            private const int DetailedLogVerbosity = (int)IXLogger.Verbosity.Debug2;

            /// <summary>
            /// Registry codec made by ConvertFileWrapper's constructor from the helper's reported
            /// type lists.
            /// </summary>
            public Codec(List<EFileType> src, List<EFileType> dst, EHelperID helperId)
            {
                this.src = src.Cast<FileType>().ToList();
                this.dst = dst.Cast<FileType>().ToList();
                this.helperId = helperId;
            }

            /// <summary>
            /// Codec without a helper, used for plain copies; its type lists are not set.
            /// </summary>
            public Codec(EProcID procId)
            {
                this.procId = procId;
                helperId = EHelperID.Unknown;
            }

            /// <summary>
            /// Copy used by AddCodec: only the type lists, shared by reference, and helperId carry
            /// over; procId is ConvertFile and applyEditOpers false in the copy.
            /// </summary>
            public Codec(Codec rhs)
            {
                src = rhs.src;
                dst = rhs.dst;
                helperId = rhs.helperId;
            }

            /// <summary>
            /// Deletes the folders this codec created. Convert1 calls it from its finally block,
            /// after the next link has read the intermediate files.
            /// </summary>
            public void FreeResources()
            {
                void DeleteFolder(string folderpath)
                {
                    tlc.log.Trace("TL.Delete temp folder: \"" + FSExtensions.ToTempVariablePath(folderpath) + "\"");
                    FSExtensions.TryDeleteDirectory(folderpath);
                }

                if (!_tempFolder.IsNullOrEmpty())
                {
                    DeleteFolder(_tempFolder);
                    _tempFolder = null;
                }
                if (!_additionalTempFolders.IsNullOrEmpty())
                {
                    foreach (string folder in _additionalTempFolders)
                    {
                        DeleteFolder(folder);
                    }
                }
            }

            /// <summary>
            /// Stores the job ini and builds the exchange object for the procedure; an unhandled
            /// procId gives UndefinedAction.
            /// </summary>
            public RC Fill_DE(CFileData fd, IniFile ini, bool lastStepInChain)
            {
                cini = ini;
                RC rc = RC.UndefinedAction;
                switch (procId)
                {
                    case EProcID.ConvertFile:
                        rc = Fill_Convert(fd, lastStepInChain);
                        break;
                    case EProcID.CopyFile:
                        rc = Fill_Copy(fd);
                        break;
                    case EProcID.OCR:
                        rc = Fill_OCR(fd);
                        break;
                }
                return rc;
            }

            /// <summary>
            /// Detects the input's type, creates cde with the file, job ini and naming context,
            /// adds the passwords, builds the format save settings, then sets the overwrite mode
            /// from ExistingFileActions (default 0).
            /// </summary>
            private RC Fill_Convert(CFileData fd, bool lastStepInChain)
            {
                cde = null;
                FileType srcType;
                RC rc = tlc.fileInfo.GetFileType(fd.m_sFileName, out srcType, false);
                if (rc != RC.Ok)
                {
                    return rc;
                }

                cde = new Convert_DataExchange()
                {
                    sFile = fd.m_sFileName,
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper,
                };
                // SrcPwd holds every password to try, including the output password
                // PrepareIniForConvert appended.
                cde.saPassword.AddAll(cini.GetStringList("Query", "SrcPwd", null));

                rc = Fill_FormatSaveSettings(cde, lastStepInChain, fd.m_sFileName, srcType);
                if (rc != RC.Ok)
                {
                    return rc;
                }

                (cde.SaveSettings as CSaveSettings).nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", 0);
                if (applyEditOpers)
                {
                    AddEditOpers();
                }
                return RC.Ok;
            }

            /// <summary>
            /// Copy needs no type detection: cde holds the file and CCopySettings with OutFolder
            /// and overwrite mode, and SetOutput may replace the folder afterwards.
            /// </summary>
            private RC Fill_Copy(CFileData fd)
            {
                cde = new Convert_DataExchange()
                {
                    sFile = fd.m_sFileName,
                    SaveSettings = new CCopySettings() { sOutFolder = cini.GetString("Query", "OutFolder", "") },
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper,
                };
                (cde.SaveSettings as CCopySettings).nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", 0);
                return RC.Ok;
            }

            /// <summary>
            /// OCR exchange: resolution from OCRRasterizationResolution (default 300), passwords
            /// from SrcPwd, languages cast from the OcrLanguages integers, and PDF save settings
            /// covering all pages.
            /// </summary>
            private RC Fill_OCR(CFileData fd)
            {
                ocr = null;
                FileType srcType;
                RC rc = tlc.fileInfo.GetFileType(fd.m_sFileName, out srcType, false);
                if (rc != RC.Ok)
                {
                    return rc;
                }

                ocr = new OCR_DataExchange()
                {
                    sFile = fd.m_sFileName,
                    nOCRResolution = cini.GetInt("Query", "OCRRasterizationResolution", 300),
                    jobIniFile = cini,
                    mw = fd.m_MacrosWrapper,
                };
                ocr.saPassword.AddAll(cini.GetStringList("Query", "SrcPwd", null));

                // The language set is sent empty when OcrLanguages is absent.
                ocr.OCRLanguages = new HashSet<OCRLanguage>();
                List<int> languages = cini.GetIntList("Query", "OcrLanguages");
                if (languages != null)
                {
                    languages.ForEach(lang => ocr.OCRLanguages.Add((OCRLanguage)lang));
                }

                CPDFSaveSettings saveSettings = new CPDFSaveSettings()
                {
                    sPageRange = "all",
                    sOutFolder = cini.GetString("Query", "OutFolder", ""),
                };
                ocr.SaveSettings = saveSettings;
                saveSettings.nOverwriteExistingFile = (ExistingFileActions)cini.GetInt("Query", "ExistingFileActions", 0);
                return RC.Ok;
            }

            /// <summary>
            /// Chooses save settings by dstf, then applies page range, multipage mode, output
            /// folder and raster options. Dxf, Csv and any unlisted type return
            /// FileFormatNotSupported, which Convert1 treats as this codec failing.
            /// </summary>
            private RC Fill_FormatSaveSettings(Convert_DataExchange cde, bool lastStepInChain, string srcFilepath, FileType srcf)
            {
                CSaveSettings saveSettings;
                EMultipageMode multipageMode;
                switch (dstf)
                {
                    case FileType.DocX:
                        saveSettings = new CDOCXSaveSettings() { ds = FormatSaveSettings.FromIni<DocX_SaveSettings>(cini) };
                        break;
                    case FileType.XlsX:
                        saveSettings = new CXLSXSaveSettings();
                        break;
                    case FileType.Gif:
                        saveSettings = new CGIFSaveSettings() { gs = FormatSaveSettings.FromIni<Gif_SaveSettings>(cini) };
                        break;
                    case FileType.Jpeg:
                        saveSettings = new CJPEGSaveSettings() { js = FormatSaveSettings.FromIni<Jpeg_SaveSettings>(cini) };
                        break;
                    case FileType.Pdf:
                        CPDFSaveSettings pdfSettings = new CPDFSaveSettings()
                        {
                            ps = FormatSaveSettings.FromIni<Pdf_SaveSettings>(cini),
                            bGrayScale = cini.GetBool("Query", "Grayscale", false),
                        };
                        // PDF fields are copied from Pdf_SaveSettings read from the job ini;
                        // MinSize counts as on for any value above 0.
                        pdfSettings.nPDFFileVersion = (EPDFFileVersion)pdfSettings.ps.PdfFileVersion;
                        pdfSettings.nPDFType = pdfSettings.ps.PdfA ? PDFType.pdfa : PDFType.regular;
                        pdfSettings.bMinSize = pdfSettings.ps.MinSize > 0;
                        pdfSettings.bText2Curves = pdfSettings.ps.Text2Curves;
                        pdfSettings.pageCreationWidth = pdfSettings.ps.PageCreationWidth;
                        pdfSettings.pageCreationHeight = pdfSettings.ps.PageCreationHeight;
                        pdfSettings.bKeepBookmarks = pdfSettings.ps.KeepBookmarks;
                        pdfSettings.sNewFileBookmarksTitleTemplate = pdfSettings.ps.NewFileBookmarksTitleTemplate;
                        // Only the last step of the main document's conversion gathers the main
                        // document's existing attachments, under the same test as the Ignore
                        // branch of ConsiderAttachmentsWhenSaving.
                        if (lastStepInChain && cini.GetBool("Query", "ThisIsMainDocument", false))
                        {

                            // Attachments of a non-PDF main document are merged with the new ones
                            FileType mainDocType;
                            if (pdfSettings.ps.whatToDoWithExistingAttachments.action == Tp_WhatToDoWithExistingAttachments.Action.Ignore &&
                                tlc.fileInfo.GetFileType(tlc.Cfw.mainDocFilepath, out mainDocType, false) == RC.Ok &&
                                mainDocType != FileType.Pdf && FilesInfo.CanHasAttachments(mainDocType) &&
                                tlc.Fiwr.GetAttachmentsCount(tlc.Cfw.mainDocFilepath, cini) > 0)
                            {
                                // The folder is recorded before extraction, so FreeResources
                                // deletes it even when extraction fails or returns nothing.
                                string attFolder = FSExtensions.GetUniqueFolderName(tlc.tempFolderPath, "att", true);
                                (_additionalTempFolders ?? (_additionalTempFolders = new List<string>())).Add(attFolder);
                                List<Entry> attachments;
                                if (tlc.Cfw.ExtractAllTopContentToFolder(cini, tlc.Cfw.mainDocFilepath, mainDocType, attFolder, out attachments) == RC.Ok &&
                                    !attachments.IsNullOrEmpty())
                                {
                                    // Extracted files are appended to any files already listed for
                                    // attaching.
                                    if (pdfSettings.ps.filesForAttaching == null)
                                    {
                                        pdfSettings.ps.filesForAttaching = new List<Tp_FileForAttachmentData>();
                                    }
                                    foreach (Entry attachment in attachments)
                                    {
                                        pdfSettings.ps.filesForAttaching.Add(new Tp_FileForAttachmentData() { filePath = attachment.path });
                                    }
                                }
                            }
                        }
                        saveSettings = pdfSettings;
                        break;
                    case FileType.Bmp:
                        saveSettings = new CBMPSaveSettings() { bs = FormatSaveSettings.FromIni<Bmp_SaveSettings>(cini) };
                        break;
                    case FileType.Png:
                        saveSettings = new CPNGSaveSettings() { ps = FormatSaveSettings.FromIni<Png_SaveSettings>(cini) };
                        break;
                    case FileType.Rtf:
                        saveSettings = new CRTFSaveSettings();
                        break;
                    case FileType.Text:
                        saveSettings = new CTEXTSaveSettings();
                        break;
                    case FileType.Tiff:
                        saveSettings = new CTIFFSaveSettings() { ts = FormatSaveSettings.FromIni<Tiff_SaveSettings>(cini) };
                        break;
                    case FileType.Xps:
                        saveSettings = new CXPSSaveSettings() { xs = FormatSaveSettings.FromIni<Xps_SaveSettings>(cini) };
                        break;
                    case FileType.Dxf:
                    case FileType.Csv:
                    default:
                        return RC.FileFormatNotSupported;
                }

                // Metadata gathered by Convert1 on the wrapper exposed as tlc.Cfw is attached to
                // every step's settings.
                saveSettings.metadataList = tlc.Cfw.metadataList;

                // With FileReducingSettings present, only the applyEditOpers save link applies its
                // page range, multipage mode (default 2) and, for PDF, the output password; other
                // steps keep all pages and AsIs. Without the section the first step here reads
                // PageRange and MultipageType from Query and removes them from the shared ini, so
                // later steps of the same job get "all" and 2.
                if (cini.HasSection(sn_FileReducingSettings))
                {
                    if (applyEditOpers)
                    {
                        saveSettings.sPageRange = cini.GetString(sn_FileReducingSettings, "PageRange", "all");
                        multipageMode = (EMultipageMode)cini.GetInt(sn_FileReducingSettings, "MultipageType", 2);
                        CPDFSaveSettings pdfSaveSettings = saveSettings as CPDFSaveSettings;
                        if (pdfSaveSettings != null)
                        {
                            pdfSaveSettings.sDstPassword = cini.GetString(sn_FileReducingSettings, "DstPwd", "");
                        }
                    }
                    else
                    {
                        saveSettings.sPageRange = "all";
                        multipageMode = EMultipageMode.AsIs;
                    }
                }
                else
                {
                    saveSettings.sPageRange = cini.GetString("Query", "PageRange", "all");
                    cini.RemoveKey("Query", "PageRange");
                    multipageMode = (EMultipageMode)cini.GetInt("Query", "MultipageType", 2);
                    cini.RemoveKey("Query", "MultipageType");
                }

                // This folder is provisional; SetOutput sets the final one right after Fill_DE.
                saveSettings.sOutFolder = cini.GetString("Query", "OutFolder", "");

                CMultipageSaveSettings multipageSettings = saveSettings as CMultipageSaveSettings;
                if (multipageSettings != null)
                {
                    // Combining with an existing file is only done by the last step
                    if (!lastStepInChain && multipageMode == EMultipageMode.Append)
                    {
                        // Intermediate steps never append, so a temp file is not merged into the
                        // target; only the last step keeps Append.
                        multipageMode = EMultipageMode.AsIs;
                    }
                    multipageSettings.nMultipageMode = multipageMode;
                    // SplitStep defaults to 1.
                    multipageSettings.splitStep = cini.GetInt("Query", "SplitStep", 1);
                    if (multipageMode == EMultipageMode.Append)
                    {
                        // Appending writes to the file named by CombineFile, or "Combine." plus
                        // the type's extension when absent, by replacing the naming template;
                        // InsertTo defaults to -1.
                        cde.mw.outFileNameTemplate = cini.GetString("Query", "CombineFile", "Combine." + tlc.fileInfo.GetFileExtensionByType(dstf, "ext"));
                        multipageSettings.insertTo = cini.GetInt("Query", "InsertTo", -1);
                    }
                }

                CRasterSaveSettings rasterSettings = saveSettings as CRasterSaveSettings;
                if (rasterSettings != null)
                {
                    // Raster outputs use RasterizationResolution (default 300) and antialiasing
                    // unless switched off.
                    rasterSettings.nResolution = cini.GetInt("Query", "RasterizationResolution", 300);
                    rasterSettings.bUseAntialiasing = cini.GetBool("Query", "UseAntialiasing", true);
                }

                cde.SaveSettings = saveSettings;
                return RC.Ok;
            }

            /// <summary>
            /// Runs the prepared procedure and on success adds its output files to outFilesList; an
            /// unhandled procId returns UndefinedAction and adds nothing.
            /// </summary>
            public RC ProcessFile(List<CFileData> outFilesList)
            {
                RC rc = RC.UndefinedAction;
                switch (procId)
                {
                    case EProcID.ConvertFile:
                        rc = Convert();
                        if (rc == RC.Ok)
                        {
                            outFilesList.AddRange(cde.saOutFilesList);
                        }
                        break;
                    case EProcID.CopyFile:
                        rc = Copy();
                        if (rc == RC.Ok)
                        {
                            outFilesList.AddRange(cde.saOutFilesList);
                        }
                        break;
                    case EProcID.OCR:
                        rc = OCR();
                        if (rc == RC.Ok)
                        {
                            outFilesList.AddRange(ocr.saOutFilesList);
                        }
                        break;
                }
                return rc;
            }

            /// <summary>
            /// Sends cde to the TaskProcessor with this codec's helper; Ok without output files
            /// becomes InternalError, so Convert1 never moves on with an empty file list.
            /// </summary>
            public RC Convert()
            {
                cde.helperID = helperId;
                RC rc = tlc.tpImpl.ConvertFile(ref cde);
                if (rc == RC.Ok && cde.saOutFilesList.IsEmpty())
                {
                    rc = RC.InternalError;
                }

                if (rc == RC.Ok && (int)tlc.log.Level >= DetailedLogVerbosity)
                {
                    string str = string.Format("Codec \"{0}\" converted {1} file(s):\n", helperId, cde.saOutFilesList.Count);
                    foreach (CFileData fd in cde.saOutFilesList)
                    {
                        str += string.Format("\t\"{0}\", file size: {1}\n", LongPath.GetFileNameOnly(fd.m_sFileName), fd.m_nFileSize);
                    }
                    tlc.log.Trace(str);
                }
                return rc;
            }

            /// <summary>
            /// Copies cde.sFile into the output folder under the same name, mapping Overwrite and
            /// Skip directly and any other action to Rename; an exception leaves rc at FileIOError.
            /// </summary>
            public RC Copy()
            {
                RC rc = RC.FileIOError;
                try
                {
                    CCopySettings copySettings = (CCopySettings)cde.SaveSettings;
                    string dstFilepath = LongPath.CombineTwo(LongPath.GetLongFullPath(copySettings.sOutFolder), LongPath.GetFileNameOnly(cde.sFile));

                    FSExtensions.CopyCollisionMode mode;
                    switch (copySettings.nOverwriteExistingFile)
                    {
                        case ExistingFileActions.Overwrite:
                            mode = FSExtensions.CopyCollisionMode.Overwrite;
                            break;
                        case ExistingFileActions.Skip:
                            mode = FSExtensions.CopyCollisionMode.Skip;
                            break;
                        default:
                            mode = FSExtensions.CopyCollisionMode.Rename;
                            break;
                    }

                    FSExtensions.TryCopyFile(cde.sFile, dstFilepath, mode);
                    cde.saOutFilesList.Add(new CFileData() { m_sFileName = dstFilepath });
                    rc = RC.Ok;
                }
                catch
                {
                }
                return rc;
            }

            /// <summary>
            /// OCR counterpart of Convert, with the same rule for empty output and the same trace
            /// listing.
            /// </summary>
            public RC OCR()
            {
                ocr.helperID = helperId;
                RC rc = tlc.tpImpl.OCRFile(ref ocr);
                if (rc == RC.Ok && ocr.saOutFilesList.IsEmpty())
                {
                    rc = RC.InternalError;
                }

                if (rc == RC.Ok && (int)tlc.log.Level >= DetailedLogVerbosity)
                {
                    string str = string.Format("Codec \"{0}\" OCRed {1} file(s):\n", helperId, ocr.saOutFilesList.Count);
                    foreach (CFileData fd in ocr.saOutFilesList)
                    {
                        str += string.Format("\t\"{0}\", file size: {1}\n", LongPath.GetFileNameOnly(fd.m_sFileName), fd.m_nFileSize);
                    }
                    tlc.log.Trace(str);
                }
                return rc;
            }

            /// <summary>
            /// Sets the output folder of the prepared exchange: the job's outFolder on the last
            /// step, otherwise a new unique "cvc" folder under tempFolder, remembered for
            /// FreeResources. Returns BadData when the exchange has no CSaveSettings.
            /// </summary>
            public RC SetOutput(string tempFolder, string outFolder, bool lastStep)
            {
                CSaveSettings saveSettings = null;
                switch (procId)
                {
                    case EProcID.ConvertFile:
                    case EProcID.CopyFile:
                        saveSettings = cde.SaveSettings as CSaveSettings;
                        break;
                    case EProcID.OCR:
                        saveSettings = ocr.SaveSettings as CSaveSettings;
                        break;
                }

                if (saveSettings == null)
                {
                    return RC.BadData;
                }

                if (lastStep)
                {
                    saveSettings.sOutFolder = outFolder;
                }
                else
                {
                    // Intermediate results go into a temp folder
                    _tempFolder = FSExtensions.GetUniqueFolderName(tempFolder, "cvc", true);
                    saveSettings.sOutFolder = _tempFolder;
                }
                return RC.Ok;
            }

            /// <summary>
            /// The two types are checked separately, so a helper listing Doc and Pdf as sources and
            /// Pdf and Tiff as destinations also reports Doc-&gt;Tiff.
            /// </summary>
            public bool HasConversion(FileType srcFileType, FileType dstFileType)
            {
                return src.Any(x => x == srcFileType) && dst.Any(x => x == dstFileType);
            }

            /// <summary>
            /// Forwards to TLCore.PrepareImageWatermark.
            /// </summary>
            private bool PrepareImageWatermark(CImageFileOnPageWatermark w, MacrosWrapper pr)
            {
                return tlc.PrepareImageWatermark(w, pr);
            }
        }
    }
}
