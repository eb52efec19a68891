/*
 * Pretty-prints a compact JSON string for display by copying it one character at a time. Outside
 * quoted text, brackets and commas start new lines indented by nesting depth, colons get spaces
 * around them, and whitespace is dropped. Inside quotes, everything is copied as it is. The
 * Extensions helpers repeat the indent string and decide whether a quote is escaped by counting
 * the backslashes before it.
 */
using System;
using System.Linq;
using System.Text;

namespace Sage.fcs.client
{
    public class JsonFormatter
    {
        /// <summary>
        /// Json display formatter
        /// </summary>
        /// <param name="input">Original text</param>
        /// <returns>Formatted text</returns>
        public static string TextFormatter(string input)
        {
            // Doubling the input length is only a starting capacity for the added newlines and
            // indents; the builder grows if more is needed.
            var formatted = new StringBuilder(input.Length * 2);
            // Holds the quote character that opened the current string, so a ' inside a "-quoted
            // string, or the reverse, is copied without ending it.
            char? quoted = null;

            int depth = 0;
            for (int i = 0; i < input.Length; i++)
            {
                var ch = input[i];
                switch (ch)
                {
                    case '[':
                    case '{':
                        formatted.Append(ch);
                        if (quoted != null) break;
                        formatted.AppendLine();
                        // Pre-increment so the bracket's contents sit one level deeper, e.g.
                        // {"a":1} becomes { then a new line with four spaces before "a" : 1.
                        formatted.Append(Indent.Repeat(++depth));
                        break;
                    case ']':
                    case '}':
                        if (quoted != null)
                        {
                            formatted.Append(ch);
                        }
                        else
                        {
                            formatted.AppendLine();
                            // Decrements before writing, so the closing bracket lines up with the
                            // line that opened it.
                            formatted.Append(Indent.Repeat(--depth));
                            formatted.Append(ch);
                        }
                        break;
                    case '"':
                    case '\'':
                        formatted.Append(ch);
                        if (quoted != null)
                        {
                            if (ch == quoted && !input.IsEscaped(i))
                                quoted = null;
                        }
                        else quoted = ch;
                        break;
                    case ',':
                        formatted.Append(ch);
                        if (quoted != null) break;
                        formatted.AppendLine();
                        formatted.Append(Indent.Repeat(depth));
                        break;
                    case ':':
                        formatted.Append(quoted != null ? ch.ToString() : " : ");
                        break;
                    default:
                        // Whitespace outside strings is dropped because the formatter supplies its
                        // own line breaks and indentation.
                        if (quoted != null || !char.IsWhiteSpace(ch))
                            formatted.Append(ch);
                        break;
                }
            }

            return formatted.ToString();
        }

        public JsonFormatter()
        {

        }

        /// <summary>
        /// Initialize indent format
        /// </summary>
        public static string Indent = "    ";
    }

    /// <summary>
    /// Define function to format text
    /// </summary>
    static class Extensions
    {
        public static string Repeat(this string str, int count)
        {
            return new StringBuilder().Insert(0, str, count).ToString();
        }

        public static bool IsEscaped(this string str, int index)
        {
            // Counts the backslashes directly before index, flipping the flag for each one. An odd
            // count means escaped: two backslashes before a quote leave it unescaped, and three
            // escape it.
            bool escaped = false;
            while (index > 0 && str[--index] == '\\') escaped = !escaped;
            return escaped;
        }

        public static bool IsEscaped(this StringBuilder str, int index)
        {
            return IsEscaped(str.ToString(), index);
        }
    }
}
