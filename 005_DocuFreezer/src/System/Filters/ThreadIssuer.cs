/*
 * Loads a Utils.IniFile from a given path. Any exception raised while building it goes to the
 * running App's HandleException and is turned into a null result.
 */
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;

namespace System.Filters
{
	/// <summary>
	/// Integration of App config in INI file
	/// </summary>
	public class ThreadIssuer
	{

        public string customerIssuer;
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ThreadIssuer()
		{
		}

		/// <summary>
		/// Load Config INI file
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
        [SuppressMessage("Design", "CA1031:Do not catch general exception types", Justification = "<Pending>")]
        public Utils.IniFile CountQueue(string last)
		{

			try
			{
				return new Utils.IniFile(last);
			}
			catch (Exception ex)
			{
				((App)System.Windows.Application.Current).HandleException(ex);
				// Callers receive null after any exception, so they must check the result before
				// using it.
				return null;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        public void ConcatQueue(string i, Utils.IniFile vis)
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        internal ThreadIssuer InstantiateQueue()
		{




			// Returns this same instance; no new object is created.
			return this;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
        internal void FindQueue(ThreadIssuer source)
		{



		}
	}
}
