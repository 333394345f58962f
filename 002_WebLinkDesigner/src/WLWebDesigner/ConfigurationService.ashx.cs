using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Web.Hosting;
using System.Web.SessionState;
using System.Collections;
using System.Net;

using WLConfigUtility;

using WLWebDesigner.HttpHandlers;

using WebLinkDesigner;
using Obnevio.RepositoryAccess;

using WebLinkControls;

using System.Web.Configuration;
using System.Web.Security;
using System.Xml;
using System.Xml.XPath;
using System.Text;
using System.IO;
using System.Web;
using System.DirectoryServices;
using System.Security.Principal;
using Obnevio.WebLink.ConfigurationController;
using System.Threading;
using Microsoft.Web.Administration;
using System.Security;
using Application = Microsoft.Web.Administration.Application;
using Configuration = System.Configuration.Configuration;

namespace WLWebDesigner
{
    /// <summary>
    /// Holds the configuration endpoints; every method tagged WLWebMethod takes primitive arguments
    /// or the nested option classes, while SetSessionTimeout, GetSessionTimeout and the private
    /// helpers support them.
    /// </summary>
    public class ConfigurationService : WLWebDesigner.HttpHandlers.BaseIHttpHandlerClass
    {
        /// <summary>
        /// Result of GetAutoLoginRepoDBIDNames; repoNames and dbids come from two separate helper
        /// calls, and displayNamesMap is built for the same name list.
        /// </summary>
        [Serializable]
        public class RepoDBIDOptions
        {
            public string[]  repoNames;
            public int[] dbids;
            public Dictionary<string, string> displayNamesMap;
        }

        /// <summary>
        /// Result of GetRepoNames: the repository names of a virtual directory plus the display
        /// name map built for them.
        /// </summary>
        [Serializable]
        public class RepoDisplayNames
        {
            public string[] repoNames;
            public Dictionary<string, string> displayNamesMap;
        }

        /// <summary>
        /// Result of GetRepoNamesFromServerName; when the server cannot be reached only errMsg is
        /// set and repoNames stays null.
        /// </summary>
        [Serializable]
        public class RepoNamesFromServer
        {
            public string[] repoNames;
            public string errMsg;
        }

        /// <summary>
        /// One bookmark as exchanged with the client; bookmarkType carries the enum member name as
        /// text and is parsed back with Enum.TryParse on save.
        /// </summary>
        [Serializable]
        public class BookmarkInfo
        {
            public string bookmarkType;
            /// <summary>
            /// Filled only on read by GetBookmarkTypeKey; SaveWelcomeOptions ignores it.
            /// </summary>
            public string typeKey;
            /// <summary>
            /// For search form bookmarks this holds the search form ID, which DeleteSearchForm
            /// compares to find the bookmark to drop.
            /// </summary>
            public string link;
            public string display;
            public string text;
        }

        /// <summary>
        /// Welcome page settings; title and text travel as plain text and are HTML-encoded only
        /// when stored.
        /// </summary>
        [Serializable]
        public class WelcomeOptions
        {
            public string title;
            public string text;
            public bool showSearchBox;
            public BookmarkInfo[] bookmarks;
            /// <summary>
            /// Returned by GetWelcomeOptions but not read by SaveWelcomeOptions, so changes to it
            /// on the client are not saved here.
            /// </summary>
            public SearchFormInfo[] searchForms;
        }

        /// <summary>
        /// Link visibility flags; showWelcome maps to the directory's ShowHomeLink property.
        /// </summary>
        [Serializable]
        public class NavigationOptions
        {
            public bool showWelcome;
            public bool showBrowse;
            public bool showSearch;
            public bool showPreferences;
        }

        /// <summary>
        /// SMTP settings; on read the password is always sent back empty.
        /// </summary>
        [Serializable]
        public class EmailOptions
        {
            public bool enableEmail;
            public string smtpServer;
            public string replyAddress;
            public string providerString;
            public bool smtpSsl;
            public bool requireCredentials;
            public string username;
            public string password;
            public bool enableCaptcha;
            public bool enforceMaxRecipients;

            /// <summary>
            /// Tells SaveEmailOptions whether password holds a newly typed value; false keeps the
            /// stored one.
            /// </summary>
            public bool passwordChanged;
        }

        /// <summary>
        /// Document viewer defaults; showAnnotations is the inverse of the stored
        /// DisableDocViewerAnnDefault flag.
        /// </summary>
        [Serializable]
        public class DocViewerOptions
        {
            public string cursorMode;
            public string zoomLevel;
            public bool showBreadcrumb;
            public bool highlightInetResults;
            public bool showAnnotations;
            public bool enableWatermark;
            public string watermarkText;
        }

        /// <summary>
        /// Search settings; the four enable flags map to letters T, E, F and A in the directory's
        /// quick search type string.
        /// </summary>
        [Serializable]
        public class SearchOptions
        {
            public bool enableTextSearch;
            public bool enableNameSearch;
            public bool enableFieldsSearch;
            public bool enableAnnotationsSearch;
            public bool useFuzzySearch;
            /// <summary>
            /// Holds "LETTERS" or "PERCENTAGE"; only the matching one of fuzzyLetters or
            /// fuzzyPercent is stored when fuzzy search is on.
            /// </summary>
            public string fuzzySearchType;
            public int fuzzyPercent;
            public int fuzzyLetters;
            public int minTemplateFields;
            public bool resolveShortcuts;
            /// <summary>
            /// Read from the global settings, not the virtual directory, and never written back by
            /// SaveSearchOptions.
            /// </summary>
            public int highlightStyle;
            public string searchResultsSortColumn;
            public string searchResultsSortDirection;
            /// <summary>
            /// Read only; true whenever the connection manager is not in cloud mode.
            /// </summary>
            public bool showColumnSettingsPrecedenceString;
        }

        /// <summary>
        /// Search results layout plus the three grid view flags; displayEntries is stored as an XML
        /// file and an XSLT, not in the directory configuration.
        /// </summary>
        [Serializable]
        public class SearchResultsOptions
        {
            public DisplayEntry[] displayEntries;
            public bool welcomeGridView;
            public bool searchGridView;
            public bool customGridView;
        }

        /// <summary>
        /// One repository login entry as edited on the connection page.
        /// </summary>
        [Serializable]
        public class RepoConfig
        {
            public int dbid;
            public string database;
            public string server;
            public string user;
            /// <summary>
            /// Sent empty by GetConnectionOptions; only taken as a new value when passwordChanged
            /// is true.
            /// </summary>
            public string password;
            public bool passwordChanged;
            /// <summary>
            /// Packs two flags: 1 for Windows authentication plus 2 for auto login, so the value
            /// runs from 0 to 3 (3 is Windows authentication with auto login).
            /// </summary>
            public int loginOption;
            /// <summary>
            /// Only matters for loginOption 3; when true the entry still stores a user and
            /// password.
            /// </summary>
            public bool useAnonWindowsUser;
            public string defaultDomain;
            public bool showLatestVersion;
            public string displayName;
            public bool ssl;
            public bool lfds;
        }

