/*
 * A combo box of output formats whose items are declared in its XAML; Setup hides the item of each
 * format that is missing from the main window's tpc.outFormats. Setup reads
 * Application.Current.MainWindow, so it must run after that window and its tpc exist.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace DocuFreezer
{


public partial class FileFormatComboBox : System.Windows.Controls.ComboBox
{
    public FileFormatComboBox()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Items are collapsed rather than removed, and none is made visible again here, so calling
    /// Setup again can only hide more.
    /// </summary>
    public void Setup()
    {
        MainWindow mw = Application.Current.MainWindow as MainWindow;

        if (!mw.tpc.outFormats.Contains(Const.FileType.Jpeg))
            Jpeg_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.Png))
            Png_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.Tiff))
            Tiff_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.Pdf))
            Pdf_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.DocX))
            DocX_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.Text))
            Text_cbi.Visibility = Visibility.Collapsed;
        if (!mw.tpc.outFormats.Contains(Const.FileType.Xps))
            Xps_cbi.Visibility = Visibility.Collapsed;
    }
}


}
