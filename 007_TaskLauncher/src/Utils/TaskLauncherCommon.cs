/*
 * Holds shared constants: a default timeout, a reply value and four consecutive window message
 * codes.
 */
using System;
using System.Runtime.Serialization.Formatters.Binary;


namespace Utils
{
    public static class TaskLauncherCommon
    {
        /// <summary>
        /// Five minutes in milliseconds: 5 × 60 × 1000 = 300000.
        /// </summary>
        public const int defaultTimeout = 5 * 60 * 1000;
        public const int HOW_ARE_YOU_REPLY = 2018;


        public const Int32 WM_NOTIFY_OWNER_IAMREADY = 0x464;
        public const Int32 WM_NOTIFY_OWNER_IAMCLOSING = 0x464 + 1;
        public const Int32 WM_HOW_ARE_YOU = 0x464 + 2;
        public const Int32 WM_RELEASE_ALL = 0x464 + 3;

      
    }
}