        [Serializable]
        public class ConnectionOptions
        {
            public RepoConfig[] repositories;
            public int defaultDbid;
            public int logLevel;
            public bool lfdsEnabled;
            public string lfdsIssuerUrl;
            public bool useSsl;
            public string serverUrl;
            public int sessionTimeout;
        }

        /// <summary>
        /// Outcome of SaveConnectionOptions; warningMsg collects non-fatal connection problems,
        /// errorMessage is set only when saving is refused.
        /// </summary>
        [Serializable]
        public class SaveResults
        {
            public bool success;
            public string[] warningMsg;
            public string errorMessage;
        }

        /// <summary>
        /// Builds the welcome page settings: title, text and search box flag from the directory,
        /// then the repository's bookmarks and search forms, each read in its own try block so one
        /// failing store still leaves the other populated.
        /// </summary>
        [WLWebMethod]
        public WelcomeOptions GetWelcomeOptions(string vdirName, string repoName)
        {
            //get bookmarks
            WelcomeOptions toReturn = new WelcomeOptions();
            
            WLVirtualDirectory wlVDir;
            WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);

            // The title is stored HTML-encoded, so it is decoded here; a null or empty result
            // falls back to the localized default title.
            toReturn.title = WebUtility.HtmlDecode(wlVDir.CustomTitle);
            if (string.IsNullOrEmpty(toReturn.title))
            {
                toReturn.title = Obnevio.WebLink.Resources.StringTable.GetString("DEFAULT_WELCOME_TITLE");
            }
            toReturn.text = WebUtility.HtmlDecode(wlVDir.CustomWelcomeText);
            if (string.IsNullOrEmpty(toReturn.text))
            {
                toReturn.text = Obnevio.WebLink.Resources.StringTable.GetString("DEFAULT_WELCOME_TEXT");
            }
            // The directory stores the inverse flag, HideWelcomeSearch.
            toReturn.showSearchBox = !wlVDir.HideWelcomeSearch;
            
            try
            {
                // AccountId is assigned before BookmarkConfiguration is read, as in each method
                // here that touches bookmarks or search forms.
                wlVDir.AccountId = GetAccountId();
                WLConfigUtility.RepositoryBookmarks bookmarkConfig = wlVDir.BookmarkConfiguration.GetRepositoryBookmarks(repoName);
                // The array is sized from the bookmark count so index i fills it exactly.
                toReturn.bookmarks = new BookmarkInfo[bookmarkConfig.Count];
                for (var i = 0; i < bookmarkConfig.Count; i++)
                {
                    WLBookmark bookmark = bookmarkConfig[i];

                    toReturn.bookmarks[i] = new BookmarkInfo
                    {
                        bookmarkType = bookmark.BookmarkType.ToString(),
                        typeKey = GetBookmarkTypeKey(bookmark.BookmarkType),
                        link = bookmark.Link,
                        display = bookmark.DisplayText,
                        text = bookmark.Text
                    };
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
                // Any failure yields an empty array, so the client receives an array and never a
                // null bookmarks list.
                toReturn.bookmarks = new BookmarkInfo[0];
            }

            try
            {
                SearchFormListing searchFormConfig = wlVDir.SearchFormListing;
                searchFormConfig.LoadRepositorySearchForms(repoName);
                RepositorySearchForms repoSearchForms = searchFormConfig.GetRepositorySearchForms(repoName);
                ICollection<string> repoSearchIds = repoSearchForms.GetSearchIDs();
                toReturn.searchForms = new SearchFormInfo[repoSearchIds.Count];
                // The IDs come from an ICollection without an indexer, so a separate counter
                // tracks the array slot.
                var formCount = 0;
                foreach (string id in repoSearchIds)
                {
                    WLSearchForm form = repoSearchForms[id];
                    SearchFormInfo formInfo = new SearchFormInfo();
                    formInfo.name = form.SearchName;
                    formInfo.description = form.Description;
                    formInfo.id = form.ID;
                    // A form counts as made by the newer designer whenever it carries a non-empty
                    // Version string.
                    formInfo.usedNewDesigner = !string.IsNullOrEmpty(form.Version);
                    toReturn.searchForms[formCount] = formInfo;
                    formCount++;
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
                // Failure leaves an empty search form array, mirroring the bookmark fallback.
                toReturn.searchForms = new SearchFormInfo[0];
            }
            
            return toReturn;
        }


        /// <summary>
        /// Replaces the repository's bookmarks with the posted ones, then stores the title, text
        /// and search box flag; bookmark failures are logged and do not stop the title and text
        /// from being saved.
        /// </summary>
        [WLWebMethod]
        public string SaveWelcomeOptions(string vdirName, string repoName, WelcomeOptions options, bool preview)
        {
            string errMsg = "";
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
          
            try
            {
                wlVDir.AccountId = GetAccountId();
                //remove all old bookmarks
                WLConfigUtility.BookmarkConfiguration bookmarkConfig = wlVDir.BookmarkConfiguration;
                RepositoryBookmarks repoBookmarks = bookmarkConfig.GetRepositoryBookmarks(repoName);
                // Removing at index 0 until the count is zero clears the list without index
                // shifting problems, whatever its length.
                while (repoBookmarks.Count > 0)
                {
                    repoBookmarks.RemoveBookmark(0);
                }

                //add the new repoBookmarks
                for (var i = 0; i < options.bookmarks.Length; i++)
                {
                    BookmarkInfo bookmarkInfo = options.bookmarks[i];
                    WLBookmark.BOOKMARK_TYPE bookmarkType;
                    // Bookmarks whose type text does not parse as a member name are skipped
                    // silently; for example "DOCUMENT" is kept while an empty string is dropped.
                    if (Enum.TryParse<WLBookmark.BOOKMARK_TYPE>(bookmarkInfo.bookmarkType, out bookmarkType))
                    {
                        var newBookmark = new WLBookmark(bookmarkType, bookmarkInfo.link, bookmarkInfo.text);
                        // The display text is set only when given, so otherwise the WLBookmark
                        // constructor's own value stays.
                        if (!string.IsNullOrEmpty(bookmarkInfo.display))
                        {
                            newBookmark.DisplayText = bookmarkInfo.display;
                        }
                        repoBookmarks.AddBookmark(newBookmark);
                    }
                }

                // Bookmarks are persisted through their own save call, separate from config.Save
                // below.
                wlVDir.SaveBookmarkConfiguration(bookmarkConfig);
            }
            catch (Exception ex)
            {
                // Logged only; execution falls through so the title and text are still written.
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }
            

            //save the title and text
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            // Encoding here matches the HtmlDecode in GetWelcomeOptions, so text round-trips
            // unchanged through the two methods.
            wlVDir.CustomTitle = WebUtility.HtmlEncode(options.title);
            wlVDir.CustomWelcomeText = WebUtility.HtmlEncode(options.text);
            wlVDir.HideWelcomeSearch = !options.showSearchBox;

            // Any exception from this point propagates to the caller, unlike the bookmark step
            // above.
            config.Save();

            // errMsg is never reassigned, so a normal return always hands back an empty string.
            return errMsg;
        }

        /// <summary>
        /// Deletes a search form and the first bookmark pointing at it; returns false on any
        /// exception and true otherwise.
        /// </summary>
        [WLWebMethod]
        public bool DeleteSearchForm(string vdirName, string repoName, string searchFormId)
        {
            try
            {
                WLVirtualDirectory wlVDir;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);
                wlVDir.AccountId = GetAccountId();

                // The form is deleted first; if bookmark cleanup then fails the form stays deleted
                // while the method reports false.
                wlVDir.SearchFormListing.GetRepositorySearchForms(repoName).DeleteForm(searchFormId);

                //remove the bookmark for this search for as well 
                WLConfigUtility.BookmarkConfiguration bookmarkConfig = wlVDir.BookmarkConfiguration;
                RepositoryBookmarks repoBookmarks = bookmarkConfig.GetRepositoryBookmarks(repoName);
                // -1 marks "no bookmark found"; the loop stops at the first bookmark whose Link
                // equals the form ID, so only one is removed.
                int bookmarkIndex = -1;
                for (var i = 0; i < repoBookmarks.Count; i++)
                {
                    if (repoBookmarks[i].Link == searchFormId)
                    {
                        bookmarkIndex = i;
                        break;
                    }
                }
                if (bookmarkIndex > -1)
                {
                    repoBookmarks.RemoveBookmark(bookmarkIndex);
                    // The bookmark configuration is saved only when a bookmark was actually
                    // removed.
                    wlVDir.SaveBookmarkConfiguration(bookmarkConfig);
                }

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
                // Callers see false for any failure, including a missing search form or bookmark
                // store error.
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the four link visibility flags; if lookup fails they stay at their default of
        /// false.
        /// </summary>
        [WLWebMethod]
        public NavigationOptions GetNavigationOptions(string vdirName)
        {
            //get stuff from IConfigurationData
            NavigationOptions toReturn = new NavigationOptions();
            try
            {
                WLVirtualDirectory wlVDir;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);
                toReturn.showBrowse = wlVDir.ShowBrowseLink;
                toReturn.showSearch = wlVDir.ShowSearchLink;
                toReturn.showWelcome = wlVDir.ShowHomeLink;
                toReturn.showPreferences = wlVDir.ShowPreferencesLink;

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }
            
            return toReturn;
        }

        /// <summary>
        /// Copies the four flags onto the directory and saves; exceptions are not caught, so true
        /// is returned only after a completed save.
        /// </summary>
        [WLWebMethod]
        public bool SaveNavigationOptions(string vdirName, NavigationOptions options)
        {
            //get the config
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            wlVDir.ShowBrowseLink = options.showBrowse;
            wlVDir.ShowSearchLink = options.showSearch;
            wlVDir.ShowHomeLink = options.showWelcome;
            wlVDir.ShowPreferencesLink = options.showPreferences;

            config.Save();

            return true;
        }

        /// <summary>
        /// Copies the viewer settings into a new options object; no exception handling, so lookup
        /// errors reach the caller.
        /// </summary>
        [WLWebMethod]
        public DocViewerOptions GetDocViewerOptions(string vdirName)
        {
            DocViewerOptions toReturn = new DocViewerOptions();
            
            WLVirtualDirectory wlVDir;
            WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);
            toReturn.cursorMode = wlVDir.ImageViewerCursor;
            toReturn.zoomLevel = wlVDir.ImageViewerZoom;
            toReturn.showBreadcrumb = wlVDir.ShowDocViewBreadcrumb;
            toReturn.highlightInetResults = wlVDir.HighlightSearchEngineParameters;
            // Inverted because the stored flag disables annotations while the option enables them.
            toReturn.showAnnotations = !wlVDir.DisableDocViewerAnnDefault;
            toReturn.enableWatermark = wlVDir.EnableWM;
            toReturn.watermarkText = wlVDir.AssignedWatermarkText;

            return toReturn;
        }

