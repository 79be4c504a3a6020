using System.Globalization;
using System.IO;

namespace Logging
{
    /// <summary>
    /// Translates the library's texts through the .mo catalog of the user-interface language,
    /// "&lt;language&gt;.mo" beside this assembly (for example "de.mo", or the first "de_*.mo").
    /// Without a catalog the texts stay as written.
    /// </summary>
    public static class LocaleManager
    {
        private static MoTranslator catalog;
        private static readonly object sync = new object();

        public static string Translate(string text, string context)
        {
            lock (sync)
            {
                if (catalog == null)
                {
                    catalog = new MoTranslator();
                    try
                    {
                        string folder = Path.GetDirectoryName(typeof(LocaleManager).Assembly.Location);
                        catalog.LoadMoFile(Path.Combine(folder, CultureInfo.CurrentUICulture.TwoLetterISOLanguageName + ".mo"));
                    }
                    catch
                    {
                    }
                }
                return catalog.Translate(text, context);
            }
        }
    }
}
