using System;
using System.Collections.Generic;
using System.Globalization;

namespace Utils.Paper
{
	/// <summary>The paper formats a page-size setting can name; Default leaves the size to the engine.</summary>
	public enum Format { Default = 0, Custom, Letter, Legal, Tabloid, A3, A4, A5, B4, B5 }

	/// <summary>
	/// A page size: a named format, or Custom with its own width and height, in inches. In the INI
	/// an entry holds the format name, then width and height (the entry the engine reads).
	/// </summary>
	public class PageSize
	{
		static readonly Dictionary<Format, Tuple<decimal, decimal>> sizes = new Dictionary<Format, Tuple<decimal, decimal>>
		{
			[Format.Letter] = Tuple.Create(8.5M, 11M),
			[Format.Legal] = Tuple.Create(8.5M, 14M),
			[Format.Tabloid] = Tuple.Create(11M, 17M),
			[Format.A3] = Tuple.Create(11.69M, 16.54M),
			[Format.A4] = Tuple.Create(8.27M, 11.69M),
			[Format.A5] = Tuple.Create(5.83M, 8.27M),
			[Format.B4] = Tuple.Create(9.84M, 13.90M),
			[Format.B5] = Tuple.Create(6.93M, 9.84M),
		};

		public Format format = Format.Default;
		/// <summary>-1 where the format gives no size (Default).</summary>
		public decimal inchX = -1M;
		public decimal inchY = -1M;

		public PageSize() { }

		/// <summary>A size of -1 takes the format's own size.</summary>
		public PageSize(Format format, decimal inchX, decimal inchY)
		{
			this.format = format;
			sizes.TryGetValue(format, out var s);
			this.inchX = inchX >= 0 || s == null ? inchX : s.Item1;
			this.inchY = inchY >= 0 || s == null ? inchY : s.Item2;
		}

		public PageSize Clone() { return new PageSize { format = format, inchX = inchX, inchY = inchY }; }

		public static PageSize FromIni(IniFile ini, string section, string key, string defaultFormat = "Default")
		{
			var pd = new PageSize(ParseFormat(defaultFormat), -1M, -1M);
			pd.GetFromIni(ini, section, key);
			return pd;
		}

		/// <summary>Keeps this size where the INI has no entry.</summary>
		public void GetFromIni(IniFile ini, string section, string key)
		{
			var name = ini.GetString(section, key, null, 0);
			if (name == null)
				return;
			var f = ParseFormat(name);
			var p = new PageSize(f, f == Format.Custom ? ini.GetDecimal(section, key, -1M, 1) : -1M, f == Format.Custom ? ini.GetDecimal(section, key, -1M, 2) : -1M);
			format = p.format; inchX = p.inchX; inchY = p.inchY;
		}

		public void SetToIni(IniFile ini, string section, string key)
		{
			ini.SetString(section, key, format.ToString(), 0);
			ini.SetDecimal(section, key, inchX, 1);
			ini.SetDecimal(section, key, inchY, 2);
		}

		static Format ParseFormat(string name)
		{
			return Enum.TryParse(name, true, out Format f) ? f : Format.Default;
		}

		public override string ToString()
		{
			if (format == Format.Default)
				return format.ToString();
			return string.Format(CultureInfo.InvariantCulture, "{0} ({1:0.##} x {2:0.##} in)", format, inchX, inchY);
		}
	}
}
