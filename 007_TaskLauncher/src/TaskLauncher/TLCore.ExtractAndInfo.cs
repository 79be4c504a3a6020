/*
 * Handles email sending, content extraction, metadata, bookmark, file-type, blank-page and FTP
 * listing requests by handing them to the task processor (tpImpl) or to the extraction and
 * file-info wrappers. The ini-driven handlers read their parameters from the "Query" section and
 * print progress to the console. On success they clear the ini, write a "Result" section starting
 * with Retcode, and return its text through the result reference. Typed entry points such as
 * ExtractContentToTempFolder, ExtractFile and the list-returning GetFileMetadata build a Query ini
 * in code and call the same handlers. An exception from a task processor call becomes
 * RC.InternalError, with its message added to errorDetails and the helper log pulled into the log.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using CaldaZa;
using TaskProcessor;
using TaskProcessor.Communicator;
using Utils;
using Image = System.Drawing.Image;

namespace TaskLauncher
{
    internal partial class TLCore
    {
        /// <summary>
        /// Created on first access and reused afterwards, so every extraction call goes through one
        /// wrapper instance.
        /// </summary>
        internal ExtractContentWrapper Ecw => _ecw ?? (_ecw = new ExtractContentWrapper());
        internal FileInfoWrapper Fiwr => _fiwr ?? (_fiwr = new FileInfoWrapper());

        /// <summary>
        /// Sends one message built from the SMTP settings in the Query section. On success the ini
        /// is replaced by a Result section holding only Retcode. On failure the server's login
        /// details are added to errorDetails. If an exception escapes, the method returns
        /// InternalError at once and skips the console and UI updates at the end.
        /// </summary>
        RC SendEMail(IniFile ini, ref string result, ref string errorDetails)
        {
            RC rc;
            var isTPHelpersFault = false;
            try
            {
		        // The SSL mode is taken from ResolveAutoSsl rather than read directly from the
		        // settings, then cast to the task processor's enum.
		        var rrs = Tp_SMTPServerSettings.FromIni(ini, "Query");

		        var dx = new ITaskProc.SMTP_SendMessages_DataExchange
                {
                    sServerName = rrs.server,
                    ssl = (ITaskProc.SslMode)rrs.ResolveAutoSsl(),
                    authentication = (ITaskProc.ESmtpAuthentication)rrs.authentication,
                    nServerPort = rrs.port,
                    sUserName = rrs.userName,
                    sPassword = rrs.password,

                    from = new ITaskProc.CMailMSGAddress
                    {
                        sEmail = rrs.fromAddress,
                        sPersonName = rrs.person
                    },
                    messagesList = new List<ITaskProc.CMSGItemData>(1)
                    {
                        new ITaskProc.CMSGItemData
                        {
                            // Starts empty and is filled from the semicolon-separated address
                            // string below.
                            targets = new List<ITaskProc.CMailMSGAddress>(),
                            sSubject = rrs.subject,
                            sMessageTXTBody = rrs.body,
                            sMessageFilePath = rrs.body_textOrHtmlFilepath,
                            saAttachments = ini.GetIndexedStrings("Attachments",  @"F_")
                        }
                    }
                }; // SMTP_SendMessages_DataExchange

		        // Empty entries are dropped. For example, "a@x;;b@y;" gives two recipients, and
		        // each one gets the sender's person name.
		        var toList = rrs.toAddress.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
		        foreach (var tt in toList)
		        {
			        dx.messagesList.First().targets.Add(new ITaskProc.CMailMSGAddress
			        {
				        sEmail = tt,
				        sPersonName = rrs.person
			        });
		        }

		        rc = tpImpl.SendSMTPMessages(ref dx);
		        if (rc != RC.Ok)
		        {
			        // A newline separator is added only when errorDetails already holds text, so a
			        // first error does not start with a blank line.
			        if (!String.IsNullOrEmpty(errorDetails))
			        {
				        errorDetails += "\n";
			        }
			        errorDetails += dx.loginErrorDetails;
		        }
	        }
            catch (Exception exi)
            {
                // Unlike the login-error path, this always puts a newline before the exception
                // message, even when errorDetails was empty.
                errorDetails += "\n" + exi.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
                isTPHelpersFault = true;
                return RC.InternalError;
            }

	        if (rc == RC.Ok)
	        {
		        con.Ok("Ok\n");
		        ini.ClearSections();
		        ini.SetInt("Result", "Retcode", (int)rc);
		        result = ini.ToString();
	        }
	        else
	        {
		        // The verbose helper log is only appended for ordinary failures. The exception
		        // path has already pulled that log into the log.
		        if (!isTPHelpersFault)
		        {
			        log.TryAppendFromTPHelperLog_IfVerbose(rc);
		        }
		        con.Error("Error: " + rc.GetDescription() + "\n");
	        }
	        tlapp.ForceRefreshUI();
	        return rc;
        }

        /// <summary>
        /// Wraps the list-returning overload and turns its entries into ini text. Two extracted
        /// files give Files=2 plus keys F_0 and F_1 holding their paths. Any other return code,
        /// NoErr_NothingToDo included, leaves result untouched.
        /// </summary>
        public RC ExtractContent(IniFile ini, ref string result, ref string errorDetails)
        {
            List<Archive.Entry> extractedFiles;
            var rc = ExtractContent(ini, out extractedFiles);
            if (rc == RC.Ok)
            {
                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                ini.SetInt("Result", "Files", extractedFiles.Count);
                for (int i=0; i < extractedFiles.Count; i++)
                    ini.SetString("Result",@"F_" + i, extractedFiles[i].path);
                result = ini.ToString();
            }
            return rc;
        }

        /// <summary>
        /// extractedFiles is filled by the extraction wrapper from the Query keys.
        /// NoErr_NothingToDo is reported as a warning rather than an error, and callers decide
        /// whether to treat it as success.
        /// </summary>
        public RC ExtractContent(IniFile ini, out List<Archive.Entry> extractedFiles)
        {
            extractedFiles = null;

            con.Print("ExtractContent\n", 0xFFFFFFFF, 0xFF000000);
            RC rc = Ecw.ExtractContent(ini, ref extractedFiles);
            
            if (rc == RC.Ok)
            {
                con.Ok(" Ok \n");
            }
            else if (rc == RC.NoErr_NothingToDo)
            {
                con.Warning(rc.GetDescription() + "\n");
            }
            else
            {
                con.Error(" Error: " + rc.GetDescription() + "\n");
            }
            tlapp.ForceRefreshUI();
            return rc;
        }

        /// <summary>
        /// Extracts a file, its nested archives and its attachments into a new unique folder under
        /// tempFolderPath. The folder path is returned through tempFolder even when extraction
        /// fails, and it is not deleted here.
        /// </summary>
        public RC ExtractContentToTempFolder(string filepath, List<string> srcPwd, out string tempFolder, out List<Archive.Entry> extractedFiles, List<string> extractIncludeMask = null, List<string> extractExcludeMask = null, SortAttachments sortAttachments = SortAttachments.Name, bool putMainDocFilenameBeforeItsAttachmentsInList = true)
        {
            extractedFiles = null;
            // The folder name is chosen before extraction, so tempFolder is set even if
            // ExtractContent returns an error.
            tempFolder =  FSExtensions.GetUniqueFolderName(tempFolderPath, "att", true);
            
            var ini = new IniFile();
            ini.SetString("Query", "Filepath", filepath);
            ini.SetString("Query", "OutFolder", tempFolder);
            ini.SetStringList("Query", "ExtractIncludeMask", extractIncludeMask);
            ini.SetStringList("Query", "ExtractExcludeMask", extractExcludeMask);
            // Nested archives are always unpacked on this path, unlike ExtractFile, which turns it
            // off.
            ini.SetBool("Query", "ExtractNestedArchives", true);
            ini.SetStringList("Query", "SrcPwd", srcPwd);
            ini.SetBool("Query", "ExtractAttachments", true);
            ini.SetInt("Query", "SortAttachments", (int)sortAttachments);
            ini.SetBool("Query", "PutMainDocFilenameBeforeItsAttachmentsInList", putMainDocFilenameBeforeItsAttachmentsInList);
            var rc = ExtractContent(ini, out extractedFiles);

            // NothingToDo is reported as Ok, so a caller can get Ok while extractedFiles is null
            // or empty and must check the list.
            return rc == RC.NoErr_NothingToDo
                ? RC.Ok
                : rc;
        }

        /// <summary>
        /// Extracts one inner file from an archive by restricting the include mask to its path. The
        /// path of the first extracted entry is returned.
        /// </summary>
        public RC ExtractFile(string arcFilepath, string innerFilepath, string outFolder, out string resultFilepath, List<string> srcPwd)
        {
            resultFilepath = "";
            var ini = new IniFile();
            ini.SetString("Query", "Filepath", arcFilepath);
            ini.SetString("Query", "OutFolder", outFolder);
            // The inner path is appended to a fixed mask prefix so that only that entry matches.
            ini.SetString("Query", "ExtractIncludeMask", "(_|_)<*>" + innerFilepath);
            ini.SetInt("Query", "UnknownAttachmentAction", 0);
            ini.SetBool("Query", "ExtractNestedArchives", false);
            ini.SetStringList("Query", "SrcPwd", srcPwd);
            ini.SetBool("Query", "ExtractAttachments", true);
            List<Archive.Entry> extractedFiles;
            var rc = ExtractContent(ini, out extractedFiles);
            if (rc == RC.Ok)
            {
                // An Ok result with nothing extracted means the inner path did not match, so it is
                // reported as FileNotFound.
                if (extractedFiles.IsNullOrEmpty())
                {
                    rc = RC.FileNotFound;
                }
                else
                {
                    resultFilepath = extractedFiles[0].path;
                }
            }

            // After the FileNotFound check, NothingToDo still maps to Ok, and in that case
            // resultFilepath stays "".
            return rc == RC.NoErr_NothingToDo
                ? RC.Ok
                : rc;
        }

        /// <summary>
        /// Asks the task processor for the document's bookmarks. It writes Count and one Bookmark_
        /// key per entry. An empty or null list gives Count=0 and no indexed keys.
        /// </summary>
        RC GetFileBookmarkList(IniFile ini, ref string result, ref string errorDetails)
        {
            var filepath = ini.GetString("Query", "Filepath", "");
            if (filepath.IsNullOrEmpty())
                return RC.BadFilename;

            // The query ini is passed along as jobIniFile, so the task processor can read extra
            // Query options beyond the file path.
            var dx = new ITaskProc.GetInfo_DataExchange(null) {
                                        sFile = filepath,
                                        nMode = ITaskProc.EGetInfoMode.GetBookmarkList,
                                        jobIniFile = ini
                                    };
            con.Print("Get bookmark list: " + filepath + "\n", 0xFFFFFFFF, 0xFF000000);
            RC rc;
            try
            {
                rc = tpImpl.GetDocInfo(ref dx);
            }
            catch (Exception exi)
            {
                errorDetails += "\n" + exi.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
                return RC.InternalError;
            }

            if (rc == RC.Ok)
            {
                con.Ok("Ok\n");

                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                if (dx.bookmarkList.IsNullOrEmpty())
                    ini.SetInt("Result", "Count", 0);
                else
                {
                    ini.SetInt("Result", "Count", dx.bookmarkList.Count);
                    ini.SetIndexedStrings(dx.bookmarkList, "Result", @"Bookmark_");
                }
                result = ini.ToString();
            }
            else
                con.Error("Error: " + rc.GetDescription() + "\n");
            tlapp.ForceRefreshUI();
            return rc;
        }

        /// <summary>
        /// Typed entry point: it builds a Query ini and runs it through the list overload, which
        /// calls the data-exchange overload. Any errorDetails text is dropped.
        /// </summary>
        internal RC GetFileMetadata(string filepath, in List<string> srcPwd, bool binaryToReadable, out List<ITaskProc.FileMetadataBase> result)
        {
            result = null;
            var ini = new IniFile();
            ini.SetString("Query", "Verb", "GetFileMetadata");
            ini.SetString("Query", "Filepath", filepath);
            ini.SetStringList("Query", "SrcPwd", srcPwd);
            ini.SetBool("Query", "ExpandBinaryToReadable", binaryToReadable);
            var errorDetails = "";
            return GetFileMetadata(ini, out result, ref errorDetails);
        }

        /// <summary>
        /// Core metadata call shared by the other overloads. ide is set as soon as the path is
        /// valid, so on a non-Ok return it may still hold a partly filled exchange object. A
        /// missing path returns BadFilename with ide left null.
        /// </summary>
        internal RC GetFileMetadata(IniFile ini, out ITaskProc.GetInfo_DataExchange ide, ref string errorDetails)
        {
            ide = null;

            var filepath = ini.GetString("Query", "Filepath", "");
            if (filepath.IsNullOrEmpty())
                return RC.BadFilename;

            ide = new ITaskProc.GetInfo_DataExchange(null) {
                                        sFile = filepath,
                                        nMode = ITaskProc.EGetInfoMode.GetFileMetadata,
                                        jobIniFile = ini
                                    };
            con.Print("Get metadata: " + filepath + "\n", 0xFFFFFFFF, 0xFF000000);
            // This starting value is only seen if GetDocInfo throws, and that path returns
            // InternalError instead.
            var rc = RC.UndefinedError;
            try
            {
                rc = tpImpl.GetDocInfo(ref ide);
            }
            catch (Exception exi)
            {
                errorDetails += "\n" + exi.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
                return RC.InternalError;
            }

            if (rc == RC.Ok)
            {
                con.Ok("Ok\n");
            }
            else
            {
                con.Error("Error: " + rc.GetDescription() + "\n");
            }
            tlapp.ForceRefreshUI();
            return rc;
        }

        /// <summary>
        /// Exposes only the metadata list. result stays null unless the call returns Ok.
        /// </summary>
        internal RC GetFileMetadata(IniFile ini, out List<ITaskProc.FileMetadataBase> result, ref string errorDetails)
        {
            result = null;
            ITaskProc.GetInfo_DataExchange ide;
            var rc = GetFileMetadata(ini, out ide, ref errorDetails);
            if (rc == RC.Ok)
            {
                result = ide.metadataList;
            }
            return rc;
        }

        /// <summary>
        /// Turns the metadata list into ini text. PDF and MSG entries become key/value sections of
        /// their own. Other entries are either expanded (EXIF only) or stored as raw bytes under a
        /// key named after their type.
        /// </summary>
        RC GetFileMetadata(IniFile ini, ref string result, ref string errorDetails)
        {
            // The flag is read before the core call because ClearSections below removes the Query
            // section.
            var editExternaBinaries = ini.GetBool("Query", "ExpandBinaryToReadable", false);
            var rc = GetFileMetadata(ini, out ITaskProc.GetInfo_DataExchange dx, ref errorDetails);

            if (rc == RC.Ok)
            {
                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                // Count gives the number of metadata entries, not the number of keys written. PDF
                // and MSG entries add keys to other sections, and skipped entries add nothing.
                if (dx.metadataList.IsNullOrEmpty())
                    ini.SetInt("Result", "Count", 0);
                else
                {
                    ini.SetInt("Result", "Count", dx.metadataList.Count);
                    foreach (var md in dx.metadataList)
                    {
                        var mdt = ResolveMDT(md);
                        if (mdt == MetadataType.Pdf)
                        {
                            // The exact-type match in ResolveMDT guarantees that this cast
                            // succeeds.
                            var pdfMd = md as ITaskProc.FileMetadataPdf;
                            foreach (var it in pdfMd.info)
                            {
                                // Empty values are left out, so a missing PDF key means the value
                                // was empty or absent.
                                if (!it.Value.IsNullOrEmpty())
                                    ini.SetString("PDF", it.Key, it.Value);
                            }
                            continue;
                        }
                        else if (md is ITaskProc.FileMetadataMSG)
                        {
                            var msgMd = md as ITaskProc.FileMetadataMSG;
                            foreach (var it in msgMd.info)
                            {
                                if (!it.Value.IsNullOrEmpty())
                                    ini.SetString("MSG", it.Key, it.Value);
                            }
                            continue;
                        }
                        // When expansion is on, only EXIF blobs are written, as UTF-16 text parsed
                        // into the ini. IPTC, ICC, XMP and unknown entries are skipped entirely
                        // instead of being stored as bytes.
                        if (editExternaBinaries)
                        {
                            if (mdt == MetadataType.Exif)
                                ini.LoadFromResource(Encoding.Unicode.GetString(md.binaryData));
                            continue;
                        }
                        // An unrecognised type resolves to MetadataType.Unknown, which formats as
                        // the key "Unknown".
                        ini.SetBytes("Result", $"{mdt}", md.binaryData);
                    }
                }
                result = ini.ToString();
            }
            return rc;
        }

        /// <summary>
        /// The check compares exact runtime types, so a subclass of any listed metadata class
        /// resolves to the Unknown marker.
        /// </summary>
        MetadataType ResolveMDT(ITaskProc.FileMetadataBase obj)
        {
            if (obj.GetType() == typeof(ITaskProc.FileMetadataExif))
                return MetadataType.Exif;
            else if (obj.GetType() == typeof(ITaskProc.FileMetadataIptc))
                return MetadataType.Iptc;
            else if (obj.GetType() == typeof(ITaskProc.FileMetadataIcc))
                return MetadataType.Icc;
            else if (obj.GetType() == typeof(ITaskProc.FileMetadataXmp))
                return MetadataType.Xmp;
            else if (obj.GetType() == typeof(ITaskProc.FileMetadataPdf))
                return MetadataType.Pdf;
            else if (obj.GetType() == typeof(ITaskProc.FileMetadataMSG))
                return MetadataType.Unknown;
            // Unknown is the marker for an unknown kind, and callers fall through to the blob branch
            // with it.
            return MetadataType.Unknown;
        }

        /// <summary>
        /// Adds one blank page after the last page of a multipage document. The size is copied from
        /// the current last page, and the file is overwritten in place. For example, a 3-page file
        /// gets an insert keyed 3 that copies the size of page index 2.
        /// </summary>
        public RC AppendExtraBlankPage(string filepath)
        {
            log.Info($"Try {nameof(AppendExtraBlankPage)}: " + LongPath.GetFileNameOnly(filepath));
            if (filepath.IsNullOrEmpty())
                return RC.BadFilename;
            FileType fileType;
            var rcTemp1 = fileInfo.GetFileType(filepath, out fileType);
            // The type check only blocks when detection succeeds. If detection fails, the method
            // goes on and relies on the page count.
            if (rcTemp1 == RC.Ok && !FilesInfo.CanBeMultipage(fileType))
            {
                return RC.UnsupportedFileType;
            }

            var pagesCount = Fiwr.FastGetPagesCount(filepath);
            // -1 is the wrapper's failure value for the page count.
            if (pagesCount == -1)
                return RC.BadFilename;
            
            var rc = RC.UndefinedError;
            var outFolder = "";
            try
            {
                outFolder = FSExtensions.GetUniqueFolderName(tempFolderPath, "aebp");
                var dx = new ITaskProc.Convert_DataExchange
                             {
                                 sFile = filepath,
                                 EditOperationsList = new List<ITaskProc.CPerPageAction>
                                                          {
                                                              new ITaskProc.CInsertEmptyPages
                                                                  {
                                                                      // "all" here and in SaveSettings keeps every
                                                                      // existing page. The insert position comes from the
                                                                      // dictionary key.
                                                                      sPageRange = "all",
                                                                      pagesToInsert = new Dictionary<int, List<ITaskProc.CPageSizeToInsert>>
                                                                                          {
                                                                                              {
                                                                                                  pagesCount, new List<ITaskProc.CPageSizeToInsert>
                                                                                                                  {
                                                                                                                      new ITaskProc.CPageSizeToInsert
                                                                                                                          {
                                                                                                                              bUseExistingPageSize = true,
                                                                                                                              nExistingPageIndex = (pagesCount - 1)
                                                                                                                          }
                                                                                                                  }
                                                                                              }
                                                                                          }

                                                                  }
                                                          },
                                 helperID = ITaskProc.EHelperID.PatagamesPdfium,
                                 SaveSettings = new ITaskProc.CPDFSaveSettings
                                 {
                                     sPageRange = "all",
                                     nMultipageMode = ITaskProc.EMultipageMode.AsIs,
                                     sOutFolder = outFolder
                                 }
                             };
                // Conversion writes into the temporary outFolder. The result is then copied over
                // the source file, overwriting it.
                rc = tpImpl.ConvertFile(ref dx);
                if (rc == RC.Ok && dx.saOutFilesList.IsNullOrEmpty())
                {
                    rc = RC.FileNotFound;
                }
                
                if (rc == RC.Ok)
                {
                    // Only the first output file is used. With EMultipageMode.AsIs a single output
                    // document is expected.
                    rc = FSExtensions.TryCopyFile(dx.saOutFilesList[0].m_sFileName, filepath, FSExtensions.CopyCollisionMode.Overwrite)
                        ? RC.Ok
                        : RC.CopyFileFailed;
                }
            }
            catch
            {

            }
            finally
            {
                // The temporary folder is removed on every exit from the try, whether the copy
                // succeeded or an exception occurred.
                FSExtensions.TryDeleteDirectory(outFolder);
                log.Info($"{nameof(AppendExtraBlankPage)}: " + rc.GetDescription());
            }

            return rc;
        }



        /// <summary>
        /// Reports the detected file type as an integer under Result/FileType. CheckBySign switches
        /// detection from the file extension to the file signature.
        /// </summary>
        RC GetFileType(IniFile ini, ref string result, ref string errorDetails)
        {
            var filepath = ini.GetString("Query", "Filepath", "");
            if (filepath.IsNullOrEmpty())
                return RC.BadFilename;
            var checkBySign = ini.GetBool("Query", "CheckBySign", false);

            var dx = new ITaskProc.GetInfo_DataExchange(null) {
                                        sFile = filepath,
                                        nMode = checkBySign
                                            ? ITaskProc.EGetInfoMode.GetFileTypeBySignature
                                            : ITaskProc.EGetInfoMode.GetFileTypeByExt,
                                        jobIniFile = ini
                                    };
            con.Print("Processing: " + filepath + "\n", 0xFFFFFFFF, 0xFF000000);
            var rc = RC.Error;
            try
            {
                rc = tpImpl.GetDocInfo(ref dx);
            }
            catch (Exception exi)
            {
                errorDetails += "\n" + exi.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
                return RC.InternalError;
            }

            if (rc == RC.Ok)
            {
                con.Ok("Ok\n");

                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                ini.SetInt("Result", "FileType", (int)dx.nFileType);
                result = ini.ToString();
            }
            else
                con.Error("Error: " + rc.GetDescription() + "\n");
            tlapp.ForceRefreshUI();
            return rc;
        }
        
        /// <summary>
        /// Lists the files on an FTP or SFTP server from the start folder down. It returns their
        /// full paths, or leaves list null when nothing is found. The finally block runs on every
        /// exit, so error returns from the try still print the error and append the helper log.
        /// </summary>
        RC GetFtpItemsList(Tp_FtpSettings fts, out List<string> list, ref string errorDetails)
        {
            list = null;
            var rc = RC.UndefinedError;
            List<ITaskProc.CFTPItemData> itemsList = null;
            try
            {
                // Only the SFTP type goes this way. Every other server type uses the plain FTP
                // exchange below, which has SSL options.
                if (fts.type == Tp_FtpSettings.ServerType.SFTP)
                {
                    var dx = new ITaskProc.SFTP_ItemsList_DataExchange
                    {
                        sHostName = fts.hostName,
                        sUserName = fts.userName,
                        sPassword = fts.password,
                        nServerPort = fts.port,
                        sActualDir = fts.startFolder,
                        bRecurseSubFolders = fts.recurseSubFolders,
                        fts = fts
                    };
                    rc = tpImpl.GetSFTPItemsList(ref dx);
                    if (rc != RC.Ok)
                    {
                        if (!String.IsNullOrEmpty(errorDetails))
                        {
                            errorDetails += "\n";
                        }
                        errorDetails += dx.loginErrorDetails;
                        // Returning here still runs the finally block, where the non-Ok branch
                        // prints the error.
                        return rc;
                    }

                    itemsList = dx.itemsList;
                }
                else
                {
                    var dx = new ITaskProc.FTP_ItemsList_DataExchange
                    {
                        sHostName = fts.hostName,
                        sUserName = fts.userName,
                        sPassword = fts.password,
                        nServerPort = fts.port,
                        ssl = (ITaskProc.SslMode)fts.sslMode,
                        bSslAcceptAllCertificates = false,
                        nTransferMode = ITaskProc.EFtpTransferMode.Stream,
                        sActualDir = fts.startFolder,
                        bRecurseSubFolders = fts.recurseSubFolders
                    };
                    rc = tpImpl.GetFTPItemsList(ref dx);
                    if (rc != RC.Ok)
                    {
                        if (!String.IsNullOrEmpty(errorDetails))
                        {
                            errorDetails += "\n";
                        }
                        errorDetails += dx.loginErrorDetails;
                        return rc;
                    }

                    itemsList = dx.itemsList;
                }
            }
            catch (Exception exi)
            {
                errorDetails += "\n" + exi.Message;
                log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
                return RC.InternalError;
            }
            finally
            {
                // The catch path returns InternalError itself, but the finally block still tests
                // the rc it sees, which is still the value from before the exception.
                if (rc == RC.Ok)
                {
                    con.Ok("Ok\n");
                    if (!itemsList.IsNullOrEmpty())
                    {
                        var tl = new List<string>();

                        // Walks the item tree depth first and records only files. A directory adds
                        // its name to the path passed down to its children. A directory with a
                        // null subitem list contributes nothing. For example, start folder "in",
                        // directory "a" and file "b" give CombineTwo(CombineTwo("in","a"),"b").
                        void Recurse(ITaskProc.CFTPItemData fid, string path1)
                        {
                            if (fid.nType == ITaskProc.EFTPItemType.isDirectory)
                            {
                                // path1 is a local copy for each call, so extending it here does
                                // not affect the item's siblings.
                                if (fid.subitemsList != null)
                                {
                                    path1 = LongPath.CombineTwo(path1, fid.sName);
                                    foreach (var subItem in fid.subitemsList)
                                    {
                                        Recurse(subItem, path1);
                                    }
                                }
                            }
                            else if (fid.nType == ITaskProc.EFTPItemType.isFile)
                            {
                                path1 = LongPath.CombineTwo(path1, fid.sName);
                                tl.Add(path1);
                            }
                        }

                        var startPath = fts.startFolder;
                        foreach (var item in itemsList)
                        {
                            Recurse(item, startPath);
                        }

                        // An empty walk leaves list null rather than an empty list. The ini caller
                        // copes with this through the null-conditional Count.
                        if (!tl.IsEmpty())
                        {
                            list = tl;
                        }
                    }
                }
                else
                {
                    con.Error("Error: " + rc.GetDescription() + "\n");
                    log.TryAppendFromTPHelperLog(rc, true);
                }

                tlapp.ForceRefreshUI();
            }

            return rc;
        }

        /// <summary>
        /// Reads the FTP settings from the Query section and writes Files plus one F_ key per
        /// remote path on success. On failure result is left untouched.
        /// </summary>
        RC GetFtpItemsList(IniFile ini, ref string result, ref string errorDetails)
        {
            var fts = Tp_FtpSettings.FromIni(ini, "Query");
            var rc = GetFtpItemsList(fts, out List<string> list, ref errorDetails);
            if (rc == RC.Ok)
            {
                ini.ClearSections();
                ini.SetInt("Result", "Retcode", (int)rc);
                ini.SetInt("Result", "Files", list?.Count ?? 0);
                ini.SetIndexedStrings(list, "Result", @"F_");
                result = ini.ToString();
            }
            return rc;
        }
    }
}
