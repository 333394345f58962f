using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Web;
using System.Web.Hosting;
using System.Windows;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;
using WebLinkControls.HttpHandlers;
using WLConfigUtility;
using System.Net;
using WebLinkCommon;

namespace WebLinkControls
{
    class SharedService : BaseIHttpHandlerClass
    {
        readonly Internationalizer strings = new Internationalizer();

        public SharedService()
        {
            // Strings load once per handler instance, so GetString works inside every web method.
            strings.LoadStrings();
        }

        // For backwards compatibility with Id's (installer expects GetVirtualDirectoryNames to return vdir Ids)
        [WLWebMethod]
        public string[] GetVirtualDirectoryNames2()
        {
            // Returns names in the place where Ids used to be expected.
            return GetVirtualDirectoryNamesHelper2();
        }

        /// <summary>
        /// Use this function to get the watermark options for the selected repository
        /// </summary>
        /// <param name="repoName"></param>
        /// <returns></returns>
        [WLWebMethod]
        public string[] GetWatermarkOptions(string repoName)
        {
            List<string> resultList = new List<string>();
            WLConnection conn = GetConnection(repoName);
            // Servers lacking the Watermark feature yield an empty array rather than an error.
            if (conn.Session.Repository.GetServer().Features.Contains("Watermark"))
            {
                WatermarkCollection watermarks = conn.Session.GetWatermarks();
                foreach (string watermark in watermarks)
                {
                    resultList.Add(watermark);
                }
            }
            return resultList.ToArray();
        }
        /// <summary>
        /// Use this function to determine if there is an SMTP server configured that allows the app to send email messages.
        /// </summary>
        /// <param name="vdirName"></param>
        /// <param name="repoName"></param>
        /// <returns></returns>
        [WLWebMethod]
        public bool EmailConfigured(string vdirName, string repoName)
        {
            bool result = false;

            try
            {
                WLVirtualDirectory vdir = null;
                // Any failure here, including a missing virtual directory, is caught below and
                // reported as email not configured.
                IConfigurationData config = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName));
                config.TryGetWLVirtualDirectory(vdirName, out vdir);
                // Email counts as set up only when it is enabled and an SMTP server name is
                // present.
                result = vdir.EnableEmail && !string.IsNullOrEmpty(vdir.SMTPServer);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Debug);
            }

            return result;
        }

        /// <summary>
        /// The meat of this method is determining if Weblink should prompt users with the 
        /// audit reason selection dialog. In order for that dialog to trigger these scenarios need to be true:
        /// 1) The user has the appropriate rights (this method uses the values from the RepositoryRights attribute 
        /// for the web method this is called from)
        /// 2) The repository has the auditing class needed for the method
        /// 3) Audit reasons exist for the requested event type
        /// </summary>
        /// <param name="conn"></param>
        /// <param name="right"></param>
        /// <param name="eventType"></param>
        /// <returns></returns>
        private bool NeedsAuditReasonSelection(WLConnection conn, FeatureRights right, AuditEventType eventType)
        {
            Session sess = conn.Session;
            // The user needs every right in the requested set and the session must audit
            // successful reason selections.
            bool needsAuditClass = sess.HasAllFeatureRights(right) && sess.SuccessAuditMask.HasFlag(AuditClasses.AuditReasonSelection);
            // The reason lookup runs even when the rights check has already failed.
            bool reasonsExist = conn.GetAuditReasons(eventType).Count > 0;
            // Both conditions must hold; with no reasons defined the dialog is skipped even for
            // users who have the rights.
            bool result = needsAuditClass && reasonsExist;
            return result;
        }

        /// <summary>
        /// Helper method to make it easier for clients to know if they need to prompt users for an audit reason. (Typically in 
        /// an advanced mode you can be a bit more lax, but in simple mode the user is required to have rights but it's nice
        /// to show a message about it how it's not allowed.)
        /// </summary>
        /// <param name="repoName"></param>
        /// <param name="feature"></param>
        /// <returns></returns>
        [WLWebMethod]
        public WLAuditReason[] GetPrintAuditReasons(string repoName, string feature)
        {
            // Printing is checked against the export right; the feature argument does not change
            // this.
            FeatureRights right = FeatureRights.ExportDocument;
            AuditEventType eventType = AuditEventType.PrintedDocuments;

            List<WLAuditReason> results = new List<WLAuditReason>();
            WLConnection conn = null;

            conn = GetConnection(repoName);
            // Returns an empty array when no prompt is needed, so clients decide by length alone.
            if (NeedsAuditReasonSelection(conn, right, eventType))
            {
                var collection = conn.GetAuditReasons(AuditEventType.PrintedDocuments);
                foreach (var x in collection)
                {
                    WLAuditReason wlar = new WLAuditReason();
                    wlar.id = x.Id;
                    wlar.name = x.ReasonText;
                    results.Add(wlar);
                }
            }

            return results.ToArray();
        }

        [WLWebMethod]
        public WelcomePageInfo GetWelcomePageInfo(string repoName)
        {
            WelcomePageInfo wpInfo = new WelcomePageInfo();
            
            WLVirtualDirectory vdir;
            string accountId = WLConnectionManager.GetAccountId(repoName);
            IConfigurationData config = WLConfigHelper.GetConfiguration(accountId);
            config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
            // The stored custom title is HTML-decoded before it is sent; the custom welcome text
            // on the next line goes out as stored.
            wpInfo.title = !String.IsNullOrEmpty(vdir.CustomTitle) ? WebUtility.HtmlDecode(vdir.CustomTitle) : strings.GetString("DEFAULT_WELCOME_TITLE");
            wpInfo.text = !String.IsNullOrEmpty(vdir.CustomWelcomeText) ? vdir.CustomWelcomeText : strings.GetString("DEFAULT_WELCOME_TEXT");
            wpInfo.hideSearchBox = vdir.HideWelcomeSearch;
            // Tags the virtual directory with this repository's account before its bookmark
            // settings are read.
            vdir.AccountId = accountId;
            string repository = repoName;
            

            BookmarkConfiguration bConfig = vdir.BookmarkConfiguration;
            RepositoryBookmarks bms = bConfig.GetRepositoryBookmarks(repository);
            // Array sized to the bookmark count; zero bookmarks yields an empty array, not null.
            wpInfo.bookmarks = new BookmarkInfo[bms.Count];
            for (int i = 0; i < bms.Count; i++)
            {
                WLBookmark bm = bms[i];
                wpInfo.bookmarks[i] = new BookmarkInfo()
                {
                    bookmarkType = bm.BookmarkType.ToString(),
                    link = bm.Link,
                    display = bm.DisplayText,
                    text = bm.Text
                };
            }
            wpInfo.searchOptions = SearchService.GetGeneralSearchOptionsHelper(repoName);
            wpInfo.displaySearchResultsGrid = vdir.EnableWelcomeGridView;
            return wpInfo;
        }

        [WLWebMethod]
        public SearchSettings GetSearchSettings(string repoName)
        {
            SearchSettings settings = new SearchSettings();
            WLVirtualDirectory vdir;
            IConfigurationData config = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName));
            config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
            settings.displaySearchResultsGrid = vdir != null && vdir.EnableSearchGridView;
            return settings;
        }

        /// <summary>
        /// Gets the WL Config for the vdir.
        /// </summary>
        /// <returns></returns>
        [WLWebMethod]
        public Dictionary<string, Boolean> ShowLinks(string repoName)
        {
            // Any failure returns null rather than throwing, so clients must handle a missing
            // dictionary.
            try
            {
                Dictionary<string, bool> resultsDict = new Dictionary<string, bool>();
                WLVirtualDirectory vdir;
                IConfigurationData config = WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(repoName));
                config.TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vdir);
                resultsDict.Add("ShowBrowseLink", vdir.ShowBrowseLink);
                resultsDict.Add("ShowHomeLink", vdir.ShowHomeLink);
                // The key name differs from the vdir property it reports, ShowPreferencesLink.
                resultsDict.Add("ShowMyWeblink", vdir.ShowPreferencesLink);
                resultsDict.Add("ShowSearchLink", vdir.ShowSearchLink);
                return resultsDict;
            }
            catch (Exception)
            {
               return null;
            }
        }

        [WLWebMethod]
        public bool SetTimeZoneOffset(string repoName, string timeZoneName, int currentTimeZoneOffset)
        {
            try
            {
                ConnectionLocale newSessionLocale = new ConnectionLocale();
                newSessionLocale.SetTimeZoneInfo(timeZoneName, currentTimeZoneOffset);

                WLConnection conn = GetConnection(repoName);
                // The connection takes the new locale even if saving it to the repository session
                // below fails.
                conn.ConnectionLocale = newSessionLocale;

                SessionLocale sessionLocale = conn.Session.GetSessionLocale();
                // Saves only when the time zone actually changed, avoiding a server round trip on
                // every call.
                if (!String.Equals(sessionLocale.TimeZoneId, newSessionLocale.timeZoneId))
                {
                    // A failed save is logged as a warning and still returns true, since the
                    // connection locale is already set.
                    try
                    {
                        sessionLocale.TimeZoneId = newSessionLocale.timeZoneId;
                        sessionLocale.Save();
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry(e, WLLogLevel.Warning);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Warning);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Always returns exactly one name, the current virtual directory.
        /// </summary>
        protected string[] GetVirtualDirectoryNamesHelper2()
        {
            List<string> results = new List<string>();
            results.Add(WLConfigHelper.GetVirtualDirectoryName());
            return results.ToArray();
        }

        //Helper method so that we can have backwards compatability for how vdirs were created prior to 10.1:
        //"repository & server" vs just simply "repository"
        //This is ok because we never ship with multiple repositories that
        //have the same name so the key should be unique
        public static string CreateKey(WLConnection Conn)
        {
        	// Key format is "server:repository", for example "srv1:Docs".
        	string fullRepoName = Conn.Session.Repository.ServerName + ":" + Conn.Session.Repository.Name;

            //Note: we still need to replace ampersands, though we no longer support two installs with the same exact name,
            //legacy Silverlight apps expect the ampersand to not be present
            return fullRepoName.Replace("&", "-");
        }
    }
    /// <summary>
    /// Object to holder Audit Events, it has an id and a name
    /// </summary>
    [Serializable]
    public class WLAuditReason
    {
        public int id;
        public string name;

        public WLAuditReason()
        {

        }
    }
    [Serializable]
    public class BookmarkInfo
    {
        public string bookmarkType;
        public string typeKey;
        public string link;
        public string display;
        public string text;

        public BookmarkInfo()
        {
        }
    }
    [Serializable]
    public class SearchSettings
    {
        public bool displaySearchResultsGrid;
        public SearchSettings()
        {
        }
    }
    [Serializable]
    public class WelcomePageInfo
    {
        public string title;
        public string text;
        public bool hideSearchBox;
        public BookmarkInfo[] bookmarks;
        public string searchOptions;
        public bool displaySearchResultsGrid;
        public string logoSrc;
        public string bannerSrc;

        public WelcomePageInfo()
        {
        }
    }
}
