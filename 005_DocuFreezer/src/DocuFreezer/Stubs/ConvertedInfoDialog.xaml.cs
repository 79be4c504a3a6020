/*
 * Shows a conversion result from the shared NoticeData: the output folder, a button that opens it
 * and a clipboard copy of the notice text. BringToFront acts only when m_CounterWrapper_Error and
 * m_RunnerWrapper are both zero. When the program is inactive, it shows the window restored and
 * detached from its owner. When the program is active, a window last shown that way is minimized
 * before activation.
 */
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
        private Polices.NoticeData noticeData;
        public int converted;
        public TimeSpan elapsed;
        private bool shownDetached;

        static ConvertedInfoDialog()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        public ConvertedInfoDialog()
        {
            // Takes the shared NoticeData from NoticeWindows, so the notice reads the same
            // result fields as other windows.
            noticeData = NoticeWindows.GetData();
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // converted is set to 1 on every load, before the marker check.
            converted = 1;
            // This is the same static marker that ErrorReportDialog checks, so only the first
            // dialog to load with "123" switches it to "234".
            if (Polices.NoticeData.firstNoticeMarker == "123")
            {
                Polices.NoticeData.firstNoticeMarker = "234";
                return;
            }
        }

        /// <summary>
        /// Always returns true and always copies text to the clipboard; if ShowNotice
        /// throws, the exception details overwrite it first.
        /// </summary>
        public bool? ShowAndCopyText()
        {
            ResItem item;
            item = new ResItem(null);
            // The notice item shows the output folder path, while the clipboard below gets
            // noticeData.text, so the two can differ.
            item.Text = noticeData.outFolder;
            item.Child = RemoveConvertedItems_cbx;

            try
            {
                ShowNotice(item);
            }
            catch (Exception ex)
            {
                noticeData.text = ex.GetType().Name + "; " + Environment.NewLine +
                                                      ex.Message + "; " + Environment.NewLine +
                                                      ex.StackTrace + "; " + Environment.NewLine +
                                                      ex.InnerException;
            }

            System.Windows.Clipboard.SetText(noticeData.text);
            return true;
        }

        private void OpenContainingFolder_btn_Click(object sender, RoutedEventArgs e)
        {
            // An empty folder or "0" opens nothing. Any other value goes to Process.Start, and an
            // exception thrown there is not caught in this handler.
            if (noticeData.outFolder == "" || noticeData.outFolder == "0")
            {
                return;
            }

            System.Diagnostics.Process.Start(noticeData.outFolder);
        }

        private void BringToFront(object sender, RoutedEventArgs e)
        {
            DropShadowEffect glow;
            // A nonzero value in either field leaves the window untouched, and it is not even
            // activated.
            if (noticeData.m_CounterWrapper_Error != 0 || noticeData.m_RunnerWrapper != 0)
            {
                return;
            }

            // The first branch shows the window restored with an orange glow and Owner cleared,
            // and marks it with shownDetached.
            if (!NoticeWindows.IsProgramActive())
            {
                glow = new DropShadowEffect();
                glow.Color = Colors.DarkOrange;
                glow.ShadowDepth = 0;
                glow.BlurRadius = 30;
                this.Effect = glow;
                this.shownDetached = true;
                this.WindowState = WindowState.Normal;
                this.Topmost = !NoticeWindows.IsProgramActive();
                CandidateParser.ManageMock();
                NoticeWindowStyle.GetInstance().Apply(this);
                this.Owner = null;
                this.Show();
                return;
            }

            // Reached only when the program is active. A window shown detached earlier is
            // minimized and its flag cleared, so the next call with the program active skips this
            // block.
            if (this.shownDetached)
            {
                glow = new DropShadowEffect();
                glow.Color = Colors.DarkOrange;
                glow.ShadowDepth = 0;
                glow.BlurRadius = 30;
                this.Effect = glow;
                this.shownDetached = false;
                this.WindowState = WindowState.Minimized;
                this.Topmost = !NoticeWindows.IsProgramActive();
                NoticeWindowStyle.GetInstance().Apply(this);
                this.Owner = null;
                this.Show();
            }

            // Runs on the active-program path whether or not the block above ran, because the
            // inactive path has already returned.
            this.Activate();
        }
    }
}
