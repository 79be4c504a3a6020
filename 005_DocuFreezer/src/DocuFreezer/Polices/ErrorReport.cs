using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace DocuFreezer
{
    /// <summary>
    /// An error report mail of the failure summary (ErrorReportDialog.CreateErrorReport): SMTP
    /// server, sender, recipient, subject and text; Error is set when the report cannot be sent.
    /// </summary>
    public class ErrorReport
    {
        public string SMTP_Server;
        public int SMTP_Port;
        public string Sender_From;
        public string Sender_Password;
        public string Sender_To;
        public string Sender_Subject;
        public string Sender_Message;
        public ReportError Error;

        /// <summary>Why a report cannot be sent.</summary>
        public class ReportError
        {
            public string ErrTitle;
            public string ErrMails;
            public string ErrMessage;
            public Exception ErrException;
        }
    }

    /// <summary>
    /// The message window of the error report: a title, a text, and the exception details when
    /// there is one.
    /// </summary>
    public class VerifySMTPException : Window
    {
        public VerifySMTPException(string title, string mails, CultureInfo culture, string message, Exception exception, bool isError = false)
        {
            Title = title;
            SizeToContent = SizeToContent.WidthAndHeight;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            ResizeMode = ResizeMode.NoResize;
            var panel = new StackPanel { Margin = new Thickness(12), MaxWidth = 520 };
            string text = message ?? "";
            if (!string.IsNullOrEmpty(mails))
                text += "\n" + mails;
            if (exception != null)
                text += "\n\n" + exception.Message;
            panel.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 8),
                                               Foreground = isError ? System.Windows.Media.Brushes.DarkRed : System.Windows.Media.Brushes.Black });
            var ok = new Button { Content = "OK", MinWidth = 80, IsDefault = true, IsCancel = true, HorizontalAlignment = HorizontalAlignment.Right };
            ok.Click += (s, e) => Close();
            panel.Children.Add(ok);
            Content = panel;
        }
    }
}
