/*
 * Splits CSS text into a lazy stream of CssToken values for CssParser. Each pass tries the readers
 * in a fixed order: whitespace, comment, single punctuation marks, combinators, then text. The
 * first reader that matches consumes its characters and leaves m_chars on the next unread one. The
 * stream always ends with exactly one Eof token, produced either for empty input or when a read
 * past the last character throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace WebLinkDesigner.ColorScheme
{
     /// <summary>
     /// Immutable pair of token type and source text; punctuation tokens carry their single
     /// character, and Eof carries an empty string.
     /// </summary>
     struct CssToken
    {
        public readonly CssTokenType Type;
        public readonly string Value;
        public CssToken(CssTokenType type, string val)
        {
            Type = type;
            Value = val;
        }
    }
    class CssTokenizer
    {
        IEnumerator<char> m_chars;
        public IEnumerable<CssToken> GetTokens(string cssDefinition)
        {
            m_chars = cssDefinition.GetEnumerator();
            // Empty input yields a single Eof token at once.
            if (!m_chars.MoveNext())
            {
                yield return new CssToken(CssTokenType.Eof, "");
                yield break;
            }
            bool done = false;
            while (!done)
            {
                string tokenVal = null;
                CssTokenType retVal;
                // Comment must be tried before Text, because '/' counts as a text character.
                try
                {
                    if (WhiteSpace(ref tokenVal))
                    {
                        retVal = CssTokenType.WhiteSpace;
                    }
                    else if (Comment(ref tokenVal))
                    {
                        retVal = CssTokenType.Comment;
                    }
                    else if (OpenBrace())
                    {
                        retVal = CssTokenType.OpenBrace;
                        tokenVal = "{";
                    }
                    else if (CloseBrace())
                    {
                        retVal = CssTokenType.CloseBrace;
                        tokenVal = "}";
                    }
                    else if (Colon())
                    {
                        retVal = CssTokenType.Colon;
                        tokenVal = ":";
                    }
                    else if (Semicolon())
                    {
                        retVal = CssTokenType.Semicolon;
                        tokenVal = ";";
                    }
                    else if (Period())
                    {
                        retVal = CssTokenType.Period;
                        tokenVal = ".";
                    }
                    else if (Comma())
                    {
                        retVal = CssTokenType.Comma;
                        tokenVal = ",";
                    }
                    else if (Combinator(ref tokenVal))
                    {
                        retVal = CssTokenType.Combinator;
                    }
                    else if (Text(ref tokenVal))
                    {
                        retVal = CssTokenType.Text;
                    }
                    else
                    {
                        throw new Exception("Trouble tokenizing.");
                    }
                }
                catch (Exception)
                {
                    // We couldn't get any more tokens.
                    done = true;
                    // Any exception, usually Current read after the last character, becomes this
                    // one Eof, and done stops the loop once it has been yielded.
                    retVal = CssTokenType.Eof;
                    tokenVal = "";
                }
                yield return new CssToken(retVal, tokenVal);
            }
        }

        /// <summary>
        /// Css identifiers
        /// </summary>
        /// <param name="c"></param>
        /// <returns></returns>
        private bool IsText(char c)
        {
            // Everything except whitespace and the punctuation listed here is text, so "#fff",
            // "100%" and "rgba(0" are Text tokens, while commas and periods split values into
            // separate tokens.
            return !Char.IsWhiteSpace(c) && !"{}.,;:>+~".Contains(c);
        }

        /// <summary>
        /// Each of +, ~ and &gt; becomes its own one-character token.
        /// </summary>
        private bool Combinator(ref string tokenVal)
        {
            char c = m_chars.Current;
            switch (c)
            {
                case '+':
                case '~':
                case '>':
                    tokenVal = c.ToString();
                    m_chars.MoveNext();
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Reads a run of text characters greedily, so "background-color" becomes one token that
        /// stops before the colon.
        /// </summary>
        private bool Text(ref string tokenVal)
        {
            if (IsText(m_chars.Current))
            {
                var sb = new StringBuilder();
                do
                {
                    sb.Append(m_chars.Current);
                    // Stop after the last character; reading Current past it on the next token
                    // raises an exception that GetTokens catches as Eof.
                } while (m_chars.MoveNext() && IsText(m_chars.Current));
                tokenVal = sb.ToString();
                return true;
            }
            return false;
        }

        private bool Comma()
        {
            return ReadChar(',');
        }

        private bool Period()
        {
            return ReadChar('.');
        }

        private bool Semicolon()
        {
            return ReadChar(';');
        }

        private bool Colon()
        {
            return ReadChar(':');
        }

        private bool CloseBrace()
        {
            return ReadChar('}');
        }

        private bool OpenBrace()
        {
            return ReadChar('{');
        }

        /// <summary>
        /// Consumes the character only on a match.
        /// </summary>
        private bool ReadChar(char c)
        {
            if (m_chars.Current == c)
            {
                m_chars.MoveNext();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Tokenize a css block comment.
        /// </summary>
        private bool Comment(ref string tokenVal)
        {
            if (m_chars.Current == '/')
            {
                var sb = new StringBuilder();
                do
                {
                    sb.Append(m_chars.Current);
                } while (m_chars.MoveNext() && !EndsWith(sb, "*/"));
                tokenVal = sb.ToString();
                return true;
            }
            return false;
        }

        private static bool EndsWith(StringBuilder val, string p)
        {
            // startIx is where p would begin at the end of the buffer, and a buffer shorter than p
            // cannot end with it.
            int startIx = val.Length - p.Length;
            if(startIx < 0)
            {
                return false;
            }
            for (int i = 0; i < p.Length; ++i)
            {
                if (val[startIx+i] != p[i]) return false;
            }
            return true;
        }

        private bool WhiteSpace(ref string tokenVal)
        {
            // Collects a run of whitespace, including newlines, into one token holding the exact
            // characters.
            if (char.IsWhiteSpace(m_chars.Current))
            {
                var sb = new StringBuilder();
                do
                {
                    sb.Append(m_chars.Current);
                } while (m_chars.MoveNext() && char.IsWhiteSpace(m_chars.Current));
                tokenVal = sb.ToString();
                return true;
            }
            return false;
        }
    }
}
