/*
 * Configures XPS output: OCR, multipage, split, insert and combine options are set to null. It
 * adds a Text2Curves flag that Get and Set handle after the base keys under its own name, with
 * false as the default. Set_Format_PIL only delegates to the base, so this class adds no editor
 * row for Text2Curves.
 */
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	public class Xps_SaveSettings : FormatSaveSettings
	{
		public override FileType FileType { get; protected set; } = FileType.Xps;
		public bool Text2Curves { get; set; }

		public Xps_SaveSettings()
		{
			Ocr = null;
			MultipageType = null;
			SplitMode = null;
			SplitStep = null;
			InsertTo = null;
			CombineFile = null;
		}

		public override void Get(IniFile ini, string section)
		{
			base.Get(ini, section);

			Text2Curves = ini.GetBool(section, nameof(Text2Curves), false);
		}

		public override void Set(IniFile ini, string section)
		{
			base.Set(ini, section);

			ini.SetBool(section, nameof(Text2Curves), Text2Curves);
		}


		public override void Set_Format_PIL(PropertyItemList lst, in IniFile from, string section)
		{
			base.Set_Format_PIL(lst, from, section);
		}
	}
}