        /// <summary>
        /// Writes the session timeout, in minutes, into the sessionState section of the named
        /// virtual directory's web.config.
        /// </summary>
        public void SetSessionTimeout( int timeout, string vdirName )
        {
            try
            {
                // ApplicationVirtualPath is null when the code is not running under ASP.NET
                // hosting, in which case nothing is written.
                if (HostingEnvironment.ApplicationVirtualPath != null)
                {
                    // The configuration path is the directory name under the site root, e.g.
                    // "docs" opens "/docs".
                    string fullPath = "/" + vdirName;
                    Configuration vdirConfig = WebConfigurationManager.OpenWebConfiguration(fullPath);
                    if(null != vdirConfig)
                    {
                        System.Web.Configuration.SessionStateSection sessionSection = vdirConfig.GetSection("system.web/sessionState") as SessionStateSection;
                        if (sessionSection != null)
                        {
                            // The minutes go into the middle TimeSpan argument, so a timeout of 20
                            // becomes 00:20:00.
                            sessionSection.Timeout = new TimeSpan(0, timeout, 0);
                        }
                        // The configuration is saved even when the sessionState section was not
                        // found.
                        vdirConfig.Save();
                    }
                }
            }
            catch (Exception)
            {
                // Do not break execution in case this functon fails. 
            }
        }

