using System;
using System.Collections.Generic;
using System.Text;
using WebLinkDesigner.ColorScheme;
using System.IO;
using System.Linq;

namespace WebLinkDesigner.Themes
{
    /// <summary>
    /// Class that handles reading a WebLink theme.  Currently only handles CSS.
    /// </summary>
    internal class ThemeReader
    {
        /// <summary>
        /// Theme being filled in; Initialize resets every defined color on it to its default before
        /// any CSS is parsed.
        /// </summary>
        private WebLinkTheme m_theme;
        private String m_path;
        private Dictionary<String, WebLinkColor> m_selectorMap;
        /// <summary>
        /// Shared by Tokenize and its helpers, so one instance can only tokenize one string at a
        /// time.
        /// </summary>
        private CharEnumerator m_tokenizeEnum;

        /// <summary>
        /// Initilizes an instance of the ThemeReader class
        /// </summary>
        /// <param name="theme">The theme to read into</param>
        /// <param name="vdirPath">The path to the WebLink virtual directory</param>
        public ThemeReader(WebLinkTheme theme, String vdirPath)
        {
            m_theme = theme;
            m_path = vdirPath;
        }

        /// <summary>
        /// Reads colors from styles.css, and images from the paths specified in the
        /// definitions file.
        /// </summary>
        public void Read()
        {
            // Initialize must run first: it resets the theme colors to defaults and builds the
            // selector map the CSS parse looks keys up in.
            Initialize();
            ReadFromCss();
        }

        /// <summary>
        /// Reads the colors and image paths from the specified CSS file, and from
        /// the images defined in ColorDefinitions.xml
        /// </summary>
        /// <param name="cssFilePath">What to read the CSS colors from</param>
        public void Read(String cssFilePath)
        {
            Initialize();
            ReadFromCss(cssFilePath);
        }

        /// <summary>
        /// Initializes data structures enumerating color definitions for
        /// later parsing from CSS.
        /// </summary>
        private void Initialize()
        {
            // Loading the color definitions happens here on first use, through the singleton.
            ThemeUtil util = ThemeUtil.Instance;
            List<ColorDefinition> defs = util.GetAllDefinedColors();

            //Build mapping of each (propertyname, selector) tuple to WebLinkColor
            m_selectorMap = new Dictionary<String, WebLinkColor>();
            // A color named by several definitions keeps whichever definition comes last; each key
            // maps to exactly one color.
            foreach (ColorDefinition def in defs)
            {
                //Initialize theme to default values
                m_theme.SetColor(def.ID, def.Default);

                foreach (ColorCSSDefinition cssDef in def.CssDefinitions)
                {
                    String key = MakeSelectorMapKey(cssDef.Selector, cssDef.PropertyName);
                    // Assigning by index means two definitions sharing a selector and property
                    // leave the later color in the map, with no duplicate-key exception.
                    m_selectorMap[key] = def.ID;
                }
            }

            //Get image Path  
            foreach (WebLinkImage img in Enum.GetValues(typeof(WebLinkImage)))
            {
                // Every image enum value gets a path under the virtual directory, so GetImagePath
                // on the theme never falls back to the custom-files lookup after a Read.
                m_theme.SetImagePath(img, Path.Combine(m_path, util.GetImagePath(img)));
            }
        }

        /// <summary>
        /// Returns key for selector map.  WebLink will be lenient parsing colors,
        /// (whitespace, and case insensitive selectors for colors)
        /// </summary>
        /// <param name="selector">Selector to match</param>
        /// <param name="property">Property of selector to match</param>
        /// <returns></returns>
        private String MakeSelectorMapKey(String selector, String property)
        {
            // Upper-casing both parts makes the lookup case-insensitive, e.g. ".Header" and
            // "color" give ".HEADER[COLOR]". Whitespace must already be normalised by the caller.
            return String.Format("{0}[{1}]", selector.ToUpper(), property.ToUpper());
        }

