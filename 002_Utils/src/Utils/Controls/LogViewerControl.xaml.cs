using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Xml;
using System.Xml.Linq;

namespace Utils.Controls
{
	/// <summary>
	/// Shows the entries of an XML log (XmlLogger's &lt;R T="time" A="kind"&gt;text ...&lt;/R&gt;
	/// records, nested) as a tree: a mark coloured by the kind (red errors, orange warnings, green
	/// successes), the time and the text. LogText is the path of the log file or the log text
	/// itself; text that holds no records is shown as it is.
	/// </summary>
	public partial class LogViewerControl : UserControl
	{
		/// <summary>One entry of the log and the entries under it.</summary>
		public class Record
		{
			public DateTime? Time { get; set; }
			public string Kind { get; set; }
			public string Text { get; set; }
			public List<Record> Children { get; } = new List<Record>();
			public bool IsExpanded { get; set; }

			public string TimeText => Time?.ToString("yyyy-MM-dd HH:mm:ss") ?? "";

			public Brush Mark
			{
				get
				{
					switch (Kind)
					{
						case XmlLogger.ErrorCode: case XmlLogger.FatalCode: case XmlLogger.ExceptionCode: case XmlLogger.ErrorDataCode: return Brushes.Red;
						case XmlLogger.WarningCode: return Brushes.Orange;
						case XmlLogger.OkCode: case XmlLogger.OkDataCode: return Brushes.Green;
						case XmlLogger.InfoCode: return Brushes.SteelBlue;
						default: return Brushes.LightGray;
					}
				}
			}
		}

		public static readonly DependencyProperty LogTextProperty = DependencyProperty.Register(nameof(LogText), typeof(string), typeof(LogViewerControl),
			new PropertyMetadata(null, (d, e) => ((LogViewerControl)d).Display(false)));
		public string LogText
		{
			get { return (string)GetValue(LogTextProperty); }
			set { SetValue(LogTextProperty, value); }
		}

		public LogViewerControl()
		{
			InitializeComponent();
		}

		/// <summary>Reads LogText and shows its entries, all opened with expandAll; false when there are none.</summary>
		public bool Display(bool expandAll)
		{
			var records = ReadRecords(LogText);
			if (expandAll)
				foreach (var r in records)
					Expand(r);
			Records_tvw.ItemsSource = records;
			return records.Count > 0;
		}

		static void Expand(Record r)
		{
			r.IsExpanded = true;
			r.Children.ForEach(Expand);
		}

		/// <summary>The entries of a log given by its path or its text.</summary>
		public static List<Record> ReadRecords(string logText)
		{
			var records = new List<Record>();
			if (logText.IsNullOrEmpty())
				return records;
			string text = logText;
			if (logText.IndexOfAny(Path.GetInvalidPathChars()) < 0 && logText.IndexOf('\n') < 0 && Logging.FileHelpers.FileExists(logText))
			{
				try
				{
					// The program's own log is open for writing while it is viewed.
					using (var fs = new FileStream(logText, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
					using (var reader = new StreamReader(fs, Encoding.UTF8, true))
						text = reader.ReadToEnd();
				}
				catch (Exception e)
				{
					records.Add(new Record { Kind = XmlLogger.ErrorCode, Text = e.Message });
					return records;
				}
			}

			// The records run from the first <R to the closing </Log> (which a log still being
			// written has not got yet).
			int first = text.IndexOf("<R ", StringComparison.Ordinal);
			if (first >= 0)
			{
				string body = text.Substring(first).TrimEnd();
				if (body.EndsWith("</Log>", StringComparison.Ordinal))
					body = body.Substring(0, body.Length - "</Log>".Length);
				try
				{
					// Control characters the log writes as character references are taken too.
					using (var reader = XmlReader.Create(new StringReader("<Log>" + body + "</Log>"), new XmlReaderSettings { CheckCharacters = false }))
						foreach (var r in XElement.Load(reader).Elements("R"))
							records.Add(ToRecord(r));
					return records;
				}
				catch (XmlException)
				{
				}
			}
			else if (text.IndexOf("<Log", StringComparison.Ordinal) >= 0)
			{
				// A log without records yet.
				return records;
			}
			records.Add(new Record { Text = text.Trim() });
			return records;
		}

		static Record ToRecord(XElement e)
		{
			var r = new Record
			{
				Kind = (string)e.Attribute("A"),
				Text = string.Concat(e.Nodes().OfType<XText>().Select(t => t.Value)).Trim(),
			};
			try
			{
				var t = (string)e.Attribute("T");
				if (!t.IsNullOrEmpty())
					r.Time = DateTime.FromBinary(Logging.BinaryTimeEncoder.DecodeLong(t));
			}
			catch (Exception ex) when (ex is FormatException || ex is OverflowException || ex is ArgumentException)
			{
			}
			foreach (var c in e.Elements("R"))
				r.Children.Add(ToRecord(c));
			return r;
		}
	}
}
