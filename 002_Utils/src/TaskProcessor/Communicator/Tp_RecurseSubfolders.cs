/*
 * Reads and writes the subfolder recursion switch and its exclude masks as two prefixed entries.
 */
using System.Collections.Generic;
using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Whether a folder is read with its subfolders, and which subfolders to leave out.
	/// </summary>
	public class Tp_RecurseSubfolders : Tp_Base
	{
		public bool recurseSubfolders;
		public List<string> subfolderExcludeMasks;

		public override void Get(IniFile ini, string section, string entryNamePrefix = "")
		{
			// Both reads fall back to the current values, so a missing entry leaves the field as
			// it was. On a new object that is false and null.
			recurseSubfolders = ini.GetBool(section, entryNamePrefix + "RecurseSubfolders", recurseSubfolders);
			subfolderExcludeMasks = ini.GetStringList(section, entryNamePrefix + "SubfolderExcludeMasks", subfolderExcludeMasks);
		}

		public override void Set(IniFile ini, string section, string entryNamePrefix = "")
		{
			ini.SetBool(section, entryNamePrefix + "RecurseSubfolders", recurseSubfolders);
			ini.SetStringList(section, entryNamePrefix + "SubfolderExcludeMasks", subfolderExcludeMasks);
		}
	}
}
