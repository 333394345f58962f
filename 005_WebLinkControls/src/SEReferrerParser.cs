using System;
using System.Collections.Generic;

namespace WebLinkControls
{
    ////////////////////////////////////////////////////////////////////////////
    //
    // SEReferrerParser
    //
    // Class designed to extract the key query words from a search engine's 
    // http referrer URI string.
    //
    public class SEReferrerParser
    {
        //
        // supported search engine referrer types
        //
        private enum SearchEngineReferrerType { GOOGLE = 0, YAHOO = 1, LIVESEARCH = 2, BING = 3, UNKNOWN = 100 };

        /// <summary>
        /// A null referrer gives an empty set rather than throwing, so callers can pass
        /// Request.UrlReferrer directly.
        /// </summary>
        public static HashSet<string> getHighlightPhrases(System.Uri referrerUri)
        {
            if (referrerUri == null) { return new HashSet<string>(); }

            SEReferrerParser.SearchEngineReferrerType seType =
                getReferrerType(referrerUri.Host, referrerUri.LocalPath);

            return getHighlightPhrases(referrerUri.Query, seType);
        }

        public static bool isSearchEngineReferrer(System.Uri referrerUri)
        {
            if (referrerUri == null) { return false; }

            return getReferrerType(referrerUri.Host, referrerUri.LocalPath) !=
                SEReferrerParser.SearchEngineReferrerType.UNKNOWN;
        }

        //
        // Returns the LF search string that will find the phrases of referrerUri's search
        // query within the document with the specified docID. Returns an empty string if
        // referrerUri's highlight phrases is empty
        //
        public static string getLFSearchQuery(System.Uri referrerUri, int docID)
        {
            // Ids below 1 and null referrers both yield an empty string, meaning no highlight
            // search.
            if (docID < 1 || referrerUri == null) { return String.Empty; }

            HashSet<string> phrases = getHighlightPhrases(referrerUri);

            if (phrases.Count == 0) { return String.Empty; }

            // The doubled braces print literal braces, e.g. docID 42 gives "{ LF:id = 42 }".
            string idQ = String.Format("{{ LF:id = {0} }}", docID);

            List<string> searchQuery = new List<string>();

            foreach (string phrase in phrases)
            {
                // quotes would end the quoted phrase and let the referrer alter the search
                searchQuery.Add(String.Format("(\"{0}\")", phrase.Replace("\"", "")));
            }

            // Phrases are joined with |, e.g. {ecm, content management} gives ((\"ecm\") |
            // (\"content management\")), ANDed with the id clause.
            string phraseQuery = String.Format("({0})", String.Join(" | ", searchQuery.ToArray()));

            return String.Format("{0} & {1}", idQ, phraseQuery);
        }

        ////////////////////////////////////////////////////////////////////////////
        //
        // getReferrerType
        // 
        // Returns the search engine referrer type for the given host and localPath
        // parameters.
        //
        private static SEReferrerParser.SearchEngineReferrerType getReferrerType(string host, string localPath)
        {
            SEReferrerParser.SearchEngineReferrerType seType = SEReferrerParser.SearchEngineReferrerType.UNKNOWN;

            // Host and path are lowered so matching ignores case; Contains means subdomains and
            // any host containing the text also match.
            string lHost = host.ToLower();
            string lLocalPath = localPath.ToLower();

            // Google is tested first, so a host containing both google.com and another engine's
            // name is treated as Google.
            if (lHost.Contains("google.com"))
            {
                seType = SEReferrerParser.SearchEngineReferrerType.GOOGLE;
            }
            else if (lHost.Contains("live.com") && lLocalPath.Contains("/results.aspx"))
            {
                seType = SEReferrerParser.SearchEngineReferrerType.LIVESEARCH;
            }
            else if (lHost.Contains("yahoo.com") && lLocalPath.Contains("/search"))
            {
                seType = SEReferrerParser.SearchEngineReferrerType.YAHOO;
            }
            else if (lHost.Contains("bing"))
            {
                seType = SEReferrerParser.SearchEngineReferrerType.BING;
            }

            return seType;
        }

