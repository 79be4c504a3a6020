using System;
using System.Collections.Generic;
using DocuFreezer.Expressions;
using TaskProcessor.Communicator;
using Utils;

namespace DocuFreezer
{
    /// <summary>
    /// The main window's link to the engine (MainWindow.converter): FCUtils' Converter with the forms in
    /// which DocuFreezer calls it. One list item is converted by ConvertItem through
    /// TaskInvoker.ConvertFile (verb ConvertFile, sent to TaskLauncher.exe).
    /// </summary>
    public class DocuFreezerConverter : Converter
    {
        /// <summary>
        /// Output files of the last ConvertItem, as the engine's result lists them (Result: Files,
        /// F_0 ... F_n-1); empty when the conversion failed.
        /// </summary>
        public readonly List<string> outFiles = new List<string>();

        /// <summary>
        /// Converts one list item to outFormat into outFolder; settings (e.g. MacrosInfo) are
        /// merged into the job last.
        /// </summary>
        public RC ConvertItem(FileListItem item, string outFolder, FileType outFormat, IniFile settings)
        {
            return ConvertItem(item.GetFullpath(), item.Archive, item.GetDuplicateIndex(), item.fileSize, outFolder, outFormat, settings);
        }

        /// <summary>
        /// Converts a file, or an entry of an archive or mail (archive: its container, with the
        /// duplicate index of same-named entries), and keeps the output files the engine reports.
        /// </summary>
        public RC ConvertItem(string filepath, string archive, int duplicateIndex, long fileSize, string outFolder, FileType outFormat, IniFile settings)
        {
            outFiles.Clear();
            var fs = archive.IsNullOrEmpty() ? new FileSource(filepath) : new FileSource(filepath, archive, duplicateIndex);
            fs.fileSize = fileSize;

            RC rc = ConvertFile(fs, outFolder, outFormat, out IniFile result, settings);
            if (rc == RC.Ok && result != null)
            {
                int count = result.GetInt("Result", "Files", 0, 0);
                for (int i = 0; i < count; i++)
                {
                    string file = result.GetString("Result", "F_" + i, "", 0);
                    if (!file.IsNullOrEmpty())
                        outFiles.Add(file);
                }
            }
            return rc;
        }

        /// <summary>Sets the engine link up (log, temp folder; see Communicator.Setup).</summary>
        public bool Setup(string appName, XmlLogger log, bool tlVisible)
        {
            string errorDetails;
            return Setup(appName, log, out errorDetails, tlVisible);
        }

        /// <summary>What happens to the files that converted well (settings: PassedFilesAction).</summary>
        public TaskInvoker.PostProcessFilesAction succeedFilesAction
        {
            get { return (TaskInvoker.PostProcessFilesAction)passedFilesAction.action; }
        }

        /// <summary>Target folder of succeedFilesAction's move or copy.</summary>
        public string processedFolder
        {
            get { return passedFilesAction.folder; }
        }

        /// <summary>What happens to the files that failed (settings: FailedFilesAction).</summary>
        public new TaskInvoker.PostProcessFilesAction failedFilesAction
        {
            get { return (TaskInvoker.PostProcessFilesAction)base.failedFilesAction.action; }
        }

        /// <summary>Target folder of failedFilesAction's move or copy.</summary>
        public string unableToProcessFolder
        {
            get { return base.failedFilesAction.folder; }
        }

        /// <summary>
        /// Lists the attachments of a mail, a pst/ost store or a p7m file through the engine;
        /// passwords the engine needs are taken from srcPwd.
        /// </summary>
        public RC GetAttachments(string filepath, ref List<Archive.Entry> outFiles, ref List<string> srcPwd)
        {
            return GetAttachments(filepath, null, out outFiles, in srcPwd);
        }

        /// <summary>
        /// Reads the metadata of one section (e.g. "MSG") of a file through the engine; names is
        /// handed on as the source passwords.
        /// </summary>
        public RC GetFileMetadata(string filepath, ref List<string> names, string metadataSectionName, ref Dictionary<string, string> meta, bool expandBinaryToReadable)
        {
            return GetFileMetadata(filepath, in names, metadataSectionName, out meta, expandBinaryToReadable);
        }
    }
}
