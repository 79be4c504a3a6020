using System;
using System.Collections;
using System.Text;
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
	/// <summary>
	/// Shows the bytes of ByteProvider as lines of 16: the offset, the bytes in hexadecimal and as
	/// characters ("00000010  48 65 6C 6C 6F ...  Hello..."). Lines are read from the file only
	/// as they are scrolled into view. Setting a new provider closes the old one.
	/// </summary>
	public partial class HexViewerControl : UserControl
	{
		public const int BytesPerLine = 16;

		FileByteProvider byteProvider;

		public FileByteProvider ByteProvider
		{
			get { return byteProvider; }
			set
			{
				if (byteProvider != null && byteProvider != value)
					byteProvider.Dispose();
				byteProvider = value;
				Lines_lst.ItemsSource = value == null ? null : new Lines(value);
			}
		}

		public HexViewerControl()
		{
			InitializeComponent();
			Unloaded += (s, e) => ByteProvider = null;
		}

		/// <summary>One line: the offset, up to 16 bytes in hexadecimal (padded), and the bytes as characters ('.' for the unprintable).</summary>
		public static string FormatLine(long offset, byte[] bytes, int count)
		{
			var sb = new StringBuilder(80);
			sb.Append(offset.ToString("X8")).Append("  ");
			for (int i = 0; i < BytesPerLine; i++)
			{
				sb.Append(i < count ? bytes[i].ToString("X2") + " " : "   ");
				if (i == 7)
					sb.Append(' ');
			}
			sb.Append(' ');
			for (int i = 0; i < count; i++)
				sb.Append(bytes[i] >= 0x20 && bytes[i] < 0x7F ? (char)bytes[i] : '.');
			return sb.ToString();
		}

		/// <summary>The lines of a provider, made when the list asks for one.</summary>
		class Lines : IList
		{
			readonly FileByteProvider provider;
			readonly byte[] buffer = new byte[BytesPerLine];
			readonly int count;

			public Lines(FileByteProvider provider)
			{
				this.provider = provider;
				count = (int)Math.Min(int.MaxValue, (provider.Length + BytesPerLine - 1) / BytesPerLine);
			}

			public object this[int index]
			{
				get
				{
					long offset = (long)index * BytesPerLine;
					int n = provider.Read(offset, buffer, BytesPerLine);
					return FormatLine(offset, buffer, n);
				}
				set { throw new NotSupportedException(); }
			}

			public int Count => count;
			public bool IsReadOnly => true;
			public bool IsFixedSize => true;
			public object SyncRoot => this;
			public bool IsSynchronized => false;
			public int Add(object value) { throw new NotSupportedException(); }
			public void Clear() { throw new NotSupportedException(); }
			public bool Contains(object value) { return IndexOf(value) >= 0; }
			/// <summary>A line's index, from the offset it starts with.</summary>
			public int IndexOf(object value)
			{
				return value is string s && s.Length >= 8 && long.TryParse(s.Substring(0, 8), System.Globalization.NumberStyles.AllowHexSpecifier, null, out long offset)
					&& offset % BytesPerLine == 0 && offset / BytesPerLine < count ? (int)(offset / BytesPerLine) : -1;
			}
			public void Insert(int index, object value) { throw new NotSupportedException(); }
			public void Remove(object value) { throw new NotSupportedException(); }
			public void RemoveAt(int index) { throw new NotSupportedException(); }
			public void CopyTo(Array array, int index) { for (int i = 0; i < count; i++) array.SetValue(this[i], index + i); }
			public IEnumerator GetEnumerator() { for (int i = 0; i < count; i++) yield return this[i]; }
		}
	}
}
