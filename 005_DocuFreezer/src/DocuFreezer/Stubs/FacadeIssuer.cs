/*
 * Lets the user send a feedback report with a name, an e-mail and a message, optionally attaching
 * the files listed in m_LogFiles. The constructor prefills the sender details from settings and
 * appends a per-file summary, built by GetLogFileText, to the message. SendReportAsync either
 * drops the files or zips them into one archive. It then hands a form submission to the report
 * sender's HandleMessageAsync together with a descriptive tag object. m_LogFiles is shared state
 * that the send path replaces, so what gets attached depends on the list at the moment of sending.
 */
#pragma warning disable CS1591,CS1573,CS0419,CS0168,CS8019,CS1570,CS1584,CS1658,CS0108,CS0114,CA1416

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using System.Exporters;
using System.Factories;
using Utils;

namespace DocuFreezer.Stubs {
    
    
    /// <summary>
    /// Report_wnd
    /// </summary>
    public partial class FacadeIssuer : global::System.Windows.Window, global::System.Windows.Markup.IComponentConnector {
        
        private readonly Val m_ReportSender;

        private readonly global::System.Collections.Generic.List<VisitorIssuer> m_LogFiles = new global::System.Collections.Generic.List<VisitorIssuer>();

        private readonly string m_Task;
        
        internal global::Utils.Controls.BusyIndicator BusyIndicator_prg;
        
        internal global::System.Windows.Controls.TextBox Name_edt;
        
        internal global::System.Windows.Controls.TextBox EMail_edt;
        
        internal global::System.Windows.Controls.TextBox Message_edt;
        
        internal global::System.Windows.Controls.CheckBox IncludeFiles_cbx;
        
        internal global::System.Windows.Controls.ListView FileList_view;
        
        internal global::System.Windows.Controls.TextBlock Note_txt;
        
        internal global::System.Windows.Controls.Button SendReport_btn;

        private bool _contentLoaded = false;

        /// <summary>
        /// Constructor
        /// </summary>
        public FacadeIssuer(string task) {
            this.InitializeComponent();

            m_Task = task;
            Name_edt.Text = Settings.Default.ReportSenderName;
            EMail_edt.Text = Settings.Default.ReportSenderEMail;
            // The summary is appended before the empty-list check below. That check replaces the
            // whole message text, so the summary only survives when at least one file is listed.
            AppendLogFileContents();
            // With no files, the list is hidden and the message shows a notice in italics. The
            // include checkbox is also unticked and locked, so a later send attaches nothing.
            if (m_LogFiles.Count == 0) {
                FileList_view.Visibility = Visibility.Hidden;
                Message_edt.FontStyle = FontStyles.Italic;
                Message_edt.Text = MainModuleProgram.Message_ts.No_log_messages_available;
                IncludeFiles_cbx.IsChecked = false;
                IncludeFiles_cbx.IsEnabled = false;
                return;
            }
            FileList_view.ItemsSource = m_LogFiles.Select(option => option.LogFilePath);
        }

        /// <summary>
        /// Resolves lists of messages and CSV files in log files.
        /// </summary>
        private string GetLogFileText(VisitorIssuer log_file) {

            // Caps both the tail of log lines and the number of CSV rows shown for each file.
            const int c_max_list_length = 10;

            try {
                if (log_file == null)
                    return MainModuleProgram.Message_ts.Could_not_load_log_file;

                // There are three outcomes: plain log files show their last lines, an
                // indeterminate type yields a notice, and any other type is read as CSV.
                LogFileTypes log_file_type = GetLogFileType(log_file.LogFilePath);
                if (log_file_type == LogFileTypes.Log) {
                    if (!File.Exists(log_file.LogFilePath))
                        return "";

                    var message_lines = File.ReadAllLines(log_file.LogFilePath)
                                            .Where(option => !string.IsNullOrWhiteSpace(option))
                                            .Reverse().Take(c_max_list_length).Reverse();
                    return "-- Log messages --" + '\n' +
                            string.Join(Environment.NewLine, message_lines);
                }

                if (log_file_type == LogFileTypes.Indeterminate) {
                    return MainModuleProgram.Message_ts.Unknown_log_file_type_arg1.Format(log_file.LogFilePath);
                }

                if (!File.Exists(log_file.LogFilePath))
                    return "";
                // An existing but empty CSV file also gives an empty string, before any parsing.
                if (new FileInfo(log_file.LogFilePath).Length == 0)
                    return "";

                string csv_text = File.ReadAllText(log_file.LogFilePath);
                FCUtils.CsvReader csv_reader = new(csv_text);
                string[][] item_list = csv_reader.GetColumnItems(c_max_list_length);
                // Each row loses its last two items and the rest are joined with commas. A row of
                // 5 items shows its first 3; a row of 2 or fewer shows as an empty line, because
                // Take with zero or a negative count returns nothing.
                return "-- " + MainModuleProgram.Message_ts.List_of_processed_files_ucf_colon + " --" +
                       '\n' +
                        string.Join(Environment.NewLine, item_list.Select(option => string.Join(", ", option.Take(option.Length - 2))));

            } catch (Exception exception) {
                // Any failure while reading or parsing becomes the returned text instead of
                // propagating, so one bad file does not stop the summaries of the others.
                return MainModuleProgram.Message_ts.Error_while_lookin_log_messages + ": " + exception.Message;
            }
        }

