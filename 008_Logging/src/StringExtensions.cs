/*
 * String helper extensions used across the logging code: single-character and affix tests, a small
 * %-specifier scanner that pulls numbers out of text, marker-based search and extraction,
 * comparison-aware replacement, enum and decimal parsing with fallbacks, delimiter-preserving
 * splitting, and byte and stream conversions. Methods that read text.Length or call instance
 * members without a null check throw on a null receiver. The byte converters and ScanFormat catch
 * exceptions and return null, a default or a partial result instead. TryParseDecimal depends on
 * StripNonNumeric, and several helpers reuse IsNullOrEmpty and IsEmpty from this class.
 */
namespace Logging
{
    public static class StringExtensions
    {
        /// <summary>
        /// Compares ordinally with the first character. An empty string gives false rather than
        /// throwing, and a null receiver throws NullReferenceException from the Length read.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1304:SpecifyCultureInfo", MessageId = "System.Char.ToUpper(System.Char)")]
        public static bool StartsWithChar(this string text, char character) => (text.Length > 0) && (text[0] == character);

        /// <summary>
        /// Same test against the last character at index Length - 1, with the same empty-string
        /// guard.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1304:SpecifyCultureInfo", MessageId = "System.Char.ToUpper(System.Char)")]
        public static bool EndsWithChar(this string text, char character) => (text.Length > 0) && (text[text.Length - 1] == character);

        /// <summary>
        /// Walks text and format in step, matching literal format characters exactly and stopping
        /// at the first mismatch. A '%' followed by another character is a specifier: d and i read
        /// an int, u a uint, and f and g a decimal, while every other letter, e and h included,
        /// consumes one text character without producing a value. A '%' in the last format position
        /// is matched literally. Values are boxed into the list in order, so text "id=42;x" with
        /// format "id=%d;x" yields [42].
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1304:SpecifyCultureInfo", MessageId = "System.Char.ToUpper(System.Char)")]
        public static System.Collections.Generic.List<object> ScanFormat(this string text, string format)
        {
            System.Collections.Generic.List<object> values =
                new System.Collections.Generic.List<object>();
            try
            {
                // Both indices advance by one after every step, including after a specifier
                // branch, which is why the number readers below step textIndex back by one when
                // they stop.
                for (int textIndex = 0, formatIndex = 0; textIndex < text.Length && formatIndex < format.Length; textIndex++, formatIndex++)
                {
                    if (format[formatIndex] != '%' || formatIndex + 1 >= format.Length)
                    {
                        if (format[formatIndex] != text[textIndex]) { break; }
                    }
                    else
                    {
                        // Pre-increment moves formatIndex onto the specifier letter, so the loop's
                        // own increment then lands just past it.
                        char specifier = format[++formatIndex];
                        switch (specifier)
                        {
                            // continue still runs the loop increment, so one text character is
                            // skipped unread.
                            case 'e':
                                continue;
                            case 'h':
                                continue;
                            case 'd':
                            case 'i':
                            {
                                // Reads an optional leading '-' and then digits. In the "id=%d;x"
                                // trace, reading starts at index 3, takes "42", stops on ';' at
                                // index 5 and backs up to 4, so the loop increment resumes on ';'.
                                // If the first character is not a digit, the back-up leaves the
                                // text position unchanged and nothing is consumed.
                                string digits = "";
                                for (; textIndex < text.Length; textIndex++)
                                {
                                    if ((text[textIndex] == '-' && digits == "") || (text[textIndex] >= '0' && text[textIndex] <= '9'))
                                    {
                                        digits += text[textIndex];
                                    }
                                    else
                                    {
                                        textIndex--;
                                        break;
                                    }
                                }

                                // A lone "-" or a value outside the int range fails TryParse and
                                // adds nothing, but scanning goes on.
                                if (IsNullOrEmpty(digits) || !int.TryParse(digits, out int intValue)) { continue; }

                                values.Add(intValue);
                                continue;
                            }
                            case 'u':
                            {
                                // Accepts the same characters as %d, including a leading '-'.
                                string unsignedDigits = "";
                                for (; textIndex < text.Length; textIndex++)
                                {
                                    if ((text[textIndex] == '-' && unsignedDigits == "") || (text[textIndex] >= '0' && text[textIndex] <= '9'))
                                    {
                                        unsignedDigits += text[textIndex];
                                    }
                                    else
                                    {
                                        textIndex--;
                                        break;
                                    }
                                }

                                if (IsNullOrEmpty(unsignedDigits)) { continue; }

                                // Values that fit uint are added directly. A negative int such as
                                // "-5" is cast instead, which under the default unchecked context
                                // wraps to 4294967291. A number that fits neither type adds
                                // nothing.
                                if (uint.TryParse(unsignedDigits, out uint unsignedValue))
                                {
                                    values.Add(unsignedValue);
                                }
                                else if (int.TryParse(unsignedDigits, out int signedValue))
                                {
                                    values.Add((uint) signedValue);
                                }

                                continue;
                            }
                            case 'f':
                            case 'g':
                            {
                                // Both '.' and ',' are taken as the decimal point, so "1,5"
                                // becomes "1.5" and parses as 1.5. A second separator, as in
                                // "1.2.3", or a bare "-" makes decimal.Parse throw, and the catch
                                // below then ends the whole scan.
                                string number = "";
                                for (; textIndex < text.Length; textIndex++)
                                {
                                    if ((text[textIndex] == '-' && number == "") || (text[textIndex] >= '0' && text[textIndex] <= '9'))
                                    {
                                        number += text[textIndex];
                                    }
                                    else if (text[textIndex] == '.' || text[textIndex] == ',')
                                    {
                                        number += ".";
                                    }
                                    else
                                    {
                                        textIndex--;
                                        break;
                                    }
                                }

                                if (number == "") { continue; }

                                // The invariant culture keeps '.' as the separator that the
                                // normalisation above produces.
                                values.Add(decimal.Parse(number, System.Globalization.NumberStyles.Any,
                                    System.Globalization.CultureInfo.InvariantCulture));
                                continue;
                            }
                            default:
                                continue;
                        }
                    }
                }
            }
            catch {}

            // Any exception, including one from a null text or format, ends scanning, and the
            // values collected so far are returned.
            return values;
        }

