using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// What happens to the source files after processing (kept apart for the files that passed
	/// and those that failed): left as they are, deleted, or moved or copied to a folder.
	/// </summary>
	public class Tp_PostProcessFilesAction : Tp_Base
	{
		public enum Action { None = 0, Delete = 1, Move = 2, Copy = 3 }

		public Action action = Action.None;
		public string folder = "";

		public static Tp_PostProcessFilesAction FromIni(IniFile ini, string section, string entryNamePrefix = "")
		{
			var rv = new Tp_PostProcessFilesAction();
			rv.Get(ini, section, entryNamePrefix);
			return rv;
		}

		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			action = (Action)ini.GetInt(section, entryNamePrefix + "Action", (int)Action.None);
			folder = ini.GetString(section, entryNamePrefix + "Folder", "");
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetInt(section, entryNamePrefix + "Action", (int)action);
			ini.SetString(section, entryNamePrefix + "Folder", folder);
		}
	}
}
