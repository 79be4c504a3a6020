/*
 * Picks one printer from a stored list on each call to TryGetNextPrinter, using round robin, a
 * random choice, or a query of each printer's queue to find the least loaded one. For the
 * least-loaded modes, TryGetPrintersPriorityList builds one PrnQueueListItem per printer through
 * TryGetPrnQueueInfo, which reads a local or remote print queue via System.Printing, and then
 * sorts the items so that the first is the pick. Each successful pick recorded by
 * TryGetNextPrinter moves to the end of lastSelectedPrinterList, and that order breaks ties in the
 * sort. Details and ErrorDetails are reset on each call and then filled with a trace of the choice
 * or of what failed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Printing;

using TaskProcessor.Communicator;

namespace Utils
{
    /// <summary>
    /// Load balancing among a list of printers.
    /// </summary>
    public class PrinterLoadBalancing : Tp_PrinterLoadBalancing
    {
        /// <summary>
        /// Gets the printers.
        /// </summary>
        public List<string> Printers { get { return printers; } }
        /// <summary>
        /// Gets or sets the algorithm used for load balancing.
        /// </summary>
        public Algorithm Algo { get { return algorithm; } set { algorithm = value; } }
        /// <summary>
        /// Determines whether the printers list is empty.
        /// </summary>
        public bool IsEmpty() { return printers.IsNullOrEmpty(); }
        /// <summary>
        /// Gets the details printer selection.
        /// </summary>
        public string Details { get; protected set; }
        /// <summary>
        /// Gets the error details for printer selection.
        /// </summary>
        public string ErrorDetails { get; protected set; }
        /// <summary>
        /// Gets or sets the index in Round-Robin mode.
        /// </summary>
        /// <value>
        /// The index in Round-Robin mode.
        /// </value>
        public int RoundRobinIndex { get; set; }
        /// <summary>
        /// Gets or sets the last list of selected printers.
        /// </summary>
        /// <value>
        /// The last list of selected printers.
        /// </value>
        public List<string> LastSelectedPrinterList
        {
            get { return lastSelectedPrinterList; }
            set 
            {
                // The readonly list is refilled in place rather than replaced, so the getter keeps
                // returning the same instance; a null or empty value just leaves it empty.
                lastSelectedPrinterList.Clear();
                if (!value.IsNullOrEmpty())
                {
                    lastSelectedPrinterList.AddRange(value);
                }
            }
        }
        /// <summary>
        /// Selection history: TryGetNextPrinter removes a chosen printer and re-adds it at the end,
        /// so later entries are more recent picks.
        /// </summary>
        private readonly List<string> lastSelectedPrinterList = new List<string>();

        /// <summary>
        /// Initializes a new instance of the <see cref="PrinterLoadBalancing" /> class.
        /// </summary>
        public PrinterLoadBalancing()
        { }
        /// <summary>
        /// Initializes a new instance of the <see cref="PrinterLoadBalancing" /> class.
        /// </summary>
        /// <param name="printers">The printers.</param>
        public PrinterLoadBalancing(List<string> printers) { SetPrinters(printers); }
        /// <summary>
        /// Clears printer, server, details and error details.
        /// </summary>
        public override void Clear()
        {
            base.Clear();
            RoundRobinIndex = 0;
            // Forgetting the history means the next least-loaded tie no longer favours printers by
            // how recently they were chosen.
            lastSelectedPrinterList.Clear();
            Details = null;
            ErrorDetails = null;
        }
        /// <summary>
        /// Sets the printers.
        /// </summary>
        /// <param name="printers">The printers list.</param>
        public void SetPrinters(List<string> printers)
        {
            // Entries are copied, so later changes to the caller's list don't change what is
            // selected.
            this.printers.Clear();
            if (!printers.IsNullOrEmpty())
            {
                this.printers.AddRange(printers);
            }
        }
        /// <summary>
        /// Tries to get the next load balancing selection of printer.
        /// </summary>
        /// <param name="printer">The printer.</param>
        /// <returns>true if printer is selected, otherwise false.</returns>
        public bool TryGetNextPrinter(out string printer)
        {
            printer = null;
            // Reset first so a failed call never shows text left over from an earlier call.
            Details = null;
            ErrorDetails = null;
            if (IsEmpty())
            {
                ErrorDetails = "The printer list must be non-null or empty";
                return false;
            }
            bool ret = false;
            try
            {
                // This returns before ret is set, so a single-printer pick is not added to
                // lastSelectedPrinterList by the finally block.
                if (printers.Count == 1)
                {
                    printer = printers[0];
                    Details = "printers count = 1";
                    return true;
                }
                switch (Algo)
                {
                    case Algorithm.RoundRobin:
                        // The index can be past the end after a wrap or after SetPrinters shrinks
                        // the list; with 3 printers, successive calls use 0, 1, 2, then 3 resets
                        // to 0.
                        if (RoundRobinIndex >= printers.Count)
                        {
                            RoundRobinIndex = 0;
                        }
                        Details = string.Format("Round robin: {0} of {1}\n", RoundRobinIndex + 1, printers.Count);
                        // Post-increment returns the current slot and advances the index for the
                        // next call.
                        printer = printers[RoundRobinIndex++];
                        ret = true;
                        break;

                    case Algorithm.Random:
                        {
                            // The seed comes from the low 16 bits of the current tick count;
                            // Next's upper bound is exclusive, so the index is 0 to Count-1.
                            var rnd = new Random(((int)(DateTime.Now.Ticks & 0x0000FFFF)));
                            printer = printers[rnd.Next(0, printers.Count)];
                            ret = true;
                        }
                        break;

                    case Algorithm.LeastLoadedPrinter:
                    case Algorithm.LeastLoadedPrinter_pjobs:
                        List<PrnQueueListItem> priorityList;
                        // On failure ret stays false and printer stays null, while ErrorDetails
                        // holds the reasons gathered by the queue queries.
                        if (TryGetPrintersPriorityList(out priorityList))
                        {
                            // After sorting, index 0 is the least loaded printer by the active
                            // algorithm.
                            printer = priorityList[0].printer;                            
                            Details = "Priority list:\n";
                            foreach (var item in priorityList)
                            {
                                Details += string.Format("\"{0}\", MRUF-idx: {1}, jobs: {2}, pages: {3}, size: {4} bytes\n", item.printer, item.indexInLastSelectedPrinterList, item.printJobs, item.totalPages, item.totalSizeInBytes);
                            }
                            ret = true;
                        }
                        break;
                }
            }
            finally
            {
                // record for MRU
                if (ret)
                {
                    // Remove then Add moves the printer to the back instead of adding a second
                    // entry for it.
                    lastSelectedPrinterList.Remove(printer);
                    lastSelectedPrinterList.Add(printer);
                }
            }
            return ret;
        }
        /// <summary>
        /// One row per printer: load counters read from its queue, plus its position in
        /// lastSelectedPrinterList.
        /// </summary>
        private class PrnQueueListItem
        {
            internal string printer;
            internal int printJobs;
            internal int totalPages;
            internal int totalSizeInBytes;
            /// <summary>
            /// -2 means the position has not been looked up yet; it differs from the -1 that
            /// IndexOf returns for a printer never selected.
            /// </summary>
            internal int indexInLastSelectedPrinterList = -2;
        }
        private bool TryGetPrintersPriorityList(out List<PrnQueueListItem> priorityList)
        {
            priorityList = null;
            if (IsEmpty())
            {
                return false;
            }
            priorityList = new List<PrnQueueListItem>();
            for (int i = 0; i < printers.Count; i++)
            {
                PrnQueueListItem item;
                if (TryGetPrnQueueInfo(printers[i], out item))
                {
                    priorityList.Add(item);
                    continue;
                };
                // A single printer whose queue can't be read makes the whole list fail, so no
                // least-loaded choice is made.
                ErrorDetails += "Get printer info failed\n";
                return false;
            }
            priorityList.Sort(new Comparison<PrnQueueListItem>
            (
                (a, b) =>
                {
                    int ret = 0;
                    switch (Algo)
                    {
                        case Algorithm.LeastLoadedPrinter:
                            // Fewer remaining pages wins, and equal pages fall back to fewer
                            // bytes; e.g. A with 10 pages and 2000 bytes against B with 10 pages
                            // and 5000 bytes gives a negative result, so A sorts first.
                            ret = (a.totalPages == b.totalPages) ? a.totalSizeInBytes - b.totalSizeInBytes : a.totalPages - b.totalPages;
                            break;
                        case Algorithm.LeastLoadedPrinter_pjobs:
                            // This mode compares only job counts.
                            ret = a.printJobs - b.printJobs;
                            break;
                    }
                    // printer not selected last time goes first
                    if (ret == 0)
                    {
                        // The history position is looked up once per item, on its first tie, and
                        // cached in the item.
                        if (a.indexInLastSelectedPrinterList == -2)
                        {
                            // unavailable => -1
                            a.indexInLastSelectedPrinterList = lastSelectedPrinterList.IndexOf(a.printer);
                        }
                        if (b.indexInLastSelectedPrinterList == -2)
                        {
                            // unavailable => -1
                            b.indexInLastSelectedPrinterList = lastSelectedPrinterList.IndexOf(b.printer);
                        }
                        // A never-selected printer (-1) sorts ahead of any selected one, and an
                        // earlier position (picked longer ago) sorts ahead of a later one; with
                        // history [B, A], B gets 0 and A gets 1, so B comes first.
                        ret = a.indexInLastSelectedPrinterList - b.indexInLastSelectedPrinterList;
                    }
                    return ret;
                }
            ));
            return true;
        }

        private bool TryGetPrnQueueInfo(string printer, out PrnQueueListItem item)
        {
            // The item is created before validation, so the out value is never null, even when
            // false is returned.
            item = new PrnQueueListItem() { printer = printer };
            if (printer.IsNullOrEmpty())
            {
                return false;
            }
            bool ret = false;
            try
            {
                PrinterWrapper.PrinterInfo info;
                string errorStr;
                if (!PrinterWrapper.TryGetPrinterInfo(printer, out info, out errorStr))
                {
                    // The wrapper's own error text is kept so the caller can see why this printer
                    // was rejected.
                    ErrorDetails += errorStr + "\n";
                    return false;
                }
                // Local printers are opened by name on the local server; remote ones open a
                // PrintServer by info.serverName and the queue by info.printerName.
                if (info.IsLocal)
                {
                    using (LocalPrintServer pserver = new LocalPrintServer())
                    {
                        using (PrintQueue queue = pserver.GetPrintQueue(printer))
                        {
                            TryGetPrintQueueInfo(queue, item);
                            // ret becomes true once the queue is opened; failures while reading
                            // counts are only written to ErrorDetails, and the counters keep
                            // whatever was read before the failure.
                            ret = true;
                        }
                    }
                }
                else
                {
                    using (PrintServer pserver = new PrintServer(info.serverName))
                    {
                        using (PrintQueue queue = pserver.GetPrintQueue(info.printerName))
                        {
                            TryGetPrintQueueInfo(queue, item);
                            ret = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception from opening the server or queue is recorded, and false is
                // returned.
                ErrorDetails += ex.ToString() + "\n";
            }
            return ret;
        }

        private void TryGetPrintQueueInfo(PrintQueue queue, PrnQueueListItem item)
        {
            try
            {
                // Refresh loads current queue values before the job count and job list are read.
                queue.Refresh();
                item.printJobs = queue.NumberOfJobs;
                var jobs = queue.GetPrintJobInfoCollection();
                foreach (var job in jobs)
                {
                    // Only pages not yet printed count toward load, summed over every job in the
                    // queue.
                    item.totalPages += job.NumberOfPages - job.NumberOfPagesPrinted;
                    item.totalSizeInBytes += job.JobSize;
                };
            }
            catch (Exception ex)
            {
                ErrorDetails += ex.ToString() + "\n";
            }
        }
    }
}
