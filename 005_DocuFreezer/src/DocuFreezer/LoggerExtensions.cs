using Logging;
using Utils;

namespace DocuFreezer
{
    /// <summary>
    /// DocuFreezer's names for the record methods of the XML log (Logging.XmlLogWriter), which
    /// the Logging library holds under other names.
    /// </summary>
    internal static class LoggerExtensions
    {
        /// <summary>Later records go into rec until RestoreOutput(rec).</summary>
        public static XmlLogWriter.LogEntry RedirectOutputTo(this XmlLogWriter log, XmlLogWriter.LogEntry rec)
        {
            return log.PushEntry(rec);
        }

        /// <summary>Closes rec; null closes every open record, with code on the outermost.</summary>
        public static void RestoreOutput(this XmlLogWriter log, XmlLogWriter.LogEntry rec, string code = null)
        {
            log.PopEntry(rec, code);
        }

        public static XmlLogWriter.LogEntry NewRec(this XmlLogWriter log, string text, string code)
        {
            return log.NewEntry(text, code);
        }

        public static XmlLogWriter.LogEntry NewRec_Fatal(this XmlLogWriter log, string text)
        {
            return log.CreateFatal(text);
        }

        public static XmlLogWriter.LogEntry NewRec_Error(this XmlLogWriter log, string text)
        {
            return log.CreateError(text);
        }

        public static XmlLogWriter.LogEntry NewRec_Warning(this XmlLogWriter log, string text)
        {
            return log.CreateWarning(text);
        }

        /// <summary>Marks the record ok or failed by the result code.</summary>
        public static XmlLogWriter.LogEntry Set(this XmlLogWriter.LogEntry rec, RC rc)
        {
            return rec.SetStatus((ErrorCode)rc);
        }
    }
}
