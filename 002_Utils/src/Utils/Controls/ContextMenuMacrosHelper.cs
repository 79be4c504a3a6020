using System;
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
	/// <summary>Builds the macro menus of the template editors from a macro list (MacrosWrapper).</summary>
	public static class ContextMenuMacrosHelper
	{
		/// <summary>
		/// Adds one item per (name, macro) pair: a string macro becomes an item whose Tag is the
		/// macro and whose click goes to onClick, a pair array becomes a submenu, null a separator.
		/// </summary>
		public static void AddMacrosToContextMenu(ItemCollection items, Tuple<string, object>[] macros, RoutedEventHandler onClick)
		{
			foreach (var m in macros)
			{
				if (m == null)
					items.Add(new Separator());
				else if (m.Item2 is Tuple<string, object>[] sub)
				{
					var parent = new MenuItem { Header = m.Item1 };
					AddMacrosToContextMenu(parent.Items, sub, onClick);
					items.Add(parent);
				}
				else
				{
					var item = new MenuItem { Header = m.Item1, Tag = m.Item2 };
					item.Click += onClick;
					items.Add(item);
				}
			}
		}
	}
}
