using DocuFreezer.Containers;
using DocuFreezer.Instances;
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Effects;
using Utils;

namespace DocuFreezer.Stubs
{
    public partial class InterpreterWrapper : Window
    {
        private Polices.Server m_IteratorWrapper;
        public int _AttributeWrapper;
        public TimeSpan observerWrapper;
        private bool singletonWrapper;

        static InterpreterWrapper()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        public InterpreterWrapper()
        {
            // Takes the shared Server from WorkerListenerInstance, so the notice reads the same
            // result fields as other windows.
            m_IteratorWrapper = WorkerListenerInstance.GetInstance();
            InitializeComponent();
        }

        private void ResetUtils(object setup, RoutedEventArgs connection)
        {
            _AttributeWrapper = 1;
            // The shared "123" marker is switched to "234" once, so only the first notice loaded
            // after startup sees it.
            if (Polices.Server.m_TestsWrapper == "123")
            {
                Polices.Server.m_TestsWrapper = "234";
                return;
            }
        }

        /// <summary>
        /// Always returns true and always copies m_TemplateWrapper to the clipboard; if EffectUtils
        /// throws, the exception details overwrite it first.
        /// </summary>
        public bool? DisableUtils()
        {
            ResItem item;
            item = new ResItem(null);
            item.Text = m_IteratorWrapper.m_ScriptWrapper;
            item.Child = RemoveConvertedItems_cbx;

            try
            {
                EffectUtils(item);
            }
            catch (Exception rapid)
            {
                // Type, message, stack trace and inner exception are joined with "; " and a line
                // break for pasting.
                m_IteratorWrapper.m_TemplateWrapper = rapid.GetType().Name + "; " + Environment.NewLine +
                                                      rapid.Message + "; " + Environment.NewLine +
                                                      rapid.StackTrace + "; " + Environment.NewLine +
                                                      rapid.InnerException;
            }

            System.Windows.Clipboard.SetText(m_IteratorWrapper.m_TemplateWrapper);
            return true;
        }

        private void TestUtils(object task, RoutedEventArgs pred)
        {
            // An empty path or "0" means there is no output folder, so Process.Start is skipped.
            if (m_IteratorWrapper.m_ScriptWrapper == "" || m_IteratorWrapper.m_ScriptWrapper == "0")
            {
                return;
            }

            System.Diagnostics.Process.Start(m_IteratorWrapper.m_ScriptWrapper);
        }

        private void WriteUtils(object sender, RoutedEventArgs token)
        {
            DropShadowEffect bResult;
            // The window is brought forward only when both counters are zero.
            if (m_IteratorWrapper.m_CounterWrapper_Error != 0 || m_IteratorWrapper.m_RunnerWrapper != 0)
            {
                return;
            }

            // The first branch shows the window restored with an orange glow and Owner cleared,
            // and marks it with singletonWrapper.
            if (!WorkerListenerInstance.ContainerCode())
            {
                bResult = new DropShadowEffect();
                bResult.Color = Colors.DarkOrange;
                bResult.ShadowDepth = 0;
                bResult.BlurRadius = 30;
                this.Effect = bResult;
                this.singletonWrapper = true;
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
            if (this.singletonWrapper)
            {
                bResult = new DropShadowEffect();
                bResult.Color = Colors.DarkOrange;
                bResult.ShadowDepth = 0;
                bResult.BlurRadius = 30;
                this.Effect = bResult;
                this.singletonWrapper = false;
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
