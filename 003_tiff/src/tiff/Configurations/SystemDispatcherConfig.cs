/*
 * Holds read-only file metadata: attributes, three timestamps, a long, and two strings. Private
 * helpers rebuild 64-bit values and UTC times from pairs of 32-bit halves.
 */
using System;
using System.IO;
using tiff.Pools;

namespace tiff.Configurations
{
    [Serializable]
    public class SystemDispatcherConfig
    {
        public readonly FileAttributes dic;
        public readonly DateTime _Proc;
        public readonly DateTime _SchemaCallback;
        public readonly DateTime m_CallbackCallback;
        public readonly long m_WorkerCallback;
        public readonly string Name;
        public readonly string m_ContainerCallback;

        /// <summary>
        /// Returns Name as it is, so the result is null when Name was never assigned.
        /// </summary>
        public override string ToString()
        {
            return this.Name;
        }

        internal SystemDispatcherConfig(string directory, ValueInitializerPool findData)
        {
        }

        private static long CombineHighLow(uint high, uint low)
        {
            // Low is unsigned, so it is zero-extended rather than sign-extended. For example, high
            // 1 and low 5 give 4294967296 + 5 = 4294967301.
            long num = ((long)high << 32) | low;
            return num;
        }

        private static DateTime ToDateTime(uint high, uint low)
        {
            long fileTime = CombineHighLow(high, low);
            // The combined value is read as a Windows file time. FromFileTimeUtc throws when it is
            // negative, which happens whenever the top bit of high is set.
            return DateTime.FromFileTimeUtc(fileTime);
        }

        static SystemDispatcherConfig()
        {
            System.Expressions.PropertyRegExpression.AssetService();
        }
    }
}
