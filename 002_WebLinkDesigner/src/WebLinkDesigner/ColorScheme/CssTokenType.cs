/*
 * Classifies CSS text tokens: comments, whitespace, punctuation, plain text, combinators and an
 * end-of-input marker.
 */
using System.Web;

namespace WebLinkDesigner.ColorScheme
{
    internal enum CssTokenType
    {
        Comment,
        WhiteSpace,
        Colon,
        Semicolon,
        Text,
        OpenBrace,
        CloseBrace,
        Period,
        Comma,
        Combinator,
        Eof
    }
}
