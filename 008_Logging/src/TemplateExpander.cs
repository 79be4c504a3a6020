using System;
using System.Text;

namespace Logging
{
    /// <summary>
    /// Expands macros written in braces: "{name}" or "{name(argument)}", for example
    /// "{*SrcFilename}{*SrcFileMPageNo(_{0:D3})}.{*DstFileExt}" or "{*srcfilename(\"^(\d+)\")}".
    /// The name (with any leading '*') and the argument (without its quotes) go to Resolver. Its
    /// result replaces the macro; a null result gives the default value, or, without one, leaves
    /// the macro as written. Text that is not a complete macro is copied unchanged.
    /// </summary>
    public class TemplateExpander
    {
        public Func<string, string, string> Resolver;

        public string Expand(string template, string defaultValue = null)
        {
            if (StringExtensions.IsNullOrEmpty(template) || Resolver == null)
                return template;
            var result = new StringBuilder(template.Length);
            int position = 0;
            while (position < template.Length)
            {
                int open = template.IndexOf('{', position);
                if (open == -1)
                    break;
                result.Append(template, position, open - position);
                string name, argument;
                int end;
                if (!TryParseMacro(template, open, out name, out argument, out end))
                {
                    result.Append('{');
                    position = open + 1;
                    continue;
                }
                result.Append(Resolver(name, argument) ?? defaultValue ?? template.Substring(open, end - open));
                position = end;
            }
            if (position < template.Length)
                result.Append(template, position, template.Length - position);
            return result.ToString();
        }

        /// <summary>
        /// Reads the macro that starts at the brace at open; end is the index after its closing
        /// brace. A quoted argument runs to the quote before its closing parenthesis; an unquoted
        /// one to the matching parenthesis.
        /// </summary>
        private static bool TryParseMacro(string text, int open, out string name, out string argument, out int end)
        {
            name = argument = null;
            end = -1;
            int index = open + 1;
            while (index < text.Length && (char.IsLetterOrDigit(text[index]) || text[index] == '*' || text[index] == '_' || text[index] == '.'))
                index++;
            if (index == open + 1 || index >= text.Length)
                return false;
            name = text.Substring(open + 1, index - open - 1);
            if (text[index] == '(')
            {
                int start = index + 1;
                if (start < text.Length && text[start] == '"')
                {
                    int close = text.IndexOf("\")", start + 1, StringComparison.Ordinal);
                    if (close == -1)
                        return false;
                    argument = text.Substring(start + 1, close - start - 1);
                    index = close + 2;
                }
                else
                {
                    int depth = 0;
                    for (index = start; index < text.Length; index++)
                    {
                        if (text[index] == '(') depth++;
                        else if (text[index] == ')' && depth-- == 0) break;
                    }
                    if (index >= text.Length)
                        return false;
                    argument = text.Substring(start, index - start);
                    index++;
                }
            }
            if (index >= text.Length || text[index] != '}')
                return false;
            end = index + 1;
            return true;
        }
    }
}
