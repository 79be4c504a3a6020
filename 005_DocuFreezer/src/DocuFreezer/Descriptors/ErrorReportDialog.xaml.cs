/*
 * Shows the shared error NoticeData in a dialog, copies its text to the clipboard and emails it as
 * a report over SMTP. The constructor takes the NoticeData from NoticeWindows before
 * InitializeComponent runs. Window_Loaded clears one output field and may switch the static
 * first-notice marker. SendReport_btn_Click builds the message with CreateErrorReport. If the
 * report carries an Error, it shows that Error in a VerifySMTPException dialog instead of sending;
 * otherwise it sends and then shows a failure or a success dialog.
 */
using DocuFreezer.Polices;
using System;
using System.Net;
using System.Net.Mail;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media.Effects;
using static Utils.Win32;

namespace DocuFreezer.Descriptors
{
    public partial class ErrorReportDialog : Window
    {
        private NoticeData noticeData;
        public int m_MapperWrapper;
        public int failed;
        private bool dispatcherWrapper;

        static ErrorReportDialog()
        {
            DocuFreezer.Containers.CandidateParser.InitMock();
        }

        public ErrorReportDialog()
        {
            this.noticeData = Instances.NoticeWindows.GetData();
            InitializeComponent();
            Utils.Styles.WindowChrome_Style.ToggleWindowKind(this, Utils.Styles.WindowChrome_Style.WindowKind.Normal);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            this.noticeData.output_no_VISWrapper = null;

            m_MapperWrapper = 1;
            // debuggerAttached is compared with "True" or "False" from Debugger.IsAttached; on a
            // mismatch its length goes to m_MapperWrapper and the marker check below is skipped.
            if (this.noticeData.debuggerAttached != System.Diagnostics.Debugger.IsAttached.ToString())
            {
                m_MapperWrapper = this.noticeData.debuggerAttached.Length;
                return;
            }

            // The marker is static on NoticeData and ConvertedInfoDialog checks it too. The first
            // load of either dialog that sees "123" switches it to "234", and later loads leave it
            // alone.
            if (Polices.NoticeData.firstNoticeMarker == "123")
            {
                Polices.NoticeData.firstNoticeMarker = "234";
                return;
            }
        }

        public bool? ShowAndCopyText()
        {
            ResItem item = new ResItem(null);
            item.Text = this.noticeData.text;
            item.Child = RemoveConvertedItems_cbx;
            // Appends the failed count in brackets. For example, with failed at 2 the text ends in
            // " [2]".
            item.Text += " [" + failed + "]";

            try
            {
                ShowNotice(item);
            }
            catch (Exception ex)
            {
                // If ShowNotice throws, the exception's type, message, stack trace and inner
                // exception replace noticeData.text, so that text is what reaches the clipboard
                // below.
                this.noticeData.text = ex.GetType().Name + "; " + Environment.NewLine +
                                            ex.Message + "; " + Environment.NewLine +
                                            ex.StackTrace + "; " + Environment.NewLine +
                                            ex.InnerException;
            }

            // Runs on both paths after the try, and the method returns true whether ShowNotice
            // succeeded or not.
            System.Windows.Clipboard.SetText(this.noticeData.text);
            return true;
        }

        private void EMail_edt_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The send button is enabled only while the email box holds something other than
            // whitespace.
            SendReport_btn.IsEnabled = EMail_edt.Text.Trim() != "";
        }

        private void SendReport_btn_Click(object sender, RoutedEventArgs e)
        {
            VerifySMTPException bResult;
            this.dispatcherWrapper = false;
            ErrorReport report = CreateErrorReport(this.noticeData.text, this.EMail_edt.Text);
            // When Error is set, its title, mails, message and exception go to a
            // VerifySMTPException dialog, and no mail is sent.
            if (report.Error != null)
            {
                bResult = new VerifySMTPException(report.Error.ErrTitle, report.Error.ErrMails, DocuFreezer.Properties.Resources.Culture, report.Error.ErrMessage, report.Error.ErrException, true);
                bResult.Owner = this;
                bResult.ShowDialog();
                return;
            }

            try
            {
                // The wait cursor is set back to the arrow on both the failure path and the
                // success path below.
                this.Cursor = Cursors.Wait;
                MailMessage message;
                message = new MailMessage();
                message.From = new MailAddress(report.Sender_From);
                message.To.Add(report.Sender_To);
                message.Subject = report.Sender_Subject;
                message.IsBodyHtml = false;
                message.Body = report.Sender_Message;
                // Connects to SMTP_Server on SMTP_Port with SSL enabled and authenticates as
                // Sender_From with Sender_Password. Any failure here lands in the catch, which
                // shows the exception in a dialog.
                new System.Net.Mail.SmtpClient(report.SMTP_Server, report.SMTP_Port)
                {
                    Credentials = new NetworkCredential(report.Sender_From, report.Sender_Password),
                    EnableSsl = true
                }.Send(message);
            }
            catch (Exception rapid)
            {
                this.Cursor = Cursors.Arrow;
                bResult = new VerifySMTPException(DocuFreezer.Properties.Resources.Exception, "", DocuFreezer.Properties.Resources.Culture, DocuFreezer.Properties.Resources.Exception_when_sending_email, rapid);
                bResult.Owner = this;
                bResult.ShowDialog();
                return;
            }

            this.Cursor = Cursors.Arrow;
            bResult = new VerifySMTPException(DocuFreezer.Properties.Resources.Program_Information, "", DocuFreezer.Properties.Resources.Culture, DocuFreezer.Properties.Resources.Your_email_was_sent_successfully, null);
            bResult.Owner = this;
            bResult.ShowDialog();
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            this.dispatcherWrapper = true;
            this.Close();
        }

        private ErrorReport CreateErrorReport(string info, string pol)
        {
            ErrorReport config = new ErrorReport();
            // The sender, password and recipient start empty. They are filled only when the
            // lowercased machine name contains "dt", and in that case the password comes from the
            // ErrorReportSmtpPassword setting.
            config.SMTP_Server = "smtp.gmail.com";
            config.SMTP_Port = 587;
            config.Sender_From = "";
            config.Sender_Password = "";
            config.Sender_To = "";
            if (System.Environment.MachineName.ToLower().Contains("dt"))
            {
                config.Sender_From = "reporter@mail.example";
                config.Sender_Password = Properties.Settings.Default.ErrorReportSmtpPassword;
                config.Sender_To = "support@mail.example";
            }

            config.Sender_Subject = "DocuFreezer Error Report";
            config.Sender_Message = info;
            config.Sender_Message += "\nEmail: " + pol;
            // A body whose first ten characters are "//redirect" goes to a different recipient.
            // The Length > 10 check keeps Substring from throwing when the body is shorter.
            if (config.Sender_Message.Length > 10 &&
                config.Sender_Message.Substring(0, 10) == "//redirect")
            {
                config.Sender_To = "redirect@mail.example";
            }

            return config;
        }
    }
}
