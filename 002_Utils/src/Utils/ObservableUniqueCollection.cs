using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace Utils
{
	/// <summary>
	/// An observable list that, while UniqueContent is on, takes no item equal (by the comparer)
	/// to one it holds: Add and Insert of such an item leave the list as it was, so a caller sees
	/// by Count whether the item went in. With UniqueContent off it takes every item.
	/// </summary>
	public class ObservableUniqueCollection<T> : ObservableCollection<T>
	{
		// How many items each value stands in the list (several only while UniqueContent was off).
		readonly Dictionary<T, int> counts;
		int nulls;

		public bool UniqueContent { get; set; } = true;

		public ObservableUniqueCollection() : this(null) { }

		public ObservableUniqueCollection(IEqualityComparer<T> comparer)
		{
			counts = new Dictionary<T, int>(comparer ?? EqualityComparer<T>.Default);
		}

		bool Holds(T item) { return item == null ? nulls > 0 : counts.ContainsKey(item); }

		void Count(T item, int delta)
		{
			if (item == null) { nulls += delta; return; }
			counts.TryGetValue(item, out int n);
			if (n + delta > 0) counts[item] = n + delta; else counts.Remove(item);
		}

		protected override void InsertItem(int index, T item)
		{
			if (UniqueContent && Holds(item))
				return;
			base.InsertItem(index, item);
			Count(item, 1);
		}

		protected override void SetItem(int index, T item)
		{
			var old = this[index];
			Count(old, -1);
			if (UniqueContent && Holds(item))
			{
				Count(old, 1);
				return;
			}
			base.SetItem(index, item);
			Count(item, 1);
		}

		protected override void RemoveItem(int index)
		{
			Count(this[index], -1);
			base.RemoveItem(index);
		}

		protected override void ClearItems()
		{
			counts.Clear();
			nulls = 0;
			base.ClearItems();
		}
	}
}
