/*
 * Prepares a job's input files and unpacks containers for the task launcher.
 * ExtractSourceFromArchive pulls the job's file out of an archive, following a "*"-separated chain
 * of nested archives, and writes the result back into the job's Query/Filepath. ApplyAdditionalExt
 * then may copy that file under a new extension so it is handled as another type. ConvertImageFile
 * turns a watermark image into a PNG by running a ConvertFile job. ExtractContentWrapper walks
 * archives and documents with attachments recursively and returns one flat list of extracted
 * entries; temporary folders made along the way are handed to AddToGarbage or deleted directly.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing.Imaging;

using Utils;
using CaldaZa;

namespace TaskLauncher
{
	internal partial class TLCore
	{
		private RC ExtractSourceFromArchive(ref string errorDetails1, ref JobSourceArgs a)
		{
			// An empty Query/Archive means the source is a plain file, so the job is left
			// unchanged.
			string archive = a.ini.GetString("Query", "Archive", "", 0);
			if (archive.IsNullOrEmpty()) return RC.Ok;

			RC rc = RC.Ok;
			List<string> nestedTempFolders = null;
			try
			{
				var srcPwd = a.ini.GetStringList("Query", "SrcPwd", null);
				List<string> nestedArchives = null;

				// "archive*inner/inner2" - path to nested archives
				int pos = archive.IndexOf('*');
				// Example: "outer.zip*inner.zip/deep.7z" gives nestedArchives ["inner.zip",
				// "deep.7z"] and leaves archive as "outer.zip"; both '/' and '\' split the chain.
				if (pos != -1)
				{
					nestedArchives = archive.Substring(pos + 1).Split(new char[] { '/', '\\' }).ToList();
					archive = archive.Remove(pos);
				}

				if (!nestedArchives.IsNullOrEmpty())
				{
					string container = archive;
					string extracted = "";
					foreach (string nested in nestedArchives)
					{
						// Each step extracts the next archive from the previous one, so the loop
						// ends with the path of the innermost archive.
						rc = Archive.ExtractFileToTemp(container, nested, tempFolderPath, out extracted, srcPwd);
						if (nestedTempFolders == null) nestedTempFolders = new List<string>();
						// The folder is recorded before rc is checked, so even a failed step's
						// temp folder is removed in the finally block.
						nestedTempFolders.Add(LongPath.GetParentDirectory(extracted));
						if (rc != RC.Ok) return rc;
						container = extracted;
					}
					archive = extracted;
				}

				string filepath;
				// The last container may be a real archive or some other file, so the extractor is
				// chosen by what IsArchivePath reports for it.
				rc = Archive.IsArchivePath(archive)
					? Archive.ExtractFileToTemp(archive, a.ini.GetString("Query", "Filepath", "", 0), tempFolderPath, out filepath, srcPwd)
					: ExtractFile(archive, a.ini.GetString("Query", "Filepath", "", 0), tempFolderPath, out filepath, srcPwd);

				// Only the final file's folder is kept for later cleanup, since the job still
				// needs that file; the intermediate folders are deleted on exit.
				if (!filepath.IsNullOrEmpty()) AddToGarbage(LongPath.GetParentDirectory(filepath));

				if (rc == RC.Ok) a.ini.SetString("Query", "Filepath", filepath, 0);
			}
			catch
			{
				// Any exception during extraction is reported as FileAccessDenied, whatever its
				// cause.
				rc = RC.FileAccessDenied;
			}
			finally
			{
				// Intermediate nested archives are not needed anymore
				nestedTempFolders?.ForEach(f => f.DeleteFolder());
			}

			return rc;
		}

		private RC ApplyAdditionalExt(ref JobSourceArgs a)
		{
			// When the job sets DisableAdditionalExts, Filepath is kept as it is.
			if (a.ini.GetBool("Query", "DisableAdditionalExts", false, 0)) return RC.Ok;

			string filepath = a.ini.GetString("Query", "Filepath", "", 0);
			if (!filepath.IsNullOrEmpty())
			{
				string ext = filepath.GetExtLower();
				FileType ft;
				// additionalExts maps a file's extension to the extension its copy gets; the copy
				// goes into a new unique "addext" folder and Filepath is pointed at it, while
				// OriginalFilepath keeps the source path.
				if (additionalExts.ContainsKey(ext))
				{
					string folder = FSExtensions.GetUniqueFolderName(tempFolderPath, "addext", true);
					AddToGarbage(folder);
					// Despite its name, folder holds the full path of the copy after this
					// assignment, and that path is what goes into Filepath.
					if (!FSExtensions.TryCopyFile(filepath, folder = LongPath.CombineTwo(folder, LongPath.GetFileNameOnly(filepath) + "." + additionalExts[ext]), FSExtensions.CopyCollisionMode.Overwrite))
						return RC.WriteError;

					a.ini.SetString("Query", "Filepath", folder, 0);
					a.ini.SetString("Query", "OriginalFilepath", filepath, 0);
					return RC.Ok;
				}

				// Unknown extension, but the content is recognized - append its type as extension
				if (fileInfo.GetFileType(ext, out ft) != RC.Ok && fileInfo.GetFileType(filepath, out ft, true) == RC.Ok)
				{
					string folder = FSExtensions.GetUniqueFolderName(tempFolderPath, "defext", true);
					AddToGarbage(folder);
					if (!FSExtensions.TryCopyFile(filepath, folder = LongPath.CombineTwo(folder, LongPath.GetFileNameOnly(filepath) + "." + ft.ToString()), FSExtensions.CopyCollisionMode.Overwrite))
						return RC.WriteError;

					a.ini.SetString("Query", "Filepath", folder, 0);
					a.ini.SetString("Query", "OriginalFilepath", filepath, 0);
				}
			}

			return RC.Ok;
		}


		#region >>> WATERMARK ///////////////////////////////////////////////////////////////////////////////////////////////

		private bool PrepareOnPageWatermark(ITaskProc.CImageFileOnPageWatermark w, MacrosWrapper pr)
		{
			return PrepareImageWatermark(w, pr);
		}

		/// <summary>
		/// Clears both image sources, so the watermark is left with neither a file path nor
		/// embedded image data.
		/// </summary>
		private void InitEmptyWatermark(ref ImageWatermarkArgs a)
		{
			a.wmr.sImageFilePath = null;
			a.wmr.embeddedImageData = null;
		}

		private RC ConvertImageFile(string filepath, out string outFile, ref ImageWatermarkArgs a)
		{
			outFile = null;
			string outFolder = FSExtensions.GetUniqueFolderName(tempFolderPath, "iwmr", true);
			AddToGarbage(outFolder);

			// Images should be converted to PNG format which preserves transparency and higher resolution than Window's bitmap BMP
			IniFile cnvrIni = new IniFile();
			// The conversion runs as an ordinary ConvertFile job: PNG output, page 1 only, 200 as
			// RasterizationResolution, no attachments, overwrite existing files, internal engines
			// preferred.
			cnvrIni.SetString("Query", "Verb", "ConvertFile", 0);
			cnvrIni.SetString("Query", "Filepath", filepath, 0);
			cnvrIni.SetString("Query", "OutFolder", outFolder, 0);
			Func.SetFileType(cnvrIni, "Query", "OutFormat", fileInfo, FileType.Png, 0);
			cnvrIni.SetInt("Query", "ExistingFileActions", (int)ITaskProc.ExistingFileActions.Overwrite, 0);
			cnvrIni.SetInt("Query", "RasterizationResolution", 200, 0);
			cnvrIni.SetString("Query", "PageRange", "1", 0);
			cnvrIni.SetInt("Query", "ConvertAttachments", 0, 0);
			cnvrIni.SetBool("Query", "UseInternalEnginesWheneverPossible", true, 0);

			List<string> saOutputFileNameLst = new List<string>();
			log.Info(string.Format("ImageWatermark-Convert2PNG \"{0}\", out folder: \"{1}\"", FSExtensions.ToTempVariablePath(filepath), FSExtensions.ToTempVariablePath(outFolder)));
			string errorDetails = "";
			List<Archive.Entry> extractedEntries;
			RC rc = ConvertFile(cnvrIni, saOutputFileNameLst, ref errorDetails, out extractedEntries);
			if (rc != RC.Ok)
			{
				return rc;
			}
			// A successful run with no output files is treated as an unsupported format, and
			// outFile stays null.
			if (saOutputFileNameLst.IsNullOrEmpty()) return RC.FileFormatNotSupported;

			// One file only expected, take it
			outFile = saOutputFileNameLst[0];
			return RC.Ok;
		}

		#endregion


		/// <summary>
		/// ExtractContent must run first on an instance, because it sets ini and sortAttachments,
		/// which the private helpers read.
		/// </summary>
		public class ExtractContentWrapper
		{
			private TLCore tlc = TLCore.Instance;
			private TPLog log;
			private IniFile ini;

			private SortAttachments sortAttachments;

			/// <summary>
			/// The log is taken from the TLCore instance captured when the field initializer runs.
			/// </summary>
			public ExtractContentWrapper()
			{
				this.log = tlc.log;
			}

			// recursively for archives and mail with attachments
			public RC ExtractContent(IniFile ini, ref List<Archive.Entry> extractedFiles)
			{
				this.ini = ini;
				var srcFilepath = ini.GetString("Query", "Filepath", "", 0);
				if (srcFilepath.IsNullOrEmpty()) return RC.InvalidParameter;
				if (!srcFilepath.FileExists()) return RC.FileNotFound;
				FileType fi;
				tlc.fileInfo.GetFileType(srcFilepath, out fi, false);
				// Files of unknown type, and types that are neither archives nor able to hold
				// attachments, return NoErr_NothingToDo and create no output folder.
				if((fi == FileType.Unknown) ||
					(!FilesInfo.IsArchive(fi) && !FilesInfo.CanHasAttachments(fi)))
					return RC.NoErr_NothingToDo;

				var outFolder = ini.GetString("Query", "OutFolder", "", 0);
				if (outFolder.IsNullOrEmpty()) return RC.InvalidParameter;
				if (!outFolder.CreateFolder()) return RC.CantCreateFolder;
				// SortAttachments is read as an int and cast to the enum, with 1 when the key is
				// absent.
				sortAttachments = (SortAttachments)ini.GetInt("Query", "SortAttachments", 1, 0);

				var param = new ExtractFilesParam()
				{
					extractIncludeMask = ini.GetStringList("Query", "ExtractIncludeMask", null),
					extractExcludeMask = ini.GetStringList("Query", "ExtractExcludeMask", null),
					extractNestedArchives = ini.GetBool("Query", "ExtractNestedArchives", true, 0),
					srcPwd = ini.GetStringList("Query", "SrcPwd", null),
					OnExtractFile = ini.GetBool("Query", "ExtractAttachments", true, 0)? new Archive.OnExtractFile(OnExtractFile): null,
					putMainDocFilenameBeforeItsAttachmentsInList =
						ini.GetBool("Query", "PutMainDocFilenameBeforeItsAttachmentsInList", true, 0),

				};

				RC rc;
				// This test comes first, so a type that is both an archive and can hold
				// attachments is handled by the attachment path.
				if (FilesInfo.CanHasAttachments(fi))
				{
					// The source is copied into outFolder first, since attachments are extracted
					// next to the file being processed.
					var filepath = LongPath.CombineTwo(outFolder, LongPath.GetFileNameOnly(srcFilepath));
					if(!srcFilepath.CopyFile(filepath, FSExtensions.CopyCollisionMode.Overwrite))
						return RC.FileAccessDenied;

					var root_rc = new Archive.Entry() { path = filepath };
					rc = RecursiveExtractContent(root_rc, param);
					// The root entry only collects results; the caller gets its flattened extra
					// list.
					if (rc == RC.Ok) extractedFiles = root_rc.extra;
				}
				else
				{
					rc = Archive.ExtractFilesByMaskTo(srcFilepath, outFolder, out extractedFiles, param);
				}

				// Covers a failed attachment path as well, since extractedFiles is then left as it
				// was passed in.
				if(extractedFiles.IsNullOrEmpty()) // Nothing were found => remove empty dir
				{
					outFolder.DeleteFolder();

					// But if archive or email is empty - than its not an error
					if (rc == RC.Ok) rc = RC.NoErr_NothingToDo;
				}

				return rc;
			}

			private RC RecursiveExtractContent(Archive.Entry file, ExtractFilesParam param)
			{
				RC rc = RC.Ok;
				FileType file_info;
				// Files whose type cannot hold attachments return Ok and add nothing.
				tlc.fileInfo.GetFileType(file.path, out file_info, false);

				if (FilesInfo.CanHasAttachments(file_info))
				{
					rc = ExtractAttachments(file.path, LongPath.GetParentDirectory(file.path), file_info, out var childFiles, param);
					// No list on success means no attachments, so file.extra is left as it was.
					if (rc != RC.Ok || childFiles == null) return rc;
					childFiles = SortBy(childFiles, sortAttachments);

					// Without nested extraction, the direct children are appended as they are and
					// none is opened further.
					if (!param.extractNestedArchives)
					{
						if (file.extra == null) file.extra = new List<Archive.Entry>();
						file.extra.AddRange(childFiles);

						return rc;
					}

					foreach (var child in childFiles)
					{
						if (file.extra == null) file.extra = new List<Archive.Entry>();

						FileType child_info;
						tlc.fileInfo.GetFileType(child.path, out child_info, false);
						if (FilesInfo.IsArchive(child_info))
						{
							// A nested archive is unpacked into its own folder, its entries are
							// flattened into this list, and the archive file itself is deleted and
							// not listed.
							rc = Archive.ExtractFilesByMaskTo(child.path, LongPath.GetParentDirectory(child.path), out var childFiles2, param);
							if (rc != RC.Ok) return rc;
							childFiles2 = SortBy(childFiles2, sortAttachments);

							MergeChildFilesList(file.extra, childFiles2);
							child.path.DeleteFile();
						}
						else if (FilesInfo.CanHasAttachments(child_info))
						{
							var isContainerButNotArchive = FilesInfo.ContainerButNotArchive(child_info);
							// putMainDocFilenameBeforeItsAttachmentsInList decides whether a
							// document is listed before or after its own attachments.
							if (!isContainerButNotArchive && param.putMainDocFilenameBeforeItsAttachmentsInList)
							    file.extra.Add(child);

							rc = RecursiveExtractContent(child, param);
							if (rc != RC.Ok) return rc;

							if (child.extra != null)
							{
								child.extra = SortBy(child.extra, sortAttachments);
								MergeChildFilesList(file.extra, child.extra);
								child.extra = null;
							}

							// Containers that are not archives are only a way to reach their
							// contents, so they are deleted and not listed.
							if (isContainerButNotArchive) child.path.DeleteFile();
							else if (!param.putMainDocFilenameBeforeItsAttachmentsInList)
								file.extra.Add(child);
						}
						else
						{
							file.extra.Add(child);
						}
					}
				}

				return rc;
			}

			private RC OnExtractFile(Archive.Entry file, Archive.ExtractFilesParam param, out bool addToResultList)
			{
				// Every entry stays in the archive's result list; its attachments are gathered
				// into the entry's extra list.
				addToResultList = true;

				return RecursiveExtractContent(file, (ExtractFilesParam)param);
			}

			/// <summary>
			/// Flattens depth-first with each parent before its children and clears every extra
			/// list it walks. Example: [A(extra [B, C]), D] appends A, B, C, D.
			/// </summary>
			private void MergeChildFilesList(List<Archive.Entry> mainList, List<Archive.Entry> subList)
			{
				foreach (var child in subList)
				{
					mainList.Add(child);
					if (child.extra != null)
					{
						MergeChildFilesList(mainList, child.extra);
						child.extra = null; // cut branch
					}
				}
			}

			private RC ExtractAttachments(string filepath, string outFolder, FileType srcfileType, out List<Archive.Entry> filesList, ExtractFilesParam param)
			{
				filesList = null;
				RC rc = RC.UndefinedError;
				try
				{
					ITaskProc.EHelperID helperId;

					// Set correct Helper
					switch (srcfileType)
					{
						case FileType.Pdf:
							object helper = tlc.tpImpl.LoadingSettings.GetValue("PDF.ExtractAttachmentsHelperId");
							var idPdf = helper is ITaskProc.EHelperID ? (ITaskProc.EHelperID) helper : ITaskProc.EHelperID.PatagamesPdfium;
							helperId = idPdf;
							break;
						case FileType.Msg:
						case FileType.Eml:
							object helper2 = tlc.tpImpl.LoadingSettings.GetValue("MsgExtractAttachmentsHelperId");
							var idMsg = helper2 is ITaskProc.EHelperID ? (ITaskProc.EHelperID) helper2 : ITaskProc.EHelperID.Rebex;
							helperId = idMsg;
							break;
						case FileType.DocX:
							helperId = ITaskProc.EHelperID.AsposeWords;
							break;
						case FileType.SevenZip:
							helperId = ITaskProc.EHelperID.SharpCompress;
							break;
						default:
							return RC.UnsupportedFileType;
					}

					// Do Extraction
					var ExtractData = new ITaskProc.Extract_DataExchange(null)
					{
						sFile = filepath,
						helperID = helperId,
						saAttachmentFilesIncludeMasks = Logging.CollectionExtensions.ToHashSet(param.extractIncludeMask),
						saAttachmentFilesExcludeMasks = Logging.CollectionExtensions.ToHashSet(param.extractExcludeMask),
						sOutFolder = outFolder,
						jobIniFile = this.ini,
					};
					var wmr = ExtractData.mw;
					wmr.srcFilepath = filepath;
					wmr.outFileNameTemplate
						= this.ini.GetString("Query", "OutFileNameTemplate", "{*SrcFilename}{*WorksheetName}{*SrcFileMPageNo}.{*DstFileExt}", 0);
					ExtractData.saPassword.AddAll(param.srcPwd);

					// Clearing the helper log first means only this extraction's messages are
					// copied into the job log afterwards.
					log.ClearTPHelperLog();

					rc = tlc.tpImpl.ExtractEmbeddedFiles(ref ExtractData);

					log.TryAppendFromTPHelperLog(rc, true);

					if (rc == RC.Ok)
					{
						if (ExtractData.saExtractedFilesList.IsNullOrEmpty()) this.log.Info(filepath + ": has no attachments\n");
						else
						{
							this.log.Ok(string.Format("Succesfully extracted {0} file(s)\n", ExtractData.saExtractedFilesList.Count));

							// Export list of extracted attachments
							List<Archive.Entry> filesList2 = new List<Archive.Entry>();
							// Export list of extracted attachments (in one specified output folder,
							// but some archives or emails may have subfolders - it is under question
							// whether to create subfolder for each email/archive in different folders,
							// or extract all attachments into one common folder).
							ExtractData.saExtractedFilesList.ForEach(x => filesList2.Add(new Archive.Entry() {path = x.m_sFileName, size = x.m_nFileSize}));
							filesList = filesList2;
						}
					}
					else
					{
						this.log.Error("Extract error: " + rc.GetDescription() + "\n");
					}

					return rc;
				}
				catch (Exception e1)
				{
					this.log.Error(string.Format("Extract error: \"{0}\"\n", e1));

					// Any exception from the helper is logged and reported as ArchiveFileError.
					return RC.ArchiveFileError;
				}
			}

			/// <summary>
			/// cnt counts entries across all levels, and level sets the tab indent; level is
			/// restored after each child list, so the total is printed only by a call made at level
			/// 0.
			/// </summary>
			private void DbgPrintExtractedFiles(List<Archive.Entry> filesList, ref int cnt, ref int level)
			{
				foreach (var x in filesList)
				{
					if (level > 0) tlc.con.Debug(new string ('\t', level));
					tlc.con.Debug(x.path + "\n");

					cnt += 1;
					if (x.extra != null)
					{
						level += 1;
						DbgPrintExtractedFiles(x.extra, ref cnt, ref level);
						level -= 1;
					}
				}

				if (level == 0) tlc.con.Debug(string.Format("Total files={0}\n", cnt));
			}
		}

		/// <summary>
		/// LayoutKind.Auto lets the runtime arrange these fields in whatever order it chooses.
		/// </summary>
		[StructLayout(LayoutKind.Auto)]
		private struct JobSourceArgs
		{
			public IniFile ini; public TLCore tlc;
		}

		[StructLayout(LayoutKind.Auto)]
		private struct ImageWatermarkArgs
		{
			public ITaskProc.CImageFileOnPageWatermark wmr; public TLCore tlc;
		}
		[StructLayout(LayoutKind.Auto)]
		private struct r
		{
			public List<string> list2;
		}
	}
}
