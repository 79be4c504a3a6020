using System;
using System.Text;

namespace DocuFreezer
{
    /// <summary>String helpers the program calls that .NET Framework's string lacks.</summary>
    internal static class TextExtensions
    {
        /// <summary>The text without its last character ("" stays "").</summary>
        public static string RemoveLast(this string text)
        {
            return string.IsNullOrEmpty(text) ? text : text.Substring(0, text.Length - 1);
        }

        /// <summary>Replaces every oldValue, compared as comparison says (e.g. ignoring case).</summary>
        public static string Replace(this string text, string oldValue, string newValue, StringComparison comparison)
        {
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(oldValue))
                return text;
            var result = new StringBuilder();
            int start = 0, found;
            while ((found = text.IndexOf(oldValue, start, comparison)) >= 0)
            {
                result.Append(text, start, found - start).Append(newValue);
                start = found + oldValue.Length;
            }
            return result.Append(text, start, text.Length - start).ToString();
        }
    }
}
