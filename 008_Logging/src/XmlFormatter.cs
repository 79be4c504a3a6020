/*
 * Converts XML files to UTF-16 and carries small extension helpers for hex digits, reflection,
 * arrays and packed ARGB values. ReadUnicodeXml is the shared step: it loads the file to learn its
 * declared encoding, re-reads the raw bytes, converts them to UTF-16 and rewrites the declared
 * name to "utf-16". TryWriteXmlFile stores that result with a byte order mark. TryFormatXmlFile
 * parses it and writes only the text content, one tab-indented line per text node. Both report
 * failure through a false result and an error string holding the exception text.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;

namespace Logging
{
    public static class XmlFormatter
    {
        /// <summary>
        /// Passed by ref through the recursion, so every level shares one builder, one indent depth
        /// and one line counter.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        struct FormatState
        {
            public int IndentLevel;

            public StringBuilder Builder;
            public int LineCount;
        }
        // error: empty on success, otherwise error message
        public static bool TryFormatXmlFile(string source, string target, out string error, Encoding encoding)
        {
            error = "";
            FormatState state;

            // The error from ReadUnicodeXml is passed straight out. It stays empty when the file
            // is shorter than four bytes, so a false result may come with no message.
            byte[] content = ReadUnicodeXml(source, target, false, out error);
            if (content == null)
                return false;
            state.Builder = new StringBuilder();
            state.IndentLevel = 0;
            state.LineCount = 0;
            try
            {
                XmlDocument document = new XmlDocument();
                // With a null XmlResolver, loading does not fetch external resources.
                document.XmlResolver = null;
                // The bytes still start with FF FE when the source already had that mark, and
                // decoding keeps it as U+FEFF. It is trimmed so the parsed text begins at the XML
                // itself.
                document.LoadXml(System.Text.Encoding.Unicode.GetString(content).TrimStart('\uFEFF'));
                // The walk starts from the document node, so text directly inside the root element
                // is indented by two tabs.
                AppendTextNodes(document, ref state);
                FileHelper.WriteText(target, state.Builder.ToString(), encoding);
                return true;
            }
            catch (Exception ex)
            {
                error = string.Format("{0}", ex);
            }
            return false;
        }

        public static bool TryWriteXmlFile(string source, string target, out string error)
        {
            error = "";
            // With writeBom true, converted content gets FF FE in front, while content already
            // judged to be Encoding.Unicode is returned as read.
            byte[] content = ReadUnicodeXml(source, target, true, out error);
            if (content == null)
                return false;
            try
            {
                FileHelper.WriteBytes(target, content);
                return true;
            }
            catch (Exception ex)
            {
                error = string.Format("{0}", ex);
            }
            return false;
        }

        public static byte[] ReadUnicodeXml(string source, string target, bool writeBom, out string error)
        {
            error = "";
            try
            {
                XmlDocument document = new XmlDocument();
                // DtdProcessing.Ignore lets files with a DOCTYPE load without the DTD being
                // processed.
                using (XmlReader reader = XmlReader.Create(source, new XmlReaderSettings()
                {
                    DtdProcessing = DtdProcessing.Ignore,
                }))
                {
                    document.Load(reader);
                }
                string encodingName = null;
                // Only a declaration as the very first node counts. A missing or empty encoding
                // falls back to "utf-8", and declared stays false so no name is replaced later.
                if (document.FirstChild.NodeType == XmlNodeType.XmlDeclaration)
                    encodingName = ((XmlDeclaration)document.FirstChild).Encoding;
                bool declared = !StringExtensions.IsNullOrEmpty(encodingName);
                if (!declared)
                    encodingName = "utf-8";
                System.Text.Encoding sourceEncoding = System.Text.Encoding.GetEncoding(encodingName);
                byte[] bytes = FileHelper.ReadBytes(source);
                // Files under four bytes give null with an empty error; this also keeps the mark
                // checks below from indexing past the end.
                if (bytes.Length < 4)
                    return null;

                int offset = 0;
                // A byte order mark overrides the declared encoding. FF FE means UTF-16
                // little-endian, and EF BB BF means UTF-8, whose three mark bytes are skipped so
                // they are not converted.
                if (bytes[0] == 0xFF && bytes[1] == 0xFE)
                    sourceEncoding = System.Text.Encoding.Unicode;
                else if (bytes[0] == 0xEF && bytes[1] == 0xBB && bytes[2] == 0xBF)
                {
                    sourceEncoding = System.Text.Encoding.UTF8;
                    offset = 3;
                }

                // Content already in Encoding.Unicode is returned unchanged, so on this path no
                // name is rewritten and no mark is added.
                if (sourceEncoding == System.Text.Encoding.Unicode)
                    return bytes;
                bytes = System.Text.Encoding.Convert(sourceEncoding, System.Text.Encoding.Unicode, bytes, offset, bytes.Length - offset);
                // The search pattern is the declared name encoded as UTF-16, and -1 from
                // ByteArrayHelper.IndexOf is treated as not found.
                int position = declared ? ByteArrayHelper.IndexOf(bytes, System.Text.Encoding.Unicode.GetBytes(encodingName)) : -1;
                if (position != -1 || writeBom)
                {
                    var replacement = System.Text.Encoding.Unicode.GetBytes("utf-16");
                    using (var stream = new MemoryStream())
                    {
                        // The mark is written whenever writeBom is set, whether or not the name
                        // was found.
                        if (writeBom)    // Write BOM
                        {
                            stream.WriteByte(0xFF);
                            stream.WriteByte(0xFE);
                        }
                        if (position == -1)
                            stream.Write(bytes, 0, bytes.Length);
                        else
                        {
                            stream.Write(bytes, 0, position);
                            stream.Write(replacement, 0, replacement.Length);
                            // Each UTF-16 character is two bytes, so the old name spans Length*2
                            // bytes. "utf-8" covers 10 bytes and is replaced by the 12 bytes of
                            // "utf-16", which grows the array by 2.
                            stream.Write(bytes, position + encodingName.Length * 2, bytes.Length - position - encodingName.Length * 2);
                        }
                        bytes = stream.ToArray();
                    }
                }
                return bytes;
            }
            catch (Exception ex)
            {
                error = string.Format("{0}", ex);
            }
            return null;
        }

        /// <summary>
        /// Only text nodes produce output; every node with children just adds one indent level for
        /// them.
        /// </summary>
        static void AppendTextNodes(XmlNode node, ref FormatState state)
        {
            state.IndentLevel++;
            foreach (XmlNode child in node.ChildNodes)
            {
                if (child.NodeType == XmlNodeType.Text && child.Value != null)
                {
                    state.Builder.Append(new String('\t', state.IndentLevel) + child.Value.ToString() + "\n");
                    state.LineCount++;
                }
                if (child.HasChildNodes)
                {
                    int linesBefore = state.LineCount;
                    AppendTextNodes(child, ref state);
                    // A blank line follows any subtree that wrote more than one line. For
                    // <a><b>x</b><c>y</c></a>, b and c each add one line ("\t\t\tx" and "\t\t\ty")
                    // and a adds two, so one empty line follows.
                    if (state.LineCount - linesBefore > 1)
                        state.Builder.Append("\n");
                }
            }
            state.IndentLevel--;
        }
    }

    public static class HexCharExtensions
    {
        #region methods

        /// <summary>
        /// Check if a character value is a valid hex digit.
        /// </summary>
        /// <returns>True if the value is valid hex.</returns>
        public static bool IsHexDigit(this char value)
        {
            if (value >= '0' && value <= '9')
                return true;
            if (value >= 'A' && value <= 'F')
                return true;
            if (value >= 'a' && value <= 'f')
                return true;
            return false;
        }

        /// <summary>
        /// Get hex value from a valid hex character.
        /// </summary>
        /// <returns>Hex value.</returns>
        public static byte HexDigitValue(this char value)
        {
            // The result is meaningful only when IsHexDigit is true: '7' gives 7, 'F' gives 15 and
            // 'b' gives 10 + 1 = 11.
            return (byte)(value <= '9' ? (value - '0') : (10 + (value <= 'F' ? (value - 'A') : (value - 'a'))));
        }
        #endregion
    }

    public static class ReflectionExtensions
    {
        #region methods

        /// <summary>
        /// Call a method by name.
        /// </summary>
        /// <returns>Result of call.</returns>
        public static object InvokeMethod(this object target, string name, params object[] args)
        {
            if (target == null || name == null)
                return null;
            try
            {
                // Looks up the name on the runtime type only, where overloads make GetMethod
                // throw. That exception, one thrown by the method, a missing method and a void
                // method all end as null.
                System.Reflection.MethodInfo method = target.GetType().GetMethod(name, System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);

                if (method != null)
                    return method.Invoke(target, args);
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Unlike InvokeMethod, it picks an overload by the runtime types of args and climbs base
        /// types, which also reaches private methods declared on a base class. Nothing is caught,
        /// so a null target, a null element in args or an exception from the method propagates.
        /// </summary>
        public static object InvokeMethodWithBaseTypes(this object target, string name, params object[] args)
        {
            // Null args becomes an empty type array, so only a parameterless method matches.
            System.Type[] argumentTypes = args == null ? null : args.Select(arg => arg.GetType()).ToArray();
            if (argumentTypes == null)
                argumentTypes = new System.Type[0];


            System.Type[] types = argumentTypes;
            BindingFlags flags = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

            #region Search for method.

            MethodInfo method = null;

            for (Type type = target.GetType(); method == null && type != null; type = type.BaseType)
                method = type.GetMethod(name, flags, Type.DefaultBinder, types, null);

            #endregion

            return method?.Invoke(target, args);
        }

        /// <summary>
        /// Get value of a property.
        /// </summary>
        /// <returns>Value of a property.</returns>
        public static object GetPropertyValue(this object target, string name)
        {
            if (target == null || name == null)
                return null;
            try
            {
                // GetProperty with a name alone finds public properties only, and an exception,
                // including one from the getter, gives null just like a missing property.
                PropertyInfo property = target.GetType().GetProperty(name);
                if (property != null)
                    return property.GetValue(target, null);
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Change value of a property.
        /// </summary>
        public static void SetPropertyValue(this object target, string name, object value)
        {
            if (target == null || name == null)
                return;
            try
            {
                // Uses the same lookup as GetPropertyValue. A missing or read-only property and a
                // value of the wrong type are all ignored without a signal.
                PropertyInfo property = target.GetType().GetProperty(name);
                if (property != null)
                    property.SetValue(target, value, null);
            }
            catch { }
        }
        #endregion

    }

    public static class ArrayExtensions
    {
        #region methods

        /// <summary>
        /// When one side is null, the other array itself is returned rather than a copy; otherwise
        /// {1, 2} and {3} give a new {1, 2, 3}.
        /// </summary>
        public static T[] ConcatArrays<T>(this T[] first, params T[] second)
        {
            if (first == null)
                return second;
            if (second == null)
                return first;

            T[] result = new T[first.Length + second.Length];
            first.CopyTo(result, 0);
            second.CopyTo(result, first.Length);
            return result;
        }
        #endregion
    }


    public static class PackedColorExtensions
    {
        public const int Marker = 0x55;

        /// <summary>
        /// Reads the CodePage value as a packed 32-bit word with alpha in bits 24-31, then red,
        /// green and blue. For 0x80FF4020, alpha is 0x80 with its top bit set, red is 0xFF, green
        /// 0x40 and blue 0x20.
        /// </summary>
        public static bool HasAlphaBit(this CodePage value)
        {
            return (GetAlpha(value) & 0x80) != 0;
        }

        public static uint GetAlpha(this CodePage value)
        {
            return ((uint)value >> 24) & 0xFF;
        }

        public static uint GetRed(this CodePage value)
        {
            return ((uint)value >> 16) & 0xFF;
        }

        public static uint GetGreen(this CodePage value)
        {
            return ((uint)value >> 8) & 0xFF;
        }

        public static uint GetBlue(this CodePage value)
        {
            return (uint)value & 0xFF;
        }

        /// <summary>
        /// Each factor is at most 255, so the product is at most 65025. With green 0x40 and blue
        /// 0x20 it is 2048, and its eighth is 256.
        /// </summary>
        public static uint GetBlueGreenProduct(this CodePage value)
        {
            return GetBlue(value) * GetGreen(value);
        }

        public static uint GetBlueGreenProductEighth(this CodePage value)
        {
            return GetBlueGreenProduct(value) / 8;
        }

        public static uint PackArgb(byte alpha, byte red, byte green, byte blue)
        {
            return (uint)alpha << 24 | (uint)red << 16 | (uint)green << 8 | (uint)blue;
        }

        public static ulong PackArgb64(ushort alpha, ushort red, ushort green, ushort blue)
        {
            return (ulong)alpha << 48 | (ulong)red << 32 | (ulong)green << 16 | (ulong)blue;
        }

        public static byte LowByte(this uint value)
        {
            return (byte)(value & 0xFF);
        }

        public static byte SecondByte(this uint value)
        {
            return (byte)((value >> 8) & 0xFF);
        }

        public static byte ThirdByte(this uint value)
        {
            return (byte)((value >> 16) & 0xFF);
        }

        public static byte HighByte(this uint value)
        {
            return (byte)((value >> 24) & 0xFF);
        }

        public static ushort LowWord(this ulong value)
        {
            return (ushort)(value & 0xFFFF);
        }

        public static ushort SecondWord(this ulong value)
        {
            return (ushort)((value >> 16) & 0xFFFF);
        }

        public static ushort ThirdWord(this ulong value)
        {
            return (ushort)((value >> 32) & 0xFFFF);
        }

        public static ushort HighWord(this ulong value)
        {
            return (ushort)((value >> 48) & 0xFFFF);
        }

        /// <summary>
        /// ExpandByte copies each byte into both halves of a 16-bit channel, so 0xAB becomes
        /// 0xABAB, and Narrow keeps each channel's high byte, so Narrow(ExpandToWide(x)) returns x.
        /// </summary>
        public static ulong ExpandToWide(uint value)
        {
            return PackArgb64(ExpandByte(HighByte(value)), ExpandByte(ThirdByte(value)), ExpandByte(SecondByte(value)), ExpandByte(LowByte(value)));
        }

        public static uint Narrow(ulong value)
        {
            return PackArgb((byte)(HighWord(value) >> 8), (byte)(ThirdWord(value) >> 8), (byte)(SecondWord(value) >> 8), (byte)(LowWord(value) >> 8));
        }

        // Calculate length of uncompressed raster line in bytes.
        // rowPad is true for DIB, which rows are padded to 32bit (4 bytes) boundary.
        public static int GetStride(int width, int bitsPerPixel, bool rowPad)
        {
            // Padded rows round the bit count up to a multiple of 32 and unpadded rows up to whole
            // bytes. 3 pixels at 24 bits are 72 bits, which gives 12 bytes padded and 9 unpadded.
            // width*bitsPerPixel is int arithmetic, so very wide rows can overflow.
            return rowPad ? (((width * bitsPerPixel) + 31) >> 5 << 2) : (((width * bitsPerPixel) + 7) >> 3);
        }

        /// <summary>
        /// width and height are the bounds on entry and the fitted size on exit, keeping the source
        /// aspect ratio, so the image can be scaled up as well as down. A zero source side returns
        /// false and leaves both values untouched.
        /// </summary>
        public static bool FitWithinBounds(ref int width, ref int height, int sourceWidth, int sourceHeight)
        {
            if (sourceWidth == 0 || sourceHeight == 0)
                return false;
            double scale;
            double scaledWidth = sourceWidth;
            double scaledHeight = sourceHeight;
            // The longer source side is scaled to its bound first, and both shrink again if the
            // other side still overflows. Source 400x200 in 100x100 gives 100x50, and source
            // 200x400 in 100x30 gives 15x30.
            if (scaledWidth > scaledHeight)
            {
                scale = width / scaledWidth;
                scaledWidth *= scale;
                scaledHeight *= scale;
                if (scaledHeight > height)
                {
                    scale = height / scaledHeight;
                    scaledWidth *= scale;
                    scaledHeight *= scale;
                }
            }
            else
            {
                scale = height / scaledHeight;
                scaledWidth *= scale;
                scaledHeight *= scale;
                if (scaledWidth > width)
                {
                    scale = width / scaledWidth;
                    scaledWidth *= scale;
                    scaledHeight *= scale;
                }
            }
            // Results round to nearest and are at least 1, so a 1000x1 source in 10x10 yields 10x1
            // rather than 10x0.
            width = Math.Max(1, (int)(scaledWidth + 0.5));
            height = Math.Max(1, (int)(scaledHeight + 0.5));
            return true;
        }

        internal static ushort ExpandByte(byte value)
        {
            return (ushort)(value | (value << 8));
        }
    }
};