        /// <summary>
        /// Gets the hex color for the specified color String
        /// </summary>
        /// <param name="color">Color string to convert</param>
        /// <returns>The hex value of the parsed color, or color if not
        /// contained in the map</returns>
        private String ParseColorValue(String color)
        {
            // Round-trips through ColorParser so that colors read from CSS come back in the
            // parser's own string form.
            return ColorParser.ToString(ColorParser.ParseColor(color));
        }

        /// <summary>
        /// Reads from styles.css in the weblink directory
        /// </summary>
        private void ReadFromCss()
        {
            // The stylesheet is taken from the root of the virtual directory.
            ReadFromCss(Path.Combine(m_path, ThemeUtil.WEBLINK_CSS_PATH));
        }

        /// <summary>
        /// Reads from specified CSS file
        /// </summary>
        /// <param name="filePath">CSS file path</param>
        private void ReadFromCss(String filePath)
        {
            //Load the file
            String fileContents = File.ReadAllText(filePath);

            //Strip out the generated code
            int start = fileContents.IndexOf(ThemeUtil.GENERATEDCSS_BEGIN_MARKER);
            // A file without the begin marker leaves the theme at the defaults Initialize set.
            if (start < 0)
                return; //No generated code to read

            // The end marker is searched only from the begin marker onward, so an end marker
            // placed earlier in the file is ignored.
            int end = fileContents.IndexOf(
                ThemeUtil.GENERATEDCSS_END_MARKER,
                start);

            // Skipping past the marker text keeps the marker, itself a comment, out of the parsed
            // text. This is only done after end is found, and end - start stays non-negative
            // because end lies at or after the marker's start.
            start += ThemeUtil.GENERATEDCSS_BEGIN_MARKER.Length;

            // A missing end marker means everything after the begin marker is parsed.
            fileContents = end < 0 ? fileContents.Substring(start) :
                fileContents.Substring(start, end - start);

            //Parse the css file grammar:
            // *WS*((*WS*COMMENT*WS*)?*WS*PROPERTY*WS*:*WS*VAL* *WS*;)*SELECTOR*WS*{ 
            //Tokenize the css file
            IEnumerator<SimpleCssToken> tokenEnum = Tokenize(fileContents);
            // Positions the enumerator on the first token; Tokenize always yields at least an Eof
            // token, so Current is valid even for an empty section.
            tokenEnum.MoveNext();

            //Start handling tokens
            bool done = false;
            // Each pass reads one rule block. Any parse error ends the whole read, and colors
            // already set stay set.
            while (!done)
            {
                try
                {
                    //Read a selector
                    String selector = ReadSelector(tokenEnum, true);

                    //Eat the open brace
                    if (tokenEnum.Current.Type == SimpleCssTokenType.OpenBrace)
                        tokenEnum.MoveNext();

                    //Read the property/value pairs
                    bool readPairs = false;
                    // A block ends when ReadProperty finds no property (usually a close brace) or
                    // when a close brace follows a value.
                    while (!readPairs)
                    {
                        //Maybe a comment
                        String propComment = ReadComment(tokenEnum, false);

                        // Continue reading properties to build a stack
                        String property = ReadProperty(tokenEnum, false);
                        // A null property ends this block; the close brace is left as Current for
                        // the next ReadSelector, which skips it.
                        if (property == null)
                        {
                            readPairs = true;
                            continue;
                        }

                        //Skip the colon
                        if (tokenEnum.Current.Type == SimpleCssTokenType.Colon)
                            tokenEnum.MoveNext();

                        //Read the value 
                        String value = ReadValue(tokenEnum, false);

                        //Get parallel property value
                        String key = MakeSelectorMapKey(selector, property);
                        // Only selector and property pairs named in the color definitions are
                        // applied; all other rules in the section are ignored.
                        if (m_selectorMap.ContainsKey(key))
                        {
                            WebLinkColor color = m_selectorMap[key];

                            String val = (propComment != null && propComment.ToUpper() == "INHERIT") ?
                                null : ParseColorValue(value);

                            // Overwrites the default set in Initialize; a later rule for the same
                            // key wins.
                            m_theme.SetColor(color, val);
                        }

                        //Skip semicolon
                        if (tokenEnum.Current.Type == SimpleCssTokenType.Semicolon)
                            tokenEnum.MoveNext();

                        //Maybe the end of the property/value pairs
                        if (tokenEnum.Current.Type == SimpleCssTokenType.CloseBrace)
                            readPairs = true;
                    }
                    // Eof after a block stops the loop; otherwise the next pass begins at the
                    // close brace.
                    if (tokenEnum.Current.Type == SimpleCssTokenType.Eof)
                        done = true;
                }
                catch (Exception)
                {
                    // Exceptions are swallowed, so a malformed section just leaves partial
                    // results.
                    done = true;
                    //Something bad happened
                }
            }
        }

