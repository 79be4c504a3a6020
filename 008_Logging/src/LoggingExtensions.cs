using System.IO;

namespace Logging
{
    /// <summary>
    /// Buffer logs: records are first written to an XML log in memory and later placed, as
    /// children of one entry, into the real log.
    /// </summary>
    public static class LoggingExtensions
    {
        /// <summary>
        /// A new XmlLogWriter, opened in memory.
        /// </summary>
        public static XmlLogWriter CreateOpenedLog()
        {
            var log = new XmlLogWriter { LogLocation = FileLogger.LogLocationKind.Memory };
            string reason, path;
            log.Open(null, out reason, out path);
            return log;
        }

        /// <summary>
        /// Reads the records of buffer under entry and writes entry to log: printed at once, or
        /// added to the record log has open. False when the buffer holds nothing.
        /// </summary>
        public static bool TryLoadStream(XmlLogWriter buffer, XmlLogWriter log, XmlLogWriter.LogEntry entry)
        {
            byte[] content = buffer.ToBytes();
            if (content == null || content.Length == 0)
                return false;
            using (var stream = new MemoryStream(content, false))
                entry.AddSubLogStream(stream);
            log.PushEntry(entry);
            log.PopEntry(entry);
            return true;
        }
    }
}
