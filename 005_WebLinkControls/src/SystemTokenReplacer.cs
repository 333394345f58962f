using System;
using System.Collections.Generic;
using System.Web;
using System.Text.RegularExpressions;
using System.Text;
using System.Data.SqlClient;

using Obnevio.RepositoryAccess;
using WLConfigUtility;
using Obnevio.WebAccess.WebStorage;

namespace WebLinkControls
{
    public class SystemTokenReplacer
    {
        /// <summary>
        /// Fills system tokens in watermark text in both %(Name) and $Name$ forms, English and
        /// localized; on any failure returns the text unchanged.
        /// </summary>
        public static string ReplaceTokensInGroupWatermark(Session sess, int entryId, string origText, Internationalizer stringTable)
        {
            try
            {
                if (string.IsNullOrEmpty(origText))
                    return origText;
                var retText = string.Copy(origText);

                // list of tokens to replace
                List<TokenSubstitutionPattern> patterns = new List<TokenSubstitutionPattern>();
                var tokenList = new[]{
                    "UserName",
                    "DateTime",
                    "Date",
                    "Time",
                    "%%" // and now for the fun one. If we get a substitution token like %(%%()), then the lack of a pattern match will mean it is not substituted properly.
                }; // end token
                foreach (var token in tokenList)
                {
                    patterns.Add(new TokenSubstitutionPattern(token, stringTable));
                }


                // grab info on the item being currently rendered
                var tokenSubstituter = new TokenSubstituter(sess);
                tokenSubstituter.RegisterSystemTokens();


                var sessionLocale = sess.GetSessionLocale();
                // Stays null if the entry cannot be read, so entry-dependent tokens are left to
                // the server's default handling.
                ITokenSubstitutionContext context = null;
                try
                {
                    var currentEntry = Entry.GetEntryInfo(entryId, sess);
                    context = TokenSubstituter.GetDefaultContext(currentEntry);
                }
                catch (Exception)
                { }

                // The server pass first replaces whatever tokens it supports; the loop then covers
                // those it left unchanged.
                retText = tokenSubstituter.SubstituteTokens(retText, context, sessionLocale);

                // substitute tokens the normal way
                // need to iterate through each token because not all tokens we support are supported by the repo
                // for some reason, SubstituteTokens doesn't throw an exception when the token doesn't exist... weird.
                // for the DateTime token, we have to do it separately because the server may not support it, but we want to support it in the text build dialog.
                foreach (var pattern in patterns)
                {
                    // new-style token
                    try
                    {
                        var tokenTemplateEN = tokenSubstituter.SubstituteTokens(pattern.TokenEN, context, sessionLocale);
                        var tokenRegexEN = new Regex(pattern.PatternEN, RegexOptions.IgnoreCase);
                        retText = tokenRegexEN.Replace(retText, tokenTemplateEN);

                        var tokenTemplateLocalized = tokenSubstituter.SubstituteTokens(pattern.TokenLocalized, context, sessionLocale);
                        var tokenRegexLocalized = new Regex(pattern.PatternLocalized, RegexOptions.IgnoreCase);
                        retText = tokenRegexLocalized.Replace(retText, tokenTemplateLocalized);

                        var oldTokenTemplateEN = tokenSubstituter.SubstituteTokens(pattern.TokenOldEN, context, sessionLocale);
                        var oldTokenRegexEN = new Regex(pattern.PatternOldEN, RegexOptions.IgnoreCase);
                        retText = oldTokenRegexEN.Replace(retText, oldTokenTemplateEN);

                        var oldTokenTemplateLocalized = tokenSubstituter.SubstituteTokens(pattern.TokenOldLocalized, context, sessionLocale);
                        var oldTokenRegexLocalized = new Regex(pattern.PatternOldLocalized, RegexOptions.IgnoreCase);
                        retText = oldTokenRegexLocalized.Replace(retText, oldTokenTemplateLocalized);
                    }
                    catch (Exception EX1)
                    {
                        Logger.WriteLogEntry(EX1, WLLogLevel.DEBUG);
                    }
                }
                return retText;
            }
            catch (Exception EX)
            {
                Logger.WriteLogEntry(EX, WLLogLevel.DEBUG);
                return origText;
            }
        }

    }

    // container class for a token runtime replacement
    internal class TokenSubstitutionPattern
    {
        private string m_tokenEN;
        private string m_tokenLocalized;

        public TokenSubstitutionPattern(string token, Internationalizer stringTable)
        {
            m_tokenEN = token;
            // The localized name comes from the string table key TOKEN_<TOKEN>_TOKENTEXT, such as
            // TOKEN_DATE_TOKENTEXT.
            m_tokenLocalized = stringTable.GetString("TOKEN_" + token.ToUpper() + "_TOKENTEXT");
        }

        public string Token
        {
            get
            {
                return "%(" + m_tokenEN + ")";
            }
        }

        public string TokenEN
        {
            get
            {
                return "%(" + m_tokenEN + ")";
            }
        }

        public string TokenLocalized
        {
            get
            {
                return "%(" + m_tokenLocalized + ")";
            }
        }

        public string TokenOldEN
        {
            get
            {
                return "$" + m_tokenEN + "$";
            }
        }

        public string TokenOldLocalized
        {
            get
            {
                return "$" + m_tokenLocalized + "$";
            }
        }

        public string PatternEN
        {
            get
            {
                // The lookbehind skips a token preceded by another %, so "%%(Date)" is not
                // replaced.
                return @"(?<!%)%\(" + m_tokenEN + @"\)";
            }
        }

        public string PatternLocalized
        {
            get
            {
                return @"(?<!%)%\(" + m_tokenLocalized + @"\)";
            }
        }

        public string PatternOldEN
        {
            get
            {
                // Inside the lookbehind, $ is an anchor rather than a literal dollar sign.
                return @"(?<!$)\$" + m_tokenEN + @"\$";
            }
        }

        public string PatternOldLocalized
        {
            get
            {
                return @"(?<!$)\$" + m_tokenLocalized + @"\$";
            }
        }
    }

}