        /// <summary>
        /// Moves the tokenEnum ahead to the next text token
        /// </summary>
        /// <param name="tokenEnum">Token enumerator</param>
        /// <param name="skipAllTokenTypes">Should the non-text tokens be skipped</param>
        /// <returns>False if the next text token cannot be found</returns>
        protected bool SkipToText(IEnumerator<SimpleCssToken> tokenEnum, bool skipAllTokenTypes)
        {
            // Returns false without moving when a non-text token is met and skipping is not
            // allowed; a caller then treats its item as absent.
            bool found = false;
            while (!found)
            {
                if (tokenEnum.Current.Type == SimpleCssTokenType.Whitespace
                    || tokenEnum.Current.Type == SimpleCssTokenType.Comment)
                {
                    // The return value of MoveNext is ignored here because an exhausted enumerator
                    // still ends on an Eof token, which is handled below.
                    tokenEnum.MoveNext();
                    //Just keep spinning
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Text)
                {
                    found = true;
                }
                else
                {
                    if (!skipAllTokenTypes)
                        return false;

                    // Running out of tokens counts as no text found.
                    if (!tokenEnum.MoveNext())
                        return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Reads the next set of text tokens as a selector string.  
        /// </summary>
        /// <param name="tokenEnum">Token enumerator</param>
        /// <param name="jumpToNext">If this is false, the selector must start with the
        /// current token.  Otherwise, the next non-whitespace/non-comment token is taken
        /// as the start of the selector.</param>
        /// <returns>The next selector, or null if the token sequence is not valid</returns>
        protected String ReadSelector(IEnumerator<SimpleCssToken> tokenEnum, bool jumpToNext)
        {
            // With jumpToNext true, close braces and other stray tokens between blocks are skipped
            // until the next selector text.
            if (!SkipToText(tokenEnum, jumpToNext))
                return null;

            //We should now be at the start of the selector name.
            StringBuilder toReturn = new StringBuilder();

            bool done = false;
            bool lastWhitespace = true; //We want to eliminate all whitespace at the front
            while (!done)
            {
                // Colons are kept as part of the selector so pseudo-classes such as "a:hover"
                // survive as one string.
                if (tokenEnum.Current.Type == SimpleCssTokenType.Whitespace
                    || tokenEnum.Current.Type == SimpleCssTokenType.Comment)
                {
                    if (!lastWhitespace)
                    {
                        toReturn.Append(" ");
                        lastWhitespace = true;
                    }
                    tokenEnum.MoveNext();
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Text ||
                    tokenEnum.Current.Type == SimpleCssTokenType.Colon)
                {
                    toReturn.Append(tokenEnum.Current.Value);
                    tokenEnum.MoveNext();
                    lastWhitespace = false;
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.OpenBrace)
                {
                    done = true;
                }
                else
                {
                    // Any other token, including Eof, inside a selector is a parse failure that
                    // ReadFromCss catches.
                    throw new Exception("Unexpected token in Selector");
                }
            }
            // Trims the single trailing space a whitespace run before the brace may have added.
            return toReturn.ToString().Trim();
        }

        /// <summary>
        /// Returns the comment immediately preceeding a property in a 
        /// style selector.
        /// </summary>
        /// <param name="tokenEnum">Token enumerator</param>
        /// <param name="jumpToNext">If this is false, the comment must be the
        /// current token. Otherwise, the next non-whitespace token must be the start of the comment."/></param>
        /// <returns>Return null if no comment found</returns>
        protected String ReadComment(IEnumerator<SimpleCssToken> tokenEnum, bool jumpToNext)
        {
            // Only whitespace is skipped, so a comment found here is the one directly before the
            // property.
            bool done = false;
            while (!done)
            {
                if (tokenEnum.Current.Type == SimpleCssTokenType.Whitespace)
                {
                    tokenEnum.MoveNext();
                    //Just keep spinning
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Comment)
                {
                    done = true;
                }
                else
                {
                    // With jumpToNext false, the first non-whitespace, non-comment token means
                    // there is no comment, and the enumerator stays on it for ReadProperty.
                    if (!jumpToNext) return null;
                    if (!tokenEnum.MoveNext())
                        return null;
                }
            }
            String comment = tokenEnum.Current.Value;

            // Get rid of the comment opening and closing tokens
            comment = comment.Substring(2, comment.Length - 4).Trim();
            return comment;
        }

        /// <summary>
        /// Reads the next set of text tokens as an css property string.  
        /// </summary>
        /// <param name="tokenEnum">Token enumerator</param>
        /// <param name="jumpToNext">If this is false, the selector must start with the
        /// current token.  Otherwise, the next token that is not whitespace or
        /// a comment.</param>
        /// <returns>The next property, or null if the tokens are not valid or
        /// the selector closing brace was found.</returns>
        protected String ReadProperty(IEnumerator<SimpleCssToken> tokenEnum, bool jumpToNext)
        {
            // jumpToNext false makes a close brace end the property list, returned as null.
            if (!SkipToText(tokenEnum, jumpToNext))
                return null;

            //We should now be at the start of the property name
            String propertyName = null;

            bool done = false;
            while (!done)
            {
                if (tokenEnum.Current.Type == SimpleCssTokenType.Whitespace
                    || tokenEnum.Current.Type == SimpleCssTokenType.Comment)
                {
                    tokenEnum.MoveNext();
                    //Just keep spinning
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Text)
                {
                    // A property is one text token; a second one before the colon is rejected.
                    if (propertyName != null)
                        throw new Exception("Unexpected token in Property");
                    propertyName = tokenEnum.Current.Value;
                    tokenEnum.MoveNext();
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Colon)
                {
                    done = true;
                }
                else
                {
                    // A close brace with no property read is the normal end of a block.
                    if (tokenEnum.Current.Type == SimpleCssTokenType.CloseBrace && propertyName == null)
                        return null;
                    throw new Exception("Unexpected token in Property");
                }
            }
            // Reaching the colon with no name, as in ": red", fails the block.
            if (propertyName == null)
                throw new Exception("Unexpected token in Property");
            return propertyName;
        }

        /// <summary>
        /// Reads the next set of text tokens as a css value string.  
        /// </summary>
        /// <param name="tokenEnum">Token enumerator</param>
        /// <param name="jumpToNext">If this is false, the selector must start with the
        /// current token.  Otherwise, the next non-whitespace or comment token begins
        /// the set of tokens to be read.</param>
        /// <returns>The next property value, or null if the tokens are not valid or
        /// the selector closing brace was found.</returns>
        protected String ReadValue(IEnumerator<SimpleCssToken> tokenEnum, bool jumpToNext)
        {
            // With jumpToNext false, an empty value such as "color:;" yields null, and
            // ParseColorValue is then given null.
            if (!SkipToText(tokenEnum, jumpToNext))
                return null;

            //We should now be at the start of the property value
            StringBuilder toReturn = new StringBuilder();

            bool done = false;
            // Inner whitespace collapses to one space, so "1px  solid red" becomes "1px solid
            // red".
            bool lastWhitespace = true; //We want to eliminate all whitespace at the front
            while (!done)
            {
                if (tokenEnum.Current.Type == SimpleCssTokenType.Whitespace
                    || tokenEnum.Current.Type == SimpleCssTokenType.Comment)
                {
                    if (!lastWhitespace)
                    {
                        toReturn.Append(" ");
                        lastWhitespace = true;
                    }
                    tokenEnum.MoveNext();
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Text)
                {
                    toReturn.Append(tokenEnum.Current.Value);
                    tokenEnum.MoveNext();
                    lastWhitespace = false;
                }
                else if (tokenEnum.Current.Type == SimpleCssTokenType.Semicolon
                    || tokenEnum.Current.Type == SimpleCssTokenType.CloseBrace)
                {
                    done = true;
                }
                else
                {
                    throw new Exception("Unexpected token in Selector");
                }
            }
            return toReturn.ToString().Trim();
        }


        //----------------------------------------------
        //  CSS tokenizer & helpers.
        //  Assumes well formed css files.
        //  Does not parse @ CSS directives
        //---------------------------------------------

        /// <summary>
        /// Represents a simple CSS Token.
        /// </summary>
        protected struct SimpleCssToken
        {
            /// <summary>The token type</summary>
            public readonly SimpleCssTokenType Type;
            /// <summary>The matched portion of the CSS</summary>
            public readonly String Value;

            /// <summary>
            /// Initializes an instance of the SimpleCssToken struct
            /// </summary>
            public SimpleCssToken(SimpleCssTokenType type, String val)
            {
                // Value holds the raw matched text; the Eof token has an empty value.
                Type = type;
                Value = val;
            }
        }

        /// <summary>
        /// Defines the token types that are guranteed to be in any
        /// well-formed, simple CSS file.
        /// </summary>
        protected enum SimpleCssTokenType
        {
            /// <summary>Text portion of css (Selector, Property, Value, etc...)</summary>
            Text,
            /// <summary>Whitespace in Properties/Values.  Comments and Selector whitespace is not seperated.</summary>
            Whitespace,
            /// <summary>Denotes the start of a block of properties.</summary>
            OpenBrace,
            /// <summary>Denotes the end of a block of properties.</summary>
            CloseBrace,
            /// <summary>Delimits properties in a style</summary>
            Semicolon,
            /// <summary>Delimits properties and their value in a style</summary>
            Colon,
            /// <summary>Comments</summary>
            Comment,
            /// <summary>End of file</summary>
            Eof
        }

        /// <summary>
        /// Tokenizes a simple CSS file.  Parser can only handle simple css
        /// (selectors, properties, comments, etc).
        /// </summary>
        /// <param name="css">Simple CSS string to be parsed</param>
        /// <returns>A SimpleCssToken enumeration</returns>
        private IEnumerator<SimpleCssToken> Tokenize(String css)
        {
            //Use enumerators to make the code clearer
            m_tokenizeEnum = css.GetEnumerator();

            //Empty string
            if (!m_tokenizeEnum.MoveNext())
            {
                // An empty section still yields one Eof token, so the caller's first MoveNext
                // always lands on a token.
                yield return new SimpleCssToken(SimpleCssTokenType.Eof, "");
                yield break;
            }

            // Each pass yields one token. Only the catch path ends the loop, so Eof is always the
            // final token.
            bool done = false;
            while (!done)
            {
                // Helpers are tried in a fixed order. Comment must come before Text because '/' is
                // excluded from text characters.
                String tokenVal = null;
                SimpleCssTokenType type = SimpleCssTokenType.Text;
                try
                {

                    if (WhiteSpace(ref tokenVal))
                    {
                        type = SimpleCssTokenType.Whitespace;
                    }
                    else if (Comment(ref tokenVal))
                    {
                        type = SimpleCssTokenType.Comment;
                    }
                    else if (ReadChar('{'))
                    {
                        type = SimpleCssTokenType.OpenBrace;
                        tokenVal = "{";
                    }
                    else if (ReadChar('}'))
                    {
                        type = SimpleCssTokenType.CloseBrace;
                        tokenVal = "}";
                    }
                    else if (ReadChar(':'))
                    {
                        type = SimpleCssTokenType.Colon;
                        tokenVal = ":";
                    }
                    else if (ReadChar(';'))
                    {
                        type = SimpleCssTokenType.Semicolon;
                        // The value string is never read for semicolons; only the token type
                        // matters.
                        tokenVal = ":";
                    }
                    else if (Text(ref tokenVal))
                    {
                        type = SimpleCssTokenType.Text;
                    }
                    else
                    {
                        // A character no helper accepts, such as a '/' run that Comment does not
                        // take, ends tokenizing as if at end of input.
                        throw new Exception("Unknown syntax.");
                    }
                }
                catch (Exception)
                {
                    // Reaching the end of input lands here too: once the char enumerator is
                    // exhausted, Current throws, and that produces the Eof token.
                    done = true;
                    type = SimpleCssTokenType.Eof;
                    tokenVal = "";
                }

                // Every token is yielded after its characters are consumed, so the char enumerator
                // already points at the next token's first character.
                yield return new SimpleCssToken(type, tokenVal);
            }
        }

        /// <summary>
        /// Tokenizer helper for collecting the next token of whitespace characters.
        /// </summary>
        /// <param name="tokenVal">Matched token</param>
        /// <returns>True if a match is found</returns>
        private bool WhiteSpace(ref String tokenVal)
        {
            // Collects a whole run of whitespace into one token.
            if (Char.IsWhiteSpace(m_tokenizeEnum.Current))
            {
                StringBuilder toReturn = new StringBuilder();
                do
                {
                    toReturn.Append(m_tokenizeEnum.Current);
                }
                while (m_tokenizeEnum.MoveNext() && Char.IsWhiteSpace(m_tokenizeEnum.Current));
                tokenVal = toReturn.ToString();
                return true;
            }
            return false;
        }

        /// <summary>
        /// Tokenizer helper for collecting the next token of text characters.
        /// </summary>
        /// <param name="tokenVal">Matched token</param>
        /// <returns>True if a match is found</returns>
        private bool Text(ref String tokenVal)
        {
            // Collects a run of text characters, e.g. "#ff0000" or ".header".
            if (IsText(m_tokenizeEnum.Current))
            {
                StringBuilder toReturn = new StringBuilder();
                do
                {
                    toReturn.Append(m_tokenizeEnum.Current);
                    // At end of input the next IsText check reads Current on an exhausted
                    // enumerator and throws. The text gathered is then lost, and the caller yields
                    // Eof instead.
                    m_tokenizeEnum.MoveNext();
                }
                while (IsText(m_tokenizeEnum.Current));
                tokenVal = toReturn.ToString();
                return true;
            }
            return false;
        }
        private bool IsText(char c)
        {
            // '/' ends text so a comment right after a word starts a new token; a URL path inside
            // a value is split at its slashes.
            return !Char.IsWhiteSpace(c) && !"{};:/".Contains(c);
        }

        /// <summary>
        /// Tokenizer helper for collecting the next token of comment characters.
        /// </summary>
        /// <param name="tokenVal">Matched token</param>
        /// <returns>True if a match is found</returns>
        private bool Comment(ref String tokenVal)
        {
            // Any '/' starts a comment token, even one that is not followed by '*'.
            if (m_tokenizeEnum.Current == '/')
            {
                StringBuilder toReturn = new StringBuilder();
                bool foundStart = false;
                bool done = false;
                do
                {
                    toReturn.Append(m_tokenizeEnum.Current);
                    if (foundStart)
                    {
                        if (m_tokenizeEnum.Current == '/')
                        {
                            done = true;
                        }
                        else
                        {
                            foundStart = m_tokenizeEnum.Current == '*';
                        }
                    }
                    else if (m_tokenizeEnum.Current == '*')
                    {
                        foundStart = true;
                    }
                } while (m_tokenizeEnum.MoveNext() && !done);
                tokenVal = toReturn.ToString();
                return true;

            }
            return false;
        }

        /// <summary>
        /// Tokenizer helper for collecting the next token of non-text characters.
        /// </summary>
        /// <param name="c">The char to match</param>
        /// <returns>True if a match is found</returns>
        private bool ReadChar(char c)
        {
            // Consumes the character only on a match, so the caller can try the next candidate.
            if (m_tokenizeEnum.Current == c)
            {
                m_tokenizeEnum.MoveNext();
                return true;
            }
            return false;
        }
    }
}