        /// <summary>
        /// Reads the session timeout of the named virtual directory's web.config in minutes,
        /// returning 0 when not hosted, when the section is missing or on any error.
        /// </summary>
        public int GetSessionTimeout(string vdirName)
        {
            try
            {
                if (HostingEnvironment.ApplicationVirtualPath != null)
                {
                    string fullPath = "/" + vdirName;
                    Configuration vdirConfig = WebConfigurationManager.OpenWebConfiguration(fullPath);
                    if (null != vdirConfig)
                    {
                        SessionStateSection sessionSection = vdirConfig.GetSection("system.web/sessionState") as SessionStateSection;
                        if (sessionSection != null)
                        {
                            TimeSpan timeout = sessionSection.Timeout;
                            // The cast truncates fractional minutes, e.g. a 90 second timeout
                            // reads back as 1.
                            return (int)timeout.TotalMinutes;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }

            // return '0' in case this function fails.
            return 0;
        }

        /// <summary>
        /// Stores the viewer settings through the directory's Assigned properties and saves;
        /// showAnnotations is inverted back into the disable flag.
        /// </summary>
        [WLWebMethod]
        public bool SaveDocViewerOptions(string vdirName, DocViewerOptions options)
        {
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            wlVDir.AssignedImageViewerCursor = options.cursorMode;
            wlVDir.AssignedImageViewerZoom = options.zoomLevel;
            wlVDir.AssignedShowDocViewBreadcrumb = options.showBreadcrumb;
            wlVDir.AssignedHighlightSearchEngineParameters = options.highlightInetResults;
            wlVDir.AssignedDisableDocViewerAnnDefault = !options.showAnnotations;
            wlVDir.AssignedEnableWatermark = options.enableWatermark;
            wlVDir.AssignedWatermarkText = options.watermarkText;
            config.Save();

            return true;
        }


        /// <summary>
        /// Translates the directory's compact search settings into separate flags and values for
        /// the client.
        /// </summary>
        [WLWebMethod]
        public SearchOptions GetSearchOptions(string vdirName)
        {
            SearchOptions toReturn = new SearchOptions();
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            // Each flag is set when its letter occurs anywhere in the string, so "TFA" enables
            // text, fields and annotations search but not name search.
            toReturn.enableTextSearch = wlVDir.QuickSearchTypes.IndexOf('T') >= 0;
            toReturn.enableNameSearch = wlVDir.QuickSearchTypes.IndexOf('E') >= 0;
            toReturn.enableFieldsSearch = wlVDir.QuickSearchTypes.IndexOf('F') >= 0;
            toReturn.enableAnnotationsSearch = wlVDir.QuickSearchTypes.IndexOf('A') >= 0;

            // "OFF" disables fuzzy search and reports "PERCENTAGE" as the type so the client has a
            // choice preselected.
            toReturn.useFuzzySearch = !wlVDir.SearchFuzzyType.Equals("OFF");
            toReturn.fuzzySearchType = wlVDir.SearchFuzzyType.Equals("OFF") ? "PERCENTAGE" : wlVDir.SearchFuzzyType;
            // The stored parameter feeds only the active mode; the other gets a fixed default,
            // e.g. type "LETTERS" with parameter 2 gives fuzzyLetters 2 and fuzzyPercent 25.
            toReturn.fuzzyLetters = wlVDir.SearchFuzzyType.Equals("LETTERS") ? wlVDir.AssignedSearchFuzzyParam : 1;
            toReturn.fuzzyPercent = wlVDir.SearchFuzzyType.Equals("PERCENTAGE") ? wlVDir.AssignedSearchFuzzyParam : 25;

            toReturn.resolveShortcuts = wlVDir.ResolveShortcuts;

            toReturn.minTemplateFields = wlVDir.MinFieldsInTemplateSearch;
            // Taken from the global settings, so it is the same for every virtual directory.
            toReturn.highlightStyle = config.GlobalSettings.MonochromeDocumentSearchHighlighting;
            
            toReturn.searchResultsSortColumn = wlVDir.SearchResultsSortColumn;
            toReturn.searchResultsSortDirection = wlVDir.SearchResultsSortDirection;
            toReturn.showColumnSettingsPrecedenceString =  !WLConnectionManager.CloudMode;

            return toReturn;
        }

        /// <summary>
        /// Writes the search settings back onto the directory and saves; the repoName argument is
        /// not read.
        /// </summary>
        [WLWebMethod]
        public bool SaveSearchOptions(string vdirName, string repoName, SearchOptions options)
        {
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);

            // Letters are built in the order T, F, E, A, e.g. text and annotations enabled gives
            // "TA", and nothing enabled gives an empty string.
            wlVDir.AssignedQuickSearchTypes = (options.enableTextSearch ? "T" : "")
                + (options.enableFieldsSearch ? "F" : "")
                + (options.enableNameSearch ? "E" : "")
                + (options.enableAnnotationsSearch ? "A" : "");

            // With fuzzy search off the type becomes "OFF" and the stored parameter is left as it
            // was.
            wlVDir.AssignedSearchFuzzyType = options.useFuzzySearch ? options.fuzzySearchType : "OFF";
            if (options.useFuzzySearch)
            {
                // The comparison is case-sensitive; any type other than exactly "LETTERS" stores
                // the percentage value.
                if (options.fuzzySearchType.Equals("LETTERS"))
                {
                    wlVDir.AssignedSearchFuzzyParam = options.fuzzyLetters;
                }
                else
                {
                    wlVDir.AssignedSearchFuzzyParam = options.fuzzyPercent;
                }
            }

            wlVDir.AssignedResolveShortcuts = options.resolveShortcuts;

            wlVDir.AssignedMinFieldsInTemplateSearch = options.minTemplateFields;
            wlVDir.SearchResultsSortColumn = options.searchResultsSortColumn;
            wlVDir.SearchResultsSortDirection = options.searchResultsSortDirection;

            config.Save();

            return true;
        }

        /// <summary>
        /// Returns the search results layout, starting from the default entries so a failed file
        /// read still yields a usable list.
        /// </summary>
        [WLWebMethod]
        public SearchResultsOptions GetSearchResultsOptions(string vdirName)
        {
            // Defaults are assigned before the try block so they remain if anything inside fails.
            var toReturn = new SearchResultsOptions
            {
                displayEntries = GetDefaultDisplayEntries()
            };

            try
            {
                var custHelper = new CustomizationHelper(
                    GetAccountId(),
                    WLConfigHelper.UseWebStorage,
                    vdirName
                );

                var resultsFilePath = custHelper.GetSearchResultsConfigFileLocalPath();

                // The entries read from the customization file replace the defaults once the file
                // path resolves.
                toReturn.displayEntries = DisplayEntryHelper.ReadEntriesFromFile(resultsFilePath);


                WLVirtualDirectory wlVDir;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);
                // If the file read fails, these grid view flags are never reached and stay false.
                toReturn.welcomeGridView = wlVDir.EnableWelcomeGridView;
                toReturn.searchGridView = wlVDir.EnableSearchGridView;
                toReturn.customGridView = wlVDir.EnableCustomSearchGridView;
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }

            return toReturn;
        }

        /// <summary>
        /// Saves the layout as an XML configuration file and a generated XSLT, then stores the grid
        /// view flags; file writes happen before config.Save, so an exception there leaves the
        /// flags unsaved.
        /// </summary>
        [WLWebMethod]
        public bool SaveSearchResultsOptions(string vdirName, SearchResultsOptions options)
        {

            var custHelper = 
                new CustomizationHelper(GetAccountId(), WLConfigHelper.UseWebStorage, vdirName);

            // The XML form of the entries is what GetSearchResultsOptions reads back through
            // DisplayEntryHelper.ReadEntriesFromFile.
            var renderConfigContents = DisplayEntryHelper.GenerateXml(options.displayEntries);
            custHelper.SetSearchResultsConfigFile(renderConfigContents);

            var generator = new SearchResultXSLTGenerator(true);
            // The XSLT is generated from the same entries and references the styles CSS source of
            // this customization location.
            var searchResultsXslt = generator.GenerateXSLT(
                options.displayEntries,
                custHelper.GetWebLinkStylesCssSrc(),
                false
            );
            custHelper.SetSearchResultsFile(searchResultsXslt);


            // The directory configuration is fetched only after both files are written.
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            wlVDir.EnableWelcomeGridView = options.welcomeGridView;
            wlVDir.EnableSearchGridView = options.searchGridView;
            wlVDir.EnableCustomSearchGridView = options.customGridView;
            config.Save();
            return true;
        }

        /// <summary>
        /// Renders a preview of the posted layout, stores it, and returns the preview's source URL;
        /// returns an empty string on failure.
        /// </summary>
        [WLWebMethod]
        public string GetSampleSearchResultsUrl(string vdirName, SearchResultsOptions options)
        {
            string sampleUrl = "";
            try
            {
                var custHelper = new CustomizationHelper(GetAccountId(), WLConfigHelper.UseWebStorage, vdirName);
                var generator = new SearchResultXSLTGenerator(true);
                // The generator receives the customization helper so the preview HTML is built for
                // this virtual directory's location.
                string sampleXml = generator.GenerateHTML(options.displayEntries, custHelper);
                custHelper.SetSearchPreview(sampleXml);

                return custHelper.GetSearchResultsPreviewSrc();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }

            return sampleUrl;
        }


        /// <summary>
        /// Returns the email settings with the password blanked and passwordChanged false, so an
        /// untouched form keeps the stored password on save.
        /// </summary>
        [WLWebMethod]
        public EmailOptions GetEmailOptions(string vdirName)
        {
            var toReturn = new EmailOptions();
            try
            {
                WLVirtualDirectory wlVDir;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out wlVDir);
                toReturn.enableEmail = wlVDir.EnableEmail;
                toReturn.smtpServer = wlVDir.SMTPServer;
                toReturn.replyAddress = wlVDir.ReplyAddress;
                toReturn.providerString = wlVDir.ProviderString;
                toReturn.smtpSsl = wlVDir.SmtpSsl;
                toReturn.requireCredentials = wlVDir.PasswordRequired;
                toReturn.username = wlVDir.Username;
                // The stored password is never returned to the client.
                toReturn.password = "";
                toReturn.passwordChanged = false;
                toReturn.enableCaptcha = wlVDir.EnableCAPTCHA;
                toReturn.enforceMaxRecipients = wlVDir.EnableThrottling;

            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }
            
            return toReturn;
        }

