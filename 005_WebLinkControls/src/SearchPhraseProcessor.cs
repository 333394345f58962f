using System.Collections.Generic;
using System.Web.UI;

namespace WebLinkControls
{
    /// <summary>
    /// Turns the words typed into a quick-search box into a search command over the search types that the user's
    /// QuickSearchOptions cookie, else the virtual directory, turns on: document text (D), fields (F), annotations (A)
    /// and entry names (N). Partial matches add the "LT" options, as the custom search's common search does.
    /// </summary>
    public class SearchPhraseProcessor
    {
        private Internationalizer m_strings;

        public SearchPhraseProcessor(Internationalizer strings)
        {
            m_strings = strings;
        }

        public string ProcessPhrase(string phrase, WLConnection conn, Page page, bool allowPartialMatches)
        {
            // No words, no criteria: the search form then asks for some.
            if (string.IsNullOrWhiteSpace(phrase))
                return "";
            Dictionary<string, string> qsOptions = QuickSearchOptions.GetQuickSearchOptions(conn, page);
            string options = "";
            if (IsOn(qsOptions, QuickSearchOptions.TEXT_STRING_KEY))
                options += "D";
            if (IsOn(qsOptions, QuickSearchOptions.FIELD_STRING_KEY))
                options += "F";
            if (IsOn(qsOptions, QuickSearchOptions.ANNOTATIONS_STRING_KEY))
                options += "A";
            if (IsOn(qsOptions, QuickSearchOptions.ENTRY_NAME_STRING_KEY))
                options += "N";
            if (allowPartialMatches)
                options += "LT";
            // Quotes in the phrase are doubled to stay inside the literal.
            return "{LF:Basic ~= \"" + (phrase ?? "").Trim().Replace("\"", "\"\"") + "\", option=\"" + options + "\"}";
        }

        private static bool IsOn(Dictionary<string, string> qsOptions, string key)
        {
            string value;
            return qsOptions.TryGetValue(key, out value) && value == "1";
        }
    }
}
