using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace WebLinkControls
{
    /// <summary>
    /// Helpers that escape user search text before it is put into a full-text search command.
    /// </summary>
    internal class SearchFilterService
    {
        #region Static Methods
        /// <summary>
        /// Wraps any Punctuation found in an input string in quotes
        /// </summary>
        /// <param name="inString">string to be quoted</param>
        /// <returns>inString with punctuation wrapped in opening and closing double-quotes</returns>
        internal static string QuotePunctuation(string inString)
        {
            // Null and empty input both give an empty string, never null.
            if (string.IsNullOrEmpty(inString))
            {
                return "";
            }
            string pattern = PunctuationRegEx();
            // "$&" is the whole match, so each punctuation character is wrapped on its own: "a-b"
            // becomes "a\"-\"b".
            string quotedInput = Regex.Replace(inString, pattern, "\"$&\"");
            return quotedInput;
        }

        /// <summary>
        /// Constructs a character class that matches any punctuation character as declared by 
        /// the Unicode Standard, Version 14
        /// </summary>
        /// <returns>string representation of the punctuation character class</returns>
        internal static string PunctuationRegEx()
        {
            string[] baseLatinPunct =
            {
                    //Part of Unicode Category: Basic Latin (0021..007E) 
                    //Unicode Block ranges and type of punctuation:
                    //0x0021-0x0023 Po(3)
                    //0x0025-0x002A Po(6)
                    //0x002C-0x002F Pd(1) Po(3)
                    //0x003A-0x003B Po(2)
                    //0x003F-0x0040 Po(2)
                    //0x005B-0x005D Ps(1) Po(1) Pe(1)
                    //0x005F-0x005F Pc(1)
                    //0x007B-0x007B Ps(1)
                    //0x007D-0x007D Pe(1)
                    //{ \u0021-\u0029 }and{ \u002b-\u002f }and{ \u003a-\u003e }and{ \u0040 }and{ \u005b-\u0060 }and{ \u007B-\u007e }
                    "\\u0021-\\u0029",
                    "\\u002b-\\u002f",
                    "\\u003a-\\u003e",
                    "\\u0040",
                    "\\u005b-\\u0060",
                    "\\u007B-\\u007e",
            };
            string[] latin1SupPunct =
            {
                    //Part of Unicode Category: Latin-1 Supplement (0080..00FF) 
                    //Unicode Block ranges and type of punctuation:
                    //0x00A1-0x00A1 Po(1)
                    //0x00A7-0x00A7 Po(1)
                    //0x00AB-0x00AB Pi(1)
                    //0x00B6-0x00B7 Po(2)
                    //0x00BB-0x00BB Pf(1)
                    //0x00BF-0x00BF Po(1)
                    //and the Numerical Operators
                    //0x00D7-0x00D7 Sm(1)
                    //0x00F7-0x00F7 Sm(1)
                    // { \u00A1-\u00BF } and { \u00D7-\u00D7 }and{ \u00F7-\u00F7 }
                    "\\u00A1-\\u00BF",
                    "\\u00D7-\\u00D7",
                    "\\u00F7-\\u00F7",
            };
            string[] genPunct =
            {
                    //Part of Unicode Category: General Punctuation (2000..206F) 
                    //Unicode Block ranges and type of punctuation:
                    //0x2000-0x2001 Zs(2)
                    //0x2002-0x2002 Zs(1)
                    //0x2003-0x2006 Zs(4)
                    //0x2008-0x200A Zs(3)
                    //
                    //0x2010-0x2027 Pd(1) Pc(1) Pi(1) Pf(1) Po(4) Ps(2) Pe(2) Zs(2)
                    //0x2030-0x2043 Po(20) Pi(1) Pf(1)
                    //0x2045-0x205E Ps(7) Pe(7) Po(1)
                    //
                    // { \u2000-206F }
                    "\\u2000-\\u206F"
            };
            string[] suppPunct =
            {
                    //Part of Unicode Category: Supplemental Punctuation (2E00..2E7F)
                    //Unicode Block ranges and types of punctuation:
                    //0x2E00-0x2E1C Pi(17) Po(7)
                    //0x2E1E-0x2E1F Po(2)
                    //0x2E20-0x2E21 Pi(1) Pf(1)
                    //0x2E22-0x2E2E Ps(11) Pe(11) Po(1)
                    //0x2E30-0x2E39 Po(10)
                    //0x2E3A-0x2E3B Pd(1) Po(1)
                    //0x2E3C-0x2E3F Po(4)
                    //{ \u2E00-\u2E7F }
                    "\\u2E00-\\u2E7F"
            };
            string[] cjkPunct =
            {
                    //Part of Unicode Category CJK Symbols and Punctuation (3000..303F)
                    //Unicode Block ranges and type of punctuation:
                    //0x3001-0x3020 Zs(1) Po(22) Ps(5) Pe(4) Pd(1) Pc(1) Sm(1) Po(1) So(3) 
                    //0x301C-0x301C Pd(1)
                    //0x302A-0x302D Mn(4)
                    //0x302E-0x302F Mc(2)
                    //0x3030-0x3030 Pd(1)
                    //0x303D-0x303D Po(1)
                    //0x3036-0x3036 So(1)
                    //so code points are not contiguous and we need two character classes
                    //to represent them 
                    // { \u3001-\u3020 } and { \u302A-\u303F } and so on
                    "\\u3001-\\u3020",
                    "\\u302A-\\u303F"
            };
            string[] vertPunct =
            {
                    //Part of Unicode Category Vertical forms (FE30..FE4F)
                    //and Small Form Variants (FE50..FE6F)
                    //Unicode Block ranges and type of punctuation:
                    //0xFE30-0xFE32 Po(1) Pd(2)
                    //0xFE33-0xFE34 Pc(2)
                    //0xFE35-0xFE35 Ps(1)
                    //0xFE36-0xFE36 Pe(1)
                    //0xFE37-0xFE37 Ps(1)
                    //0xFE38-0xFE38 Pe(1)
                    //0xFE39-0xFE39 Ps(1)
                    //0xFE3A-0xFE3A Pe(1)
                    //0xFE3B-0xFE3B Ps(1)
                    //0xFE3C-0xFE3C Pe(1)
                    //0xFE3D-0xFE3D Ps(1)
                    //0xFE3E-0xFE3E Pe(1)
                    //0xFE3F-0xFE3F Ps(1)
                    //0xFE40-0xFE40 Pe(1)
                    //0xFE41-0xFE41 Ps(1)
                    //0xFE42-0xFE42 Pe(1)
                    //0xFE43-0xFE43 Ps(1)
                    //0xFE44-0xFE44 Pe(1)
                    //0xFE45-0xFE46 Po(2)
                    //0xFE47-0xFE47 Ps(1)
                    //0xFE48-0xFE48 Pe(1)
                    //
                    //0xFE50-0xFE52 Po(3)
                    //0xFE54-0xFE57 Po(4)
                    //0xFE59-0xFE59 Ps(1)
                    //0xFE5A-0xFE5A Pe(1)
                    //0xFE5B-0xFE5B Ps(1)
                    //0xFE5C-0xFE5C Pe(1)
                    //0xFE5D-0xFE5D Ps(1)
                    //0xFE5E-0xFE5E Pe(1)
                    //0xFE5F-0xFE61 Po(3)
                    //0xFE68-0xFE68 Po(1)
                    //0xFE6A-0xFE6B Po(2)
                    //
                    //so code points are not contiguous and we need several
                    //character classes to represent them 
                    //{ \uFE30-\uFE4F } and { \uFE50-\uFE6F }
                    "\\uFE30-\\uFE4F",
                    "\\uFE50-\\uFE6F"
            };
            string[] fullwidthFormPunct =
            {
                    //Part of Unicode Category Halfwidth and Fullwidth Forms (FF00..FFFF)
                    //Unicode Block ranges and type of punctuation:
                    //0xFF01-0xFF03 Po(3)
                    //0xFF04-0xFF04 Sc(1)
                    //0xFF05-0xFF07 Po(3)
                    //0xFF08-0xFF08 Ps(1)
                    //0xFF09-0xFF09 Pe(1)
                    //0xFF0A-0xFF0A Po(1)
                    //0xFF0C-0xFF0C Po(1)
                    //0xFF0E-0xFF0F Po(2)
                    //0xFF1A-0xFF1B Po(2)
                    //0xFF1F-0xFF20 Po(2)
                    //0xFF3B-0xFF3D Ps(1) Po(1) Pe(1)
                    //0xFF3F-0xFF3F Pc(1)
                    //0xFF5B-0xFF5B Ps(1)
                    //0xFF5C-0xFF5C Sm(1)
                    //0xFF5D-0xFF5D Pe(1)
                    //0xFF5F-0xFF60 Ps(1) Pe(1)
                    //0xFF61-0xFF61 Po(1)
                    //0xFF62-0xFF63 Ps(1) Pe(1)
                    //0xFF64-0xFF64 Po(1)
                    //0xFF9E-0xFF9F Lm(2)
                    //0xFFE0-0xFFE1 Sc(2)
                    //0xFFE2-0xFFE2 Sm(1)
                    //0xFFE3-0xFFE3 Sk(1)
                    //0xFFE4-0xFFE4 So(1)
                    //0xFFE5-0xFFE6 Sc(2)
                    //0xFFE8-0xFFE8 So(1)
                    //0xFFE9-0xFFEC Sm(4)
                    //0xFFED-0xFFEE So(2)
                    //
                    //code points are not contiguous
                    //we need several character classes to represent
                    //the necessary punctuation
                    //{ \uFF01-\uFF0F } and { \uFF1A-\uFF20 } and { \uFF3B-\uFF40 } and { \uFF5B-\uFF64 }
                    //and { \uFFE0-\uFFEE }
                    "\\uFF01-\\uFF0F",
                    "\\uFF1A-\\uFF20",
                    "\\uFF3B-\\uFF40",
                    "\\uFF5B-\\uFF64",
                    "\\uFFE0-\\uFFEE"
            };
            string[][] puncGroups =
            {
                    baseLatinPunct,
                    latin1SupPunct,
                    genPunct,
                    suppPunct,
                    cjkPunct,
                    vertPunct,
                    fullwidthFormPunct
            };
            List<string> charClasses = new List<string>();
            // join the ranges of each punctuation group into a single string
            // and add each joined item to a list
            foreach (string[] punctGroup in puncGroups)
            {
                // Ranges are joined with no separator because inside a character class they simply
                // follow one another.
                charClasses.Add(string.Join("", punctGroup));
            }
            //join all the items in the list, append them to eachother
            string punctCharClasses = string.Join("", charClasses);
            //create a character class with all of the punctuation ranges inside of it
            string quotedChracterClass = string.Format(@"[{0}]", punctCharClasses);
            // return the string representation of the resulting class
            return quotedChracterClass;
        }

        internal static bool HasDoubleQuote(string inString)
        {
            if (string.IsNullOrEmpty(inString))
            {
                return false;
            }
            // True for any straight double quote anywhere; null or empty gives false.
            return Regex.IsMatch(inString, @"[""]");
        }

        internal static bool HasWhiteSpace(string inString)
        {
            if (string.IsNullOrEmpty(inString))
            {
                return false;
            }
            // \s also matches tabs, new lines and other Unicode white space, not only spaces.
            return Regex.IsMatch(inString, @"\s");
        }

        internal static string LfTextReservedWordQuote(string s)
        {
            string[] reservedWords = { "in", "not" };
            foreach (string w in reservedWords)
            {
                // Word boundaries keep the match to whole words, so "in" is quoted but "into" and
                // "pin" are not.
                string pattern = @"(\b)(" + w + @")(\b)";
                // IgnoreCase quotes "IN", "Not" and so on, keeping the user's casing: "not here"
                // becomes "\"not\" here".
                s = Regex.Replace(s, pattern, "$1\"$2\"$3", RegexOptions.IgnoreCase);
            }
            return s;
        }

        #region Search Text Filters
        /// <summary>
        /// Escapes a basic search phrase by doubling single quotes and turning quote pairs into
        /// single-quote delimiters.
        /// </summary>
        internal static string FilterBasicSearchPhrase(string filteredString)
        {
            if (string.IsNullOrEmpty(filteredString))
            {
                return string.Empty;
            }
            // trim any leading or trailing spaces
            filteredString = filteredString.Trim();

            // count the number of quotes in the string
            int doubleQuoteCount = filteredString.Split('"').Length - 1;

            // determine if the entire string is surrounded by quotes, and remove them if so
            bool isFullyQuoted = (filteredString.Length >= 2) && (doubleQuoteCount % 2 == 0) && filteredString[0] == '"' && filteredString[filteredString.Length - 1] == '"';

            // determine if the number of quotes in the string is divisible by two.
            // if so, but the whole string is not surrounded in quotes, we will surround
            // the first and last quotes with singles
            bool canFormatQuote = (!isFullyQuoted && doubleQuoteCount >= 2) && (doubleQuoteCount % 2 == 0);

            //format any single quotes with two single quotes
            filteredString = Regex.Replace(filteredString, "'", "''");

            // Single quotes are doubled before this point, so the surrounding quotes are still
            // double quotes and Substring(1, Length - 2) removes exactly them.
            if (isFullyQuoted)
            {
                //trim the surrounding quotes, needed because single quotes were inserted in Step 2 
                filteredString = filteredString.Substring(1, filteredString.Length - 2);
                //format double quotes with two double quotes
                filteredString = Regex.Replace(filteredString, @"[""]", @"""""");
                //surround the entire string with single quotes
                filteredString = "'" + filteredString + "'";
            }
            else if (canFormatQuote)
            {
                // find the position of the first and last quotes
                int doubleQuoteIndexFirst = filteredString.IndexOf('"');
                // Index positions stay valid after the first replacement because a one-character
                // quote is replaced by a one-character quote.
                int doubleQuoteIndexLast = filteredString.LastIndexOf('"');
                // replace the first quote with a single quote
                filteredString = filteredString.Substring(0, doubleQuoteIndexFirst) + "'" + filteredString.Substring(doubleQuoteIndexFirst + 1);
                // replace the last quote with a single quote
                filteredString = filteredString.Substring(0, doubleQuoteIndexLast) + "'" + filteredString.Substring(doubleQuoteIndexLast + 1);
                //format any remaining double quotes with two double quotes
                filteredString = Regex.Replace(filteredString, @"[""]", @"""""");
            }
            else
            {
                //format any remaining double quotes with two double quotes
                filteredString = Regex.Replace(filteredString, @"[""]", @"""""");
            }

            // if there is a double quote still remaining after the previous steps
            // replace it and the last doubled quote that follows it
            // with single quotes so they can be interpreted by the database
            if (doubleQuoteCount % 2 != 0)
            {
                // find the position of the first and last doubled quotes
                int doubleQuoteIndexFirst = filteredString.IndexOf(@"""""");
                // The last pair is replaced first so the first pair's index is not shifted by the
                // shorter string.
                int doubleQuoteIndexLast = filteredString.LastIndexOf(@"""""");
                // Both indexes equal each other when only one doubled quote exists; that lone
                // quote is left doubled.
                if (doubleQuoteIndexFirst >= 0 && doubleQuoteIndexFirst != doubleQuoteIndexLast)
                {
                    // replace the last doubled quote with a single quote
                    filteredString = filteredString.Substring(0, doubleQuoteIndexLast) + "'" + filteredString.Substring(doubleQuoteIndexLast + 2);
                    // replace the first doubled quote with a single quote
                    filteredString = filteredString.Substring(0, doubleQuoteIndexFirst) + "'" + filteredString.Substring(doubleQuoteIndexFirst + 2);
                }
            }

            //return the filtered string
            return filteredString;
        }

        /// <summary>
        /// Filters the search criteria for a text search, quoting punctuation and
        /// reserved words and grouping multiple tokens where needed
        /// </summary>
        /// <param name="searchString">String to filter</param>
        /// <param name="isPhraseSearch">Was the search string a phrase?</param>
        /// <returns>the filtered search string</returns>
        internal static string FilterTextSearchWithOperator(string searchString, bool isPhraseSearch)
        {
            // exit gracefully if the search string is empty
            if (string.IsNullOrEmpty(searchString))
            {
                // Null and empty input give an empty string rather than null.
                return "";
            }

            //indicates that searchString is a phrase
            bool isPhrase = false;

            //indicates that searchString is punctuation separated.  punctuation indicates multiple tokens that should be quoted
            bool quoteTokens = false;

            // trim any leading or trailing spaces
            searchString = searchString.Trim();

            // count the number of quotes in the string
            int doubleQuoteCount = searchString.Split('"').Length - 1;

            // determine if the entire string is surrounded by quotes, which would indicate that the user is looking for phrase
            bool isFullyQuoted = (searchString.Length >= 2) && (doubleQuoteCount == 2 || doubleQuoteCount % 2 == 1) && searchString[0] == '"' && searchString[searchString.Length - 1] == '"';

            // determine if the number of quotes in the string is divisible by two.
            // if so, but the whole string is not surrounded in quotes, the quotes
            // are left as they are
            bool canFormatQuote = (!isFullyQuoted && doubleQuoteCount >= 2) && (doubleQuoteCount % 2 == 0);

            //format any single quotes with two single quotes
            searchString = Regex.Replace(searchString, "'", "''");

            if (isFullyQuoted)
            {
                //trim the surrounding quotes and any extra whitespaces
                searchString = searchString.Substring(1, searchString.Length - 2);
                // The inner text is trimmed again so "\" a b \"" searches for the phrase "a b".
                searchString = searchString.Trim();
                //format double quotes with two double quotes
                searchString = Regex.Replace(searchString, @"[""]", @"""""");
                isPhrase = true;
            }
            else if (canFormatQuote)
            {
                // Balanced inner quotes are left untouched and no punctuation or reserved-word
                // quoting is applied.
                isPhrase = false;
            }
            else
            {
                // format double quotes with two double quotes
                searchString = Regex.Replace(searchString, @"[""]", @"""""");
                //surround punctuation with double quotes
                searchString = QuotePunctuation(searchString);
                // isPhrase is always false on this branch; grouping parentheses are added only
                // when the text has white space and the phrase search setting is off.
                if (!isPhrase && HasWhiteSpace(searchString) && !isPhraseSearch /* settings option */)
                {
                    //add explicit grouping parenthesis
                    quoteTokens = true;
                }
            }

            // if there is a double quote still remaining after the previous steps
            // turn it and the last doubled quote that follows it
            // back into single double quotes so they can be interpreted by the database
            if (doubleQuoteCount % 2 != 0)
            {
                // find the position of the first and last doubled quotes
                int doubleQuoteIndexFirst = searchString.IndexOf(@"""""");
                // The last pair is replaced first so the first pair's index is not shifted when
                // two characters become one.
                int doubleQuoteIndexLast = searchString.LastIndexOf(@"""""");
                // When the first and last positions are the same only one doubled quote remains,
                // and it is left doubled.
                if (doubleQuoteIndexFirst >= 0 && doubleQuoteIndexFirst != doubleQuoteIndexLast)
                {
                    // replace the last doubled quote with a single double quote
                    searchString = searchString.Substring(0, doubleQuoteIndexLast) + @"""" + searchString.Substring(doubleQuoteIndexLast + 2);
                    // replace the first doubled quote with a single double quote
                    searchString = searchString.Substring(0, doubleQuoteIndexFirst) + @"""" + searchString.Substring(doubleQuoteIndexFirst + 2);
                }
            }

            // ensure that words the database interprets as a reserved words are always escaped
            // so that they are searched for properly
            if (!isFullyQuoted && !canFormatQuote && !quoteTokens && !isPhrase)
            {
                // Runs only on the plain branch without grouping, so "in" and "not" in grouped or
                // quoted input are not quoted.
                searchString = LfTextReservedWordQuote(searchString);
            }

            //surround the search term with quotes if we determined that we are looking for a phrase
            //add explicit grouping parenthesis if we determine that the string should be quoted
            //because it contains multiple tokens that need to be grouped in order to return correct results
            searchString = string.Format(@"{0}{1}{2}{3}{0}",
                isPhrase ? @"""" : "",
                quoteTokens ? "(" : "",
                searchString,
                quoteTokens ? ")" : "");
            //leading and trailing whitespaces could still be present
            return searchString;
        }
        #endregion
        #endregion
    }
}