        /// <summary>
        /// Saves the email settings, choosing which password to store before copying the other
        /// fields.
        /// </summary>
        [WLWebMethod]
        public bool SaveEmailOptions(string vdirName, EmailOptions options)
        {
            var config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            var password = "";
            // Three cases: a changed password is encrypted and stored, otherwise an existing
            // stored password is kept, otherwise the password stays empty.
            if (options.passwordChanged)
            {
                password = IConfigurationData.Encrypt(options.password);
            }
            else if (!string.IsNullOrEmpty(wlVDir.AssignedPassword))
            {
                password = wlVDir.AssignedPassword;
            }
            else
            {
                password = "";
            }
            wlVDir.AssignedEnableEmail = options.enableEmail;
            wlVDir.AssignedSMTPServer = options.smtpServer;
            wlVDir.AssignedReplyAddress = options.replyAddress;
            wlVDir.AssignedProviderString = options.providerString;
            wlVDir.AssignedSmtpSsl = options.smtpSsl;
            wlVDir.AssignedPasswordRequired = options.requireCredentials;
            wlVDir.AssignedUsername = options.username;
            wlVDir.AssignedPassword = password;
            wlVDir.AssignedEnableCAPTCHA = options.enableCaptcha;
            wlVDir.AssignedEnableThrottling = options.enforceMaxRecipients;
            
            config.Save();

            return true;
        }

        /// <summary>
        /// Rebuilds the connection page state from the freshly refreshed configuration, including
        /// one RepoConfig per login entry and the session timeout from web.config.
        /// </summary>
        [WLWebMethod]
        public ConnectionOptions GetConnectionOptions(string vdirName)
        {
            var toReturn = new ConnectionOptions();
            try
            {
                string configId = GetAccountId();

                // Refresh reloads the configuration before reading, so values changed elsewhere
                // are seen.
                WLConfigHelper.GetConfiguration(configId).Refresh();
                WLVirtualDirectory wlVDir;
                WLConfigHelper.GetConfiguration(configId).TryGetWLVirtualDirectory(vdirName, out wlVDir);

                List<RepoConfig> aRepos = new List<RepoConfig>();
                foreach (LoginEntry le in wlVDir.LoginEntries)
                {
                    // loginOption packs the flags, e.g. Windows authentication with auto login
                    // gives 1 + 2 = 3, and useAnonWindowsUser is set only in that case when a
                    // username is stored.
                    aRepos.Add(new RepoConfig
                    {

                        database = le.Database,
                        dbid = le.DBID,
                        server = le.Server,
                        user = le.Username,
                        passwordChanged = false,
                        loginOption = (le.UseWindowsAuthentication ? 1 : 0) + (le.AutoLogin ? 2 : 0),
                        useAnonWindowsUser = le.UseWindowsAuthentication && le.AutoLogin && !string.IsNullOrEmpty(le.Username),
                        defaultDomain = le.DefaultDomain,
                        showLatestVersion = le.ShowLatestVersionOnly,
                        displayName = le.DisplayName,
                        ssl = le.UseSSL,
                        lfds = le.UseLFDS
                    });
                }

                toReturn.repositories = aRepos.ToArray();
                toReturn.defaultDbid = wlVDir.DefaultDBID;
                toReturn.logLevel = wlVDir.LogLevel;
                toReturn.lfdsEnabled = wlVDir.LFDSEnabled;
                toReturn.lfdsIssuerUrl = wlVDir.LFDSIssuerURL;
                toReturn.useSsl = wlVDir.UseSSL;

                if (!string.IsNullOrEmpty(wlVDir.ServerURL))
                {
                    toReturn.serverUrl = wlVDir.ServerURL.Substring(wlVDir.ServerURL.IndexOf(':')+3);
                }

                // Returns 0 when the timeout cannot be read.
                toReturn.sessionTimeout = GetSessionTimeout(vdirName);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
            }

            return toReturn;
        }

        /// <summary>
        /// Lists the repository names registered on a server, or an error message when the server
        /// cannot be reached.
        /// </summary>
        [WLWebMethod]
        public RepoNamesFromServer GetRepoNamesFromServerName(string serverName)
        {
            serverName = serverName.Trim();

            var toReturn = new RepoNamesFromServer();

            var retVals = new List<string>();
            try
            {
                RepositoryRegistrationCollection repos = null;
                try
                {
                    // Constructing the server and fetching its repositories share one try block,
                    // so a failure of either produces the same "unable to locate server" message.
                    var server = new Server(serverName);
                    //try to get the repos
                    repos = server.GetRepositories();
                } catch (Exception)
                {
                    // The localized message gets the trimmed server name inserted.
                    string error = string.Format(Obnevio.WebLink.Resources.StringTable.GetString("UNABLE_TO_LOCATE_SERVER"), serverName);
                    toReturn.errMsg = error;
                    return toReturn;
                }
                
                foreach (RepositoryRegistration rep in repos)
                {
                    // Names are deduplicated with a case-sensitive Contains, keeping first
                    // occurrence order.
                    if (!retVals.Contains(rep.Name))
                    {
                        retVals.Add(rep.Name);
                    }
                }

                // Only reached when enumeration succeeds; otherwise repoNames stays null and
                // errMsg stays null.
                toReturn.repoNames = retVals.ToArray();
            }
            catch (Exception)
            {
            }

            return toReturn;
        }