        ////////////////////////////////////////////////////////////////////////////
        //
        // getHighlightPhrases
        // 
        // Returns the key query parameters within the search engine referrer URI,
        // for known search engine query formats.
        //
        private static HashSet<string> getHighlightPhrases(string queryString, SEReferrerParser.SearchEngineReferrerType seType)
        {
            // get all the params into separate pieces
            queryString = System.Uri.UnescapeDataString(queryString.Replace('+', ' '));

            HashSet<string> phraseValues = new HashSet<string>();

            if (seType == SEReferrerParser.SearchEngineReferrerType.UNKNOWN || String.IsNullOrEmpty(queryString))
            {
                return phraseValues;
            }

            //
            // drop any '?' that precedes the param list
            //

            queryString = queryString[0] == '?' ? queryString.Substring(1) : queryString;
            // Empty segments from "&&" or a trailing & are dropped, and a parameter with no = is
            // ignored below.
            string[] allParamAndValues = queryString.Split("&".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            foreach (string paramAndValue in allParamAndValues)
            {
                // Limit 2 keeps any further = signs inside the value.
                string[] componentParts = paramAndValue.Split("=".ToCharArray(), 2);

                if (componentParts.Length == 2)
                {
                    string param = componentParts[0];
                    string paramValues = componentParts[1];

                    switch (seType)
                    {
                        case SEReferrerParser.SearchEngineReferrerType.GOOGLE:
                            //
                            // http://www.google.com/advanced_search?q=ECM+%2B+Content+Management&oq=
                            // http://www.google.com/search?hl=en&q=ECM+%2B+Content+%2B+Management&meta=
                            if (param == "as_q" || param == "as_oq")
                            {
                                addGoogleParams(phraseValues, paramValues);
                            }
                            if (param == "as_epq")
                            {
                                addGoogleParamsExactPhrase(phraseValues, paramValues);
                            }
                            // The checks are not exclusive but the names differ, so at most one
                            // applies per parameter; repeated q parameters all add to the same
                            // set.
                            if (param == "q")
                            {
                                addGoogleParams(phraseValues, paramValues);
                            }
                            break;
                        case SEReferrerParser.SearchEngineReferrerType.LIVESEARCH:
                            // http://www.bing.com/search?q=3+moog+1+spider+%22track+down+time%22+ecm+%2B+%22content+management%22&src=IE-SearchBox&Type=1
                            // http://www.bing.com/images/search?q=3+moog+1+spider+%22track+down+time%22+ecm+%2B+%22content+management%22&FORM=IGRE&qs=n&mkt=en-us
                            if (param == "q")
                            {
                                addLiveParams(phraseValues, paramValues);
                            }
                            break;
                        case SEReferrerParser.SearchEngineReferrerType.YAHOO:
                            //http://search.yahoo.com/search?p=ECM+%2B+Content+Management&ei=UTF-8&fr=moz2&invalidfield=&invalidval=&from=
                            //http://search.yahoo.com/sr?p=1+moog+1+spider+%22track+down+time%22+ecm+%2B+%22content+management%22&x=wrt
                            //http://images.search.yahoo.com/search/images?p=ECM+%2B+Content+Management&ei=UTF-8&fr=moz2&invalidfield=&invalidval=&dir=&f=0&w=0&imgsize=medium&type=all&format=jpeg&filter=1&color=all
                            if (param == "p")
                            {
                                addYahooParams(phraseValues, paramValues);
                            }
                            break;
                        case SEReferrerParser.SearchEngineReferrerType.BING:
                            // http://www.bing.com/search?q=facebook&mkt=en-US&setmkt=en-US&setlang=en-US&qpvt=f&form=QBLH&lang=en-US&pc=MOZI
                            if (param == "q")
                            {
                                addBingParams(phraseValues, paramValues);
                            }
                            break;
                    }
                }
            }

            return phraseValues;
        }

        //////////////////////////////////////////////////////////
        //
        // addGoogleParamsExactPhrase
        //
        // Function designed to add query params used by Google's
        // advanced search interface
        private static void addGoogleParamsExactPhrase(HashSet<string> phraseValues, string queryParam)
        {
            if (String.IsNullOrEmpty(queryParam)) { return; }
            string value = queryParam.Trim();
            if (String.IsNullOrEmpty(value)) { return;  }

            // The exact-phrase value is kept whole after trimming, with no splitting or quote
            // removal.
            phraseValues.Add(value);
        }

        private static void addGoogleParams(HashSet<string> phraseValues, string queryParam)
        {
            // first split on spaces
            string[] parts = queryParam.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            // combine quoted delimted parts of the query into single records without the quotes
            parts = combineGroups(parts, "\"", "\"");

            // remove quotes from around quoted and phrases search
            // these phrases are going to be used to find the item
            parts = dequoteStrings(parts);

            foreach (string part in parts)
            {
                if (String.IsNullOrEmpty(part)) { continue; }
                // Negated terms are excluded because they name words the document should not
                // contain.
                if (part[0] == '-') { continue; }
                // A bare OR is a search operator, not a word, so it is never highlighted.
                if (String.Equals(part, "OR", StringComparison.InvariantCultureIgnoreCase)) { continue; }

                phraseValues.Add(part);
            }
        }  

        //////////////////////////////////////////////////////////
        //
        // addBingParams
        //
        // Function designed to add query params used by Bing's
        // advanced search interface
        //
        private static void addBingParams(HashSet<string> phraseValues, string queryParam)
        {
            //
            // http://www.bing.com/search?q=+ecm+%2B+%22content+management%22&mkt=en-US&setmkt=en-US&setlang=en-US&qpvt=f&form=QBLH&lang=en-US&pc=MOZI
            // http://www.bing.com/search?q=3+moog+1+spider+%22track+down+time%22+ecm+%2B+%22content+management%22&qpvt=f&form=QBLH&lang=en-US&pc=MOZI
            //

            // first split on spaces
            // split the params by spaces
            string[] parts = queryParam.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            // combine quoted delimted parts of the query into single records without the quotes
            parts = combineGroups(parts, "\"", "\"");

            // remove quotes from around quoted and phrases search
            // these phrases are going to be used to find the item
            parts = dequoteStrings(parts);

            foreach (string part in parts)
            {
                if (String.IsNullOrEmpty(part)) { continue; }
                if (part[0] == '-') { continue; }
                if (String.Equals(part, "OR", StringComparison.InvariantCultureIgnoreCase)) { continue; }

                phraseValues.Add(part);
            }
        }

        //////////////////////////////////////////////////////////
        //
        // addYahooParams
        //
        // Function designed to add query params used by Yahoo's
        // advanced search interface
        //
        // Note: This format does not support the basic query format of "One Two" (without quotes)
        //       instead it uses the OR to connect both entries
        //       There is no way currently to differentiate a Yahoo search with "one OR two"
        //       so this routine is not trying to split on OR like the Ask/Google format are doing.
        // 
        //       http://search.yahoo.com/search?p=1+moog+1+spider+%22track+down+time%22+ecm+%2B+%22content+management%22&ei=UTF-8&xargs=0&pstart=1&b=1&fr=sfp
        private static void addYahooParams(HashSet<string> phraseValues, string queryParam)
        {
            // first split on spaces
            // split the params by spaces
            string[] parts = queryParam.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            // combine quoted delimted parts of the query into single records without the quotes
            parts = combineGroups(parts, "\"", "\"");

            // remove quote from around quoted and phrases search
            // these phrases are going to be used to find the item
            parts = dequoteStrings(parts);

            foreach (string part in parts)
            {
                if (String.IsNullOrEmpty(part)) { continue; }
                if (part[0] == '-') { continue; }
                if (String.Equals(part, "OR", StringComparison.InvariantCultureIgnoreCase)) { continue; }

                phraseValues.Add(part);
            }
        }

        //////////////////////////////////////////////////////////
        //
        // addLiveparams
        //
        // Function designed to add query params used by live.com's
        // advanced search interface
        //
        // Note: Returns the same double quoting around a phrase search so we have to handle that as well.
        //       Combines inappropriately when negated '-' items are followed by a '"'.
        //
        private static void addLiveParams(HashSet<string> phraseValues, string queryParam)
        {
            // split the params by spaces
            string[] parts = queryParam.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

            // combine quoted delimted parts of the query into single records without the quotes
            parts = combineGroups(parts, "\"", "\"");

            // find parenthesized search terms and combine them
            parts = combineGroups(parts, "(", ")");

            // find negated parenthesized search terms and combine them
            parts = combineGroups(parts, "-(", ")");

            // split parts with OR into their parts, Live.com format seems to like to combine them
            // for example, w2s OR public service OR administrative OR temp w2
            // was transformed into the following string for its 'q' parameter
            // q = w2s OR public service OR administrative OR temp w2
            parts = splitOrs(parts);

            // now pull out appropriate values
            foreach (string part in parts)
            {
                if (String.IsNullOrEmpty(part)) { continue; }
                if (part[0] == '-') { continue; }
                if (String.Equals(part, "OR", StringComparison.InvariantCultureIgnoreCase)) { continue; }

                phraseValues.Add(part);
            }
        }

        // Splits OR delimited strings into an array of delimited items
        private static string[] splitOrs(string[] parts)
        {
            List<string> allParts = new List<string>();

            foreach (string part in parts)
            {
                // Only parts built by combineGroups can contain spaces, so this only splits
                // grouped text such as a parenthesized OR list.
                if (part.IndexOf(" OR ") == -1)
                {
                    allParts.Add(part);
                }
                else
                {
                    string[] delims = { " OR " };
                    string[] splitParts = part.Split(delims, StringSplitOptions.RemoveEmptyEntries);

                    foreach (string splitPart in splitParts)
                    {
                        // Pieces are trimmed but keep any quote characters; e.g. "a OR b" becomes
                        // "a" and "b".
                        allParts.Add(splitPart.Trim());
                    }
                }
            }

            return allParts.ToArray();
        }

        // Updates each string in the parts array so that all quote characters around quoted strings are 
        // removed.  The quoted string parameter is used to combine exact phrase portions of the query
        // so they are not filtered by the high-lighter.
        private static string[] dequoteStrings(string[] parts)
        {
            for (int ii = 0; ii < parts.Length; ii++)
            {
                string part = parts[ii];

                // The array is changed in place and returned. A lone quote character has first and
                // last char equal and becomes an empty string, later skipped.
                if (!String.IsNullOrEmpty(part) && part[0] == '\"' && part[part.Length - 1] == '\"')
                {
                    parts[ii] = part.Substring(1, part.Length - 2);
                }
            }
            return parts;
        }

        //
        // Combines all the parts from after a left quote to before a right quote, into a single
        // array entry of the leftSep and rightSep as the outer string.
        // For example,
        // "(\"full text\" 2008)" is being transformed to 
        //      "(full text 2008)"
        // combineGroups(parts, "(", ")")
        //
        // or "-(\"full text\" 2008)"
        //
        // combineGroups(parts, "-(", ")")
        //
        private static string[] combineGroups(string[] parts, string leftSep, string rightSep)
        {
            List<string> combinedParts = new List<string>();

            bool inQuote = false;
            string tempCombinedPart = string.Empty;

            foreach (string part in parts)
            {
                if (!inQuote)
                {
                    // if no quote etc., add it
                    if (!part.StartsWith(leftSep) && !part.EndsWith(rightSep))
                    {
                        combinedParts.Add(part);
                    }
                    else if (part.StartsWith(leftSep) && !(part.EndsWith(rightSep) && part.Length >= leftSep.Length + rightSep.Length))
                    {
                        // Because a one-word group takes this branch only when it lacks the
                        // closing separator, groups span at least two parts.
                        tempCombinedPart = part.Substring(leftSep.Length);
                        inQuote = true;
                    }
                    else
                    {
                        // for end quote but not starting quote, or a complete one-part group, add it as it is
                        combinedParts.Add(part);
                    }
                }
                else
                {
                    // if this ends the string, combine it
                    if (!part.EndsWith(rightSep))
                    {
                        tempCombinedPart = tempCombinedPart + " " + part;
                    }
                    else
                    {
                        tempCombinedPart = tempCombinedPart + " " + part.Substring(0, part.Length - rightSep.Length);

                        // Trim removes the leading space added by the first concatenation, e.g.
                        // ["\"track", "down", "time\""] gives "track down time".
                        string fixedPart = tempCombinedPart.Trim();

                        // if it's a negated statement
                        if (leftSep.StartsWith("-"))
                        {
                            // The minus is put back so the caller's '-' check still skips the
                            // negated group.
                            fixedPart = "-" + fixedPart;
                        }

                        combinedParts.Add(fixedPart);
                        inQuote = false;
                        tempCombinedPart = string.Empty;                    
                    }
                }
            }

            return combinedParts.ToArray();
        }
    }
}
