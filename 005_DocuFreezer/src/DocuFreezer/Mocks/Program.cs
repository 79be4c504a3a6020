[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DocuFreezer.Tests")]

namespace DocuFreezer.Mocks
{
    /// <summary>
    /// The program's entry point: App.Start is the application's generated
    /// Main (it creates the app, runs InitializeComponent and Run).
    /// </summary>
    internal static class Program
    {
        [System.STAThread]
        private static void Main()
        {
            App.Start();
        }
    }
}