        /// <summary>
        /// Returns the start of the occurrence-th match, counting from 1, or -1 when there are
        /// fewer matches. Each further search starts one character after the previous match, so
        /// overlapping matches count: "aaa" searched for "aa" with occurrence 2 returns 1.
        /// IndexOf(string) without a comparison argument uses the current culture.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1305:SpecifyIFormatProvider", MessageId = "System.Int32.ToString(System.String,System.IFormatProvider)")]
        public static int IndexOfNth(this string text, string value, int occurrence = 1)
        {
            if (occurrence <= 0)
            {
                throw new System.ArgumentException(
                    "Can not find the zeroth index of substring in string. Must start with 1");
            }

            int index = text.IndexOf(value);
            for (int count = 1; count < occurrence; count++)
            {
                // Stops once a search has failed, because searching from -1 + 1 = 0 would find the
                // first match again.
                if (index == -1) { return -1; }

                index = text.IndexOf(value, index + 1);
            }

            return index;
        }

        /// <summary>
        /// An empty string throws ArgumentOutOfRangeException, since Remove is then called with -1.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods", MessageId = "str")]
        public static string RemoveLastChar(this string text) => text.Remove(text.Length - 1);

        /// <summary>
        /// Only the first character is upper-cased, with invariant-culture rules. The rest is kept
        /// as is, and null or empty input is returned unchanged.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1304:SpecifyCultureInfo", MessageId = "System.Char.ToUpper(System.Char)")]
        public static string CapitalizeFirst(this string text) =>
            IsNullOrEmpty(text)
                ? text
                : text.Substring(0, 1).ToUpper(System.Globalization.CultureInfo.InvariantCulture) + text.Substring(1);

        /// <summary>
        /// Escapes each delimiter with a backslash and puts a lazy .*? between them, so each
        /// section ends at the nearest closing delimiter and does not cross line breaks. After the
        /// sections are replaced, every run of spaces collapses to one: "a (b) c" with '(' and ')'
        /// becomes "a  c" and then "a c".
        /// </summary>
        public static string RemoveDelimitedSections(this string text, char open, char close, string replacement = "")
        {
            System.Text.RegularExpressions.Regex sectionPattern =
                new System.Text.RegularExpressions.Regex(
                    string.Format("\\{0}.*?\\{1}", open, close));
            return
                new System.Text.RegularExpressions.Regex(" +").Replace(
                    sectionPattern.Replace(text, replacement), " ");
        }