        /// <summary>
        /// Appends the contents of the log files to the message.
        /// </summary>
        private void AppendLogFileContents() {
            // Normalizes line endings to CRLF in two steps. Turning CRLF into LF first keeps the
            // second replacement from doubling existing pairs, so a, CRLF, b, LF, c becomes a,
            // CRLF, b, CRLF, c.
            Message_edt.Text =
                Message_edt.Text.Replace("\r\n", "\n").Replace("\n", "\r\n");

            StringBuilder log_text_builder = new StringBuilder();
            // File texts are concatenated with no separator between them; each block starts with
            // its own heading line.
            foreach (VisitorIssuer log_file in m_LogFiles) {
                string log_file_text = GetLogFileText(log_file);
                log_text_builder.Append(log_file_text);
            }

            string log_text = log_text_builder.ToString();
            Message_edt.Text += "\n" + MainModuleProgram.Message_ts.Included_log_file_contents_colon + "\n\n" + log_text;
        }

        /// <summary>
        /// Event handler. Called when the Close button is clicked.
        /// </summary>
        private void OnCloseClick(object sender, RoutedEventArgs e) {
            // The close result mirrors the include checkbox, so the caller learns whether files
            // were meant to be included; an indeterminate checkbox gives null.
            DialogResult = IncludeFiles_cbx.IsChecked;
            Close();
        }

        /// <summary>
        /// Event handler. Called by the hyperlink control when one of the links is clicked
        /// </summary>
        private void OnHyperlinkRequestNavigate(object sender, RequestNavigateEventArgs e) {
            FileUtils.RunProgram(e.Uri.AbsoluteUri);
            // Marking the event handled keeps the hyperlink from navigating on its own after the
            // URI has been launched.
            e.Handled = true;
        }

