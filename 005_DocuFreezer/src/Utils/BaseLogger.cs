using System;
using System.IO;
using System.Text;

namespace Utils
{
	/// <summary>
	/// BaseLogger class implements base logging functionality
	/// </summary>
	/// <remarks><para>
	/// The BaseLogger class contains methods that allow to log the information in UTF-8 encoding
	/// in the HTML file.
	/// </para><para>
	/// As a standard the class covers HTML header and footer to make opened HTML file a
	/// valid HTML document. In other hand these methosa might be overriden with extended class
	/// to create any other-type log document (like XML)
	/// </para><para>
	/// In addition this class supports color for the text-line as attributed parameter to the Print method.
	/// Only basic color coding is supported. The color could be used to define text or background color in RGB format.
	/// </para></remarks>
	public class BaseLogger
	{
		///<summary>Constants</summary>
		private const uint defForeColor = 0X0;
		/// <summary>
		/// Text with these colours, black on white, gets no span at all.
		/// </summary>
		private const uint defBackColor = 0XFFFFFF;

		/// <summary>
		/// Represent a structure related with text to be printed on screen
		/// </summary>
		public class TextAttrib
		{
			/// <summary>
			/// The color of the text
			/// </summary>
			public uint textColor;

			/// <summary>
			/// The color of the background
			/// </summary>
			public uint backColor;

			/// <summary>
			/// The bold flag of the text
			/// </summary>
			public bool bold;

			/// <summary>
			/// The italic flag of the text
			/// </summary>
			public bool italic;

			/// <summary>
			/// The underline flag of the text
			/// </summary>
			public bool underline;

			/// <summary>
			/// The usage of the tab-alignment
			/// </summary>
			public bool useTab;

			/// <summary>
			/// The constructor of the structure
			/// </summary>
			/// <param name="textColor">The color flag of the text. Could be from 0x000000 to 0xFFFFFF.</param>
			/// <param name="backColor">The color flag of the backround. Could be from 0x000000 to 0xFFFFFF.</param>
			/// <param name="useTab">The tab-alignment flag. If set to true - the tab-alignment is used (into the text-line end). If set to false - vice verse.</param>
			/// <param name="bold">The bold attribute flag.</param>
			/// <param name="italic">The italic attribute flag.</param>
			/// <param name="underline">The underline attribute flag.</param>
			public TextAttrib(uint textColor = 0x000000,
								uint backColor = 0xFFFFFF,
								bool useTab = true,
								bool bold = false,
								bool italic = false,
								bool underline = false)
			{
				this.textColor = textColor;
				this.backColor = backColor;
				this.useTab = useTab;
				this.bold = bold;
				this.italic = italic;
				this.underline = underline;
			}

			/// <summary>
			/// The constructor of the structure
			/// </summary>
			/// <param name="rhs">The initial structure to copy</param>
			public TextAttrib(TextAttrib rhs)
			{
				// Assign copies all six fields, so the copy does not depend on the source's later
				// changes.
				Assign(rhs);
			}

			private void Assign(TextAttrib rhs)
			{
				this.textColor = rhs.textColor;
				this.backColor = rhs.backColor;
				this.bold = rhs.bold;
				this.italic = rhs.italic;
				this.underline = rhs.underline;
				this.useTab = rhs.useTab;
			}
		};

		/// <summary>
		/// The object file to write to
		/// </summary>
		protected System.IO.FileStream file;

		/// <summary>
		/// The attributes
		/// </summary>
		private int tabs = 0;
		private TextAttrib tattr = new TextAttrib(defForeColor, defBackColor, useTab: true);

		/// <summary>
		/// Gets the path
		/// </summary>
		private string path;
		public string Path { get { return path; } }

		/// <summary>
		/// The constructor of the class
		/// </summary>
		public BaseLogger()
		{
		}

		/// <summary>
		/// The destructor of the class
		/// </summary>
		~BaseLogger()
		{
			Close();
		}

		/// <summary>
		/// IsOpened returnes opened status of the LOG-file
		/// </summary>
		/// <returns>Returne true if the LOG-file is opened otherwise - false.</returns>
		public bool IsOpened()
		{
			return file != null;
		}

		/// <summary>
		/// Open opens the file and writes the HTML-header
		/// </summary>
		/// <param name="path">The path to the LOG-file</param>
		/// <returns>Returns true if the LOG-file has been opened otherwise - false.</returns>
		public virtual bool Open(string path)
		{
			try
			{
				// FileShare.Read lets other processes view the log while it is held open.
				// OpenOrCreate starts at position 0, so an existing file must be moved to its end
				// before writing.
				file = new FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);
				if (file.Length == 0)
				{
					// A UTF-8 byte-order mark goes only into an empty file, so reopening an
					// existing log never puts a second mark in the middle of it.
					file.WriteByte(0xEF);
					file.WriteByte(0xBB);
					file.WriteByte(0xBF);
				}
				else
					file.Seek(0, System.IO.SeekOrigin.End);
				this.path = path;
			}
			catch
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Close closes the LOG-file and free its file objects
		/// </summary>
		public virtual void Close()
		{
			if (IsOpened())
			{
				try
				{
					file.Close();
				}
				catch
				{
				}
				// A null file is the only closed state that IsOpened checks.
				file = null;
			}

			path = "";

			tabs = 0;
		}

