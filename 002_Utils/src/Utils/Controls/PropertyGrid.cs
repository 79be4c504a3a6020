using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace Utils.Controls
{
	/// <summary>
	/// Shows the rows of a PropertyItemList (name and value, grouped) and gives back what they
	/// hold as an INI. It works on a copy of the list, so the list passed in stays as it was.
	/// </summary>
	public partial class PropertyGrid : ItemsControl
	{
		/// <summary>The colour of values, and of values that only show a placeholder.</summary>
		public static SolidColorBrush ValueColor { get; set; } = Brushes.Black;
		public static SolidColorBrush PlaceholderValueColor { get; set; } = Brushes.Gray;

		public PropertyItemList Items_ { get; private set; } = new PropertyItemList();

		public bool IsEmpty => Items_.Count == 0;

		public PropertyGrid()
		{
			var name = new FrameworkElementFactory(typeof(TextBlock));
			name.SetBinding(TextBlock.TextProperty, new Binding(nameof(ItemBase.DisplayName)));
			name.SetValue(FrameworkElement.WidthProperty, 220.0);
			var value = new FrameworkElementFactory(typeof(TextBlock));
			value.SetBinding(TextBlock.TextProperty, new Binding(nameof(ItemBase.DisplayValue)));
			value.SetBinding(TextBlock.ForegroundProperty, new Binding(nameof(ItemBase.ValueColor)));
			var row = new FrameworkElementFactory(typeof(StackPanel));
			row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
			row.SetBinding(FrameworkElement.ToolTipProperty, new Binding(nameof(ItemBase.HelpTooltip)));
			row.SetBinding(UIElement.IsEnabledProperty, new Binding(nameof(ItemBase.Enabled)));
			row.AppendChild(name);
			row.AppendChild(value);
			ItemTemplate = new DataTemplate { VisualTree = row };
		}

		/// <summary>Shows a copy of the list; false when it has no rows.</summary>
		public bool FromList(PropertyItemList list)
		{
			Items_ = list?.Clone() ?? new PropertyItemList();
			var view = new ListCollectionView(Items_);
			view.GroupDescriptions.Add(new PropertyGroupDescription(nameof(ItemBase.GroupName)));
			ItemsSource = view;
			return !IsEmpty;
		}

		/// <summary>A copy of the rows as they are now, for FromListObj.</summary>
		public object ToList() { return Items_.Clone(); }

		/// <summary>Shows again rows that ToList copied.</summary>
		public void FromListObj(object list) { FromList(list as PropertyItemList); }

		/// <summary>Every row written to a new INI.</summary>
		public IniFile ToIni()
		{
			var ini = new IniFile();
			foreach (var item in Items_)
				item.SaveToIni(ini);
			return ini;
		}
	}
}
