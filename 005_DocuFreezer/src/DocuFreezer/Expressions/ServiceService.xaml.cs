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
    /// Interaction logic for ServiceService.xaml
    /// </summary>
    public partial class ServiceService : ComboBox
    {
        public ServiceService()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Must run after the main window's task has loaded its output formats.
        /// </summary>
        public void AddProccesor()
        {
            Status b = Application.Current.MainWindow as Status;

            // shows only output formats
            if (!b._Task.outFormats.Contains(FileType.ImageJpeg)) Jpeg_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.ImagePng)) Png_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.ImageTiff)) Tiff_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.DataPdf)) Pdf_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.DataDocx)) DocX_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.DataTxt)) Text_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.DataXps)) Xps_cbi.Visibility = Visibility.Collapsed;
            if (!b._Task.outFormats.Contains(FileType.ImageGif)) Gif_cbi.Visibility = Visibility.Collapsed;
        }
    }
}
