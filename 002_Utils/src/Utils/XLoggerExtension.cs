/*
 * Logs an error message, and appends the system description of the last Win32 error when one is
 * set.
 */
using System.Runtime.InteropServices;

namespace Utils
{
    public static class XLoggerExtension
    {
        public static void LogWin32Error(this IXLogger log, string msg)
        {
            // Read this first, before other native calls can overwrite the last error.
            int error = Marshal.GetLastWin32Error();
            if (error != 0)
            {
                log.Error(msg + "\nWin32Err: " + Win32.SysErrorMessage(error) + "\n");
            }
            else
            {
                log.Error(msg);
            }
        }
    }
}
