using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Utils.Controls
{
	/// <summary>
	/// A drop-down of check boxes, one per entry of ItemsSource (name -> value). SelectedItems
	/// holds the checked entries and is changed in place as boxes are ticked; the closed box shows
	/// their names. After the caller changes SelectedItems itself, Refresh shows it.
	/// </summary>
	public partial class MultiSelectComboBox : UserControl
	{
		readonly ObservableCollection<Node> nodes = new ObservableCollection<Node>();

		public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register(nameof(ItemsSource), typeof(Dictionary<string, object>), typeof(MultiSelectComboBox),
			new PropertyMetadata(null, (d, e) => ((MultiSelectComboBox)d).Refresh()));
		public Dictionary<string, object> ItemsSource
		{
			get { return (Dictionary<string, object>)GetValue(ItemsSourceProperty); }
			set { SetValue(ItemsSourceProperty, value); }
		}

		public static readonly DependencyProperty SelectedItemsProperty = DependencyProperty.Register(nameof(SelectedItems), typeof(Dictionary<string, object>), typeof(MultiSelectComboBox),
			new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((MultiSelectComboBox)d).Refresh()));
		public Dictionary<string, object> SelectedItems
		{
			get { return (Dictionary<string, object>)GetValue(SelectedItemsProperty); }
			set { SetValue(SelectedItemsProperty, value); }
		}

		public static readonly DependencyProperty TextProperty = DependencyProperty.Register(nameof(Text), typeof(string), typeof(MultiSelectComboBox), new PropertyMetadata(""));
		/// <summary>The checked names, comma separated.</summary>
		public string Text
		{
			get { return (string)GetValue(TextProperty); }
			set { SetValue(TextProperty, value); }
		}

		/// <summary>Negates a bool (the title button takes no clicks while the list is open, so a click on it only closes the list).</summary>
		public static readonly IValueConverter Not = new NotConverter();

		public MultiSelectComboBox()
		{
			InitializeComponent();
			Nodes_lst.ItemsSource = nodes;
		}

		/// <summary>Shows ItemsSource again, checked as SelectedItems says.</summary>
		public void Refresh()
		{
			nodes.Clear();
			if (ItemsSource != null)
				foreach (var name in ItemsSource.Keys)
					nodes.Add(new Node(name) { IsSelected = SelectedItems != null && SelectedItems.ContainsKey(name) });
			UpdateText();
		}

		void Node_Click(object sender, RoutedEventArgs e)
		{
			if (!((sender as FrameworkElement)?.DataContext is Node node) || ItemsSource == null)
				return;
			if (SelectedItems == null)
				SelectedItems = new Dictionary<string, object>();
			if (node.IsSelected)
				SelectedItems[node.Title] = ItemsSource[node.Title];
			else
				SelectedItems.Remove(node.Title);
			UpdateText();
		}

		void UpdateText()
		{
			Text = string.Join(", ", nodes.Where(n => n.IsSelected).Select(n => n.Title));
		}

		class NotConverter : IValueConverter
		{
			public object Convert(object value, Type targetType, object parameter, CultureInfo culture) { return !(value is bool b && b); }
			public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) { return !(value is bool b && b); }
		}
	}
}
