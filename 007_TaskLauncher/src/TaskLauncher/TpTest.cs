using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CaldaZa;
using Utils;

namespace TaskLauncher
{
	/// <summary>
	/// The integral test of the engine (itest): every sample file is converted by every helper
	/// that reads its format into every format that helper writes, each result in its own folder
	/// under OutFolder, and each conversion's code printed. The arguments narrow it down:
	/// hid:&lt;helper&gt;, pid:&lt;procedure&gt; (ConvertFile only), then the source and the
	/// destination format, "*" for any.
	/// </summary>
	internal class TpTest
	{
		internal static string OutFolder = LongPath.CombineTwo(LongPath.GetTempDirectory(), "TpTest");
		internal static string SampleFolder = LongPath.CombineTwo(LongPath.GetTempDirectory(), "TpTestSamples");

		readonly TLCore tlc = TLCore.Instance;

		internal void TestAllMethods(List<string> argv)
		{
			string Arg(int i, string prefix) => argv.Count > i && argv[i] != "*" ? (prefix == null ? argv[i] : argv[i].StartsWith(prefix) ? argv[i].Substring(prefix.Length) : null) : null;
			string hid = Arg(1, "hid:"), pid = Arg(2, "pid:"), srcf = Arg(3, null), dstf = Arg(4, null);
			if (pid != null && pid != nameof(ITaskProc.EProcID.ConvertFile))
			{
				tlc.con.Warning($"itest: procedure \"{pid}\" is not tested\n");
				return;
			}
			if (!Directory.Exists(SampleFolder))
			{
				tlc.con.Error($"itest: no sample folder \"{SampleFolder}\"\n");
				return;
			}
			int ok = 0, failed = 0;
			foreach (var codec in tlc.Cfw.codecs.Where(c => hid == null || c.helperId.ToString().Equals(hid, StringComparison.OrdinalIgnoreCase)))
				foreach (var sample in Directory.GetFiles(SampleFolder))
				{
					if (tlc.fileInfo.GetFileType(sample, out FileType st) != RC.Ok || !codec.SourceTypes.Contains(st) || (srcf != null && !st.ToString().Equals(srcf, StringComparison.OrdinalIgnoreCase)))
						continue;
					foreach (var dt in codec.DestinationTypes.Where(d => dstf == null || d.ToString().Equals(dstf, StringComparison.OrdinalIgnoreCase)))
					{
						var outFolder = LongPath.CombineTwo(OutFolder, $"{codec.helperId}_{st}_{dt}");
						FSExtensions.TryCreateDirectory(outFolder);
						var ini = new IniFile();
						ini.SetString("Query", "OutFolder", outFolder);
						var c = new ConvertFileWrapper.Codec(codec) { srcf = st, dstf = dt };
						var outFiles = new List<ITaskProc.CFileData>();
						var mw = new MacrosWrapper { srcFilepath = sample, outFileNameTemplate = "{*SrcFilename}{*SrcFileMPageNo}.{*DstFileExt}" };
						RC rc;
						try
						{
							rc = c.Fill_DE(new ITaskProc.CFileData(sample, 0, DateTime.Now, mw), ini, true);
							if (rc == RC.Ok)
								rc = c.SetOutput(OutFolder, outFolder, true);
							if (rc == RC.Ok)
								rc = c.ProcessFile(outFiles);
						}
						catch (Exception e)
						{
							rc = RC.InternalError;
							tlc.con.Error(e.Message + "\n");
						}
						var line = $"{codec.helperId}: {LongPath.GetFileNameOnly(sample)} -> {dt}: {rc.GetDescription()}, {outFiles.Count} file(s)\n";
						if (rc == RC.Ok) { ok++; tlc.con.Ok(line); } else { failed++; tlc.con.Error(line); }
						tlc.tlapp.ForceRefreshUI();
					}
				}
			tlc.con.Print($"itest: {ok} conversion(s) ok, {failed} failed\n");
		}
	}
}
