using System.Collections.Generic;

namespace Utils.Controls
{
	/// <summary>
	/// A node of a settings tree: a name, the settings shown when it is selected, and the nodes
	/// under it.
	/// </summary>
	public class PrEdNode
	{
		public string Name { get; set; }
		public PropertyItemList Items { get; set; }
		public List<PrEdNode> Children { get; } = new List<PrEdNode>();

		public PrEdNode(string name = null, PropertyItemList items = null)
		{
			Name = name;
			Items = items;
		}

		/// <summary>Adds a child node with these settings and returns it.</summary>
		public PrEdNode Add(string name, PropertyItemList items)
		{
			var node = new PrEdNode(name, items);
			Children.Add(node);
			return node;
		}
	}
}
