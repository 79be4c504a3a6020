using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// A settings object of a job: it reads and writes its fields as entries of one INI section,
	/// under names that may carry a prefix (several objects can share a section).
	/// </summary>
	public abstract class Tp_Base
	{
		public abstract void Get(IniFile ini, string section, string entryNamePrefix = "");
		public abstract void Set(IniFile ini, string section, string entryNamePrefix = "");

		/// <summary>A copy made through the INI form, so it shares no objects with this one.</summary>
		public T Clone<T>() where T : Tp_Base, new()
		{
			var ini = new IniFile();
			Set(ini, "Clone", "");
			var rv = new T();
			rv.Get(ini, "Clone", "");
			return rv;
		}
	}
}
