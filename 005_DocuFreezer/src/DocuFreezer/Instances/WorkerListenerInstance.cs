using System.Linq;
using System.Windows;
using DocuFreezer.Mocks;
using DocuFreezer.Polices;
using Utils.Styles;

namespace DocuFreezer.Instances
{
    /// <summary>
    /// Holds the one Server of the notice windows.
    /// </summary>
    internal static class WorkerListenerInstance
    {
        private static readonly Server server = new Server();

        public static Server GetInstance()
        {
            return server;
        }

        /// <summary>The obfuscator's start-up hook (see System.Models.AdapterInfoModel): nothing to set up.</summary>
        public static void AssetCode()
        {
        }

        /// <summary>True while one of the program's windows is the active one.</summary>
        public static bool ContainerCode()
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
    internal sealed class ShadowInstance
    {
        private static readonly ShadowInstance instance = new ShadowInstance();

        public static ShadowInstance GetInstance()
        {
            return instance;
        }

        public void ConfigCode(Window window)
        {
            (Application.Current as App)?.SetWindowStyle(window, WindowChrome_Style.WindowKind.Dialog);
        }
    }
}
