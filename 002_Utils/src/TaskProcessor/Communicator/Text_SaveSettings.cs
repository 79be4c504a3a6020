/*
 * Configures plain-text output by setting only MinSize, InsertTo and CombineFile to null, so all
 * other base defaults are kept. Get, Set and Set_Format_PIL only delegate to the base class.
 */
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	public class Text_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Text;

		public Text_SaveSettings()
		{
			MinSize = null;
			InsertTo = null;
			CombineFile = null;
		}

		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);
		}

		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);
		}

		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			base.Set_Format_PIL(lst, from, section);
		}
	}
}
