/*
 * Wraps picker controls as CustomDialogData for a property editor. Each constructor builds the
 * control from an IniFile section or from given values, assigns it to Dialog, and then calls
 * UpdateData with ActualData.Save. SaveToIni writes the control's current values back only when
 * Dialog is still the control type the class created; any other type writes nothing. The section
 * and key names used for writing are kept in readonly fields set at construction.
 */
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	public class SrcFilesPostProcessAction : CustomDialogData
	{
		/// <summary>
		/// Chooses the section: true reads and writes PassedFilesAction, false reads and writes
		/// FailedFilesAction, the same in both methods.
		/// </summary>
		private readonly bool succeedFiles;

		public SrcFilesPostProcessAction(bool succeedFiles, in IniFile from)
		{
			this.succeedFiles = succeedFiles;
			Dialog = new PostActionOfProcessedFiles{ data = Tp_PostProcessFilesAction.FromIni(from, succeedFiles ? "PassedFilesAction" : "FailedFilesAction") };
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is PostActionOfProcessedFiles dlg)
				dlg.data.Set(ini, succeedFiles ? "PassedFilesAction" : "FailedFilesAction");
		}
	}

	/// <summary>
	/// Writes the scale mode as an int under en_scale and the zoom percent under en_zoom, in the
	/// stored section.
	/// </summary>
	public class ScaleMode_CustomDialogData : CustomDialogData
	{
		protected readonly string section;
		protected readonly string en_scale;
		protected readonly string en_zoom;
		public ScaleMode_CustomDialogData(in IniFile from, string section, string en_scale, string en_zoom, ScaleMode defValue)
		{
			this.section = section;
			this.en_scale = en_scale;
			this.en_zoom = en_zoom;
			// Missing keys fall back to defValue for the mode and to 100 for the zoom.
			Dialog = new ScaleMode_PickerControl
			{
				ScaleMode =  (ScaleMode)from.GetInt(section, en_scale, (int)defValue),
				ZoomPercent = from.GetInt(section, en_zoom, 100),
				defValue = defValue
			};
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		/// <summary>
		/// Takes the values directly instead of reading an IniFile. The name fields are set after
		/// UpdateData, but still before any SaveToIni can use them.
		/// </summary>
		public ScaleMode_CustomDialogData(string section, string en_scale, string en_zoom, ScaleMode value, int zoomPercent, ScaleMode defValue)
		{
			Dialog = new ScaleMode_PickerControl
			{ 
				ScaleMode = value,
				ZoomPercent = zoomPercent,
				defValue = defValue,
			};
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
			this.section = section;
			this.en_scale = en_scale;
			this.en_zoom = en_zoom;
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is ScaleMode_PickerControl dlg)
			{
				ini.SetInt(section, en_scale, (int)dlg.ScaleMode);
				ini.SetInt(section, en_zoom, dlg.ZoomPercent);
			}
		}
	}

	public class AutoRotatePages_CustomDialogData : CustomDialogData
	{
		protected readonly string section;
		public AutoRotatePages_CustomDialogData(in IniFile from, string section)
		{
			this.section = section;

			var dlg = new AutoRotatePages_PickerControl();
			// Rotation data is read with an empty prefix, and SaveToIni writes it back with the
			// same empty prefix.
			dlg.rotData.Get(from, section, "");

			Dialog = dlg;
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is AutoRotatePages_PickerControl dlg)
				dlg.rotData.Set(ini, section, "");
		}
	}

	/// <summary>
	/// T is created with the given userData and loads itself from section. The section argument is
	/// not stored, though, so SaveToIni writes to PickerItem.Section instead.
	/// </summary>
	public class CustomDialogData<T> : CustomDialogData where T : CustomDialogPickerBase, new()
	{
		public CustomDialogData(in IniFile from, string section, object userData = null)
		{
			var dlg = new T { userData = userData };
			dlg.Get(from, section);
			Dialog = dlg;
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is T dlg)
				dlg.Set(ini, PickerItem.Section);
		}
	}

	public class SMTPServerSettings_CustomDialogData : CustomDialogData
	{
		protected readonly string section;

		public SMTPServerSettings_CustomDialogData(in IniFile from, string section, Communicator tpc = null)
		{
			this.section = section;
			// The given Communicator, possibly null, is handed to the control unchanged.
			Dialog = new SMTPServerSettings_PickerControl { Sss = Tp_SMTPServerSettings.FromIni(from, section), tpc = tpc };
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is SMTPServerSettings_PickerControl dlg)
				dlg.Sss.Set(ini, section);
		}
	}

	public class LanguageSelector : CustomDialogData
	{
		public LanguageSelector(in IniFile from, string defaultFullId)
		{
			// The language is read from Interface/Language, falling back to "en".
			Dialog = new LanguageSelector_PickerControl(from.GetString("Interface", "Language", "en"), defaultFullId);
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is LanguageSelector_PickerControl dlg)
				ini.SetString("Interface", "Language", dlg.FullId.IsNullOrEmpty() ? dlg.LangId : dlg.FullId.Replace('-', '_'));
		}
	}

	public class InitialFolderSelector : CustomDialogData
	{
		private readonly string entryName;

		public InitialFolderSelector(in IniFile from, string entryName, string defaultFolder=null)
		{
			this.entryName = entryName;
			// Both values share the key entryName: index 0 holds the folder, defaulting to
			// defaultFolder, and index 1 holds the remember flag, defaulting to true.
			Dialog = new InitialFolderSelector_PickerControl(
				from.GetString("Interface", entryName, defaultFolder),
				from.GetBool("Interface", entryName, true, 1)
			);
			Dialog.UpdateData(CustomDialogPickerBase.ActualData.Save);
		}

		public override void SaveToIni(IniFile ini)
		{
			if(Dialog is InitialFolderSelector_PickerControl dlg)
			{
				ini.SetString("Interface", entryName, dlg.InitialFolder);
				ini.SetBool("Interface", entryName, dlg.RememberLastOpenedFolder, 1);
			}
		}
	}
}
