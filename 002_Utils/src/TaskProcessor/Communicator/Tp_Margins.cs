using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Page margins in points: one entry "&lt;prefix&gt;Margins" with left, top, right and bottom at
	/// indexes 0 to 3, as the margins picker (MarginItem) writes them.
	/// </summary>
	public class Tp_Margins : Tp_Base
	{
		public decimal left;
		public decimal top;
		public decimal right;
		public decimal bottom;

		public void Assign(Tp_Margins rhs)
		{
			left = rhs.left;
			top = rhs.top;
			right = rhs.right;
			bottom = rhs.bottom;
		}

		public bool Equals(in Tp_Margins rhs) =>
			rhs != null && left == rhs.left && top == rhs.top && right == rhs.right && bottom == rhs.bottom;

		/// <summary>Missing values take the given defaults.</summary>
		public void Get(IniFile ini, string section, string entryNamePrefix, decimal defLeft, decimal defTop, decimal defRight, decimal defBottom)
		{
			left = defLeft; top = defTop; right = defRight; bottom = defBottom;
			Get(ini, section, entryNamePrefix);
		}

		/// <summary>Missing values keep the current ones.</summary>
		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			string key = entryNamePrefix + "Margins";
			left = ini.GetDecimal(section, key, left, 0);
			top = ini.GetDecimal(section, key, top, 1);
			right = ini.GetDecimal(section, key, right, 2);
			bottom = ini.GetDecimal(section, key, bottom, 3);
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetDecimals(section, entryNamePrefix + "Margins", left, top, right, bottom);
		}
	}
}
