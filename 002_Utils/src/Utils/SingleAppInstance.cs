using System.Threading;

namespace Utils
{
	/// <summary>
	/// Marks that a program of the given name runs in this session: holds the named mutex
	/// "Local\&lt;name&gt;" while the object lives, where another instance can look for it.
	/// </summary>
	public class SingleAppInstance
	{
		readonly Mutex mutex;

		public SingleAppInstance(string name)
		{
			mutex = new Mutex(true, @"Local\" + name, out bool _);
		}
	}
}
