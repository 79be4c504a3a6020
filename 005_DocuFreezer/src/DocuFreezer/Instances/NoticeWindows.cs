using System.Linq;
using System.Windows;
using DocuFreezer.Mocks;
using DocuFreezer.Polices;
using Utils.Styles;

namespace DocuFreezer.Instances
{
    /// <summary>
    /// Holds the one NoticeData of the notice windows.
    /// </summary>
    internal static class NoticeWindows
    {
        private static readonly NoticeData server = new NoticeData();

        public static NoticeData GetData()
        {
            return server;
        }

        /// <summary>The obfuscator's start-up hook (see System.Models.AdapterInfoModel): nothing to set up.</summary>
        public static void AssetCode()
        {
        }

        /// <summary>True while one of the program's windows is the active one.</summary>
        public static bool IsProgramActive()
        {
            return Application.Current != null && Application.Current.Windows.Cast<Window>().Any(w => w.IsActive);
        }

        public static void RegisterLogViewer(Window window)
        {
            server.logViewer = window;
        }
    }

    /// <summary>
    /// Gives a notice window that is shown without its owner the program's dialog frame.
    /// </summary>
    internal sealed class NoticeWindowStyle
    {
        private static readonly NoticeWindowStyle instance = new NoticeWindowStyle();

        public static NoticeWindowStyle GetInstance()
        {
            return instance;
        }

        public void Apply(Window window)
        {
            (Application.Current as App)?.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
        }
    }
}
