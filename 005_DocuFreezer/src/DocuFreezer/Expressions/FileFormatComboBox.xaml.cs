/*
 * A combo box of output formats whose Setup collapses every format item that the main window's
 * converter does not list in outFormats. Setup only collapses items and never makes one visible
 * again, so repeated calls can only narrow the list.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using TaskProcessor;
using TaskProcessor.Communicator;
using Utils;

namespace DocuFreezer.Expressions
{
    /// <summary>
    /// Interaction logic for FileFormatComboBox.xaml
    /// </summary>
    public partial class FileFormatComboBox : ComboBox
    {
        public FileFormatComboBox()
        {
            // Loads the XAML items, such as Jpeg_cbi, that Setup later hides.
            InitializeComponent();
        }

        /// <summary>
        /// Must run after the main window's task has loaded its output formats.
        /// </summary>
        public void Setup()
        {
            // The cast gives null when the main window is not a MainWindow, so Setup needs that
            // window to exist first.
            MainWindow mainWindow = Application.Current.MainWindow as MainWindow;

            // shows only output formats
            if (!mainWindow.converter.outFormats.Contains(FileType.Jpeg)) Jpeg_cbi.Visibility = Visibility.Collapsed;
            // Each check is independent. For example, a converter without Png hides only the Png
            // item and leaves the other items as they are.
            if (!mainWindow.converter.outFormats.Contains(FileType.Png)) Png_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.Tiff)) Tiff_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.Pdf)) Pdf_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.DocX)) DocX_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.Text)) Text_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.Xps)) Xps_cbi.Visibility = Visibility.Collapsed;
            if (!mainWindow.converter.outFormats.Contains(FileType.Gif)) Gif_cbi.Visibility = Visibility.Collapsed;
        }
    }
}
