using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Utils.Controls
{
	/// <summary>
	/// Shows the rows of a PropertyItemList, grouped, each with the editor of its kind
	/// (PropertyGrid.xaml), and gives back what they hold as an INI. FromList works on a copy of
	/// the list, so the list passed in stays as it was; the rows of the copy (TryGetSelectedRow)
	/// are the ones edited and written.
	/// </summary>
	public partial class PropertyGrid : ListBox
	{
		/// <summary>The colour of values, and of values that only show a placeholder.</summary>
		public static SolidColorBrush ValueColor { get; set; } = Brushes.Black;
		public static SolidColorBrush PlaceholderValueColor { get; set; } = Brushes.Gray;

		public PropertyItemList Items_ { get; private set; } = new PropertyItemList();

		public bool IsEmpty => Items_.Count == 0;

		public PropertyGrid()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Shows a copy of the list; false when it has no rows. The grid's own rows (as
		/// TryGetSelectedRow gives them, reordered or changed) are shown again as they are.
		/// </summary>
		public bool FromList(List<ItemBase> list)
		{
			if (!ReferenceEquals(list, Items_))
			{
				var copy = new PropertyItemList();
				if (list != null)
					foreach (var item in list)
						copy.Add(item.Clone());
				Items_ = copy;
			}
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
			ToIni(ini);
			return ini;
		}

		/// <summary>Every row written to the INI, over the values it holds.</summary>
		public void ToIni(IniFile ini)
		{
			foreach (var item in Items_)
				item.SaveToIni(ini);
		}

		/// <summary>The selected row and the grid's rows (which the caller may reorder and show again with FromList).</summary>
		public bool TryGetSelectedRow(out ItemBase item, out List<ItemBase> list)
		{
			item = SelectedItem as ItemBase;
			list = Items_;
			return item != null;
		}

		/// <summary>Removes the selected row; false when none is selected.</summary>
		public bool TryDeleteSelectedRow(out ItemBase item)
		{
			if (!TryGetSelectedRow(out item, out _))
				return false;
			Items_.Remove(item);
			FromList(Items_);
			return true;
		}

		public void SelectRow(ItemBase item)
		{
			SelectedItem = item;
			if (item != null)
				ScrollIntoView(item);
		}

		public void SelectLastRow()
		{
			if (!IsEmpty)
				SelectRow(Items_[Items_.Count - 1]);
		}

		/// <summary>A click into a row's editor selects the row.</summary>
		void Row_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
		{
			((ListBoxItem)sender).IsSelected = true;
		}

		void SelfModifyingList_DropDownOpened(object sender, System.EventArgs e)
		{
			if ((sender as FrameworkElement)?.DataContext is SelfModifyingListTextItem item)
			{
				item.OnFillList?.Invoke(item);
				((ComboBox)sender).Items.Refresh();
			}
		}

		/// <summary>The owner of the row may refuse a choice; the old one is shown again then.</summary>
		void SelfModifyingList_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			var combo = (ComboBox)sender;
			if (!(combo.DataContext is SelfModifyingListTextItem item) || e.AddedItems.Count == 0 || e.AddedItems[0] == item.SelectedValue)
				return;
			if (!item.Select(e.AddedItems[0]))
				combo.SelectedItem = item.SelectedValue;
		}

		void BrowseFolder_Click(object sender, RoutedEventArgs e)
		{
			if (!((sender as FrameworkElement)?.DataContext is FolderEditItem item))
				return;
			var dlg = new Win32.BrowseFolderDialog
			{
				SelectedPath = item.ExpandPathMacros != null ? item.ExpandPathMacros(item.Value) : item.Value,
				Parent = new System.Windows.Interop.WindowInteropHelper(Window.GetWindow(this)).Handle,
			};
			if (dlg.ShowDialog() && !dlg.SelectedPath.IsNullOrEmpty())
				item.Value = dlg.SelectedPath;
		}
	}
}
