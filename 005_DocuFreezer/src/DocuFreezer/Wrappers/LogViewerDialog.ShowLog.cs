using System.IO;
using DocuFreezer.Instances;
using Logging;

namespace DocuFreezer.Wrappers
{
    /// <summary>
    /// The log viewer: it shows an XML log file,
    /// or the part of the log that belongs to one list item, as a tree.
    /// </summary>
    public partial class LogViewerDialog
    {
        /// <summary>Shows the log part of one item (the error details); the file may be deleted afterwards.</summary>
        public bool? ShowLogPart(string logPartPath)
        {
            return ShowLogFile(logPartPath);
        }

        /// <summary>Shows the program's log file, which the program keeps open for writing.</summary>
        public bool? ShowLog(string logPath)
        {
            return ShowLogFile(logPath);
        }

        /// <summary>
        /// The text goes to the shared Server, from which the viewer fills itself when it loads.
        /// </summary>
        private bool? ShowLogFile(string path)
        {
            string text = "";
            try
            {
                using (var stream = FileHelper.OpenFileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                using (var reader = new StreamReader(stream, true))
                    text = reader.ReadToEnd();
            }
            catch (IOException e)
            {
                text = e.Message;
            }
            NoticeWindows.GetData().text = text;
            return ShowDialog();
        }
    }
}