        /// <summary>
        /// Returns the text after the first occurrence of start and before the next occurrence of
        /// end found from there. A null or empty start means the beginning of text, and a null or
        /// empty end means its end. A missing marker yields "". For example, "key=[v];" with "["
        /// and "]" gives start 4 + 1 = 5, end 6 and result "v".
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods", MessageId = "0")]
        public static string GetBetween(this string text, string start = null, string end = null, System.StringComparison comparison =
            System.StringComparison.InvariantCulture)
        {
            int startLength = (start ?? string.Empty).Length;
            int startIndex = !IsNullOrEmpty(start) ? (text.IndexOf(start, comparison) + startLength) : 0;
            // A missing start makes IndexOf return -1, so startIndex becomes startLength - 1, just
            // below the threshold. Any real match gives at least startLength.
            if (startIndex < startLength) { return ""; }

            // end is searched from startIndex, so an end marker before or inside start is ignored.
            int endIndex = !IsNullOrEmpty(end) ? text.IndexOf(end, startIndex, comparison) : text.Length;
            if (endIndex < 0) { return ""; }

            return text.Substring(startIndex, endIndex - startIndex);
        }

        /// <summary>
        /// Same search as GetBetween, but returns the start index and length of the enclosed text,
        /// or null when a marker is missing.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods", MessageId = "0")]
        public static System.Tuple<int, int> GetBetweenIndices(this string text, string start = null, string end = null, System.StringComparison
                comparison =
                System.StringComparison.InvariantCulture)
        {
            int startLength = (start ?? string.Empty).Length;
            int startIndex = !IsNullOrEmpty(start) ? (text.IndexOf(start, comparison) + startLength) : 0;
            if (startIndex < startLength) { return null; }

            int endIndex = !IsNullOrEmpty(end) ? text.IndexOf(end, startIndex, comparison) : text.Length;
            if (endIndex < 0) { return null; }

            return new System.Tuple<int, int>(startIndex, endIndex - startIndex);
        }

        /// <summary>
        /// Replaces every non-overlapping match of oldValue under the given comparison, copying the
        /// text between matches into a StringBuilder sized to the input. A null or empty newValue
        /// deletes the matches. An empty str is returned before oldValue is validated. For example,
        /// "aXbx" with "x" to "-" under OrdinalIgnoreCase appends "a", "-", "b", "-" and returns
        /// "a-b-" through the early exit when the last match ends the string.
        /// </summary>
        public static string ReplaceAll(this string str, string oldValue, string newValue, System.StringComparison comparisonType)
        {
            if (str == null) { throw new System.ArgumentNullException(nameof(str)); }

            if (str.Length == 0) { return str; }

            if (oldValue == null) { throw new System.ArgumentNullException(nameof(oldValue)); }

            if (oldValue.Length == 0)
            {
                throw new System.ArgumentException("String cannot be of zero length.");
            }

            System.Text.StringBuilder result = new System.Text.StringBuilder(str.Length);
            bool isReplacementEmpty = string.IsNullOrEmpty(newValue);
            int foundAt;
            int startSearchFrom = 0;
            while ((foundAt = str.IndexOf(oldValue, startSearchFrom, comparisonType)) != -1)
            {
                int charsUntilReplacement = foundAt - startSearchFrom;
                if (charsUntilReplacement != 0)
                {
                    result.Append(str, startSearchFrom, charsUntilReplacement);
                }

                if (!isReplacementEmpty) { result.Append(newValue); }

                // Searching resumes after the whole match, so replaced text is never searched
                // again.
                startSearchFrom = foundAt + oldValue.Length;
                if (startSearchFrom == str.Length)
                {
                    return result.ToString();
                }
            }

            // Copies whatever follows the last match, or the whole string when nothing matched.
            int charsUntilStringEnd = str.Length - startSearchFrom;
            result.Append(str, startSearchFrom, charsUntilStringEnd);
            return result.ToString();
        }

        /// <summary>
        /// A null value gives false. A null text makes the lifted comparison null &gt;= 0, which is
        /// also false.
        /// </summary>
        public static bool ContainsText(this string text, string value, System.StringComparison comparison)
        {
            if (value == null) { return false; }

            return text?.IndexOf(value, comparison) >= 0;
        }

        /// <summary>
        /// Trims the input and throws for null, blank or a non-enum T. Enum.Parse throws for names
        /// it cannot match. Case is ignored by default.
        /// </summary>
        public static T ToEnum<T>(this string value, bool ignoreCase = true)
        {
            if (value == null) { throw new System.ArgumentNullException(nameof(value)); }

            value = value.Trim();
            // value is non-null here, so IsEmpty's Length read cannot throw.
            if (IsEmpty(value))
            {
                throw new System.ArgumentException(
                    "Must specify valid information for parsing in the string.", nameof(value));
            }

            var enumType = typeof(T);
            if (!enumType.IsEnum) { throw new System.ArgumentException("Type provided must be an Enum.", "T"); }

            return (T) System.Enum.Parse(enumType, value, ignoreCase);
        }

