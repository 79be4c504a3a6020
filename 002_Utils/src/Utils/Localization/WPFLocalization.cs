using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;

namespace Utils.Localization
{
	/// <summary>The language of the program's texts (T._) and of its user interface.</summary>
	public static class WPFLocalization
	{
		/// <summary>
		/// Loads the catalog "&lt;program folder&gt;\&lt;folder&gt;\&lt;langId&gt;.mo" ("de-AT" is
		/// de_AT.mo; a two-letter id also finds "de_*.mo") as T's catalog and makes the language
		/// the thread's UI culture. "en", or a language without a catalog, leaves the texts as
		/// written.
		/// </summary>
		public static void SetLanguage(string langId, string folder)
		{
			T.Catalog = null;
			if (langId.IsNullOrEmpty() || langId == "en")
				return;
			string dir = Path.Combine(Path.GetDirectoryName((Assembly.GetEntryAssembly() ?? typeof(WPFLocalization).Assembly).Location) ?? "", folder ?? "");
			var catalog = new Localization();
			if (!catalog.ImportFrom_MO(Path.Combine(dir, langId.Replace('-', '_') + ".mo")))
				return;
			T.Catalog = catalog;
			try
			{
				Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(langId.Replace('_', '-'));
			}
			catch (CultureNotFoundException)
			{
			}
		}
	}
}
