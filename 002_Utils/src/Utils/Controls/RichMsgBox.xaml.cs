/*
 * A modal message box that renders its text as a FlowDocument and offers up to three buttons
 * chosen by ButtonKind, with an optional checkbox. The static Show overloads create the private
 * instance, preset the owner, custom button text and checkbox state, and then call ShowModal.
 * ShowModal loads the text, labels or hides the buttons, picks an icon template and blocks in
 * ShowDialog. The click handlers set rc from the current ButtonKind and close the window, and
 * ShowModal returns rc. On Loaded the window measures the text, bounds it by the monitor's work
 * area, sizes itself and centers on that work area.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Markup;
using System.Windows.Media;
using Utils.Localization;
using Utils.Styles;

namespace Utils.Controls
{
    /// <summary>
    /// Interaction logic for RichMsgBox.xaml
    /// </summary>
    public partial class RichMsgBox : Window
    {
        /// <summary>
        /// The gap in ButtonKind values leaves 2 unused, and YesNo follows at 4. NoYes and
        /// NoYesCancel put No first, as the default button.
        /// </summary>
        public enum ButtonKind { OK, OKCancel, YesNoCancel = 3, YesNo, CustomButtonClose, CustomButtonCancel, NoYes, NoYesCancel }
        /// <summary>
        /// OK, Cancel, Yes and No share their numbers with WPF's MessageBoxResult values (1, 2, 6,
        /// 7). Close is 9 and CustomButton is 10.
        /// </summary>
        public enum Result { None, OK, Cancel, Yes = 6, No, Close = 9, CustomButton }

        /// <summary>
        /// Bit flags, so they can be combined with | and are tested separately in ShowModal.
        /// </summary>
        public enum Flags { None = 0, HasFormattedText = 1 << 0, EnableMostleftButtonByCheckbox = 1 << 1 }

        /// <summary>
        /// Optional styling hooks. When SetWindowStyle is null, the constructor falls back to a
        /// fixed-size 3D-border window, and older systems take caption and border sizes from
        /// SystemParameters instead of WindowChrome_Style.
        /// </summary>
        public static Action<Window, WindowChrome_Style.WindowKind> SetWindowStyle;
        public static Action<Window, WindowChrome_Style.WindowKind> SetWindowStyle_WinLoaded;

        /// <summary>
        /// Used as the paragraph's top, right and bottom padding; the left padding is 14.
        /// </summary>
        private const int textXYMargin = 20;
        private const int fixedLeftSpacing = 6;

        ButtonKind buttons;
        public string CheckBoxText { get; set; }
        public bool CheckBoxChecked { get; set; }

        /// <summary>
        /// Starts as Cancel, so a window closed without any button click reports Cancel.
        /// </summary>
        Result rc = Result.Cancel;
        string customButtonText = "";

        /// <summary>
        /// Private, so instances come only from the Show overloads. The window style is applied
        /// before InitializeComponent.
        /// </summary>
        private RichMsgBox()
        {
            if (SetWindowStyle == null)
            {
                ResizeMode = ResizeMode.NoResize;
                WindowStyle = WindowStyle.ThreeDBorderWindow;
            }

            SetWindowStyle?.Invoke(this, WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            double
                LRBorder,
                TopBorder,
                BottomBorder;

            // Returns the widest of three things: the text box's minimum, the row of visible
            // buttons, and the checkbox. The text box's own left and right margins are removed so
            // the result compares directly with Text_txt.Width.
            double RichTextMinWidth()
            {
                var text_X = Text_txt.Margin.Left + Text_txt.MinWidth + Text_txt.Margin.Right;
                var button_X = Text_txt.Margin.Left
                    + Full_X(B1_btn)
                    + Full_X(B2_btn)
                    + Full_X(B3_btn)
                    + Text_txt.Margin.Right;

                var checkbox_X = CheckBoxText != null
                    ? FullActual_X(OptionalCheckBox_cbx)
                    : 0;

                return Math.Max(Math.Max(text_X, button_X), checkbox_X) - Text_txt.Margin.Left - Text_txt.Margin.Right;
            }

            double Full_Y(FrameworkElement fe) => fe.Margin.Top + fe.ActualHeight + fe.Margin.Bottom;
            // Uses DesiredSize and counts collapsed buttons as zero, so hidden buttons do not
            // widen the dialog.
            double Full_X(Button fe) => fe.Visibility == Visibility.Visible
                ? fe.Margin.Left + fe.DesiredSize.Width + fe.Margin.Right
                : 0;
            double FullActual_X(FrameworkElement fe) => fe.Margin.Left + fe.ActualWidth + fe.Margin.Right;

            SetWindowStyle_WinLoaded?.Invoke(this, WindowChrome_Style.WindowKind.Dialog);

            var MultiMon = new MultiMonitorHelper(Owner);
            var desktopWorkingArea = MultiMon.GetWorkAreaDefaulted();

            if (CheckBoxText == null)
            {
                // Without a checkbox, its row and the separator row collapse to zero height.
                RowCbx_col.Height = RowSep_col.Height = new GridLength(0);
            }

            // For example, a 1920×1040 work area bounds the text at 640 wide and about 866.7 high.
            double boundWidth = desktopWorkingArea.Width * 1 / 3d;
            double boundHeight = desktopWorkingArea.Height * 5 / 6d;
            var size = Func.GetTextSize(_text,
                Text_txt.Document.FontFamily,
                Text_txt.Document.FontSize,
                Text_txt.Document.FontStyle,
                Text_txt.Document.FontWeight,
                Text_txt.Document.FontStretch);
            // The measured size covers only the raw text, not the paragraph padding, so a fixed 52
            // is added before clamping.
            size.Width += 52;

            // The upper bound is checked first, so when the text is too wide the bound wins even
            // if the button row needs more. For example, a measured 200 becomes 252, and is raised
            // to 300 if the buttons need 300.
            if (size.Width > boundWidth)
                size.Width = boundWidth;
            else if (size.Width < RichTextMinWidth())
                size.Width = RichTextMinWidth();

            Text_txt.Width = size.Width;
            // Layout must run with the final width so the text wraps before its height is
            // measured.
            Text_txt.UpdateLayout();

            // Older systems (before build 14393) get 8 extra pixels on top of the fixed 40.
            size.Height = Func.GetFlowDocumentHeight(Text_txt.Document) + 40;
            if (OSVersionInfo.MajorVersion < 10 || OSVersionInfo.MajorVersion == 10 && OSVersionInfo.BuildNumber < 14393) size.Height += 8;
            if (size.Height > boundHeight)
                size.Height = boundHeight;

            Text_txt.Height = size.Height;
            Text_txt.UpdateLayout();

            // On older systems the whole window is sized explicitly, adding caption and border
            // sizes. Otherwise only Main_grd is sized and the window follows its content.
            if (OSVersionInfo.MajorVersion < 10 || OSVersionInfo.MajorVersion == 10 && OSVersionInfo.BuildNumber < 14393) // before Windows 10 1607
            {
                double
                    FcoutionHeight, VerticalBorderWidth, HorizontalBorderHeight;
                if (SetWindowStyle == null)
                {
                    FcoutionHeight = SystemParameters.WindowCaptionHeight;
                    VerticalBorderWidth = SystemParameters.ThinVerticalBorderWidth;
                    HorizontalBorderHeight = SystemParameters.ThinHorizontalBorderHeight;
                }
                else
                {
                    var style = WindowChrome_Style.Instance;
                    FcoutionHeight = style.CaptionHeight;
                    VerticalBorderWidth = style.BorderThickness.Right;
                    HorizontalBorderHeight = style.BorderThickness.Bottom;
                }
                LRBorder = VerticalBorderWidth;
                TopBorder = HorizontalBorderHeight;
                BottomBorder = HorizontalBorderHeight;

                // The vertical border width is added on both sides, around the icon column and the
                // text width.
                Width = LRBorder + Col_1.Width.Value + size.Width + VerticalBorderWidth;

                Height = BottomBorder + FcoutionHeight
                    + Full_Y(Text_txt)
                    + Full_Y(Buttons_grd)
                    + TopBorder;
                if (CheckBoxText != null)
                {
                    Height += Full_Y(Separ_sep)
                        + Full_Y(OptionalCheckBox_cbx);
                }
            }
            else
            {
                Main_grd.Width = Col_1.Width.Value + size.Width;

                Main_grd.Height = Full_Y(Text_txt)
                    + Full_Y(Buttons_grd);

                if (CheckBoxText != null)
                {
                    Main_grd.Height += Full_Y(Separ_sep)
                        + Full_Y(OptionalCheckBox_cbx);
                }

                // Turns on layout rounding for the window's first visual child when it is a
                // Border.
                if (this.GetVisualChild(0) is Border separator) separator.UseLayoutRounding = true;

                SizeToContent = SizeToContent.WidthAndHeight;
            }

            // Centers the window on the chosen monitor's work area using the size it has after the
            // steps above.
            Left = desktopWorkingArea.X + (desktopWorkingArea.Width - this.ActualWidth) / 2;
            Top = desktopWorkingArea.Y + (desktopWorkingArea.Height - this.ActualHeight) / 2;
        }

        string _text;
        /// <summary>
        /// Wraps the text in a single padded Paragraph of a FlowDocument. Formatted text is
        /// inserted as raw XAML; plain text is escaped first. If parsing fails, the text is
        /// appended as a plain Run to the current document. _text is kept for the width measurement
        /// in Window_Loaded.
        /// </summary>
        private void SetXaml(string text, bool hasFormattedText)
        {
            try
            {
                _text = text;
                var xaml = @"<FlowDocument xml:space=""preserve"" xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">";
                xaml += String.Format(@"<Paragraph Padding=""{0},{1},{2},{3}"">", 14, textXYMargin, textXYMargin, textXYMargin);
                xaml += hasFormattedText ? text : Logging.XmlEscaping.XmlEscape(text);
                xaml += "</Paragraph></FlowDocument>";

                // The XAML string is encoded as UTF-16 bytes for XamlReader.Load.
                using (var stream = new MemoryStream(System.Text.Encoding.Unicode.GetBytes(xaml)))
                {
                    stream.Position = 0;
                    if (XamlReader.Load(stream) is FlowDocument doc)
                        Text_txt.Document = doc;
                }
            }
            catch
            {
                Text_txt.Document.Blocks.Add(new Paragraph(new Run(text)));
            }
            // Matches the text area's background to the window's.
            Text_txt.Background = this.Background;
        }

        #region Show Function

        /// <summary>
        /// Each overload only prepares the instance; ShowModal does the work and returns the
        /// clicked result.
        /// </summary>
        public static Result Show(String text, String title = "", ButtonKind buttons = ButtonKind.OK,
            MessageBoxImage image = MessageBoxImage.Asterisk, Window owner = null, Flags flags = Flags.None)
        {
            var dlg = new RichMsgBox
            {
                Owner = owner
            };
            return dlg.ShowModal(text, title, buttons, image, flags);
        }

        public static Result Show(String text, string customButtonText, String title, ButtonKind buttons,
            MessageBoxImage image = MessageBoxImage.Asterisk, Window owner = null, Flags flags = Flags.None)
        {
            var dlg = new RichMsgBox
            {
                Owner = owner,
                customButtonText = customButtonText
            };
            return dlg.ShowModal(text, title, buttons, image, flags);
        }

        /// <summary>
        /// The checkbox state is copied back into the caller's variable after the dialog closes, so
        /// the ref value reflects the user's final choice.
        /// </summary>
        public static Result Show(string checkBoxText, ref bool isCheckBoxChecked, string text, String title, ButtonKind buttons,
            MessageBoxImage image = MessageBoxImage.Asterisk, Window owner = null, Flags flags = Flags.None)
        {
            var dlg = new RichMsgBox
            {
                Owner = owner,
                CheckBoxText = checkBoxText,
                CheckBoxChecked = isCheckBoxChecked
            };

            var rc = dlg.ShowModal(text, title, buttons, image, flags);
            isCheckBoxChecked = dlg.CheckBoxChecked;
            return rc;
        }

        public static Result Show(string customButtonText, string checkBoxText, ref bool isCheckBoxChecked, string text,
            String title, ButtonKind buttons, MessageBoxImage image = MessageBoxImage.Asterisk, Window owner = null,
            Flags flags = Flags.None)
        {
            var dlg = new RichMsgBox
            {
                Owner = owner,
                CheckBoxText = checkBoxText,
                CheckBoxChecked = isCheckBoxChecked,
                customButtonText = customButtonText
            };

            var rc = dlg.ShowModal(text, title, buttons, image, flags);
            isCheckBoxChecked = dlg.CheckBoxChecked;
            return rc;
        }

        /// <summary>
        /// When this window is the application's main window, it starts centered on screen.
        /// Otherwise a missing owner defaults to the main window.
        /// </summary>
        private Result ShowModal(String text, String title, ButtonKind buttons, MessageBoxImage image, Flags flags)
        {
            Window wim;
            if (Application.Current.MainWindow == this) WindowStartupLocation = WindowStartupLocation.CenterScreen;
            else if (Owner == null) Owner = wim = Application.Current.MainWindow;

            this.Title = title;
            SetXaml(text, (flags & Flags.HasFormattedText) != 0);

            this.buttons = buttons;
            // IsCancel picks the button that Escape activates. In the OK case the single button is
            // also the cancel button. The custom kinds set Width to NaN so B1 sizes to its text.
            // B3 stays visible only for YesNoCancel and NoYesCancel.
            switch (buttons)
            {
                case ButtonKind.OK:
                    B1_btn.Content = T._("OK");
                    B1_btn.IsCancel = true;
                    B2_btn.Visibility = Visibility.Collapsed;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
                case ButtonKind.OKCancel:
                    B1_btn.Content = T._("OK");
                    B2_btn.Content = T._("Cancel");
                    B2_btn.IsCancel = true;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
                case ButtonKind.YesNoCancel:
                    B1_btn.Content = T._("Yes");
                    B2_btn.Content = T._("No");
                    B3_btn.Content = T._("Cancel");
                    B3_btn.IsCancel = true;
                    break;
                case ButtonKind.YesNo:
                    B1_btn.Content = T._("Yes");
                    B2_btn.Content = T._("No");
                    B2_btn.IsCancel = true;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
                case ButtonKind.NoYes:
                    B1_btn.Content = T._("No");
                    B2_btn.Content = T._("Yes");
                    B1_btn.IsCancel = true;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
                case ButtonKind.NoYesCancel:
                    B1_btn.Content = T._("No");
                    B2_btn.Content = T._("Yes");
                    B3_btn.Content = T._("Cancel");
                    B3_btn.IsCancel = true;
                    break;
                case ButtonKind.CustomButtonClose:
                    B1_btn.Content = customButtonText;
                    B1_btn.Width = double.NaN;
                    B2_btn.Content = T._("Close");
                    B2_btn.IsCancel = true;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
                case ButtonKind.CustomButtonCancel:
                    B1_btn.Content = customButtonText;
                    B1_btn.Width = double.NaN;
                    B2_btn.Content = T._("Cancel");
                    B2_btn.IsCancel = true;
                    B3_btn.Visibility = Visibility.Collapsed;
                    break;
            }

            // Hand, Question, Exclamation and Asterisk share values with Error/Stop, Warning and
            // Information, so those names reach the same templates. Any other image leaves the
            // template unchanged.
            switch (image)
            {
                case MessageBoxImage.Hand: Icon_icn.ContentTemplate = this.Resources["Error"] as DataTemplate; break;
                case MessageBoxImage.Question: Icon_icn.ContentTemplate = this.Resources["Question"] as DataTemplate; break;
                case MessageBoxImage.Exclamation: Icon_icn.ContentTemplate = this.Resources["Warning"] as DataTemplate; break;
                case MessageBoxImage.Asterisk: Icon_icn.ContentTemplate = this.Resources["Information"] as DataTemplate; break;
                case MessageBoxImage.None: break;
            }

            if (flags.HasFlag(Flags.EnableMostleftButtonByCheckbox))
            {
                // Enables the leftmost button only while the checkbox is checked. For example, a
                // confirm button stays unavailable until the box is ticked.
                B1_btn.SetBinding(IsEnabledProperty, new Binding { ElementName = "OptionalCheckBox_cbx", Path = new PropertyPath("IsChecked") });
            }

            // Blocks until a click handler or the title bar closes the window; rc is read
            // afterwards.
            ShowDialog();
            return rc;
        }
        #endregion Show Function

        /// <summary>
        /// B1 is the first button of each layout, so its meaning depends on ButtonKind. For NoYes
        /// kinds it means No.
        /// </summary>
        private void B1_btn_Click(object sender, RoutedEventArgs e)
        {
            switch (buttons)
            {
                case ButtonKind.OK:
                case ButtonKind.OKCancel:
                    rc = Result.OK;
                    break;
                case ButtonKind.YesNoCancel:
                case ButtonKind.YesNo:
                    rc = Result.Yes;
                    break;
                case ButtonKind.NoYes:
                case ButtonKind.NoYesCancel:
                    rc = Result.No;
                    break;
                case ButtonKind.CustomButtonClose:
                case ButtonKind.CustomButtonCancel:
                    rc = Result.CustomButton;
                    break;
            }
            this.Close();
        }

        /// <summary>
        /// For the custom kinds, B2 reports Close or Cancel, matching the label set in ShowModal.
        /// </summary>
        private void B2_btn_Click(object sender, RoutedEventArgs e)
        {
            switch (buttons)
            {
                case ButtonKind.OK:
                case ButtonKind.OKCancel:
                    rc = Result.Cancel;
                    break;
                case ButtonKind.YesNoCancel:
                case ButtonKind.YesNo:
                    rc = Result.No;
                    break;
                case ButtonKind.NoYes:
                case ButtonKind.NoYesCancel:
                    rc = Result.Yes;
                    break;
                case ButtonKind.CustomButtonClose:
                    rc = Result.Close;
                    break;
                case ButtonKind.CustomButtonCancel:
                    rc = Result.Cancel;
                    break;
            }

            this.Close();
        }

        private void Hyperlink_Click(object sender, RoutedEventArgs e)
        {
            if (e.Source is Hyperlink hl)
            {
                Win32.ShellExecute(hl.NavigateUri.ToString());
            }
        }

        /// <summary>
        /// B3 is visible only in the two three-button kinds, where it is always labelled Cancel.
        /// </summary>
        private void B3_btn_Click(object sender, RoutedEventArgs e)
        {
            rc = Result.Cancel;
            this.Close();
        }
    }
}
