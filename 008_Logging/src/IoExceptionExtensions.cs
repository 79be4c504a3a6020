/*
 * Reads an IOException's HResult through its serialized data, returning 0 when that fails.
 */
using System.IO;
using System.Runtime.Serialization;

namespace Logging {
    public static class IoExceptionExtensions 
    {
        public static int GetHResult(this IOException exception) 
        {
            try {
                SerializationInfo info = new SerializationInfo(typeof(IOException), new FormatterConverter());
                exception.GetObjectData(info, default(StreamingContext));
                // The value comes from the exception's own serialization entry named HResult.
                return info.GetInt32("HResult");
            } catch {
            }
            return 0;
        }
    }
}
