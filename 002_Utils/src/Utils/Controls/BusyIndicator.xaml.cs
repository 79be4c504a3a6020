using System.Windows;
using System.Windows.Controls;
using Utils.Localization;

namespace Utils.Controls
{
	/// <summary>
	/// A "please wait" pane with a running progress bar and Text, shown over what lies under it
	/// in its panel (a high Panel.ZIndex unless the page sets one) while it is visible.
	/// </summary>
	public partial class BusyIndicator : UserControl
	{
		public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(BusyIndicator), new PropertyMetadata(null));
		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		public BusyIndicator()
		{
			Text = T._("Please wait...");
			Panel.SetZIndex(this, 100);
			InitializeComponent();
		}
	}
}
