namespace TaskProcessor
{
    /// <summary>
    /// contstants, shared among all TaskProcessor classes
    /// </summary>
    public static class Common
    {
        /// <summary>
        /// timeout for wait operations is 5 minutes
        /// </summary>
        public const int defaultTimeout = 300000;

        /// <summary>
        /// A plain integer rather than a message number, returned as the reply to WM_HOW_ARE_YOU.
        /// </summary>
        public const int HOW_ARE_YOU_REPLY = 2018;
        /// <summary>
        /// All four numbers sit above WM_USER so they stay clear of the system's reserved messages;
        /// the sending and receiving processes must agree on each offset.
        /// </summary>
        public const int WM_NOTIFY_OWNER_IAMREADY = (int)User32.WinMsg.WM_USER + 100;
        public const int WM_NOTIFY_OWNER_IAMCLOSING = (int)User32.WinMsg.WM_USER + 101;
        public const int WM_HOW_ARE_YOU = (int)User32.WinMsg.WM_USER + 102;
        public const int WM_RELEASE_ALL = (int)User32.WinMsg.WM_USER + 103;
    }
}
