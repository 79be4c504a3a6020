namespace Utils.Localization
{
	/// <summary>
	/// The program's texts go through T._(text, context): the translation from the loaded .mo
	/// catalog, or the text itself where there is none.
	/// </summary>
	public static class T
	{
		/// <summary>
		/// The catalog of the chosen language (Localization.ImportFrom_MO); null leaves texts as
		/// written.
		/// </summary>
		public static Localization Catalog;

		/// <summary>
		/// False leaves texts as written (e.g. while settings are logged); true translates them.
		/// </summary>
		public static bool Enabled = true;

		public static string _(string text, string context = "")
		{
			return (Enabled ? Catalog?.GetString(text, context ?? "") : null) ?? text;
		}
	}
}
