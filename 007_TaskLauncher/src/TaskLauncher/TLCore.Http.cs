using System;
using System.Collections.Generic;
using System.Linq;
using CaldaZa;
using TaskProcessor.Communicator;
using Utils;

namespace TaskLauncher
{
	internal partial class TLCore
	{
		#region Job INI names (the sections and keys FCUtils' Communicator writes and reads)
		internal const string TLQuery = "Query";
		internal const string TLResult = "Result";
		internal const string TLInterface = "Interface";
		internal const string QUERY_Verb = "Verb";
		internal const string QUERY_Filepath = "Filepath";
		internal const string QUERY_OutFolder = "OutFolder";
		internal const string QUERY_OutFormat = "OutFormat";
		internal const string QUERY_OutFileNameTemplate = "OutFileNameTemplate";
		internal const string QUERY_ExistingFileActions = "ExistingFileActions";
		internal const string QUERY_PageRange = "PageRange";
		internal const string QUERY_RasterizationResolution = "RasterizationResolution";
		internal const string QUERY_SrcPwd = "SrcPwd";
		internal const string QUERY_ConvertAttachments = "ConvertAttachments";
		internal const string RESULT_Retcode = "Retcode";
		internal const string RESULT_ErrorDetails = "ErrorDetails";
		internal const string RESULT_Files = "Files";
		internal const string RESULT_F_ = "F_";
		internal const string RESULT_Filepath = "Filepath";
		internal const string VERB_ConvertFile = "ConvertFile";
		internal const int WM_COPYDATA = (int)WM_x.COPYDATA;
		#endregion

		/// <summary>The engine's global settings as Init_TaskProc handed them over.</summary>
		internal ITaskProc.CGlobalSettings globalSettings;

		/// <summary>
		/// Readies the job's source before the verb runs: a file named inside an archive
		/// (Query/Archive) is extracted, and a file whose extension is mapped by AddExt_ settings,
		/// or unknown while its content is known, is copied under the extension of its type.
		/// </summary>
		RC Pre_Settings(ref string errorDetails, IniFile ini)
		{
			var a = new JobSourceArgs { ini = ini, tlc = this };
			RC rc = ExtractSourceFromArchive(ref errorDetails, ref a);
			if (rc != RC.Ok)
				return rc;
			return ApplyAdditionalExt(ref a);
		}

		/// <summary>Records in the log which job the settings were loaded for.</summary>
		RC Post_LoadSettings(IniFile ini)
		{
			log.Trace($"TL.Job: Verb=\"{ini.GetString(TLQuery, QUERY_Verb)}\", Filepath=\"{ini.GetString(TLQuery, QUERY_Filepath).ToTempVariablePath()}\"");
			return RC.Ok;
		}

		/// <summary>A watermark whose image can't be had draws nothing.</summary>
		void SetImageWatermarkError(ITaskProc.CImageFileOnPageWatermark wmr)
		{
			var a = new ImageWatermarkArgs { wmr = wmr, tlc = this };
			InitEmptyWatermark(ref a);
		}

		/// <summary>Turns a watermark image that isn't raster (PDF, SVG, ...) into a PNG of its first page.</summary>
		RC PrepareImage(string filepath, out string newFilepath, ITaskProc.CImageFileOnPageWatermark wmr)
		{
			var a = new ImageWatermarkArgs { wmr = wmr, tlc = this };
			return ConvertImageFile(filepath, out newFilepath, ref a);
		}

		RC CheckHttpConnection(IniFile ini, ref string result, ref string errorDetails)
		{
			var hts = new Tp_UploadToHttpSettings();
			hts.Get(ini, "HTTP");
			con.Print("Check HTTP connection: " + hts.url + "\n");
			return SendToHttp(ini, new ITaskProc.HTTP_Upload_DataExchange { sURL = hts.url, itemsList = new List<ITaskProc.CItemTobeUploaded>() }, ref result, ref errorDetails);
		}

