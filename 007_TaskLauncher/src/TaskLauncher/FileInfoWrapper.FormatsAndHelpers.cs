using System;
using System.Collections.Generic;
using System.Linq;
using CaldaZa;
using Utils;

namespace TaskLauncher
{
	internal partial class FileInfoWrapper
	{
		/// <summary>
		/// The page-count route of TaskLauncher's own: convert the file to PDF and count the PDF's
		/// pages. No engine helper has this number.
		/// </summary>
		internal const HelperId PageSizesProvider = (HelperId)2002;

		/// <summary>
		/// For each format, the engines that count its pages (asked from the engine, installed
		/// ones only), followed by counting a PDF conversion where the format converts to PDF.
		/// </summary>
		internal Dictionary<FileType, List<HelperId>> FormatsAndHelpers_GetPagesCount
		{
			get
			{
				if(formatsAndHelpers_GetPagesCount != null)
				{
					return formatsAndHelpers_GetPagesCount;
				}
				var res = new Dictionary<FileType, List<HelperId>>();
				foreach(var hid in tlc.GetEnabledHelperIdList())
				{
					var hi = new ITaskProc.CHelperInfo { procedureID = ITaskProc.EProcID.GetDocInfo, checkInstalledApps = true };
					try
					{
						if(tlc.tpImpl.GetHelperInfo(hid, ref hi) != RC.Ok || hi.srcFilesList == null || !(hi.getInfoMode?.Contains(ITaskProc.EGetInfoMode.GetPages) ?? false))
						{
							continue;
						}
					}
					catch(Exception e)
					{
						log.Error($"Helper {hid}: {e.Message}\n");
						continue;
					}
					foreach(FileType ft in hi.srcFilesList.Distinct())
					{
						(res.TryGetValue(ft, out var l) ? l : res[ft] = new List<HelperId>()).Add((HelperId)hid);
					}
				}
				if(!res.ContainsKey(FileType.Pdf))
				{
					res[FileType.Pdf] = new List<HelperId>();
				}
				foreach(var ft in tlc.Cfw.codecs.SelectMany(c => c.SourceTypes).Distinct().ToList())
				{
					if(ft != FileType.Pdf && tlc.CanConvert(ft, FileType.Pdf))
					{
						(res.TryGetValue(ft, out var l) ? l : res[ft] = new List<HelperId>()).Add(PageSizesProvider);
					}
				}
				foreach(var x in res.Values)
				{
					OrderByPriority(x, HelperId.PatagamesPdfium, HelperId.GPHelper);
				}
				return formatsAndHelpers_GetPagesCount = res;
			}
		}
	}
}