        /// <summary>
        /// Non-throwing counterpart of ToEnum: null, blank, a non-enum T or an unparsable value all
        /// return defaultValue.
        /// </summary>
        public static T ToEnumOrDefault<T>(this string value, T defaultValue, bool ignoreCase = true) where T : struct
        {
            if (value is null) { return defaultValue; }

            value = value.Trim();
            if (IsEmpty(value)) { return defaultValue; }

            // Enum.TryParse<T> throws ArgumentException when T is not an enum type, so this check
            // has to come first.
            if (!typeof(T).IsEnum) { return defaultValue; }

            return !System.Enum.TryParse(value, ignoreCase, out T result) ? defaultValue : result;
        }

        /// <summary>
        /// Returns defaultValue when TryParseDecimal finds no number in any space-separated part.
        /// </summary>
        public static decimal ToDecimalOrDefault(this string text, decimal defaultValue)
        {
            if (!text.TryParseDecimal(out decimal result)) { return defaultValue; }

            return result;
        }

        /// <summary>
        /// Tries each space-separated part in order and returns the first that parses after
        /// StripNonNumeric and a comma-to-dot swap. For example, "Total: 1,5 EUR" fails on
        /// "Total:", which strips to empty, and then "1,5" becomes "1.5" and returns 1.5. On
        /// failure, result is 0 as left by decimal.TryParse.
        /// </summary>
        public static bool TryParseDecimal(this string text, out decimal result)
        {
            result = 0;
            foreach (string part in text.ToString().Split(' '))
            {
                if (decimal.TryParse(StripNonNumeric(part).Replace(',', '.'), System.Globalization.NumberStyles.Any,
                    System.Globalization.CultureInfo.InvariantCulture, out result))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Splits after each delimiter and keeps the delimiter at the end of the left piece.
        /// Delimiters are applied in turn to every piece. The tail is inserted right after its head
        /// and visited next, so repeated occurrences split too: "a,b,c" with "," gives "a,", "b,",
        /// "c". Null or empty text returns a one-element list holding it.
        /// </summary>
        public static System.Collections.Generic.IEnumerable<string> SplitKeepDelimiters(this string text, params string[] delimiters)
        {
            System.Collections.Generic.List<string> parts =
                new System.Collections.Generic.List<string> {text};
            if (IsNullOrEmpty(text)) { return parts; }

            foreach (string delimiter in delimiters)
            {
                for (int index = 0; index < parts.Count; index++)
                {
                    int position = parts[index].IndexOf(delimiter);
                    // A one-character delimiter in the last position causes no split, which avoids
                    // an empty trailing piece.
                    if (position > -1 && parts[index].Length > (position + 1))
                    {
                        string head = parts[index].Substring(0, position + delimiter.Length);
                        string tail = parts[index].Substring(position + delimiter.Length);
                        parts[index] = head;
                        parts.Insert(index + 1, tail);
                    }
                }
            }

            return parts;
        }

        /// <summary>
        /// Treats null the same as an empty string.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
        "CA1062:Validate arguments of public methods")]
        public static bool IsNullOrEmpty(this string text) => (text ?? "").Length == 0;

        /// <summary>
        /// Unlike IsNullOrEmpty, this throws NullReferenceException for null.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods")]
        public static bool IsEmpty(this string text) => text.Length == 0;

        /// <summary>
        /// Returns "" for null. Non-empty text is returned as is.
        /// </summary>
        public static string NullToEmpty(this string text)
        {
            if (!IsNullOrEmpty(text)) { return text; }

            return "";
        }

        /// <summary>
        /// Encodes as UTF-16 little-endian without a byte-order mark. A null text makes GetBytes
        /// throw, which is caught and turned into a null result.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods")]
        public static byte[] ToUnicodeBytes(this string text)
        {
            try
            {
                return System.Text.Encoding.Unicode.GetBytes(text);
            }
            catch {}

            return null;
        }

        /// <summary>
        /// UTF-8 counterpart, with the same null result for null input.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods")]
        public static byte[] ToUtf8Bytes(this string text)
        {
            try
            {
                return System.Text.Encoding.UTF8.GetBytes(text);
            }
            catch {}

            return null;
        }

        /// <summary>
        /// Decodes UTF-16 little-endian. Invalid sequences decode to replacement characters rather
        /// than throwing, so defaultValue mainly comes back for a null array.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods")]
        public static string FromUnicodeBytes(this byte[] bytes, string defaultValue = "")
        {
            try
            {
                return System.Text.Encoding.Unicode.GetString(bytes);
            }
            catch {}

            return defaultValue;
        }

