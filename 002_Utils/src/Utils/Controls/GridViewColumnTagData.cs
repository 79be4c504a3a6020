using System.ComponentModel;

namespace Utils.Controls
{
	/// <summary>
	/// What a sortable ListView column header carries in its Tag: the column's name, its sort
	/// direction (null while it does not sort), and its place among the sorting columns.
	/// </summary>
	public class GridViewColumnTagData
	{
		public string Uid;
		public ListSortDirection? Direction;
		public int sortIndex;
	}
}
