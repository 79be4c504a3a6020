/*
 * FileSource pairs a file path with an optional archive and duplicate index. KnownAppsCleaner
 * turns a fixed list of application ids into executable file names through the inherited
 * GetAppInfo, then terminates processes by those names, storing per-process outcomes in result.
 * The static KillAll runs a fresh cleaner and, when anything was killed, writes a grouped warning
 * log. RCDescriptionAttribute adds RCFlags to a description attribute.
 */
using System;
using System.Collections.Generic;
using System.Windows;

namespace Utils {
	public class FileSource {
		public string filepath;
		public string archive;
		public long   fileSize;
		public int    archiveDuplicateIndex = -1;

		public FileSource(string filepath, string archive = null, int archiveDuplicateIndex = -1) {
			this.filepath = filepath; this.archive = archive; this.archiveDuplicateIndex = archiveDuplicateIndex;
		}
	}
}
////////////////////////////////////////////////////////////////////
/// Application-specific utility classes
////////////////////////////////////////////////////////////////////
namespace Utils {
	public class KnownAppsCleaner : AppsInfo {
		public List<AppId>                    apps   = new List<AppId>() { AppId.Word, AppId.Excel, AppId.PowerPoint, AppId.Outlook, AppId.Publisher, AppId.Visio, AppId.CorelDRAW };
		public List<string>                   processNames = new List<string>();
		public List<Tuple<string, bool, string>> result=new List<Tuple<string, bool, string>>();   // processName, killResult, message


		public KnownAppsCleaner() {
		}

		/// <summary>
		/// Apps for which GetAppInfo returns null are skipped.
		/// </summary>
		void CollectInfo() {
			foreach (var appId in apps) {
				var nfo = GetAppInfo(appId);
				if (nfo != null) {
					processNames.Add(System.IO.Path.GetFileName(nfo.exePath));
				}
			}
		}

		public int KillAll() {
			// Names are gathered only while the list is empty, so later calls reuse them; if
			// nothing was found, collection repeats.
			if (processNames.IsEmpty())
				CollectInfo();
			// result is replaced by the per-process tuples from this call.
			return Logging.WindowsHelper.KillProcessesByName(processNames, out result);
		}

		public static int KillAll(XmlLogger log) {
			var cleaner = new KnownAppsCleaner();
			int cnt = cleaner.KillAll();
			if (cnt > 0 && log != null) {
				// The id from PushEntry is handed to PopEntry so the warnings below sit under this
				// header entry.
				var recId = log.PushEntry(log.NewEntry($"Try to kill ({cleaner.result.Count}) unused process(es):", "w"));
				foreach (var item in cleaner.result)
					log.Warning("\t" + item.Item1 + "\t" + (item.Item2 ? "Terminated" : "Can't terminate") + "\t" + item.Item3);
				log.PopEntry(recId);
			}
			return cnt;
		}

	}

	public class RCDescriptionAttribute : System.ComponentModel.DescriptionAttribute {
		/// <summary>
		/// Set only by the two-argument constructor; the parameterless one leaves the default
		/// flags.
		/// </summary>
		public RCFlags Flags { get; private set; }

		public RCDescriptionAttribute() { }
		public RCDescriptionAttribute(string description, RCFlags flags) : base(description) { Flags = flags; }
	}
}
