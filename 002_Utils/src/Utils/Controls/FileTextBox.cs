using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
	/// <summary>A file path box whose button picks the file with the open-file dialog.</summary>
	public class FileTextBox : ButtonedTextBox
	{
		Button browse_btn;

		public override void OnApplyTemplate()
		{
			base.OnApplyTemplate();
			if (browse_btn != null)
				browse_btn.Click -= Browse_btn_Click;
			browse_btn = Template.FindName("Icon_btn", this) as Button;
			if (browse_btn == null)
				return;
			if (Icon == null)
				browse_btn.Content = "...";
			browse_btn.Click += Browse_btn_Click;
		}

		void Browse_btn_Click(object sender, RoutedEventArgs e)
		{
			var dlg = new Microsoft.Win32.OpenFileDialog { CheckFileExists = false, Filter = "*.*|*.*" };
			if (!Text.IsNullOrEmpty())
			{
				try
				{
					dlg.InitialDirectory = Path.GetDirectoryName(Text);
					dlg.FileName = Path.GetFileName(Text);
				}
				catch (System.ArgumentException)
				{
				}
			}
			if (dlg.ShowDialog(Window.GetWindow(this)) == true)
				Text = dlg.FileName;
		}
	}
}
