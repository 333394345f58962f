/*
 * Builds the RootNode tree by recursive descent over CssTokenizer's tokens, reading each rule as a
 * selector list followed by a brace block of name: value attributes. One FilteredEnumerator feeds
 * every helper, and its filter is swapped as the grammar needs. Between syntax elements it drops
 * whitespace and comments, but selectors and values keep whitespace because there a space is part
 * of the text. Malformed input throws, while a missing final semicolon only raises Warning.
 */
using System;
using System.Linq;
using System.Text;

namespace WebLinkDesigner.ColorScheme
{
    class CssParser
    {
        FilteredEnumerator<CssToken> m_tokens;
        RootNode m_root = new RootNode();
        public RootNode RootNode { get { return m_root; } }

        /// <summary>
        /// Log handler for parser errors.
        /// </summary>
        public event Action<string> Warning;

        static Predicate<CssToken> DropComments = token => token.Type != CssTokenType.Comment;
        static Predicate<CssToken> DropCommentsAndWhiteSpace = token => token.Type != CssTokenType.Comment && token.Type != CssTokenType.WhiteSpace;

        public void Parse(string cssDefinition)
        {
            var tokenizer = new CssTokenizer();
            m_tokens = new FilteredEnumerator<CssToken>(tokenizer.GetTokens(cssDefinition).GetEnumerator());

            // Setting a filter also steps past the current token if that token fails the new
            // predicate.
            m_tokens.ResetFilter(DropCommentsAndWhiteSpace);

            // Accept(Eof) ends the loop and also steps past the final token.
            while (!Accept(CssTokenType.Eof))
            {
                // Parse comments and ignore whitespace until we reach an identifier.
                string commentVal = null;
                if (Comment(ref commentVal))
                {
                    m_root.Children.Add(new CssComment(commentVal));
                }
                else if (Style())
                {
                }
                else break;
            }
            // The token stream ends right after its Eof, so a successful MoveNext here means the
            // loop stopped on a token that starts neither a comment nor a style.
            if (m_tokens.MoveNext())
            {
                throw new Exception("not eof");
            }
        }
        private bool Style()
        {
            var style = new CssStyle();
            if (Selectors(style))
            {
                StyleDefinition(style);
                m_root.Children.Add(style);
                return true;
            }
            return false;
        }
        private void StyleDefinition(CssStyle style)
        {
            // Already reset to drop comments and whitespace..
            Require(CssTokenType.OpenBrace);
            // Attributes repeat until a close brace, so an empty block {} yields a style with no
            // attributes.
            while (!Accept(CssTokenType.CloseBrace))
            {
                Attribute(style);
           }
        }
        private void Attribute(CssStyle style)
        {
            string name;
            Require(CssTokenType.Text, out name);
            Require(CssTokenType.Colon);
            string attrValue;
            AttributeValue(out attrValue);
            style.Attributes.Add(new CssAttribute(name, attrValue));
        }
        private void AttributeValue(out string value)
        {
            // Whitespace after the colon was already skipped, so a semicolon here means the value
            // is empty.
            if (m_tokens.Current.Type == CssTokenType.Semicolon)
            {
                throw new Exception("empty attribute value");
            }
            // Whitespace is kept and the tokens' text is joined back, so "rgba(0, 0, 0, 0.5)" is
            // rebuilt unchanged from its Text, Comma, WhiteSpace and Period tokens.
            m_tokens.ResetFilter(DropComments);

            var sb = new StringBuilder();
            // A semicolon ends the value and is consumed, but a close brace is left current so
            // StyleDefinition can close the rule.
            while (!Accept(CssTokenType.Semicolon) && m_tokens.Current.Type != CssTokenType.CloseBrace)
            {
                // A colon inside a value usually means two attributes ran together, as in "color:
                // red background: blue".
                if (m_tokens.Current.Type == CssTokenType.Colon)
                {
                    throw new Exception(string.Format("colon in attribute \"{0}\": missing semicolon?", sb.ToString()));
                }
                sb.Append(m_tokens.Current.Value);
                m_tokens.MoveNext();
            }
            if(m_tokens.Current.Type == CssTokenType.CloseBrace)
            {
                if(Warning != null)
                {
                    Warning("Close brace before semi-colon");
                }
            }
            value = sb.ToString();
            m_tokens.ResetFilter(DropCommentsAndWhiteSpace);
        }
        private void Require(CssTokenType cssTokenType)
        {
            string dontCare;
            Require(cssTokenType, out dontCare);
        }
        /// <summary>
        /// Unlike Accept, a mismatch throws and names both token types.
        /// </summary>
        private void Require(CssTokenType cssTokenType, out string val)
        {
            if (m_tokens.Current.Type != cssTokenType)
            {
                throw new Exception(string.Format("Required token of type {0}, found one of type {1} instead", cssTokenType, m_tokens.Current.Type));
            }
            val = m_tokens.Current.Value;
            m_tokens.MoveNext();
        }
        private bool Selectors(CssStyle style)
        {
            string s;
            if (Selector(out s))
            {
                style.Selectors.Add(s);
                // Each comma must be followed by another selector, so a trailing comma throws.
                while (Accept(CssTokenType.Comma))
                {
                    if (Selector(out s))
                    {
                        style.Selectors.Add(s);
                    }
                    else
                    {
                        throw new Exception("Expected selector after comma");
                    }
                }
                return true;
            }
            return false;
        }
        private bool Selector(out string selector)
        {
            selector = "";
            bool retVal = false;
            try
            {
                // A space between terms is a descendant combinator, so whitespace is kept here;
                // the finally block restores the default filter even when this throws.
                m_tokens.ResetFilter(DropComments);
                bool hadCombinator;
                while (true)
                {
                    hadCombinator = false;
                    string tokVal = null;
                    // A '.', ':' or combinator glues onto the next identifier, so "div > p" builds
                    // "div", "div ", "div >", "div > ", "div > p", and "a:hover" builds "a", "a:",
                    // "a:hover".
                    if (Accept(CssTokenType.Combinator, ref tokVal)
                        || Accept(CssTokenType.Period, ref tokVal)
                        || Accept(CssTokenType.Colon, ref tokVal))
                    {
                        selector += tokVal;
                        hadCombinator = true;
                    }
                    if (Accept(CssTokenType.WhiteSpace, ref tokVal))
                    {
                        selector += tokVal;
                    }
                    string id = null;
                    // The loop ends at the first position with no identifier, such as the open
                    // brace or a comma.
                    if (!Accept(CssTokenType.Text, ref id)) break;
                    // Don't put a space between a combinator and a term.
                    if (selector.Length > 0 && !hadCombinator)
                        selector += " ";
                    selector += id;
                    retVal = true;
                    if (Accept(CssTokenType.WhiteSpace, ref id))
                        selector += id;
                }

                // The flag is still set only if the last pass consumed a prefix with no identifier
                // after it, as in "div >" before a brace.
                if (hadCombinator)
                {
                    throw new Exception("expected identifier after combinator");
                }
                // Trim removes whitespace captured just before the brace or comma, so the stored
                // text matches exact lookups like ".PageBackground".
                selector = selector.Trim();                
                return retVal;
            }
            finally
            {
                m_tokens.ResetFilter(DropCommentsAndWhiteSpace);
            }
        }
        private bool Comment(ref string val)
        {
            return Accept(CssTokenType.Comment, ref val);
        }
        private bool Accept(CssTokenType cssTokenType)
        {
            string dontCare = null;
            return Accept(cssTokenType, ref dontCare);
        }
        /// <summary>
        /// A matching token is consumed and its text returned; otherwise the position and val are
        /// unchanged.
        /// </summary>
        private bool Accept(CssTokenType cssTokenType, ref string val)
        {
            if (m_tokens.Current.Type == cssTokenType)
            {
                val = m_tokens.Current.Value;
                m_tokens.MoveNext();
                return true;
            }
            return false;
        }
    }
}
