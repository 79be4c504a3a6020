/*
 * Starts the app by creating the main window, loading its GUI settings and then choosing a display
 * mode from the command-line arguments: standalone and visible, non-standalone but visible, or
 * non-standalone shown invisibly without a taskbar entry.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using Utils;
using System.Diagnostics.Eventing.Reader;
using System.Windows.Threading;
using System.Security.Principal;

namespace TaskLauncher
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Set when the App instance is constructed, before OnStartup runs.
        /// </summary>
        internal DateTime tm1 = DateTime.Now;
        internal DateTime tm2;
        internal DateTime tm3;
        internal bool IsStandalone { get; private set; }
        internal bool isVisibleInSlaveMode = false;

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);

            MainWindow w = new MainWindow();
            this.MainWindow = w;
            w.LoadGUISettings();

            // Index 0 holds the program path, so "TaskLauncher.exe job 1" gives three entries and
            // args[2] is "1".
            var args = Environment.GetCommandLineArgs();

            if (args.Length < 3)
            {
                IsStandalone = true;
                w.ShowInTaskbar = true;
                w.ShowActivated = true;
                w.Show();
            }
            else if (args.Length >= 3 && args[2] == "1")
            {
                IsStandalone = false;
                isVisibleInSlaveMode = true;
                w.ShowInTaskbar = true;
                w.ShowActivated = true;
                w.Show();
            }
            else
            {
                // Reached with three or more entries whose third is anything other than "1".
                IsStandalone = false;
                w.ShowInTaskbar = false;
                w.ShowActivated = false;
                w.ShowInvisible();
            }
        }
    }
}
