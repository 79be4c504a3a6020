/*
 * Writes a log file as HTML. Messages go through level-filtered methods into Print, which wraps
 * the text in a span chosen from a TextAttrib style. The styles registered in sdict are emitted as
 * CSS classes in the file's head. Open writes a UTF-8 byte order mark and the opening html, head,
 * body and pre tags only when the file is empty; otherwise it moves to the end so new lines are
 * appended. Close writes the closing tags, and PrintHeader and PrintFooter add a system summary
 * and an end marker. GetPart copies a byte range of the open log into a separate standalone HTML
 * file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Diagnostics;
using System.Globalization;
using System.Text;

namespace Utils {
	///<summary>Класс для текстового лога с HTML форматированием.</summary>
	public class HtmlLogger : FileLogger {
		/// <summary>
		/// One text style: an id that doubles as the CSS class name, 24-bit RGB text and background
		/// colours, and font flags. In the constructor the text colour comes before the background
		/// colour.
		/// </summary>
		public class TextAttrib {
			public string id;
			public uint textColor;
			public uint backColor;
			public bool bold;
			public bool italic;
			public bool underline;
			public TextAttrib(string id, uint textColor=defForeColor, uint backColor=defBackColor, bool bold=false, bool italic=false, bool underline=false) {
				this.id = id;
				this.textColor = textColor;
				this.backColor = backColor;
				this.bold = bold;
				this.italic = italic;
				this.underline = underline;
			}
			public TextAttrib(TextAttrib rhs) {
				Assign(rhs);
			}
			private void Assign(TextAttrib rhs) {
				id = rhs.id;
				textColor = rhs.textColor;
				backColor = rhs.backColor;
				bold = rhs.bold;
				italic = rhs.italic;
				underline = rhs.underline;
			}
		}

		/// <summary>
		/// Fallback style for StartTag and EndTag when they get null; both its colours are the
		/// defaults, so a null style produces no span at all.
		/// </summary>
		private readonly TextAttrib tattr = new TextAttrib("def");

		/// <summary>
		/// Styles keyed by id. An id found here is written as a class reference, and any other id
		/// is written as an inline style. The contents at Open time decide the CSS block in the
		/// head.
		/// </summary>
		public Dictionary<string, TextAttrib> sdict = new Dictionary<string, TextAttrib>();

		const uint defForeColor=0x000000;
		const uint defBackColor=0xFFFFFF;

		public static readonly TextAttrib trcAttr = new TextAttrib("trc", 0x2020FF, defBackColor, false, false, false);
		/// <summary>
		/// Arguments are text colour and then background, so oke, err, ftl and dbg use defBackColor
		/// as text colour, e.g. oke gives #FFFFFF text on a #2E8B57 background.
		/// </summary>
		public static readonly TextAttrib okeAttr = new TextAttrib("oke", defBackColor, 0x2E8B57, false, false, false);
		public static readonly TextAttrib errAttr = new TextAttrib("err", defBackColor, 0xFF0000, false, false, false);
		public static readonly TextAttrib ftlAttr = new TextAttrib("ftl", defBackColor, 0xFF0000, true, false, false);
		public static readonly TextAttrib wrnAttr = new TextAttrib("wrn", defForeColor, 0xFFFF00, false, false, false);
		public static readonly TextAttrib dbgAttr = new TextAttrib("dbg", defBackColor, defForeColor, false, false, false);
		public static readonly TextAttrib externLogOk_Attr = new TextAttrib("exo", defForeColor, 0xEEFFEE, false, false, false);
		public static readonly TextAttrib externLogError_Attr = new TextAttrib("exe", defForeColor, 0xFFEEEE, false, false, false);

		/// <summary>
		/// The application shown in the header, and whether the file gets the HTML frame.
		/// </summary>
		public string AppName = "", AppComment = "";
		public int VerMajor, VerMinor;
		public bool WriteMLFormatHeaders = true;

		/// <summary> ctor </summary>
		public HtmlLogger() {
			FileExtension = "html";
			// Registers each predefined style under its id, so Open emits a CSS class for it and
			// StartTag writes class="id" instead of inline colours.
			sdict[trcAttr.id] = trcAttr;
			sdict[okeAttr.id] = okeAttr;
			sdict[errAttr.id] = errAttr;
			sdict[ftlAttr.id] = ftlAttr;
			sdict[wrnAttr.id] = wrnAttr;
			sdict[dbgAttr.id] = dbgAttr;
			sdict[externLogOk_Attr.id] = externLogOk_Attr;
			sdict[externLogError_Attr.id] = externLogError_Attr;
		}

		/// <summary> Преобразование параметров в строку для css таблицы </summary>
		protected string DictToString() {
			string s="";
			foreach (KeyValuePair<string, TextAttrib> pair in sdict) {
				// Each style becomes one CSS rule, and X6 prints colours as six hex digits, e.g.
				// trc gives ".trc { background-color:#FFFFFF;color:#2020FF; }". The doubled braces
				// are literal braces in string.Format.
				s += string.Format(".{0} {{ background-color:#{1:X6};color:#{2:X6};", pair.Key, pair.Value.backColor, pair.Value.textColor);
				if (pair.Value.bold) {
					s += "font-weight:bold;";
				}
				if (pair.Value.italic) {
					s += "font-style:italic;";
				}
				if (pair.Value.underline) {
					s += "text-decoration:underline;";	// кавычек не должно быть
				}
				s += " }\n";
			}
			return s;
		}
		/// <summary> Сообщение о ходе выполнения программы (в обычный лог). </summary>
		public override void Info(string text) {
			// Info, Ok and Warning print from Normal up, Details from Verbose up, and Trace only
			// at Debug2 or above. Error, Fatal and Debug print whatever Level is.
			if (Level >= Verbosity.Normal) {
				Print(null, text);
			}
		}
		/// <summary> Details of a step, shown from Verbose on. </summary>
		public override void Details(string text) {
			if (Level >= Verbosity.Verbose) {
				Print(null, text);
			}
		}
		/// <summary> Сообщение об успешном выполнении (в обычный лог). </summary>
		public override void Ok(string text) {
			if (Level >= Verbosity.Normal) {
				Print(okeAttr, text);
			}
		}
		/// <summary> Трассировка. </summary>
		public override void Trace(string text) {
			if (Level >= Verbosity.Debug2) {
				Print(trcAttr, text);
			}
		}

		/// <summary> Сообщение о нормальной условии предупреждения(в обычный лог). </summary>
		public override void Warning(string text) {
			if (Level >= Verbosity.Normal) {
				Print(wrnAttr, text);
			}
		}
		/// <summary> Сообщающий об ошибках (в обычный лог). </summary>
		public override void Error(string text) {
			Print(errAttr, text);
		}
		/// <summary> Типа Abort() или как ProcessFatalExit() </summary>
		public override void Fatal(string text) {
			Print(ftlAttr, text);
		}
		/// <summary> Сообщения с флагом дебагинга </summary>
		public override void Debug(string text) {
			Print(dbgAttr, text);
		}

		/// <summary> Вывод строки str в файл с применением тэга HTML tattr (если tattr!=null) </summary>
		public void Print(TextAttrib tattr, string str) {
			// Nothing is written before Open succeeds or after Close. A null style writes the text
			// with no span around it.
			if (!IsOpened) {
				return;
			}
			if (tattr == null) {
				RawPrint(str);
				return;
			}
			StartTag(tattr);
			RawPrint(str);
			EndTag(tattr);
		}

		/// <summary> Частный случай для отступа </summary>
		public void SetFontSizeStartTag(double factor) {
			// Each of these three writes a span tag directly, so every SetFontSizeStartTag or
			// SetFontWeightStartTag needs its own CloseSpanTag to keep the spans nested.
			RawPrint(string.Format("<span style=\"font-size: {0}em;\">", factor));
		}
		/// <summary> Частный случай для отступа </summary>
		public void SetFontWeightStartTag(string weight= "normal") {
			RawPrint("<span style=\"font-weight:"+ weight + "\">");
		}
		/// <summary> Частный случай для отступа </summary>
		public void CloseSpanTag() {
			RawPrint("</span>");
		}
		/// <summary> Открывающий тэг форматированного вывода </summary>
		public void StartTag(TextAttrib p_tattr) {
			if (p_tattr == null) {
				p_tattr = tattr;
			}
			// A style with both colours at their defaults opens no span, whatever its bold, italic
			// or underline flags. EndTag uses the same test, so the closing tag is skipped too and
			// spans stay balanced.
			if (p_tattr.backColor == defBackColor && p_tattr.textColor == defForeColor) {
				return;
			}
			// A registered id uses its CSS class. Otherwise only the non-default colours go
			// inline, e.g. TextAttrib("x", 0x00FF00) with the default background gives <span
			// style="color:#00FF00;">.
			if (sdict.ContainsKey(p_tattr.id)) {
				RawPrint(string.Format("<span class=\""+p_tattr.id+"\">"));
			} else {
				RawPrint(string.Format("<span style=\"{0}{1}\">", p_tattr.backColor == defBackColor ? "" : string.Format("background-color:#{0:X6};", p_tattr.backColor),
																	p_tattr.textColor == defForeColor ? "" : string.Format("color:#{0:X6};", p_tattr.textColor)));
			}
		}
		/// <summary> Закрывающий тэг форматированного вывода </summary>
		public void EndTag(TextAttrib p_tattr) {
			if (p_tattr == null) {
				p_tattr = tattr;
			}
			if (p_tattr.backColor != defBackColor ||
				p_tattr.textColor != defForeColor) {
				RawPrint("</span>");
			}
		}
		/// <summary> Открытие/создание лог-файла. </summary>
		public override bool Open(string path, out string error, out string triedPath) {
			bool result = base.Open(path, out error, out triedPath);
			if (result) {
				// The header and byte order mark go only into a new, empty file. A reopened
				// non-empty log is positioned at its end, so new entries follow the existing text.
				if (OutputStream.Length == 0) {
					if (WriteMLFormatHeaders) {
						// These three bytes are the UTF-8 byte order mark, written directly to the
						// stream ahead of any text.
						OutputStream.WriteByte(0xEF);
						OutputStream.WriteByte(0xBB);
						OutputStream.WriteByte(0xBF);
						if (sdict.IsEmpty()) {
							RawPrint("<html>\n"+
									"<head>\n"+
									"<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n"+
									"</head>\n"+
									"<body>\n"+
									"<pre>");
						} else {
							RawPrint("<html>\n"+
									"<head>\n"+
									"<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n"+
									"<style>\n"+
									DictToString() +
									"</style>\n"+
									"</head>\n"+
									"<body>\n"+
									"<pre>");
						}
					}
				} else {
					OutputStream.Seek(0, SeekOrigin.End);
				}
			}
			return result;
		}
		/// <summary> Закрыть лог-файл. </summary>
		public override void Close() {
			// These closing tags mirror the opening ones Open writes when WriteMLFormatHeaders is
			// set; an unopened logger writes nothing here.
			if (IsOpened && WriteMLFormatHeaders) {
				RawPrint("</pre>\n"+
						"</body>\n"+
						"</html>\n");
			}
			base.Close();
		}
		/// <summary> Печать заголовка открытого лога. </summary>
		public override void PrintHeader(string extra = null, string length = null) {
			if (IsOpened) {
				// bits reflects the operating system, while the IntPtr.Size test below reflects
				// this process. So a 32-bit process on 64-bit Windows shows x32 for the app and
				// x64 for Windows.
				string bits = Environment.Is64BitOperatingSystem ? "x64" : "x32";
				var stat = new NativeMethods.MEMORYSTATUSEX();
				NativeMethods.GlobalMemoryStatusEx(stat);
				TimeSpan upTime = Win32.GetUpTime();
				// Memory figures are bytes divided by 1024 and printed with group separators, e.g.
				// 8589934592 bytes of total memory shows as 8,388,608 Kb.
				RawPrint(
					string.Format("<H2>Log of {0}</H2>\n", AppName)+
					string.Format("App : Ver {0}.{1}, {2}\n", VerMajor, VerMinor, AppComment)+
					string.Format("App : Run as admin={0}, {1}, Start time={2}, Logging start time={3}, LogVerbosity={4}\n",
								Win32.IsRunAsAdmin(), IntPtr.Size==8 ? "x64" : "x32", Process.GetCurrentProcess().StartTime.ToString(LogTimeFormat, CultureInfo.InvariantCulture), System.DateTime.Now.ToString("HH:mm:ss",CultureInfo.InvariantCulture), Level)+
					"\nWindows version\t: \""+OSVersionInfo.DisplayName+"\" "+bits+"\n"+
					"Computer name\t: \"" + Environment.MachineName + "\"\n" +
					string.Format("User\t\t: \"{0}\", in admin group={1}\n", Environment.UserName, Win32.IsUserInAdminGroup()) +
					string.Format("Physical memory\t: {0:n0} Kb total, {1:n0} Kb free\n", stat.ullTotalPhys / 1024, stat.ullAvailPhys / 1024) +
					string.Format("Virtual memory\t: {0:n0} Kb total, {1:n0} Kb free\n", stat.ullTotalVirtual / 1024, stat.ullAvailVirtual / 1024)
				);
				// extra is inserted unchanged between the system lines and the uptime line.
				if (!extra.IsNullOrEmpty()) {
					RawPrint(extra);
				}
				// TotalHours is truncated and Minutes is only the minute part, e.g. an uptime of 1
				// day 2 h 30 min prints "26 hours, 30 min".
				RawPrint(string.Format("Windows uptime\t: {0} hours, {1} min\n", (int)upTime.TotalHours, upTime.Minutes));
			}
		}
		/// <summary> Печать "подвала" лог-файла </summary>
		public override void PrintFooter() {
			if (IsOpened) {
				RawPrint("\n<H2>End of log</H2>\n");
			}
			base.PrintFooter();
		}
		/// <summary> Возвращает кусочек лога с указанного байта до указанного байта </summary>
		public override Logging.ErrorCode GetPart(long pos0, long pos1, long ftime, string targetFilepath) {
			// The target file is overwritten and gets the same head as Open writes, with the byte
			// range placed between pre tags. Any exception returns FileIOError, and finally closes
			// the writer so the written part is flushed.
			StreamWriter writer=null;
			try {
				var localfile = OutputStream;
				writer = new StreamWriter(targetFilepath, false, System.Text.Encoding.UTF8);
				#region headers
				if (sdict.IsEmpty()) {
					writer.Write("<html>\n" +
							"<head>\n" +
							"<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n" +
							"</head>\n" +
							"<body>\n" +
							"<pre>");
				} else {
					writer.Write("<html>\n" +
							"<head>\n"+
							"<meta http-equiv=\"Content-Type\" content=\"text/html; charset=UTF-8\">\n"+
							"<style>\n"+
							DictToString() +
							"</style>\n"+
							"</head>\n"+
							"<body>\n"+
							"<pre>");
				}
				#endregion
				// ftime identifies the log by its creation time as a Windows file time. When it
				// differs from the current file's creation time, the byte positions belong to
				// another file, so a notice is written instead of the bytes.
				long curFtime = File.GetCreationTime(FilePath).ToFileTime();
				if (ftime != curFtime) {
					writer.Write("Specified logfile was removed/renamed\n");
				} else {
					const int buflen = 1024;
					byte[] buf = new byte[buflen];
					// The shared stream position is restored afterwards so that later log writes
					// keep appending at the same place; the read holds the log's lock meanwhile.
					bool read = false;
					RunLocked(() => {
					long oldpos = localfile.Position;
					localfile.Position = pos0;
					// pos1 is exclusive, e.g. pos0=100 and pos1=2148 give toread 2048, read as two
					// 1024-byte chunks. After that lim is 0, Read returns 0 and the loop ends.
					// Read returning 0 at end of file also ends it early.
					int toread = (int)(pos1 - pos0);
					while (true) {
						int lim = Math.Min(toread, buflen);
						int numRead = localfile.Read(buf, 0, lim);
						if (numRead == 0) {
							break;
						}
						toread -= lim;
						var str = System.Text.Encoding.UTF8.GetString(buf, 0, numRead);
						writer.Write(str);
					}
					localfile.Position = oldpos;
					read = true;
					});
					// read is set only at the end of the lambda, so if RunLocked returns without
					// finishing it, the method reports FileIOError and skips the footer.
					if (!read) return (Logging.ErrorCode)RC.FileIOError;
				}
				#region footers
				// The closing tags are written even when the notice replaced the log text, so the
				// target is a complete page either way.
				writer.Write("</pre>\n" +
							"</body>\n" +
							"</html>\n");
				#endregion
			} catch {
				return (Logging.ErrorCode)RC.FileIOError;
			} finally {
				if (writer != null) {
					writer.Close();
				}
			}
			return (Logging.ErrorCode)RC.Ok;
		}
	}//class
}//ns