		/// <summary>
		/// Each start tag opens a span that only its matching end tag closes, so the caller must
		/// pair them.
		/// </summary>
		public void SetFontSizeStartTag(double factor) { RawPrint($"<span style=\"font-size: {factor}em;\">"); }
		public void SetFontSizeEndTag() { RawPrint("</span>"); }
		public void SetFontWeightStartTag(string weight = "normal") { RawPrint("<span style=\"font-weight:"+weight+"\">"); }
		public void SetFontWeightEndTag() { RawPrint("</span>"); }

		/// <summary>
		/// PrintHeader writes standard HTML header into the LOG-file
		/// </summary>
		public virtual void PrintHeader()
		{
			if (!IsOpened()) return;
			// The header does not come from Open; the caller writes it. The open pre tag keeps
			// tabs and line breaks as written until PrintFooter closes it.
			RawPrint(
@"<html>
<head>
<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"">
</head>
<body>
<pre>");
		}

		/// <summary>
		/// PrintFooter writes standard HTML footer into the LOG-file
		/// </summary>
		public virtual void PrintFooter()
		{
			if (!IsOpened()) return;
			RawPrint(
@"</pre>
</body>
</html>
");
		}

		/// <summary>
		/// Print writes any line into log-file with the specified attributes
		/// </summary>
		/// <param name="tattr">The attributes of the text. Could be 'null' - paremter is ignored</param>
		/// <param name="str">The string to write to log-file</param>
		protected void Print(TextAttrib tattr, string str)
		{
			if (!IsOpened()) return;

			// Without attributes, the text is written with no indentation and no span.
			if (tattr == null)
			{
				RawPrint(str);
				return;
			}

			StartTag(tattr);
			RawPrint(str);
			EndTag(tattr);
		}

		/// <summary>
		/// StartTag starts HTML-tag according to the specified text-attributes
		/// </summary>
		/// <param name="p_tattr">The attributes of the text. In case of 'null' - the defaul sstate is specified</param>
		public void StartTag(TextAttrib p_tattr)
		{
			// A null argument falls back to the default attributes, which have no span and only
			// indentation.
			var tattr = (p_tattr == null) ? this.tattr : p_tattr;

			// A non-default background opens one span with both colours, e.g. back 0xFFFF00 and
			// text 0 give "background-color:#FFFF00;color:#000000;". X6 pads each value to six hex
			// digits.
			if (tattr.backColor != defBackColor)
			{
				Tab(tattr);
				RawPrint(string.Format("<span style=\"background-color:#{0:X6};color:#{1:X6};\">", tattr.backColor, tattr.textColor));
			}
			else
			{
				// Tabs are written before any span, so the indentation is never coloured.
				Tab(tattr);
				if (tattr.textColor != defForeColor)
					RawPrint(string.Format("<span style=\"color:#{0:X6};\">", tattr.textColor));
			}
		}

		/// <summary>
		/// EndTag ends HTML-tag
		/// </summary>
		/// <param name="p_tattr">The attributes of the text. In case of 'null' - the defaul sstate is specified</param>
		public void EndTag(TextAttrib p_tattr)
		{
			var tattr = (p_tattr == null) ? this.tattr : p_tattr;

			// This test must match the branches in StartTag, which open a span exactly when either
			// colour differs from its default. If the two disagree, the spans become unbalanced.
			if (tattr.backColor != defBackColor || tattr.textColor != defForeColor)
				RawPrint("</span>");
		}

		/// <summary>
		/// Prints into LOG-file specified amount of tabs defined by the tattr
		/// </summary>
		/// <param name="tattr">The attributes</param>
		private void Tab(TextAttrib tattr)
		{
			if (tattr.useTab)
			{
				for (int i = 0; i < tabs; ++i)
					RawPrint("\t");
			}
		}

		/// <summary>
		/// RawPrint prints the unaligned string to the LOG-file. Usually used by internal calls
		/// </summary>
		/// <param name="text">The string to write</param>
		protected void RawPrint(string text)
		{
			if (!IsOpened()) return;

			try
			{
				// GetBytes adds no byte-order mark, so only Open ever writes one.
				byte[] buff = UTF8Encoding.UTF8.GetBytes(text);
				RawPrint(buff);
			}
			catch
			{
			}
		}

		/// <summary>
		/// RawPrint prints the unaligned string to the LOG-file. Usually used by internal calls
		/// </summary>
		/// <param name="rawtext">The bytes to write</param>
		virtual protected void RawPrint(byte[] rawtext)
		{
			if (!IsOpened()) return;

			try
			{
				// Write errors are ignored, so logging never throws into the caller.
				file.Write(rawtext, 0, rawtext.Length);
				// Each write is flushed, so the log content is already on disk if Close is never
				// reached.
				file.Flush();
			}
			catch
			{
			}
		}

		/// <summary>
		/// Appends as is content of the file specified in the input
		/// </summary>
		/// <param name="filepath">The path to the file to be appended as is</param>
		/// <returns>Returns true if the content has been appended otherwise - false.</returns>
		public bool AppendFrom(string filepath)
		{
			if (!IsOpened()) return false;
			try
			{
				// The bytes are copied without re-encoding, including any byte-order mark at the
				// start of the source file.
				var buff_out = System.IO.File.ReadAllBytes(filepath);
				RawPrint(buff_out);
				return true;
			}
			catch { }
			return false;
		}
	}
}
