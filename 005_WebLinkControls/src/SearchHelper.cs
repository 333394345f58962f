/*
 * Builds Search objects for a repository session. It sets the command when one is given and takes
 * stemming from the user's EnableStemming attribute. When the current virtual directory's
 * configuration is found, shortcut resolution and fuzzy matching also come from it. Without that
 * configuration, Search keeps its own defaults for both.
 */
using System;
using System.Web;
using Obnevio.RepositoryAccess;
using WLConfigUtility;
using WebLinkControls;

namespace WebLinkControls
{
    public class SearchHelper
    {
        /// <summary>
        /// Maps the directory's fuzzy type text, compared case-insensitively, to a FuzzyType.
        /// Percentage stores the parameter in FuzzyPercent and Letters stores it in FuzzyLetterNum.
        /// Any other text gives Ranked, with the parameter still kept in FuzzyLetterNum.
        /// </summary>
        private class FuzzySearchSettings
        {
            public readonly FuzzyType Fuzzy;
            public readonly int FuzzyLetterNum;
            public readonly int FuzzyPercent;
            public static readonly string PERCENTAGE_STRING = "Percentage";
            public static readonly string LETTERS_STRING = "Letters";

            public FuzzySearchSettings(WLVirtualDirectory vdir)
            {
                if (String.Equals(vdir.SearchFuzzyType, PERCENTAGE_STRING, StringComparison.InvariantCultureIgnoreCase))
                {
                    Fuzzy = FuzzyType.FuzzyPercent;
                    FuzzyLetterNum = 0;
                    FuzzyPercent = vdir.SearchFuzzyParam;
                }
                else if (String.Equals(vdir.SearchFuzzyType, LETTERS_STRING, StringComparison.InvariantCultureIgnoreCase))
                {
                    Fuzzy = FuzzyType.FuzzyLetters;
                    FuzzyLetterNum = vdir.SearchFuzzyParam;
                    FuzzyPercent = 0;
                }
                else
                {
                    Fuzzy = FuzzyType.Ranked;
                    FuzzyLetterNum = vdir.SearchFuzzyParam;
                    FuzzyPercent = 0;
                }
            }
        }

        #region Search Creation
        public static Search CreateSearchObject(Session sess, string command)
        {
            Search res;
            if (string.IsNullOrEmpty(command))
            {
                res = new Search(sess);
            }
            else
            {
                res = new Search(sess, command);
                // cloud is case-sensitive about the Command containing NOCASE
                res.Command = command;
            }

            // The connection is used only to read the user's stemming attribute below.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, WLConfigHelper.GetVirtualDirectoryName(), sess.Repository.Name);

            WLVirtualDirectory vdir;

            // When TryGetWLVirtualDirectory does not find the directory, the Search keeps its
            // default shortcut and fuzzy settings.
            bool vdirFound = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(sess.Repository.Name))
                .TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);

            if (vdirFound)
            {
                res.WillIncludeShortcuts = vdir.ResolveShortcuts;
            }
            // Read before the directory check, so stemming is applied even when no directory
            // configuration exists.
            string stemSetting = UserSettings.GetUserSettings(conn).GetUserAttribute("[Settings]EnableStemming", false);
            res.IsStemmingEnabled = UserSettings.GetBooleanValue(stemSetting, false);
            if (!vdirFound)
            {
                return res;
            }
            FuzzySearchSettings settings = new FuzzySearchSettings(vdir);
            res.FuzzyType = settings.Fuzzy;
            // Only the letters and percent types set FuzzyFactor, so for Ranked the stored
            // parameter is not applied. For example, type "letters" with parameter 2 gives
            // FuzzyLetters and a factor of 2.
            if (res.FuzzyType == FuzzyType.FuzzyLetters)
            {
                res.FuzzyFactor = settings.FuzzyLetterNum;
            }
            else if (res.FuzzyType == FuzzyType.FuzzyPercent)
            {
                res.FuzzyFactor = settings.FuzzyPercent;
            }

            return res;
        }

        public static Search CreateSearchObject(Session sess)
        {
            // An empty command takes the branch that calls the Search constructor without a
            // command.
            return CreateSearchObject(sess, "");
        }

        #endregion
    }
}