        /// <summary>
        /// Saves the connection page: probes edited servers for warnings, rebuilds the repository
        /// list outside cloud mode, rewrites the server URL and session timeout, saves, and expires
        /// the session cookie.
        /// </summary>
        [WLWebMethod]
        public SaveResults SaveConnectionOptions(string vdirName, ConnectionOptions options, int[] editIndexes)
        {
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            WLVirtualDirectory wlVDir;
            config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
            var saveResult = new SaveResults();
            List<string> warningMsgs = new List<string>();
            // The log level is assigned first and is saved in both cloud and non-cloud mode.
            wlVDir.AssignedLogLevel = options.logLevel;
            RepositoryRegistrationCollection repositories = null;
            int i = 0;
            if (options.repositories.Length > 0)
            {
                // Only the repositories listed in editIndexes are probed; each index points into
                // options.repositories.
                foreach (int index in editIndexes)
                {
                    try
                    {
                        //before we actually save them let's first see if we can connect to them
                        try
                        {
                            // Connecting lists the server's repositories, which are then searched
                            // for the configured database.
                            var server = new Server(options.repositories[index].server.Trim());
                            //try to get the repos
                            repositories = server.GetRepositories();
                        }
                        catch (Exception)
                        {
                            string error = string.Format(Obnevio.WebLink.Resources.StringTable.GetString("UNABLE_TO_LOCATE_SERVER"), options.repositories[index].server);
                            warningMsgs.Add(error);
                            // An unreachable server adds a warning and skips the database check;
                            // the repository is still saved later.
                            continue;
                        }

                        var testReg = new RepositoryRegistration(options.repositories[index].server, options.repositories[index].database);

                        var foundRepo = false;
                        foreach (RepositoryRegistration rep in repositories)
                        {
                            // Database names match ignoring case and surrounding spaces, e.g. "
                            // Records " matches "records".
                            if (rep.Name.ToLower().Trim() == options.repositories[index].database.ToLower().Trim())
                            {
                                foundRepo = true;
                            }
                        }

                        // A missing database only adds a warning; saving continues.
                        if (!foundRepo)
                        {
                            string warning = string.Format(Obnevio.WebLink.Resources.StringTable.GetString("REPOSITORY_NOT_FOUND"), options.repositories[index].database, options.repositories[index].server);
                            warningMsgs.Add(warning);
                        }
                    }
                    catch (Exception)
                    {
                        //might not be connected to the server error for now but we need
                        //to save anyways
                    }

                }
            }
            // in cloud mode it makes no sense to save repository information
            // so do not save it. 
            if (!WLConfigHelper.CloudMode)
            {
                // The old entries are copied before ClearRepositories so stored encrypted
                // passwords can be carried over for unchanged auto login entries and dropped
                // repositories can be found.
                List<LoginEntry> oldAutoLoginEntries = new List<LoginEntry>(wlVDir.LoginEntries);

                // The default DBID is set before the list is rebuilt and checked against the new
                // count afterwards.
                wlVDir.AssignedDefaultDBID = options.defaultDbid;
                wlVDir.ClearRepositories();
                for (i = 0; i < options.repositories.Length; i++)
                {
                    RepoConfig rc = options.repositories[i];
                    rc.displayName = rc.database; // no display name available, use database name

                    // loginOption 2 or 3 means auto login, per the encoding in
                    // GetConnectionOptions.
                    var autoLogin = rc.loginOption >= 2;
                    string password = "";
                    rc.database = rc.database.Trim();
                    rc.server = rc.server.Trim();
                    if (autoLogin)
                    {
                        // Credentials are stored for loginOption 2, and for 3 only when
                        // useAnonWindowsUser is set.
                        if (rc.loginOption != 3 || rc.useAnonWindowsUser) //type 3 are autologin's that aren't anonymous
                        {
                            // A newly typed password is encrypted; otherwise the stored one must
                            // be found among the old entries.
                            if (rc.passwordChanged)
                            {
                                password = IConfigurationData.Encrypt(rc.password);
                            }
                            else
                            {
                                //need to find it in the already existing list if it's not there we need to return an error
                                var found = false;
                                for (var j = 0; j < oldAutoLoginEntries.Count; j++)
                                {
                                    // An old entry matches only on the same trimmed database,
                                    // server, DBID and auto login flag, so changing any of these
                                    // requires the password to be entered again.
                                    if (oldAutoLoginEntries[j].Database.Trim() == rc.database &&
                                        oldAutoLoginEntries[j].AutoLogin == autoLogin &&
                                        oldAutoLoginEntries[j].Server.Trim() == rc.server &&
                                        oldAutoLoginEntries[j].DBID == rc.dbid)
                                    {
                                        password = oldAutoLoginEntries[j].Password;
                                        found = true;
                                        break;
                                    }
                                }

                                // This returns before config.Save, so nothing is persisted.
                                // The repositories already cleared and re-added in memory are
                                // discarded by reloading the shared configuration object.
                                if (!found)
                                {
                                    config.Refresh();
                                    saveResult.success = false;
                                    saveResult.errorMessage = string.Format(Obnevio.WebLink.Resources.StringTable.GetString("ERROR_SAVING_REPO_REENTER_PASSWORD"), rc.database);
                                    return saveResult;
                                }
                            }
                        }
                    }

                    // User and password are passed only when credentials apply, otherwise null;
                    // loginOption % 2 gives the Windows authentication flag, e.g. 3 % 2 = 1.
                    wlVDir.AddRepository(new RepositoryInfo(rc.dbid,
                                                        rc.database,
                                                        rc.server,
                                                        rc.displayName,
                                                        (autoLogin && (rc.loginOption != 3 || rc.useAnonWindowsUser)) ? rc.user : null,
                                                        (autoLogin && (rc.loginOption != 3 || rc.useAnonWindowsUser)) ? password : null,
                                                        (rc.loginOption % 2) == 1,
                                                        rc.defaultDomain,
                                                        autoLogin,
                                                        rc.showLatestVersion,
                                                        rc.ssl,
                                                        rc.lfds));
                }

                //do a cleanup the old repos
                for (var i3 = 0; i3 < oldAutoLoginEntries.Count; i3++)
                {
                    try
                    {
                        // The projection is lazy and rebuilt for each old entry, so Contains
                        // compares upper-cased database names, e.g. old "Records" survives if any
                        // posted repository is named "records".
                        var currentRepoNames = options.repositories.ToList().Select((repoConfig) =>
                        {
                            return repoConfig.database.ToUpper();
                        });
                        var oldRepoName = oldAutoLoginEntries[i3].Database.ToUpper();
                        if (!currentRepoNames.Contains(oldRepoName))
                        {
                            //delete bookmarks and search forms
                            WLConfigUtility.BookmarkConfiguration bookmarkConfig = wlVDir.BookmarkConfiguration;
                            // Bookmarks and search forms are looked up by the upper-cased name of
                            // the dropped repository.
                            RepositoryBookmarks repoBookmarks = bookmarkConfig.GetRepositoryBookmarks(oldRepoName);
                            while (repoBookmarks.Count > 0)
                            {
                                repoBookmarks.RemoveBookmark(0);
                            }
                            wlVDir.SaveBookmarkConfiguration(bookmarkConfig);
                            // Each dropped repository's cleanup runs in its own try block, so one
                            // failure does not stop cleanup of the others.
                            wlVDir.SearchFormListing.GetRepositorySearchForms(oldRepoName).RemoveAll();
                        }
                    }
                    catch (Exception)
                    {

                    }
                }

                // The default is treated as a position in the new list; e.g. with three entries a
                // default of 5 is reset to 0.
                if (wlVDir.AssignedDefaultDBID >= wlVDir.LoginEntries.Count)
                {
                    wlVDir.AssignedDefaultDBID = 0;
                }
            }
            // setting below applicable to both cloud and non-cloud mode. 
            wlVDir.LFDSEnabled = options.lfdsEnabled;
            // These settings and the server URL are written in both cloud and non-cloud mode.
            wlVDir.LFDSIssuerURL = options.lfdsIssuerUrl;
            wlVDir.UseSSL = options.useSsl;
            // A null server URL clears the stored one; otherwise the scheme is normalised to match
            // useSsl.
            if (options.serverUrl != null)
            {
                options.serverUrl = options.serverUrl.Replace("https://", "");
                options.serverUrl = options.serverUrl.Replace("http://", "");
                if (options.serverUrl.Length > 0)
                {
                    if (options.useSsl)
                        wlVDir.ServerURL = "https://" + options.serverUrl;
                    else
                        wlVDir.ServerURL = "http://" + options.serverUrl;
                }
                else
                    wlVDir.ServerURL = "";

                // If the virtual directory name in the server URL differs only in case from the cookie handler path, use the cookie handler path.
                try
                {
                    // settingsFilePath first holds the web.config file path and is then reused for
                    // the cookie handler path, ending empty when none is found.
                    string settingsFilePath = "";
                    if (HostingEnvironment.ApplicationVirtualPath != null)
                    {
                        string fullPath = "/" + vdirName;
                        Configuration vdirConfig = WebConfigurationManager.OpenWebConfiguration(fullPath);
                        if (null != vdirConfig)
                        {
                            settingsFilePath = vdirConfig.FilePath;
                            using (XmlReader xReader = XmlReader.Create(settingsFilePath))
                            {
                                // Reset once the reader is open, so a missing cookieHandler
                                // element or path attribute leaves it empty.
                                settingsFilePath = "";
                                XPathDocument xpathDoc = new XPathDocument(xReader);
                                XPathNavigator xpathNav = xpathDoc.CreateNavigator();
                                xpathNav.MoveToRoot();
                                xpathNav.MoveToFirstChild();
                                // After MoveToFirstChild the navigator sits on the root element,
                                // so the path is taken relative to it.
                                XPathNodeIterator cookieHandler = xpathNav.Select("system.identityModel.services/federationConfiguration/cookieHandler");
                                if (cookieHandler.Count > 0)
                                {
                                    cookieHandler.MoveNext();
                                    XPathNavigator nav = cookieHandler.Current;
                                    if (nav.MoveToAttribute("path", ""))
                                    {
                                        settingsFilePath = nav.Value;
                                    }
                                }
                            }
                        }
                    }
                    // With no cookie handler path the server URL is left as built above.
                    if (!string.IsNullOrEmpty(settingsFilePath))
                    {
                        settingsFilePath = settingsFilePath.Trim(new char[] { '/' });
                        string prevVdirName = "";
                        string[] urlSplitted = wlVDir.ServerURL.Split(new char[] { '/' });
                        if (urlSplitted.Length > 0 && !string.IsNullOrEmpty(urlSplitted[urlSplitted.Length - 1]))
                        {
                            prevVdirName = urlSplitted[urlSplitted.Length - 1];
                        }
                        else if (urlSplitted.Length > 1 && !string.IsNullOrEmpty(urlSplitted[urlSplitted.Length - 2]))
                        {
                            prevVdirName = urlSplitted[urlSplitted.Length - 2];
                        }
                        // Only a difference in letter case triggers the rewrite, e.g. URL segment
                        // "docs" with cookie path "/Docs/" (trimmed to "Docs").
                        if (prevVdirName.Equals(settingsFilePath, StringComparison.InvariantCultureIgnoreCase) &&
                            !prevVdirName.Equals(settingsFilePath, StringComparison.InvariantCulture))
                        {
                            // Replace swaps every occurrence of the old segment text in the URL
                            // for the cookie path spelling.
                            wlVDir.ServerURL = wlVDir.ServerURL.Replace(prevVdirName, settingsFilePath);
                        }
                    }
                }
                catch (Exception)
                {

                }
            }
            else
                wlVDir.ServerURL = "";
            // The session timeout goes into web.config before the main configuration is saved;
            // failures there are swallowed.
            SetSessionTimeout(options.sessionTimeout, vdirName);
            config.Save();
            
            // In cloud mode the result reports success false even though the other settings were
            // saved, and the cookie is left alone.
            if (WLConfigHelper.CloudMode)
            {
                HttpContext.Current.Response.StatusDescription = "You can't configure a repository in Cloud Mode. Logging settings saved successfully.";
                saveResult.success = false;
                saveResult.warningMsg = warningMsgs.ToArray();
                return saveResult;
            }
            //need to blow out the weblink session cookie one more time in case the user changed their configuration
            if (HttpContext.Current.Request.Cookies["WebLinkSession"] != null)
            {
                // A cookie with the same name and an expiry in the past tells the browser to drop
                // the current session cookie.
                HttpCookie sessionCookie = new HttpCookie("WebLinkSession");
                sessionCookie.Expires = DateTime.Now.AddDays(-1d);
                // The secure flag is applied according to the current request before the cookie is
                // added to the response.
                WebLinkCommon.CookieUtil.SetSecure(sessionCookie, HttpContext.Current.Request);
                HttpContext.Current.Response.Cookies.Add(sessionCookie);
            }

            // Warnings do not change success; they are returned alongside it.
            saveResult.success = true;
            saveResult.warningMsg = warningMsgs.ToArray();
            return saveResult;
            
        }

