/*
 * Ends running processes whose executable names match the application paths that the inherited
 * AppCatalog lookup finds for each kind in ProcessKinds. Terminate collects those file names once,
 * passes them to WindowsHelper.KillProcessesByName and keeps the per-process results in
 * KilledProcesses. KillUnusedProcesses runs this with a fresh instance and writes the results to
 * an XmlLogWriter.
 */
using System;
using System.Collections.Generic;

namespace Logging
{
    public class UnusedProcessKiller : AppCatalog
    {
        public List<OperationKind> ProcessKinds = new List<OperationKind>() { OperationKind.Word, OperationKind.Excel, OperationKind.PowerPoint, OperationKind.Visio, OperationKind.Publisher, OperationKind.MsProject, OperationKind.Acrobat };
        public List<string> FileNames = new List<string>();
        public List<Tuple<string, bool, string>> KilledProcesses = new List<Tuple<string, bool, string>>();

        public UnusedProcessKiller()
        {
        }

        private void CollectFileNames()
        {
            foreach (OperationKind kind in ProcessKinds)
            {
                // Kinds with no catalog entry are skipped. Only the file-name part of each path is
                // kept, since processes are matched by name.
                AppCatalog.AppEntry entry = this.Find(kind);
                if (entry != null)
                    this.FileNames.Add(System.IO.Path.GetFileName(entry.AppPath));
            }
        }

        public int Terminate()
        {
            // Names are gathered only while the list is empty, so names a caller set beforehand
            // are used as they are.
            if (CollectionExtensions.IsEmpty<string>(FileNames))
                CollectFileNames();
            return WindowsHelper.KillProcessesByName(FileNames, out KilledProcesses);
        }

        public static int KillUnusedProcesses(XmlLogWriter log)
        {
            UnusedProcessKiller killer = new UnusedProcessKiller();
            int count = killer.Terminate();
            // Nothing is logged when no process was reported or no log is given.
            if ((count > 0) && (log != null))
            {
                // The per-process warnings are nested inside one pushed entry, which PopEntry
                // closes after the loop. Each line shows the name, whether termination succeeded,
                // and the third tuple item.
                XmlLogWriter.LogEntry entry = log.PushEntry(log.NewEntry(String.Format("Try to kill ({0}) unused process(es):", killer.KilledProcesses.Count), "w"));
                foreach (Tuple<string, bool, string> process in killer.KilledProcesses)
                    log.Warning("\t" + process.Item1 + "\t" + (process.Item2 ? "Terminated" : "Can't terminate") + "\t" + process.Item3);
                log.PopEntry(entry, null);
            }

            return count;
        }
    }
}
