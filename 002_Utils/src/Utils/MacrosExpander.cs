using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Utils
{
	/// <summary>
	/// Expands the macros of a template: "{name}" or "{name(p1,p2,...)}", e.g.
	/// "{*SrcFileName(\"^(\d+)\",upper)}". OnMacro gets the name and the parameters (at least one,
	/// "" when the macro has none; quotes removed) and returns the text; null gives the default
	/// value, or, without one, leaves the macro as written.
	/// </summary>
	public class MacrosExpander
	{
		public Func<string, string[], string> OnMacro;

		public string Expand(string template, string defValue = null)
		{
			if (template.IsNullOrEmpty() || OnMacro == null)
				return template;
			var sb = new StringBuilder();
			int pos = 0;
			while (pos < template.Length)
			{
				int open = template.IndexOf('{', pos);
				if (open < 0)
					break;
				sb.Append(template, pos, open - pos);
				if (!TryParse(template, open, out string name, out string[] parameters, out int end))
				{
					sb.Append('{');
					pos = open + 1;
					continue;
				}
				sb.Append(OnMacro(name, parameters) ?? defValue ?? template.Substring(open, end - open));
				pos = end;
			}
			if (pos < template.Length)
				sb.Append(template, pos, template.Length - pos);
			return sb.ToString();
		}

		static bool TryParse(string text, int open, out string name, out string[] parameters, out int end)
		{
			name = null;
			parameters = new[] { "" };
			end = -1;
			int i = open + 1;
			while (i < text.Length && (char.IsLetterOrDigit(text[i]) || text[i] == '*' || text[i] == '_'))
				i++;
			if (i == open + 1 || i >= text.Length)
				return false;
			name = text.Substring(open + 1, i - open - 1);
			if (text[i] == '(')
			{
				var list = new List<string>();
				var cur = new StringBuilder();
				bool quoted = false;
				for (i++; i < text.Length; i++)
				{
					char c = text[i];
					if (c == '"') quoted = !quoted;
					else if (!quoted && c == ',') { list.Add(cur.ToString()); cur.Clear(); }
					else if (!quoted && c == ')') break;
					else cur.Append(c);
				}
				if (i >= text.Length)
					return false;
				list.Add(cur.ToString());
				parameters = list.ToArray();
				i++;
			}
			if (i >= text.Length || text[i] != '}')
				return false;
			end = i + 1;
			return true;
		}
	}

	/// <summary>The regular expression parameter of a macro.</summary>
	public static class RegexpWrapper
	{
		/// <summary>
		/// Replaces str by what the pattern finds in it, for every match ("g" flag): the match's
		/// groups (or the whole match where it has none), matches joined by delimiter. False, and
		/// str unchanged, when nothing matches or the pattern is not valid.
		/// </summary>
		public static bool TryApplyRegexp_FlagG(ref string str, string pattern, string delimiter)
		{
			try
			{
				var matches = Regex.Matches(str ?? "", pattern, RegexOptions.IgnoreCase);
				if (matches.Count == 0)
					return false;
				str = string.Join(delimiter ?? "", matches.Cast<Match>().Select(m => m.Groups.Count > 1
					? string.Concat(m.Groups.Cast<Group>().Skip(1).Select(g => g.Value))
					: m.Value));
				return true;
			}
			catch (ArgumentException)
			{
				return false;
			}
		}
	}
}
