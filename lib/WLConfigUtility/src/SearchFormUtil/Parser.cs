using System.Collections.Generic;
using System.Text;

namespace WLConfigUtility.SearchFormUtil
{
    /// <summary>
    /// Parses the summary format of a search form. Text in square brackets is an optional part,
    /// left out of the summary when one of its tokens has no value; brackets nest. Token
    /// references %( ... ), including %(Field:[name]), are taken whole, their brackets are not parts.
    /// </summary>
    public static class Parser
    {
        /// <summary>
        /// The format as a string when it has no optional parts, else a List&lt;object&gt; of
        /// strings and nested lists (one per optional part).
        /// </summary>
        public static object CreateParseTree(string format)
        {
            int position = 0;
            List<object> root = ParseList(format ?? string.Empty, ref position);
            if (root.Count == 0)
            {
                return string.Empty;
            }
            if (root.Count == 1 && root[0] is string)
            {
                return root[0];
            }
            return root;
        }

        private static List<object> ParseList(string format, ref int position)
        {
            List<object> nodes = new List<object>();
            StringBuilder text = new StringBuilder();
            while (position < format.Length)
            {
                char c = format[position];
                if (c == '%' && position + 1 < format.Length && format[position + 1] == '(')
                {
                    int end = TokenEnd(format, position);
                    text.Append(format, position, end - position);
                    position = end;
                }
                else if (c == '[')
                {
                    Flush(text, nodes);
                    position++;
                    nodes.Add(ParseList(format, ref position));
                }
                else if (c == ']')
                {
                    position++;
                    break;
                }
                else
                {
                    text.Append(c);
                    position++;
                }
            }
            Flush(text, nodes);
            return nodes;
        }

        /// <summary>The index after the ")" that closes the token at start (brackets inside skipped).</summary>
        private static int TokenEnd(string format, int start)
        {
            int depth = 0;
            for (int i = start + 2; i < format.Length; i++)
            {
                if (format[i] == '[')
                {
                    depth++;
                }
                else if (format[i] == ']')
                {
                    depth--;
                }
                else if (format[i] == ')' && depth <= 0)
                {
                    return i + 1;
                }
            }
            return format.Length;
        }

        private static void Flush(StringBuilder text, List<object> nodes)
        {
            if (text.Length > 0)
            {
                nodes.Add(text.ToString());
                text.Length = 0;
            }
        }
    }
}
