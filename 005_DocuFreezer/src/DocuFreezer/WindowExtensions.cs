using System;
using System.Windows;

namespace DocuFreezer
{
    /// <summary>Window placement helpers of the main window.</summary>
    internal static class WindowExtensions
    {
        /// <summary>
        /// Gives the window the stored size (kept inside the work area; a size that is not a
        /// number keeps the window's own) and centres it on the work area.
        /// </summary>
        public static void CenterWindow(Window window, double width, double height)
        {
            Rect area = SystemParameters.WorkArea;
            if (!double.IsNaN(width) && width > 0)
                window.Width = Math.Min(width, area.Width);
            if (!double.IsNaN(height) && height > 0)
                window.Height = Math.Min(height, area.Height);
            window.WindowStartupLocation = WindowStartupLocation.Manual;
            window.Left = area.Left + (area.Width - window.Width) / 2;
            window.Top = area.Top + (area.Height - window.Height) / 2;
        }
    }
}
