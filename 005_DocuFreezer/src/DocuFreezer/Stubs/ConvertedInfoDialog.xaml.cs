using DocuFreezer.Containers;
using DocuFreezer.Instances;
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;
using Utils;

namespace DocuFreezer.Stubs
{
    public partial class ConvertedInfoDialog : Window
    {
        private Polices.Server server;
        public int converted;
        public TimeSpan elapsed;
        private bool shownDetached;

        static ConvertedInfoDialog()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        public ConvertedInfoDialog()
        {
            // Takes the shared Server from WorkerListenerInstance, so the notice reads the same
            // result fields as other windows.
            server = WorkerListenerInstance.GetInstance();
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            converted = 1;
            // The shared "123" marker is switched to "234" once, so only the first notice loaded
            // after startup sees it.
            if (Polices.Server.m_TestsWrapper == "123")
            {
                Polices.Server.m_TestsWrapper = "234";
                return;
            }
        }

        /// <summary>
        /// Always returns true and always copies m_TemplateWrapper to the clipboard; if ShowNotice
        /// throws, the exception details overwrite it first.
        /// </summary>
        public bool? ShowAndCopyText()
        {
            ResItem item;
            item = new ResItem(null);
            item.Text = server.m_ScriptWrapper;
            item.Child = RemoveConvertedItems_cbx;

            try
            {
                ShowNotice(item);
            }
            catch (Exception ex)
            {
                // Type, message, stack trace and inner exception are joined with "; " and a line
                // break for pasting.
                server.m_TemplateWrapper = ex.GetType().Name + "; " + Environment.NewLine +
                                                      ex.Message + "; " + Environment.NewLine +
                                                      ex.StackTrace + "; " + Environment.NewLine +
                                                      ex.InnerException;
            }

            System.Windows.Clipboard.SetText(server.m_TemplateWrapper);
            return true;
        }

        private void OpenContainingFolder_btn_Click(object sender, RoutedEventArgs e)
        {
            // An empty path or "0" means there is no output folder, so Process.Start is skipped.
            if (server.m_ScriptWrapper == "" || server.m_ScriptWrapper == "0")
            {
                return;
            }

            System.Diagnostics.Process.Start(server.m_ScriptWrapper);
        }

        private void BringToFront(object sender, RoutedEventArgs e)
        {
            DropShadowEffect glow;
            // The window is brought forward only when both counters are zero.
            if (server.m_CounterWrapper_Error != 0 || server.m_RunnerWrapper != 0)
            {
                return;
            }

            // The first branch shows the window restored with an orange glow and Owner cleared,
            // and marks it with shownDetached.
            if (!WorkerListenerInstance.ContainerCode())
            {
                glow = new DropShadowEffect();
                glow.Color = Colors.DarkOrange;
                glow.ShadowDepth = 0;
                glow.BlurRadius = 30;
                this.Effect = glow;
                this.shownDetached = true;
                this.WindowState = WindowState.Normal;
                this.Topmost = !WorkerListenerInstance.ContainerCode();
                CandidateParser.ManageMock();
                ShadowInstance.GetInstance().ConfigCode(this);
                this.Owner = null;
                this.Show();
                return;
            }

            // On the next pass the flag is cleared and the window is shown minimized, still
            // detached from any owner.
            if (this.shownDetached)
            {
                glow = new DropShadowEffect();
                glow.Color = Colors.DarkOrange;
                glow.ShadowDepth = 0;
                glow.BlurRadius = 30;
                this.Effect = glow;
                this.shownDetached = false;
                this.WindowState = WindowState.Minimized;
                this.Topmost = !WorkerListenerInstance.ContainerCode();
                ShadowInstance.GetInstance().ConfigCode(this);
                this.Owner = null;
                this.Show();
            }

            this.Activate();
        }
    }
}
