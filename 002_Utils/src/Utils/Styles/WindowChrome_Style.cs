using System.Windows;

namespace Utils.Styles
{
	/// <summary>
	/// The custom window frame the program's windows share; RichMsgBox sizes itself by its
	/// caption height and borders.
	/// </summary>
	public partial class WindowChrome_Style
	{
		public enum WindowKind { Main, Dialog }

		public static WindowChrome_Style Instance { get; } = new WindowChrome_Style();

		public double CaptionHeight { get; set; } = SystemParameters.WindowCaptionHeight;
		public Thickness BorderThickness { get; set; } = new Thickness(SystemParameters.ThinVerticalBorderWidth, SystemParameters.ThinHorizontalBorderHeight, SystemParameters.ThinVerticalBorderWidth, SystemParameters.ThinHorizontalBorderHeight);
	}
}