		RC UploadFilesToHttp(IniFile ini, ref string result, ref string errorDetails)
		{
			var hts = new Tp_UploadToHttpSettings();
			hts.Get(ini, "HTTP");
			if (hts.filesToUpload.IsNullOrEmpty())
				return RC.FileListIsEmpty;
			con.Print($"Upload {hts.filesToUpload.Count} file(s) to: {hts.url}\n");
			var dx = new ITaskProc.HTTP_Upload_DataExchange
			{
				sURL = hts.url,
				itemsList = hts.filesToUpload.Select(f => (ITaskProc.CItemTobeUploaded)new ITaskProc.CFileTobeUploaded
				{
					sName = "file",
					sFilePath = f,
					sContentType = "application/octet-stream",
				}).ToList(),
			};
			return SendToHttp(ini, dx, ref result, ref errorDetails);
		}

		/// <summary>Posts the items; the server's answer comes back as Result/ServerReturn.</summary>
		RC SendToHttp(IniFile ini, ITaskProc.HTTP_Upload_DataExchange dx, ref string result, ref string errorDetails)
		{
			RC rc;
			try
			{
				log.ClearTPHelperLog();
				rc = tpImpl.UploadHTTPItems(ref dx);
				if (rc != RC.Ok && !dx.errorDetails.IsNullOrEmpty())
					errorDetails += (errorDetails.IsNullOrEmpty() ? "" : "\n") + dx.errorDetails;
			}
			catch (Exception e)
			{
				errorDetails += "\n" + e.Message;
				log.TryAppendFromTPHelperLog(RC.InternalError, true, "TP exception log:");
				return RC.InternalError;
			}
			if (rc == RC.Ok)
			{
				con.Ok("Ok\n");
				ini.ClearSections();
				ini.SetInt(TLResult, RESULT_Retcode, (int)rc);
				if (dx.serverReturn != null)
					ini.SetBytes(TLResult, "ServerReturn", dx.serverReturn);
				result = ini.ToString();
			}
			else
			{
				con.Error("Error: " + rc.GetDescription() + "\n");
				log.TryAppendFromTPHelperLog(rc, true);
			}
			tlapp.ForceRefreshUI();
			return rc;
		}
	}
}

namespace TaskLauncher
{
	internal partial class TLCore
	{
		/// <summary>
		/// FCUtils' extraction parameters with what ExtractContent adds: the masks for the
		/// attachments the engine extracts, and whether a document is listed before its own
		/// attachments.
		/// </summary>
		internal class ExtractFilesParam : Archive.ExtractFilesParam
		{
			public List<string> extractIncludeMask;
			public List<string> extractExcludeMask;
			public bool putMainDocFilenameBeforeItsAttachmentsInList = true;
		}

		/// <summary>
		/// The entries in the order SortAttachments names: by file name, type (extension), size
		/// or date, descending for the negative values; Unsorted keeps them as they are.
		/// </summary>
		internal static List<Archive.Entry> SortBy(List<Archive.Entry> entries, SortAttachments sort)
		{
			if (entries == null || sort == SortAttachments.Unsorted)
				return entries;
			Func<Archive.Entry, IComparable> key;
			switch ((SortAttachments)Math.Abs((int)sort))
			{
			case SortAttachments.Type: key = e => LongPath.GetFileExtension(e.path)?.ToLowerInvariant() ?? ""; break;
			case SortAttachments.Size: key = e => e.size; break;
			case SortAttachments.Date: key = e => e.lastModifiedTime; break;
			default: key = e => LongPath.GetFileNameOnly(e.path)?.ToLowerInvariant() ?? ""; break;
			}
			var sorted = entries.OrderBy(key).ThenBy(e => e.path, StringComparer.OrdinalIgnoreCase);
			return ((int)sort < 0 ? sorted.Reverse() : sorted).ToList();
		}
	}
}