        private async Task<RC> SendReportAsync(string userName, string userEmail, string userMessage) {

            // When files are not included the list is emptied, so the form below carries no
            // attachments and the tag's FileCount is 0.
            if (IncludeFiles_cbx.IsChecked != true)
                m_LogFiles.Clear();
            else {
                // Compresses the list of entries and gets the result as archive.

                StringBuilder builder = new();
                // Each path is followed by a newline, and the final character, the trailing
                // newline, is cut off, so two paths end up with one separator between them.
                foreach (VisitorIssuer visitorIssuer in m_LogFiles) {
                    builder.Append(visitorIssuer.LogFilePath + '\n');
                }
                string file_list_text = builder.ToString();
                file_list_text = file_list_text.Substring(0, file_list_text.Length - 1);
                // The local time stamp, down to the second, goes into the archive name.
                string timestamp = DateTime.Now.ToString("yyyy-MM-dd_HH.mm.ss");
                BusyIndicator_prg.Text = UiTexts.Please_Wait_while_Compressing;

                var attachment = ZipFile(file_list_text, MainModuleProgram.Config_opt.data_a,
                                                     $"attachment-{timestamp}.zip");

                // After zipping, the list holds exactly one entry, the archive path taken from the
                // tuple's first item, so the form attaches only the archive. A later send works on
                // that archive entry, not on the original files.
                m_LogFiles.Clear();
                m_LogFiles.Add(new VisitorIssuer { LogFilePath = attachment.Item1 });
            }
            BusyIndicator_prg.Text = UiTexts.Please_Wait_WhileSending;


            string currentApplicationName = Assembly.GetEntryAssembly().GetName().Name;
            // Descriptive data handed to the report sender along with the callback. FileCount is
            // read after the list has been replaced, so it is 0 or 1.
            var tag = new {
                ApplicationName = currentApplicationName,
                FileCount = m_LogFiles.Count,
                UserName = userName,
                UserEMail = userEmail,
                OSVersion = RuntimeInformation.OSDescription,
                SettingsFilePath = Settings.Default.ConfigFilePath,
                InstallDataFilePath = MainModuleProgram.Config_opt.data_opt,
                MayBeParallel = true,
            };

            // The lambda builds and submits the form and returns its RC. Any exception inside it
            // is logged, shown in a message box and turned into RC.Fail.
            return await m_ReportSender.HandleMessageAsync(tag, () => {

                try {
                    // Sends the message

                    string senderName;
                    string from;
                    string to;
                    // Under a debugger the sender name and both addresses are fixed values and the
                    // lookup is skipped. Otherwise they come from InterpreterSource.TryGet for the
                    // main assembly folder, and a failed lookup ends the send with RC.Fail.
                    if (Debugger.IsAttached) {
                        // Sends always to support from app itself
                        senderName = "DocuFreezer";
                        from = "support@reports.example";
                        to = "support@reports.example";
                    } else {
                        (bool success, senderName, from, to) = InterpreterSource.TryGet(App.MainAssemblyLocationFolderPath);
                        if (!success)
                            return RC.Fail;
                        else {
                            // An empty e-mail field falls back to the sender address; in the
                            // debugger branch the field is sent as typed.
                            if (userEmail == "") {
                                userEmail = from;
                            }
                        }
                    }

                    // The using declaration disposes the form when the lambda returns, on the
                    // exception path as well.
                    using var webForm = new WebForm(new Uri("https://www.reports.example"));

                    List<WebForm.IValue> f_values = [
                        new WebForm.Value("to", to),
                        new WebForm.Value("from", from),
                        new WebForm.Value("user_name", userName),
                        new WebForm.Value("user_email", userEmail),
                        new WebForm.Value("sender_name", senderName),
                        new WebForm.Value("subject", MainModuleProgram.Message_ts.Encapsulate("Feedback from %%client_name%% - %%time_of_day%")),
                        new WebForm.Value("message_body", userMessage),
                    ];

                    // Attachments are named by their position in the list, starting at 1: file_1,
                    // file_2 and so on.
                    int file_index = 1;
                    foreach (VisitorIssuer file in m_LogFiles) {
                        string attachment_file_name = $"file_{file_index}";
                        WebForm.File web_file = new(attachment_file_name, file.LogFilePath);
                        f_values.Add(web_file);
                        ++file_index;
                    }

                    RC rc = webForm.Submit(f_values.ToArray());
                    return rc;

                } catch (Exception exception) {
                    string message = MainModuleProgram.Message_ts.Could_not_create_e_mail +
                                     ": " + exception.Message;
                    var data = new {
                        Error = exception.Message,
                        ObjectName = "Report sender",
                        ActionName = "creating e-mail"
                    };
                    MainModuleProgram.LogError(data);
                    MessageBox.Show(message);
                    return RC.Fail;
                }
            });
        }

        private async void OnSendReportClick(object sender, RoutedEventArgs e) {
            // The RC returned by the send is discarded by this handler.
            await SendReportAsync(Name_edt.Text, EMail_edt.Text, Message_edt.Text);
        }

        /// <summary>
        /// Event handler. Called for preview mouse down event.
        /// </summary>
        private void OnFileListPreviewMouseDown(object sender, MouseButtonEventArgs e) {
            // Handling the tunnelling press when it starts on a column header stops it from
            // routing further, so header clicks do nothing in the list.
            if (e.OriginalSource is GridViewColumnHeader)
                e.Handled = true;
        }

        /// <summary>
        /// InitializeComponent
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        public void InitializeComponent() {

            global::System.Uri resourceLocater = new System.Uri("/DocuFreezer;component/stubs/reportsender.xaml", System.UriKind.Relative);

            global::System.Windows.Application.LoadComponent(this, resourceLocater);
        }

        /// <summary>
        /// Connect
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        [global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.14.0")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target) {
            switch (connectionId) {
                case 1:
                    this.BusyIndicator_prg = ((global::Utils.Controls.BusyIndicator)(target));
                    return;
                case 2:
                    this.Name_edt = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 3:
                    this.EMail_edt = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 4:
                    this.Message_edt = ((System.Windows.Controls.TextBox)(target));
                    return;
                case 5:
                    this.IncludeFiles_cbx = ((System.Windows.Controls.CheckBox)(target));
                    return;
                case 6:
                    this.FileList_view = ((System.Windows.Controls.ListView)(target));
                    return;
                case 7:
                    this.Note_txt = ((System.Windows.Controls.TextBlock)(target));
                    return;
                case 8:
                    this.SendReport_btn = ((System.Windows.Controls.Button)(target));
                    return;
            }
            this._contentLoaded = true;
        }

        private void CloseWindow() => Close();

        private void DeleteLogFile(VisitorIssuer i) {
            // Deletes one file through the file factory; m_LogFiles and the list view are left as
            // they are.
            MainModuleProgram.GetFileFactory().Delete(i.LogFilePath);
        }
    }
}
