/*
 * String helpers for escaping text into JavaScript, XML-decoded and bidirectional contexts, for
 * parsing booleans, Hijri dates and database ids, and for building Content-Disposition values.
 * Each method stands alone and shares no state with the others.
 */
using System;
using System.Globalization;
using System.Text;
using System.Web;
using System.Web.UI;

namespace Util
{
    public static class StringExtensions
    {
        private static CultureInfo enUSCulture = new CultureInfo("en-US");
        private static CultureInfo arCulture = new CultureInfo("ar-SA");

        public static string JSEscape( this string s )
        { 
            StringBuilder sb = new StringBuilder(); 
            foreach(char c in s) 
            { 
                if( char.IsLetterOrDigit( c ) || c == ' ' ) 
                { 
                    sb.Append( c );  
                } 
                else 
                { 
                    sb.AppendFormat( "\\u{0:x4}", (int)c ); 
                } 
            } 
            return sb.ToString(); 
        }

        public static bool HasSubString(this string s, string other)
        {
            // An empty other string always matches, because IndexOf returns 0 for it.
            return (s.IndexOf(other, StringComparison.InvariantCultureIgnoreCase) != -1);
        }

        public static string UnescapeXML(this string s)
        {
            // &amp; is replaced last, so "&amp;lt;" becomes "&lt;" rather than "<".
            return s.Replace("&lt;", "<")
                .Replace("&gt;", ">")
                .Replace("&quot;", "\"")
                .Replace("&amp;", "&");
        }

        public static bool TryParseHijriDate(this string s, out DateTime dt)
        {
            bool success;
            string[] formats = {"d", "dd/MM/yyyy"};
            // Parsing uses the ar-SA culture, so the text is read in that culture's default
            // calendar and either its short-date pattern or dd/MM/yyyy is accepted.
            success = DateTime.TryParseExact(s, formats, arCulture.DateTimeFormat, DateTimeStyles.AllowWhiteSpaces, out dt);
            return success;
        }

        public static string FixNeutralChars(this string inString)
        {
            // Adds a left-to-right mark (U+200E) around parentheses so they keep their direction
            // inside right-to-left text; the HTML variant below writes the same mark as &lrm;.
            return inString.Replace("(", "\u200e(").Replace(")", ")\u200e");
        }

        public static string FixNeutralCharsHTML(this string inString)
        {
            return inString.Replace("(", "&lrm;(").Replace(")", ")&lrm;");
        }

        /// <summary>
        /// This function converts textual boolean values into API boolean values (native to .NET).
        /// </summary>
        public static bool GetBooleanValue(string value, bool defVal)
        {
            if (string.IsNullOrEmpty(value)) return defVal;

            // Only the first character counts: "Yes", "true" and "10" give true, "no" and "0" give
            // false, and "maybe" gives defVal.
            string val = value.Substring(0, 1);
            val = val.ToLower();

            if (val == "y" || val == "t" || val == "1") return true;
            if (val == "n" || val == "f" || val == "0") return false;
            return defVal;
        }

        /// <summary>
        /// This function escapes a string to be used as a CD file name.
        /// </summary>
        /// <returns>The escaped string</returns>
        public static string GetContentDispositionString(this string inString, HttpBrowserCapabilities browser, bool isInline)
        {
            string dispositionType = isInline ? "inline" : "attachment";
            // Writes the name twice: percent-encoded UTF-8 in filename*, and the same escaped text
            // in the plain filename parameter.
            return dispositionType + "; filename*=UTF-8''" + Uri.EscapeDataString(inString) + "; filename=\"" + Uri.EscapeDataString(inString) + "\"";
        }

        public static string GetValidDbid(this string strDbid)
        {
            if (string.IsNullOrEmpty(strDbid))
            {
                return "0";
            }
            // Returns the first comma-separated entry unchanged if it parses as an int, so
            // "12,abc" gives "12" while "abc,12" and "" give "0".
            var dbids = strDbid.Split(',');
            var firstDbid = dbids[0];
            int nDbid;
            if (string.IsNullOrEmpty(firstDbid) || !int.TryParse(firstDbid, out nDbid))
            {
                return "0";
            }
            return firstDbid;
        }
    }
}