        /// <summary>
        /// Maps a bookmark type to the string table key shown by the client; UNKNOWN and any other
        /// value give an empty key.
        /// </summary>
        private string GetBookmarkTypeKey(WLBookmark.BOOKMARK_TYPE bookmarkType)
        {
            switch (bookmarkType)
            {
                case WLBookmark.BOOKMARK_TYPE.DOCUMENT:
                    return "STR_DOCUMENT"; 
                case WLBookmark.BOOKMARK_TYPE.FOLDER:
                    return "STR_FOLDER";
                case WLBookmark.BOOKMARK_TYPE.SEARCH_FORM:
                    return "STR_SEARCH_FORM"; 
                case WLBookmark.BOOKMARK_TYPE.WEB_LINK:
                    return "STR_EXTERNAL_URL";
                case WLBookmark.BOOKMARK_TYPE.UNKNOWN: 
                default: 
                    return ""; 
            }
        }

        [WLWebMethod]
        public bool GetIsCloudMode()
        {
            return WLConfigHelper.CloudMode;
        }

        [WLWebMethod]
        public string GetWalkMeUrl()
        {
            return WLConfigHelper.WalkMeUrl;
        }

        [WLWebMethod]
        public string GetSegmentAPIKey()
        {
            return WLConfigHelper.SegmentAPIKey;
        }

        /// <summary>
        /// Tracking is reported as enabled only when the setting is on and an API key is
        /// configured.
        /// </summary>
        [WLWebMethod]
        public bool GetEnableActivityTracking()
        {
            var segmentAPIKey = WLConfigHelper.SegmentAPIKey;
            return WLConfigHelper.EnableActivityTracking && !string.IsNullOrEmpty(segmentAPIKey);
        }

