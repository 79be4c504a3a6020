using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Markup;

namespace DocuFreezer
{


public partial class StyledMessageBox : Window
{
    MessageBoxButton    buttons;
    /// <summary>
    /// Cancel is the result when the window closes without a button click, e.g. from its title bar.
    /// </summary>
    MessageBoxResult    rc = MessageBoxResult.Cancel;

    private StyledMessageBox()
    {
        (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog);
        this.InitializeComponent();
    }

  /// <summary>
  /// Text goes between the Paragraph tags as raw markup, so it may carry inline elements such as
  /// &lt;Bold&gt;, and xml:space keeps its spaces. If parsing throws, e.g. on a bare '&amp;', the
  /// text is added as one plain Run instead.
  /// </summary>
  private void SetXaml(string text)
  {
    try
    {
      string xaml = @"<FlowDocument xml:space=""preserve"" xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"">";
      xaml += "<Paragraph>";
      xaml += text;
      xaml += "</Paragraph></FlowDocument>";
      using (MemoryStream stream = new MemoryStream(Encoding.Unicode.GetBytes(xaml)))
      {
        stream.Position = 0;
        FlowDocument doc = XamlReader.Load(stream) as FlowDocument;
        if (doc != null)
          this.Text_txt.Document = doc;
      }
    }
    catch
    {
      this.Text_txt.Document.Blocks.Add(new Paragraph(new Run(text)));
    }
    // The document area takes the dialog's background so it blends in.
    Text_txt.Background = this.Background;
  }

  public static MessageBoxResult Show(string text, string title = "",
    MessageBoxButton buttons = MessageBoxButton.OK, MessageBoxImage image = MessageBoxImage.Information)
  {
    StyledMessageBox mb = new StyledMessageBox();
    return mb.ShowModal(text, title, buttons, image);
  }

  /// <summary>
  /// Only the right margin changes; the other margins stay as set in XAML.
  /// </summary>
  private static void SetBtn(Button btn, string text, double right)
  {
    btn.Content = text;
    Thickness Margin = btn.Margin;
    Margin.Right = right;
    btn.Margin = Margin;
  }

  private MessageBoxResult ShowModal(string text, string title, MessageBoxButton buttons, MessageBoxImage image)
  {
    // WPF makes the first window created the MainWindow, so a box shown before any other window
    // cannot own itself and is centred on screen instead.
    if (Application.Current.MainWindow == this)
      this.WindowStartupLocation = WindowStartupLocation.CenterScreen;
    else
      this.Owner = Application.Current.MainWindow;

    this.Title = title;
    this.SetXaml(text);

    this.buttons = buttons;
    // The last visible button gets a right margin of 20 and the others 10. The button given
    // IsCancel is clicked by Escape, so in the OK case Escape returns OK.
    switch (buttons)
    {
      case MessageBoxButton.OK:
        StyledMessageBox.SetBtn(B1_btn, "OK", 20);
        B1_btn.IsCancel = true;
        B2_btn.Visibility = Visibility.Collapsed;
        B3_btn.Visibility = Visibility.Collapsed;
        break;
      case MessageBoxButton.OKCancel:
        StyledMessageBox.SetBtn(B1_btn, "OK", 10);
        StyledMessageBox.SetBtn(B2_btn, "Cancel", 20);
        B2_btn.IsCancel = true;
        B3_btn.Visibility = Visibility.Collapsed;
        break;
      case MessageBoxButton.YesNoCancel:
        StyledMessageBox.SetBtn(B1_btn, "Yes", 10);
        StyledMessageBox.SetBtn(B2_btn, "No", 10);
        StyledMessageBox.SetBtn(B3_btn, "Cancel", 20);
        B3_btn.IsCancel = true;
        break;
      case MessageBoxButton.YesNo:
        StyledMessageBox.SetBtn(B1_btn, "Yes", 10);
        StyledMessageBox.SetBtn(B2_btn, "No", 20);
        B2_btn.IsCancel = true;
        B3_btn.Visibility = Visibility.Collapsed;
        break;
    }

    // The enum's aliases fall into these cases, e.g. Error and Stop equal Hand. None keeps
    // whatever icon the XAML sets.
    switch (image)
    {
      case MessageBoxImage.Hand:
        this.Icon_icn.ContentTemplate = this.Resources["Error"] as DataTemplate;
        break;
      case MessageBoxImage.Question:
        this.Icon_icn.ContentTemplate = this.Resources["Question"] as DataTemplate;
        break;
      case MessageBoxImage.Exclamation:
        this.Icon_icn.ContentTemplate = this.Resources["Warning"] as DataTemplate;
        break;
      case MessageBoxImage.Asterisk:
        this.Icon_icn.ContentTemplate = this.Resources["Information"] as DataTemplate;
        break;
      case MessageBoxImage.None:
        break;
    }
    this.ShowDialog();
    return this.rc;
  }

  /// <summary>
  /// B1 means Yes in the Yes/No sets and OK otherwise.
  /// </summary>
  private void B1_btn_Click(object sender, RoutedEventArgs e)
  {
    switch (this.buttons)
    {
      case (MessageBoxButton.YesNo):
      case (MessageBoxButton.YesNoCancel):
        rc = MessageBoxResult.Yes;
        break;
      default:
        rc = MessageBoxResult.OK;
        break;
    }
    this.Close();
  }

  /// <summary>
  /// B2 means No in the Yes/No sets and Cancel otherwise.
  /// </summary>
  private void B2_btn_Click(object sender, RoutedEventArgs e)
  {
    switch (this.buttons)
    {
      case (MessageBoxButton.YesNo):
      case (MessageBoxButton.YesNoCancel):
        rc = MessageBoxResult.No;
        break;
      default:
        rc = MessageBoxResult.Cancel;
        break;
    }
    this.Close();
  }

  /// <summary>
  /// B3 is visible only for YesNoCancel, where it means Cancel.
  /// </summary>
  private void B3_btn_Click(object sender, RoutedEventArgs e)
  {
    rc = MessageBoxResult.Cancel;
    this.Close();
  }

    /// <summary>
    /// The height needed is 49 + document height + 20 + grid row 1 height + 3. E.g. a 300 document
    /// with a 50 row needs 422; if Height is 200, the window becomes 422 high and 1.3 times as
    /// wide.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // add enlargement if the message is too long and dialog height wouldn't fit

        if
        (
          49 + // top window border
          Utils.Func.GetFlowDocumentHeight(Text_txt.Document) + 20 +
          ClientGrid.RowDefinitions[1].Height.Value + 3 //bottom window border
          > this.Height
        )
        {
          // The height is measured before widening, so the wider window may end up taller than its
          // text needs.
          Width *= 1.3;
          this.Height =
            49 + // top window border
            Utils.Func.GetFlowDocumentHeight(Text_txt.Document) + 20 +
            ClientGrid.RowDefinitions[1].Height.Value + 3; //bottom window border
        }
    }
}


}
