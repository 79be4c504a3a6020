/*
 * WPF helpers that find the Window owning an element and get a window's native handle, plus the
 * EAppStatus codes. ForWindowFromChild walks up the visual tree, while ForWindowFromTemplate looks
 * only at the element's TemplatedParent.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;

namespace Utils.Styles
{
    internal static class LocalExtensions
    {
        /// <summary>
        /// Starts from the parent, so a Window passed in directly is not matched. The action runs
        /// at most once, and nothing happens for a non-DependencyObject or an element with no
        /// Window ancestor.
        /// </summary>
        public static void ForWindowFromChild(this object childDependencyObject, Action<Window> action)
        {
            DependencyObject element = childDependencyObject as DependencyObject;
            while (element != null)
            {
                element = VisualTreeHelper.GetParent(element);
                if (element is Window)
                {
                    action(element as Window);
                    return;
                }
            }
        }

        public static void ForWindowFromTemplate(this object templateFrameworkElement, Action<Window> action)
        {
            Window window = ((FrameworkElement)templateFrameworkElement).TemplatedParent as Window;
            if (window != null)
                action(window);
        }

        /// <summary>
        /// Returns IntPtr.Zero if the window's native handle has not been created yet.
        /// </summary>
        public static IntPtr GetWindowHandle(this Window window)
        {
            WindowInteropHelper helper = new WindowInteropHelper(window);
            return helper.Handle;
        }
    }
}

namespace Const
{
    public enum EAppStatus : int
    {
        apsNotInstalled = 0,
        apsWrongVersion = 1,
        apsCanUsed = 2,
    }
}
