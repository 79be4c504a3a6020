/*
 * A text box with a button that opens a folder browser owned by the main window, seeded with the
 * current text, and writes the chosen folder back into Text.
 */
using System.Windows;
using System.Windows.Interop;

namespace Utils.Controls
{
	public class FileFolderEdit : ButtonedEdit
	{
        public string OFD_Description { get; set; } = "Select folder";

		public FileFolderEdit()
		{
			Click += new RoutedEventHandler(FileFolder_btn_Click);
		}

		private void FileFolder_btn_Click(object sender, RoutedEventArgs e)
		{
			var d = new Win32.BrowseFolderDialog()
			{
				Description = OFD_Description,
				Parent = (new WindowInteropHelper(Application.Current.MainWindow)).Handle,
			};

			if (!string.IsNullOrWhiteSpace(Text))
			{
				d.SelectedPath = Text;
			}

			// Cancelling or an empty selection leaves Text unchanged.
			if (d.ShowDialog() && !string.IsNullOrWhiteSpace(d.SelectedPath))
			{
                Text = d.SelectedPath;
			}
		}
	}
}