        [WLWebMethod]
        public string[] GetVirtualDirectoryNames()
        {
            return GetVirtualDirectoryNamesHelper();
        }

        /// <summary>
        /// Removes the directory from the configuration and saves, then optionally deletes the IIS
        /// virtual directory; a failure in the IIS step returns false while the configuration entry
        /// stays removed.
        /// </summary>
        [WLWebMethod]
        public bool RemoveVirtualDirectory(string vdirName, bool removeIisDir)
        {
            try
            {
                IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
                WLVirtualDirectory wlVDir;
                config.TryGetWLVirtualDirectory(vdirName, out wlVDir);
                config.VirtualDirectories.Remove(wlVDir);
                config.Save();
                if (removeIisDir)
                {
                    // The IIS deletion uses the name and site ID stored on the removed
                    // configuration entry.
                    IISHelperUtility.DeleteVirtualDirectory(wlVDir.Name, wlVDir.SiteID);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.DEBUG);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the repository names of a directory together with the display name map built
        /// from that same list.
        /// </summary>
        [WLWebMethod]
        public RepoDisplayNames GetRepoNames(string vdirName)
        {
            var toReturn = new RepoDisplayNames();
            string[] repoNamesList = GetRepoNamesHelper(vdirName);
            toReturn.displayNamesMap = GetRepoDisplayNamesMapHelper(vdirName, repoNamesList);
            toReturn.repoNames = repoNamesList;

            return toReturn;
        }

        /// <summary>
        /// Combines the auto login repository names, their DBIDs and the display name map for those
        /// names.
        /// </summary>
        [WLWebMethod]
        public RepoDBIDOptions GetAutoLoginRepoDBIDNames(string vdirName)
        {
            var toReturn = new RepoDBIDOptions();
            string[] repoNamesList = GetAutoLoginRepoNamesHelper(vdirName);
            toReturn.repoNames = repoNamesList; 
            toReturn.dbids = GetAutoLoginDBIDNamesHelper(vdirName);
            toReturn.displayNamesMap = GetRepoDisplayNamesMapHelper(vdirName, repoNamesList);

            return toReturn;
        }

        //for creating a VD from the configuration page
        [WLWebMethod]
        public string[] GetMachineVirtualDirectories()
        {
            // Lists IIS applications on this machine as candidate virtual directories; on error
            // the names collected so far are returned.
            var allRet = new List<string>();
            try
            {
                using (ServerManager serverManager = new ServerManager())
                {
                    foreach (var siteObj in serverManager.Sites)
                    {
                        foreach (var appObj in siteObj.Applications)
                        {
                            // Empty paths, the site root "/" and the literal path "Designer" are
                            // skipped.
                            if(!string.IsNullOrEmpty(appObj.Path) && !appObj.Path.Equals(@"Designer") && !appObj.Path.Equals(@"/"))
                            {
                                // The leading slash is removed, so "/docs" is listed as "docs";
                                // the same path under two sites appears twice.
                                allRet.Add(appObj.Path.TrimStart(new char[] { '/' }));
                            }
                        }
                    }
                }
            }
            catch (Exception x)
            {
                Logger.WriteLogEntry(x, WLLogLevel.DEBUG);
            }
            return allRet.ToArray();
        }

        //for creating a VD from the configuration page
        [WLWebMethod]
        public string RegisterVirtualDirectory(string vdirName)
        {
            // Adds a new virtual directory to the configuration under the IIS site that hosts an
            // application of the same name; returns an empty string on success, a localized
            // message for duplicates, or the exception message.
            string errMsg = "";
            try
            {
                IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
                List<WLVirtualDirectory> vdirs = config.VirtualDirectories;

                //check if there already exists a VDir with the input name (ignore case)
                if (vdirs.Exists(
                           delegate(WLVirtualDirectory matchVdir)
                           {
                               // Names compare ignoring case, so "Docs" is rejected when "docs"
                               // already exists.
                               return
                                   matchVdir.Name.Equals(vdirName, StringComparison.InvariantCultureIgnoreCase);
                           }))
                {

                    // The duplicate message comes from a freshly loaded string set rather than the
                    // resource string table used elsewhere.
                    var strLoader = new WebLinkControls.Internationalizer();
                    strLoader.LoadStrings();
                    return strLoader.GetString("STR_DUPLICATE_VDIR_ERROR");
                }

                // -1 means no matching IIS application was found; that value is still passed on to
                // the extension mappings and the new directory.
                var siteId = -1;
                using (ServerManager serverManager = new ServerManager())
                {
                    foreach (var siteObj in serverManager.Sites)
                    {
                        foreach (var appObj in siteObj.Applications)
                        {
                            // The first application whose path matches ignoring case and leading
                            // slashes decides the site ID.
                            if (appObj.Path.TrimStart(new char[] { '/' }).Equals(vdirName, StringComparison.InvariantCultureIgnoreCase))
                            {
                                siteId = Convert.ToInt32(siteObj.Id);
                                break;
                            }
                        }
                        // Breaks the outer loop too, so later sites are not searched once a match
                        // is found.
                        if (siteId > -1)
                        {
                            break;
                        }
                    }
                }

                //make sure extension mappings are in the site node for the new virtual directory created by the user
                IISHelperUtility.AddExtensionMappings(siteId, vdirName);

                //create virtual directory based on the site id of its parent web site
                var wlVDir = new WLVirtualDirectory(config.DefaultSettings, vdirName, siteId);


                // The list is assigned back to the configuration before saving.
                vdirs.Add(wlVDir);
                config.VirtualDirectories = vdirs;
                config.Save();
            }
            catch (Exception x)
            {
                Logger.WriteLogEntry(x, WLLogLevel.DEBUG);
                // An exception with an empty message is reported as "Unknown error".
                return !string.IsNullOrEmpty(x.Message) ? x.Message : "Unknown error";
            }
            return errMsg;
        }

        /// <summary>
        /// Builds the five default search result modules in display order, with thumbnails
        /// minimized.
        /// </summary>
        private DisplayEntry[] GetDefaultDisplayEntries()
        {
            var toReturn = new List<DisplayEntry>();

            //values from the repository registration
            toReturn.Add(DisplayEntryFactory.GetDisplayEntry(ModuleTypeEnum.ENTRY_PROPERTIES, "STR_ENTRY_PROPERTIES"));
            toReturn.Add(DisplayEntryFactory.GetDisplayEntry(ModuleTypeEnum.USER_DEFINED, "STR_USER_PROPERTIES"));
            toReturn.Add(DisplayEntryFactory.GetDisplayEntry(ModuleTypeEnum.CONTEXT_HITS, "STR_CONTEXT_HITS"));
            toReturn.Add(DisplayEntryFactory.GetDisplayEntry(ModuleTypeEnum.THUMBNAILS, "STR_THUMBNAILS"));
            // The last added entry is the thumbnails module, so it alone is switched to minimized
            // display.
            toReturn[toReturn.Count - 1].displayMode = DisplayTypeEnum.SHOW_MINIMIZED;
            toReturn.Add(DisplayEntryFactory.GetDisplayEntry(ModuleTypeEnum.METADATA, "STR_METADATA_DISPLAY"));

            return toReturn.ToArray();
        }
    }
}