        /// <summary>
        /// UTF-8 counterpart of FromUnicodeBytes, with the same defaultValue fallback.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
            "CA1062:Validate arguments of public methods")]
        public static string FromUtf8Bytes(this byte[] bytes, string defaultValue = "")
        {
            try
            {
                return System.Text.Encoding.UTF8.GetString(bytes);
            }
            catch {}

            return defaultValue;
        }

        /// <summary>
        /// null and "" compare equal. Otherwise the comparison is ordinal and case-sensitive.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1307:SpecifyStringComparison", MessageId = "System.String.Replace(System.String,System.String)")]
        public static bool EqualsNullSafe(this string text, string other) => ((text ?? "") == (other ?? ""));

        /// <summary>
        /// Wraps the encoded bytes in a MemoryStream positioned at 0. The default encoding is
        /// UTF-16 little-endian, a null text gives an empty stream, and the caller owns the stream.
        /// </summary>
        public static System.IO.Stream ToStream(this string text,
            System.Text.Encoding encoding = null) =>
            new System.IO.MemoryStream((encoding ?? System.Text.Encoding.Unicode).GetBytes(text ?? ""));

        /// <summary>
        /// Removes affix from the end when fromEnd is set, otherwise from the start. It repeats
        /// while repeat is set and the previous pass shortened the text. For example,
        /// TrimSuffix("file.txt.TXT", ".txt") under OrdinalIgnoreCase strips ".TXT", then ".txt",
        /// and stops at "file" when EndsWith fails.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design",
        "CA1062:Validate arguments of public methods")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1307:SpecifyStringComparison", MessageId = "System.String.EndsWith(System.String)")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1307:SpecifyStringComparison", MessageId = "System.String.LastIndexOf(System.String)")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1307:SpecifyStringComparison", MessageId = "System.String.Substring(System.Int32)")]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization",
            "CA1307:SpecifyStringComparison",
            MessageId = "System.String.StartsWith(System.String,System.StringComparison)")]
        private static string TrimAffixCore(this string text, string affix, bool fromEnd = true, bool repeat = true, System.StringComparison
                comparison =
                System.StringComparison.OrdinalIgnoreCase)
        {
            int previousLength;
            do
            {
                // The length before the pass drives the loop condition, so a pass that removes
                // nothing ends the loop.
                previousLength = text.Length;
                if (fromEnd)
                {
                    if (!(text ?? "").EndsWith(affix, comparison)) { return text; }

                    int index = text.LastIndexOf(affix, comparison);
                    // Confirms that the last match sits exactly at the end, where its index must
                    // equal Length - affix.Length.
                    if ((index < 0) || (text.Length - affix.Length) != index) { break; }

                    text = text.Substring(0, index);
                }
                else
                {
                    if (!(text ?? "").StartsWith(affix, comparison)) { return text; }

                    // Confirms that the first match is at position 0 before affix.Length
                    // characters are cut off the front.
                    if (text.IndexOf(affix, comparison) != 0) { break; }

                    text = text.Substring(affix.Length, text.Length - affix.Length);
                }
            }
            while (repeat && previousLength > text.Length);

            return text;
        }

        /// <summary>
        /// TrimSuffix and TrimPrefix default to case-insensitive ordinal comparison and repeated
        /// removal.
        /// </summary>
        public static string TrimSuffix(this string text, string suffix, bool repeat = true, System.StringComparison comparison =
            System.StringComparison.OrdinalIgnoreCase) => TrimAffixCore(text, suffix, fromEnd: true, repeat, comparison);

        public static string TrimPrefix(this string text, string prefix, bool repeat = true, System.StringComparison comparison =
            System.StringComparison.OrdinalIgnoreCase) => TrimAffixCore(text, prefix, fromEnd: false, repeat, comparison);

        /// <summary>
        /// Strips the prefix first and then the suffix from that result: "xxaxx" with "x" becomes
        /// "axx" and then "a".
        /// </summary>
        public static string TrimAffix(this string text, string affix, bool repeat = true, System.StringComparison comparison =
            System.StringComparison.OrdinalIgnoreCase) => TrimSuffix(TrimPrefix(text, affix, repeat, comparison), affix, repeat, comparison);

        /// <summary>
        /// Keeps digits, '.', ',', uppercase 'E', '+' and '-', so "1E+3" survives intact but a
        /// lowercase 'e' is dropped.
        /// </summary>
        internal static string StripNonNumeric(string text) =>
            System.Text.RegularExpressions.Regex.Replace(text, @"[^0-9.,E+-]", "");
    }
}
