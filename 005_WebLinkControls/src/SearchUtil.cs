using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using Obnevio.RepositoryAccess;
using System.IO;
using System.Xml;
using Web.Util;
using System.Web.SessionState;
using System.Collections;
using System.Text;
using WLConfigUtility;
using System.Security;
using System.IO.Compression;

namespace WebLinkControls
{
    #region [ Public classes ]


    /// <summary>
    /// Static helpers that reach the per-connection OpenSearchCache from page-level objects. Each
    /// call resolves the connection through WLConnectionManager.
    /// </summary>
    public class OpenSearchUtil
    {
        /// <summary>
        /// Return the cached search handles as an IList.
        /// </summary>
        /// <param name="session">From Page.Session</param>
        /// <param name="request">From Page.Request</param>
        /// <returns>A generic list of OpenSearch instances</returns>
        public static IList<OpenSearch> GetOpenSearchCacheAsReadOnlyList(HttpSessionState session, System.Web.HttpRequest request)
        {
            if (session == null)
            {
                throw new NullReferenceException("AddToOpenSearchCache: Session cannot be null.");
            }

            // Any failure, including a failure to get the connection, returns null instead of
            // throwing. Callers must handle a null list as well as an empty one.
            IList<OpenSearch> openSearches = null;
            try
            {
                WLConnection conn = WLConnectionManager.GetConnectionHelper(session, request, true);
                // This passes the connection on to the overload below, which applies the same
                // swallow-and-return-null rule.
                openSearches = OpenSearchUtil.GetOpenSearchCacheAsReadOnlyList(conn);
            }
            catch (Exception)
            {
                /* Ignore conversion exceptions */
                    return null;
            }

            return openSearches;
        }

        /// <summary>
        /// Return the cached search handles as an IList.
        /// </summary>
        /// <param name="conn">The connection holding the search cache</param>
        /// <returns>A generic list of OpenSearch instances</returns>
        public static IList<OpenSearch> GetOpenSearchCacheAsReadOnlyList(WLConnection conn)
        {
            IList<OpenSearch> openSearches = null;
            try
            {
                OpenSearchCache searchCache = conn.OpenSearchCache;
                // AsReadOnly returns a read-only view, not a copy. Later adds and removes on the
                // cache show through it, so do not enumerate it while TrimCache or CleanUp runs.
                openSearches = searchCache.GetAsReadOnlyList();
            }
            catch (Exception)
            {
                /* Ignore conversion exceptions */
                return null;
            }

            return openSearches;
        }

        /// <summary>
        /// Add the specified handle to the cached search handles.
        /// </summary>
        /// <param name="session">From Page.Session</param>
        /// <param name="request">From Page.Request</param>
        /// <param name="handle">A search handle to add.</param>
        /// <param name="searchExpiration">The time in minutes to keep the search open</param>
        public static void AddToOpenSearchCache(HttpSessionState session, System.Web.HttpRequest request,
            Obnevio.RepositoryAccess.Search search, int searchExpiration)
        {
            if (session == null)
            {
                throw new NullReferenceException("AddToOpenSearchCache: Session cannot be null.");
            }

            // The third argument is passed as true, as in the other helpers in this file that
            // fetch the connection for the search cache.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(session, request, true);

            OpenSearchCache searchCache = conn.OpenSearchCache;
            searchCache.AddSearch(search, searchExpiration);
        }
    }


    /// <summary>
    /// A collection of OpenSearch objects
    /// </summary>
    [Serializable]
    public class OpenSearchCache
    {
        /// <summary>
        /// The maximum number of search handles that can remain open.
        /// </summary>
        public const int MAX_OPEN_SEARCH_COUNT = 2;

        /// <summary>
        /// A List of OpenSearchObjects
        /// </summary>
        private List<OpenSearch> m_openSearches;


        /// <summary>
        /// Constructor.
        /// </summary>
        public OpenSearchCache()
        {
            m_openSearches = new List<OpenSearch>();
        }


        /// <summary>
        /// Return the collection as an IList
        /// </summary>
        /// <returns>An IList of open searches</returns>
        public IList<OpenSearch> GetAsReadOnlyList()
        {
            return m_openSearches.AsReadOnly();
        }


        /// <summary>
        /// Add a search handle to the list.
        /// </summary>
        /// <param name="handle">The search handle to add</param>
        /// <param name="searchExpiration">The time in minutes to keep the search open</param>
        public void AddSearch(Obnevio.RepositoryAccess.Search search, int searchExpiration)
        {
            if (search == null)
            {
                throw new Exception("Invalid search handle");
            }

            // A search already in the cache is not added twice. The lookup also refreshes that
            // entry's expiration, so re-adding a known search only extends its life.
            if (RetrieveCachedSearch(search.SearchUuid, searchExpiration) != null)
            {
                return;
            }

            // The expiration is an absolute local time: now plus searchExpiration minutes. For
            // example, 20 minutes added at 10:00 gives 10:20.
            m_openSearches.Add(new OpenSearch(search, DateTime.Now.AddMinutes(searchExpiration)));
            // The new search is passed as the current handle, so this trim never evicts the entry
            // just added, even when the cache is over its limit.
            TrimCache(search.SearchUuid, searchExpiration);
        }


        /// <summary>
        /// Removes the oldest search handle if more than two are open, and also removes all searches that have
        /// expired.
        /// </summary>
        /// <param name="curSearchHandle">Don't trim if this search is the current one being used.</param>
        /// <param name="searchExpiration">The time in minutes to keep the search open</param>
        public void TrimCache(string curSearchHandle, int searchExpiration)
        {
            //expire any open searches that are old enough
            int idx = 0;
            // A single pass does three things. It extends the current search, removes expired
            // entries, and keeps all others.
            while (idx < m_openSearches.Count)
            {
                OpenSearch os = m_openSearches[idx];
                if (os.SearchUuid == curSearchHandle)
                {
                    //if this is the search they're looking at, bump its expire time
                    os.Expiration = DateTime.Now.AddMinutes(searchExpiration);
                    // The current search is never expired here, however old its stored expiration
                    // is.
                    ++idx;
                }
                else if (os.Expiration.Subtract(DateTime.Now).TotalMinutes < 0)
                {
                    // idx is not advanced on this branch. CleanUp removes the entry from the list,
                    // so the next entry shifts into position idx. Advancing here would skip an
                    // entry.
                    try
                    {
                        CleanUp(os);
                    }
                    catch(Exception)
                    {
                        // ignore error
                    }
                }
                else
                {
                    ++idx;
                }
            }
            // After sorting, the list runs in ascending expiration order (see CompareTo). Index 0
            // is the entry closest to expiring, and the last index is the one furthest out.
            m_openSearches.Sort();
            // Only one entry is evicted per call, even if the count is well over
            // MAX_OPEN_SEARCH_COUNT. With a limit of 2 and 3 entries, only the earliest-expiring
            // one is closed. Because the current search was just given the latest expiration, it
            // normally sorts last and survives.
            if (m_openSearches.Count > OpenSearchCache.MAX_OPEN_SEARCH_COUNT)
            {
                // This CleanUp is not wrapped like the one in the loop, but CleanUp itself catches
                // and logs its own exceptions.
                CleanUp(m_openSearches[0]);
            }
        }


        /// <summary>
        /// Get the Search object associated with the specified token, or
        /// null if no such openSearch object.
        /// </summary>
        /// <param name="searchHandle">The handle to search for.</param>
        /// <param name="searchExpiration">The time in minutes to keep the search open</param>
        /// <returns>A Search object</returns>
        public Obnevio.RepositoryAccess.Search RetrieveCachedSearch(string searchHandle, int searchExpiration)
        {
            OpenSearch openSearch;
            Obnevio.RepositoryAccess.Search search = null;

            for(int idx = 0; idx < m_openSearches.Count; idx++)
            {
                openSearch = m_openSearches[idx];

                // The match is an exact, case-sensitive string comparison on the UUID text.
                if (openSearch.SearchUuid == searchHandle)
                {
                    search = openSearch.Search;

                    // update the expiration date/time in the cache
                    openSearch.Expiration = DateTime.Now.AddMinutes(searchExpiration);

                    return search;
                }
            }

            // A handle with no match returns null. The cache is not changed and no expiration is
            // touched.
            return search;
        }


        /// <summary>
        /// Return the most recent OpenSearch, or null if no searches
        /// </summary>
        /// <returns></returns>
        public OpenSearch GetMostRecentSearch()
        {
            if (m_openSearches.Count == 0)
            {
                return null;
            }

            // This is the last list element. The list is only sorted by expiration inside
            // TrimCache, so between trims this is the most recently added entry; after a trim it
            // is the one expiring last.
            return m_openSearches[m_openSearches.Count - 1];

        }


        /// <summary>
        /// Clean up the specified OpenSearch object - closed the Search object, and remove
        /// this OpenSearch object from our list.
        /// </summary>
        /// <param name="openSearch">The OpenSearch object to close.</param>
        public void CleanUp(OpenSearch openSearch)
        {
            // The entry is removed before Close is attempted. A search whose Close fails, or whose
            // Search property returns null, is still dropped from the cache.
            try
            {
                m_openSearches.Remove(openSearch);
                // Search re-fetches the repository object by UUID and returns null on failure. The
                // null-conditional operator keeps a vanished search from throwing here.
                openSearch.Search?.Close();
            }
            catch(Exception exception)
            {
                Logger.WriteLogEntry(exception, WLLogLevel.ERROR);
            }
        }


        /// <summary>
        /// Clean up all the searches associated with all the OpenSearch objects -
        /// this also removes all items from our list.
        /// </summary>
        public void CleanUpAll()
        {
            try
            {
                // The loop runs over a snapshot copy, because CleanUp removes each item from
                // m_openSearches while the loop runs.
                foreach (OpenSearch openSearch in m_openSearches.ToList<OpenSearch>())
                {
                    CleanUp(openSearch);
                }
            }
            catch (Exception exception)
            {
                Logger.WriteLogEntry(exception, WLLogLevel.ERROR);
            }
        }

      
    }


    /// <summary>
    /// A (search handle, expiration) object.
    /// </summary>
    [Serializable]
    public class OpenSearch : IComparable<OpenSearch>
    {
        /// <summary>
        /// Hold the Guid that uniquely identifies this search.
        /// </summary>
        /// <remarks>Leave this as an internal var - there's a problem.  Obnevio.RepositroyAccess.Search object must be 
        /// marked [Serializable], but class Search is not, can't mark as [Serializable].</remarks>
        internal string SearchUuid;


        /// <summary>
        /// Hold the expiration time.
        /// </summary>
        /// <remarks>Leave this as an internal var - there's a problem.  Obnevio.RepositroyAccess.Search object must be 
        /// marked [Serializable], but class Search is not, can't mark as [Serializable].</remarks>
        internal DateTime Expiration;

        /// <summary>
        /// Hold the current session
        /// </summary>
        internal Session Session;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="handle">The search handle</param>
        /// <param name="expiration">The expiration time</param>
        public OpenSearch(Search search, DateTime expiration)
        {
            SearchUuid = search.SearchUuid;
            Expiration = expiration;
            Session = search.Session;
        }


        /// <summary>
        /// Get the Search object associated with the identified search handle.
        /// </summary>
        /// <returns>The Search object.</returns>
        /// <remarks>The Obnevio.RepositroyAccess.Search object is not serializable, so we cannot keep a ref to
        /// one of those objects inside of this one, if this one is to be stored in web.session variables.</remarks>
        public Obnevio.RepositoryAccess.Search Search
        {
            get
            {
                Obnevio.RepositoryAccess.Search search = null;
                try
                {
                    // This makes a fresh lookup on every access, and it fails if SearchUuid is not
                    // a valid Guid or the session no longer knows the search. Failures are logged
                    // and give null, so callers must check for null.
                    search = Obnevio.RepositoryAccess.Search.Get(Guid.Parse(SearchUuid), Session);
                }
                catch (Exception except)
                {
                    Logger.WriteLogEntry(except, WLLogLevel.ERROR);
                }

                return search;
            }
        }


        /// <summary>
        /// Implement IComparable interface.
        /// </summary>
        /// <param name="other">An Open Search object</param>
        /// <returns>Returns zero if this equals other; 1 if this is greater than other, -1 if this is less than other.</returns>
        public int CompareTo(OpenSearch other)
        {
            // Entries are ordered by expiration first. Equal expirations fall back to ordinal
            // string comparison of the UUIDs, which gives sort a consistent order.
            int result = Expiration.CompareTo(other.Expiration);
            if (result == 0)
            {
                result = SearchUuid.CompareTo(other.SearchUuid);
            }

            return result;
        }


        /// <summary>
        /// The 1-based index into the entry list this session is currently focused on.  Note this value
        /// can be zero ONLY when there are no fetched results (e.g., nothing to contextualize).
        /// </summary>
        private int m_startIndex;
        public int StartIndex
        {
            get
            {
                return m_startIndex;
            }
            // Moving the start index clears ContextDocument to 0, the "nothing contextualized"
            // value. Any context data tied to the old position therefore stops being treated as
            // current.
            set
            {
                m_startIndex = value;
                ContextDocument = 0;
            }
        }

        /// <summary>
        /// The 1-based index of the document that current context data is shared with.  Note this value
        /// can be zero ONLY when there are no fetched results (e.g., nothing to contextualize).
        /// </summary>
        public int ContextDocument { get; set; }

    }


    #endregion        // End Public classes

    #region [ Internal classes ]
    /// <summary>
    /// This class is used by both SearchPage and SmartSearchPage to keep track of search results
    /// and perform other related services.
    /// </summary>
    internal class SearchResultsBrowserBase
    {
        /// <summary>
        /// The ViewState object that keeps track of our current state.
        /// </summary>
        private StateBag ViewState;

        /// <summary>
        /// Hold the default session
        /// </summary>
        protected WLConnection m_Connection = null;

        /// <summary>
        /// The time in minutes before a search is expired.
        /// </summary>
        private int m_SearchExpiration;

        /// <summary>
        /// Search object for this BrowserBase class
        /// </summary>
        private Obnevio.RepositoryAccess.Search m_Search;



        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="viewState">The ViewState object that keeps track of our current state</param>
        public SearchResultsBrowserBase(StateBag viewState)
        {
            ViewState = viewState;
        }


        /// <summary>
        /// The current web session object.
        /// </summary>
        private HttpSessionState Session { get { return HttpContext.Current.Session; } }


        /// <summary>
        /// The current web request object.
        /// </summary> 
        private HttpRequest Request { get { return HttpContext.Current.Request; } }


        /// <summary>
        /// The default connection.
        /// </summary>
        public WLConnection Connection
        {
            get
            {
                return m_Connection;
            }
            set
            {
                m_Connection = value;
            }
        }


        /// <summary>
        /// The search query handle.
        /// </summary>
        public string SearchHandle
        {
            get
            {
                // A missing or non-string ViewState value reads as an empty string, never null.
                return ViewState["SearchHandle"] as string ?? string.Empty;
            }
        }


        /// <summary>
        /// The time in minutes before a search expires
        /// </summary>
        public int SearchExpiration
        {
            get
            {
                return m_SearchExpiration;
            }
            set
            {
                m_SearchExpiration = value;
            }
        }


        /// <summary>
        /// Retrieve the search to work with
        /// </summary>
        public Obnevio.RepositoryAccess.Search Search
        {
            get
            {
                // With no handle there is no search. The cache and the repository are not
                // consulted.
                if (string.IsNullOrEmpty(SearchHandle))
                {   //no such handle
                    return null;
                }

                if (null == m_Search)
                {   //need to get a search handle
                    OpenSearchCache searchCache = GetOpenSearchCache(Session, Request);

                    // The cache is tried first. A hit also extends that entry's expiration.
                    Obnevio.RepositoryAccess.Search search = searchCache.RetrieveCachedSearch(SearchHandle, SearchExpiration);
                    if (search != null)
                    {
                        m_Search = search;
                        return m_Search;
                    }

                    // With no connection set, a cache miss leaves m_Search null but keeps the
                    // handle in ViewState.
                    if (m_Connection != null)
                    {
                        try
                        {

                            m_Search = Obnevio.RepositoryAccess.Search.Get(Guid.Parse(SearchHandle), m_Connection.Session);
                            // A search found directly in the repository is re-added to the cache.
                            // AddSearch may then trim and close other, older searches.
                            searchCache.AddSearch(m_Search, SearchExpiration);
                        }
                        catch (Exception)
                        {
                            m_Search = null;
                            // On any failure the handle is dropped from ViewState, so later reads
                            // return null at once instead of retrying.
                            ViewState.Remove("SearchHandle");
                        }
                    }
                }
                else
                {
                    //validate search handle - might have been closed along w/ cache
                    if (string.IsNullOrEmpty(m_Search.SearchUuid))
                    {
                        m_Search = null;
                        ViewState.Remove("SearchHandle");
                    }
                }

                return m_Search;
            }

            set
            {
                m_Search = value;
                // Setting a non-null search records its UUID in ViewState and registers it in the
                // cache. This can evict another cached search.
                if (m_Search != null)
                {
                    ViewState["SearchHandle"] = value.SearchUuid;

                    OpenSearchCache searchCache = GetOpenSearchCache(Session, Request);
                    searchCache.AddSearch(m_Search, SearchExpiration);
                }
                else
                {
                    // Clearing stores an empty string rather than removing the key. SearchHandle
                    // reads both the same way.
                    ViewState["SearchHandle"] = string.Empty;
                }
            }
        }


        /// <summary>
        /// Retrieve the OpenSearch Cache and return it.
        /// </summary>
        /// <param name="session">From current session</param>
        /// <param name="request">From current request</param>
        /// <returns>An OpenSearch cache</returns>
        private static OpenSearchCache GetOpenSearchCache(HttpSessionState session, HttpRequest request)
        {
            if (session == null)
            {
                throw new NullReferenceException("AddToOpenSearchCache: Session cannot be null.");
            }

            WLConnection conn = WLConnectionManager.GetConnectionHelper(session, request, true);

            OpenSearchCache searchCache = conn.OpenSearchCache;

            return searchCache;
        }


        /// <summary>
        /// Called onLoad by the implementation classes, periodically trim out the list of
        /// open OpenSearch objects, and remove the expired ones, if any.
        /// </summary>
        public void OnLoad()
        {
            OpenSearchCache searchCache = GetOpenSearchCache(Session, Request);
            // The trim keeps this page's search alive by passing its handle as the current one. An
            // empty handle matches no cached entry.
            searchCache.TrimCache(SearchHandle, SearchExpiration);
        }
    }


    /// <summary>
    /// This class takes a Obnevio.RepositoryAccess.SearchResultListing object and turns it into an XmlDocument
    /// for use by the client-side code.
    /// </summary>
    internal class SearchResultXml
    {

        /// <summary>
        /// Hold the Search object that a listing object corresonds to.
        /// </summary>
        private Search m_search;


        /// <summary>
        /// Hold the user-provided search summary, if any.
        /// </summary>
        private string m_summary;

        /// <summary>
        /// The connection - to get column names from entries.
        /// </summary>
        private WLConnection m_connection;

        /// <summary>
        /// The Web page that we're working with
        /// </summary>
        private Page m_curPage;
        /// <summary>
        /// Property columns written under Metadata for every hit, in this order. The constructor
        /// fills this list.
        /// </summary>
        private List<SystemColumn> m_entryPropertyColumns;

        /// <summary>
        /// Hold strings specific to current locale
        /// </summary>
        private Internationalizer m_strings = new Internationalizer();

        /// <summary>
        /// The number of previous and following links to establish
        /// </summary>
        private const int NUM_BACK_FWD_LINKS = 5;

        /// <summary>
        /// Hold the universal date localization setting
        /// </summary>
        private bool m_bUsingHijri;

        /// <summary>
        /// Translations.  Note that values "Key" and "Value" are in the XML instead of "key" and "value" because the XML
        /// is transformed.
        /// </summary>
        public Dictionary<string, string> Translations;

        /// <summary>
        /// Hold the columns the user has chosen to open
        /// </summary>
        public ArrayList UserColumns;

        /// <summary>
        /// Constructur
        /// </summary>
        /// <param name="search">The search object that the listing corresponds to.</param>
        /// <param name="summary">The user-provided summary, if any</param>
        /// <param name="connection">The connection info</param>
        /// <param name="curPage">The WebForm page</param>
        public SearchResultXml(Search search, string summary, WLConnection connection, Page curPage)
        {
            this.m_search = search;
            this.m_summary = summary;
            m_strings.LoadStrings();
            this.m_connection = connection;
            this.m_curPage = curPage;
            // Starts empty. The caller fills Columns after construction.
            this.Columns = new List<SystemColumn>();
            this.Translations = new Dictionary<string, string>();

            // Translation keys are emitted to the client as Key/Value attributes. The keys must
            // stay unique, because Add throws on a duplicate.
            this.Translations.Clear();
            Translations.Add("RESULTS", m_strings.GetString("STR_RESULTS"));
            Translations.Add("OF", m_strings.GetString("STR_OF"));
            Translations.Add("NO_RESULTS_FOUND", m_strings.GetString("STR_NO_RESULTS_FOUND"));
            Translations.Add("FOR", m_strings.GetString("STR_FOR"));
            Translations.Add("PAGE", m_strings.GetString("STR_PAGE_HEADING"));
            Translations.Add("SHOW_MORE_TEXT", m_strings.GetString("STR_SHOW_MORE_TEXT"));
            Translations.Add("SHOW_LESS_TEXT", m_strings.GetString("STR_SHOW_LESS_TEXT"));
            Translations.Add("PREVIOUS_PAGE", m_strings.GetString("STR_PREVIOUS_PAGE"));
            Translations.Add("NEXT_PAGE", m_strings.GetString("STR_NEXT_PAGE"));
            Translations.Add("FIRST_SET", m_strings.GetString("STR_FIRST"));
            Translations.Add("LAST_SET", m_strings.GetString("STR_LAST"));
            Translations.Add("COLUMN_TYPE_CREATEDATE", m_strings.GetString("STR_COLUMN_TYPE_CREATEDATE"));
            Translations.Add("COLUMN_TYPE_LASTDATE", m_strings.GetString("STR_COLUMN_TYPE_LASTDATE"));
            Translations.Add("COLUMN_TYPE_NUMPAGES", m_strings.GetString("STR_COLUMN_TYPE_NUMPAGES"));
            Translations.Add("COLUMN_TYPE_ELEC_SIZE", m_strings.GetString("STR_COLUMN_TYPE_ELEC_SIZE"));
            Translations.Add("COLUMN_TYPE_TEMPLATENAME", m_strings.GetString("STR_COLUMN_TYPE_TEMPLATENAME"));
            Translations.Add("NO_TEMPLATE_ASSIGNED", m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED"));

            Translations.Add("ENTRY_HAS_NO_PAGES", m_strings.GetString("STR_ENTRY_HAS_NO_PAGES"));
            Translations.Add("CREATED", m_strings.GetString("STR_CREATED"));
            Translations.Add("LAST_MODIFIED", m_strings.GetString("STR_LAST_MODIFIED_DISPLAY"));
            Translations.Add("PAGE_S", m_strings.GetString("STR_PAGES_MAYBE_PLURAL"));
            Translations.Add("NO_FIELDS_SET", m_strings.GetString("STR_NO_FIELDS_SET"));
            Translations.Add("TAGS", m_strings.GetString("STR_TAGS"));
            Translations.Add("FIELDS", m_strings.GetString("STR_FIELDS"));
            
            Translations.Add("PAGE_X_OF_Y_1", m_strings.GetString("STR_PAGE_NUM_CAPTION_1"));
            Translations.Add("PAGE_X_OF_Y_2", m_strings.GetString("STR_PAGE_NUM_CAPTION_2"));

            m_entryPropertyColumns = new List<SystemColumn>();
            m_entryPropertyColumns.Add(SystemColumn.TemplateName);

            //initilialise metadata, security only if privileges exist
            bool hasListPropertiesPrivilege = connection.Session.HasAllFeatureRights(FeatureRights.ListEntryProperties);
            // Security template and tag columns are included only when the session holds the
            // ListEntryProperties feature right. The list order is TemplateName, optional security
            // columns, TemplateId, then optional TagNames.
            if (hasListPropertiesPrivilege)
            {
                m_entryPropertyColumns.Add(SystemColumn.SecurityTemplateName);
                m_entryPropertyColumns.Add(SystemColumn.SecurityTemplateId);
            }
            m_entryPropertyColumns.Add(SystemColumn.TemplateId);
            if (hasListPropertiesPrivilege)
            {
                m_entryPropertyColumns.Add(SystemColumn.TagNames);
            }
        }


        /// <summary>
        /// Indicates the maximum number of context hits to allow per result.
        /// </summary>
        public int ContextHitLimit { get; set; }


        /// <summary>
        /// The number of page thumbnails to generate per result.
        /// </summary>
        public int ThumbnailCount { get; set; }


        /// <summary>
        /// The columns to be included in the output XML.
        /// </summary>
        public List<SystemColumn> Columns { get; set; }


        /// <summary>
        /// A callback to generate the URL for a previous/next link for a
        /// given starting hit.
        /// </summary>
        /// <param name="startIndex">The first result to display in the next result set.</param>
        /// <returns>The URL.</returns>
        public delegate string PageLinkCallback(int startIndex);


        /// <summary>
        /// Use the passed-in Obnevio.NET Search and SearchResultListing object to generate XML.
        /// </summary>
        /// <param name="listing">The listing object</param>
        /// <param name="startIndex">The 1-based index of the result where the current page begins.</param>
        /// <param name="resultsPerPage">The number of results per page.</param>
        /// <param name="linkCallback">The callback used to generate next/previous links.</param>
        /// <returns>An XML string.</returns>
        public string CreateXml(SearchResultListing listing,
            int startIndex, int resultsPerPage, PageLinkCallback linkCallback)
        {
            // Paging here is 1-based and inclusive: startIndex through endIndex.
            StringBuilder sb = new StringBuilder();

            m_bUsingHijri = Util.Hijri.UsingHijri(m_curPage);

            int endIndex;

            // don't allow startIndex to be invalid
            if (listing.RowCount >= resultsPerPage)
            {
                if (startIndex > listing.RowCount)
                {
                    startIndex = listing.RowCount - resultsPerPage + 1;
                }
            }

            using (System.Xml.XmlWriter xWriter = System.Xml.XmlWriter.Create(sb))
            {
                using (XmlHelper.AddElement(xWriter, "SearchResults"))
                {
                    // The last row shown is capped at the row count. For example, start 41 with 20
                    // per page and 45 rows gives 45 rather than 60.
                    endIndex = Math.Min((startIndex + resultsPerPage - 1), listing.RowCount);

                    int totalHits = listing.RowCount;
                    endIndex = Math.Min((startIndex + resultsPerPage - 1), totalHits);
                    xWriter.WriteAttributeString("TotalHits", totalHits.ToString());
                    xWriter.WriteAttributeString("DisplayStart", startIndex.ToString());
                    int displayEnd = Math.Min(endIndex, totalHits);
                    xWriter.WriteAttributeString("DisplayEnd", displayEnd.ToString());
                    xWriter.WriteAttributeString("dbOrRepoParam", m_connection.DbOrRepoParam);

                    // "yes" is written when the user setting is false, and an empty string when it
                    // is true.
                    string nativeOpenEdoc = GlobalUserSettings.GetOpenEdocAsDoc(m_connection, m_curPage.Request) ? "" : "yes";
                    xWriter.WriteAttributeString("NativeOpenEdoc", nativeOpenEdoc);
                    string nativeOpenPdf = GlobalUserSettings.GetOpenPdfAsDoc(m_connection, m_curPage.Request) ? "" : "yes";
                    xWriter.WriteAttributeString("NativeOpenPdf", nativeOpenPdf);

                    using (XmlHelper.AddElement(xWriter, "TranslatedStrings"))
                    {
                        foreach (KeyValuePair<string, string> str in Translations)
                        {
                            using (XmlHelper.AddElement(xWriter, "Entry"))
                            {
                                xWriter.WriteAttributeString("Key", str.Key);
                                xWriter.WriteAttributeString("Value", str.Value);
                            }
                        }
                    }

                    using (XmlHelper.AddElement(xWriter, "QueryString"))
                    {
                        // The query text is written with WriteString, so XmlWriter escapes any
                        // markup characters in it.
                        xWriter.WriteString(m_search.Command);
                    }

                    if (!String.IsNullOrEmpty(m_summary))
                    {
                        using (XmlHelper.AddElement(xWriter, "Summary"))
                        {
                            xWriter.WriteString(m_summary);
                        }
                    }

                    using (XmlHelper.AddElement(xWriter, "SearchId"))
                    {
                        xWriter.WriteString(m_search.SearchUuid);
                    }

                    WriteNavigation(xWriter, startIndex, endIndex, listing.RowCount,
                        resultsPerPage, linkCallback);

                    // Each row index from startIndex to displayEnd becomes one SearchResult
                    // element. When startIndex is greater than displayEnd, none are written.
                    for (int i = startIndex; i <= displayEnd; i++)
                    {
                        this.WriteSearchHit(xWriter, new EntryRowWrapper(m_search, listing, i, m_connection, this.m_curPage));
                    }
                }
            }

            return sb.ToString();
        }


        /// <summary>
        /// Write out the Thumbnail elements that represent the first few page thumbnails
        /// of a document.
        /// </summary>
        /// <param name="writer">The XML writer</param>
        /// <param name="docId">The document id</param>
        /// <param name="pageCount">The number of pages in the document</param>
        private void WriteThumbnails(XmlWriter writer, int docId, int pageCount)
        {

            using (XmlHelper.AddElement(writer, "Thumbnails"))
            {
                // Pages are numbered from 1. A pageCount of 0 or less still writes an empty
                // Thumbnails element.
                for (int thumbnailPage = 1; thumbnailPage <= pageCount; thumbnailPage++)
                {
                    using (XmlHelper.AddElement(writer, "Thumbnail"))
                    {
                        writer.WriteAttributeString("Page", thumbnailPage.ToString());
                        writer.WriteAttributeString("Url",
                                      string.Format("ThumbnailImageData.aspx?dID={0}&pageNum={1}", docId, (thumbnailPage)));
                    }
                }
            }

        }


        /// <summary>
        /// Middle function responsible for creating XML for navigation controls.
        /// </summary>
        /// <param name="writer">The XML writer</param>
        /// <param name="startIndex">The starting index of results</param>
        /// <param name="endIndex">The ending index of results</param>
        /// <param name="resultCount">The total number of results</param>
        /// <param name="resultsPerPage">The number of results to display on each page</param>
        /// <param name="linkCallback">The call back function for the server to use</param>
        private static void WriteNavigation(XmlWriter writer, int startIndex, int endIndex, int resultCount,
                                            int resultsPerPage, PageLinkCallback linkCallback)
        {
            using (XmlHelper.AddElement(writer, "Navigation"))
            {
                // The current page is 1-based. For example, start 21 with 20 per page gives
                // ceil(21/20) = 2.
                int currentPage = (int)Math.Ceiling((double)startIndex / resultsPerPage);
                writer.WriteAttributeString("CurrentPage", currentPage.ToString());
                // There is always at least one page, so zero results reports TotalPages 1.
                int totalPages = Math.Max(1, (int)Math.Ceiling((double)resultCount / resultsPerPage));
                writer.WriteAttributeString("TotalPages",
                                        totalPages.ToString());
                if (startIndex > 1)
                {
                    // The previous link never goes below row 1. For example, start 11 with 20 per
                    // page links to 1.
                    int prevSetStartIndex = Math.Max(1, startIndex - resultsPerPage);
                    writer.WriteAttributeString("PreviousSet",
                                        linkCallback(prevSetStartIndex));
                }
                else
                {
                    // An empty attribute, rather than a missing one, means there is no previous
                    // set. NextSet below follows the same rule.
                    writer.WriteAttributeString("PreviousSet", "");
                }

                if (endIndex < resultCount)
                {
                    writer.WriteAttributeString("NextSet",
                        linkCallback(endIndex + 1));
                }
                else
                {
                    writer.WriteAttributeString("NextSet", "");
                }

                // First and last links are written only when results span more than one page.
                // Otherwise the attributes are absent.
                if (resultCount > resultsPerPage)
                {
                    writer.WriteAttributeString("FirstSet", linkCallback(1));
                    // For example, 45 results at 20 per page gives ((45-1)/20)*20 + 1 = 41 with
                    // integer division.
                    int lastSetStartIndex = ((((resultCount - 1) / resultsPerPage) * resultsPerPage) + 1);
                    writer.WriteAttributeString("LastSet", linkCallback(lastSetStartIndex));
                }

                // The loop counts down so that PrevPage elements come out in ascending page order.
                // Page numbers below 1 are skipped. For example, current page 3 yields pages 1 and
                // 2.
                for (int pNum = NUM_BACK_FWD_LINKS; pNum >= 1; pNum--)
                {
                    if ((currentPage - pNum) <= 0)
                        continue;
                    using (XmlHelper.AddElement(writer, "PrevPage"))
                    {
                        writer.WriteAttributeString("PageNumber", (currentPage - pNum).ToString());
                        // The link target is the first row of that page: (page - 1) *
                        // resultsPerPage + 1. For example, page 3 at 20 per page starts at row 41.
                        writer.WriteAttributeString("LinkCallback", linkCallback(((currentPage - pNum) - 1) * resultsPerPage + 1));
                    }
                }
                // NextPage elements run up to NUM_BACK_FWD_LINKS pages ahead and stop at the last
                // page.
                for (int pNum = 1; pNum <= NUM_BACK_FWD_LINKS; pNum++)
                {
                    if (currentPage + pNum > totalPages)
                        break;
                    using (XmlHelper.AddElement(writer, "NextPage"))
                    {
                        writer.WriteAttributeString("PageNumber", (currentPage + pNum).ToString());
                        writer.WriteAttributeString("LinkCallback", linkCallback(((currentPage + pNum) - 1) * resultsPerPage + 1));
                    }
                }
            }
        }


        /// <summary>
        /// Helper function used to write out each search hit under SearchResults.
        /// </summary>
        /// <param name="writer">The XmlWriter</param>
        /// <param name="row">The row object</param>
#region AddXmlForCurrentRow
        private void WriteSearchHit(XmlWriter writer, EntryRowWrapper row)
        {
            using (XmlHelper.AddElement(writer, "SearchResult"))
            {
                writer.WriteAttributeString("EntryType", row.GetValue(SystemColumn.EntryType, m_strings));
                writer.WriteAttributeString("EntryId", row.EntryId.ToString());
                writer.WriteAttributeString("EntryName", row.EntryName);

                writer.WriteAttributeString("IconUrl", row.IconUrl);
                writer.WriteAttributeString("ShortcutIconClass", row.ShortcutIcon);
                writer.WriteAttributeString("IconClass", row.IconClass);
                writer.WriteAttributeString("EntryEffType", row.EffectiveType);

                writer.WriteAttributeString("PageCount", row.PageCount.ToString());
                writer.WriteAttributeString("EntryHasEdoc", row.HasEdoc ? "yes" : "no");             
                writer.WriteAttributeString("Extension", (String.IsNullOrEmpty(row.Extension)) ? String.Empty : (row.Extension.ToLower()));
                // A click handler is written only for entries that have an electronic document
                // with a supported media extension. Otherwise the attribute is empty.
                writer.WriteAttributeString("LinkClickHandler", row.HasEdoc && Media.MediaHelper.IsSupportedMediaExtension(row.Extension) ? Media.MediaHelper.GetShowMediaJavascript(m_curPage.Request, m_connection.DBID, row.EntryName, row.EntryId, row.Extension) : "");

                // write search hit: metadata
                WriteMetadata(writer, row);

                // write search hit: context hits               
                
                Search res = row.Search;

                Obnevio.RepositoryAccess.ContextHitListing ctxListing = null;
                try
                {         
                    // At most 20 context hits are fetched per entry. ContextHitLimit then caps how
                    // many are written, so a limit above 20 has no further effect.
                    ctxListing = res.GetContextHitListing(row.EntryId, 20);
                    // If fetching or writing the context hits throws, the hit is written without a
                    // ContextHits element, or with a partial one. The rest of the hit is still
                    // written.
                    WriteContextHits(writer, ctxListing);
                }
                catch (Exception)
                {
                    //No exception handling here, because some entries have no context hits for reasons entirely beyond our control.
                }

                //write search hit: thumbnails
                    WriteThumbnails(writer, row.EntryId, Math.Min(this.ThumbnailCount, row.PageCount));
                    WriteUserProperties(writer, row);
            }
        }
#endregion // AddXmlForCurrentRow

        /// <summary>
        /// Maps a context hit type to its icon. Unlisted types get an empty URL.
        /// </summary>
        private string GetIconUrlByHitType(HitType ht)
        {
            switch (ht)
            {
                case HitType.Comment:
                    return "images/callout.gif";
                case HitType.Barcode:
                    return "images/sn.gif";
                case HitType.DocumentText:
                    return "images/text.gif";
                default:
                    return String.Empty;
            }
        }


        /// <summary>
        /// Writes each context snippet as mixed content: plain text, then Hit elements each
        /// followed by plain text.
        /// </summary>
        private void WriteContextHits(XmlWriter writer, ContextHitListing listing)
        {
            using (XmlHelper.AddElement(writer, "ContextHits"))
            {
                for (int i = 1; i <= listing.RowCount && i <= ContextHitLimit; i++)
                {
                    using (XmlHelper.AddElement(writer, "ContextResult"))
                    {
                        // LF10+ changes
                        ContextHit hit = listing.GetContextHit(i);
                        writer.WriteAttributeString("IconUrl", GetIconUrlByHitType(hit.HitType));
                        writer.WriteAttributeString("Page", hit.PageNumber.ToString());

                        List<string> contextSegments = SplitContext(hit);

                        // SplitContext always returns an odd number of segments, either 3 or 5, in
                        // the order text, hit, text and so on. So seg + 1 always exists inside
                        // this loop.
                        writer.WriteString(contextSegments[0]);
                        for (int seg = 1; seg < contextSegments.Count; seg += 2)
                        {
                            using (XmlHelper.AddElement(writer, "Hit"))
                            {
                                writer.WriteString(contextSegments[seg]);
                            }
                            writer.WriteString(contextSegments[seg + 1]);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Splits the context into alternating plain and highlighted segments: [before, hit1,
        /// after] or [before, hit1, between, hit2, after]. Each segment is passed through
        /// XmlHelper.CleanText.
        /// </summary>
        private static List<string> SplitContext(ContextHit hit)
        {
            string context = hit.Context;
            List<string> segments = new List<string>();

            //write whatever text is before we hit the first matching term
            if (hit.Highlight1Offset >= context.Length)
            {
                //oops.  Something went wrong when this context was being captured.  Just return nothing in segment 1
                segments.Add("");
                segments.Add(XmlHelper.CleanText(context));
                segments.Add("");
                return segments;
            }
            segments.Add(XmlHelper.CleanText(context.Substring(0, hit.Highlight1Offset)));

            //write the first hit
            segments.Add(XmlHelper.CleanText(context.Substring(hit.Highlight1Offset, hit.Highlight1Length)));

            // A second offset greater than zero is taken to mean a second highlight. A second
            // highlight at offset 0 is therefore treated as absent.
            if (hit.Highlight2Offset > 0)
            { //there's more than one hit in this context

                //write whatever's between the first and second hit
                segments.Add(
                    XmlHelper.CleanText(context.Substring(hit.Highlight1Offset + hit.Highlight1Length,
                        hit.Highlight2Offset - hit.Highlight1Offset - hit.Highlight1Length)));

                //write the second hit
                segments.Add(XmlHelper.CleanText(context.Substring(hit.Highlight2Offset, hit.Highlight2Length)));

                //write any trailing stuff
                segments.Add(
                    XmlHelper.CleanText(context.Substring(hit.Highlight2Offset + hit.Highlight2Length)));
            }
            else
            {//there's only one hit in this context.

                //write whatever text follows the first hit
                segments.Add(XmlHelper.CleanText(context.Substring(hit.Highlight1Offset + hit.Highlight1Length)));
            }
            return segments;
        }


        /// <summary>
        /// Given an EntryRowWrapper object, write out the Metadata XML tag(s).
        /// </summary>
        /// <param name="writer">The XmlWriter</param>
        /// <param name="row">The row</param>
#region AddMetadataForCurrentRow
        private void WriteMetadata(XmlWriter writer, EntryRowWrapper row)
        {
            //get entry of type shortcut or document
            EntryInfo entry = row.Entry;
            if (entry == null)
            {
                //entry was null... this is really weird, but the Search API allows it to happen
                //so be quiet and bail out silently
                return;
            }

            //use the target's info if it's a shortcut
            if (entry.EntryType == EntryType.Shortcut)
            {
                // Shortcuts are replaced by their target, so fields and tags come from the target
                // entry. The row's own attributes still describe the shortcut.
                entry = m_connection.OpenEntries.GetEntry(((ShortcutInfo)entry).TargetId, OpenOption.UseCached,
                                                           ShortcutOption.FollowShortcut);
            }

            using (XmlHelper.AddElement(writer, "Metadata"))
            {
                EntryTagCollection tags = null;
                // If reading tags fails, TagCount is "0" and no Tag elements are written, because
                // tags stays null.
                try
                {
                    tags = entry.GetAssignedTags();
                    writer.WriteAttributeString("TagCount", tags != null ? tags.Count.ToString() : "0");
                }
                catch (Exception)
                {
                    writer.WriteAttributeString("TagCount", "0");
                }

                FieldValueCollection fields = entry.GetFieldValues();
                if (fields == null)
                {
                    writer.WriteAttributeString("FieldCount", "0");
                }
                else
                {
                    writer.WriteAttributeString("FieldCount", String.Format("{0}", fields.Count));

                    foreach (KeyValuePair<String, Object> kv in fields)
                    {
                        string fieldName = kv.Key;

                        FieldInfo fi;

                        // Field type information comes from the connection's field cache so that
                        // values can be formatted by type.
                        fi = m_connection.FieldCache.RetrieveTemplateField(
                            m_connection.Session, fieldName);

                        string fval = Util.FieldValueHelper.GetFieldAsString(fi, kv.Value, m_bUsingHijri);
                        using (XmlHelper.AddElement(writer, "Field"))
                        {
                            writer.WriteAttributeString("Name", fieldName);
                            writer.WriteString(fval);
                        }
                    }
                }

                if (tags != null)
                {
                    foreach (EntryTag curTag in tags)
                    {
                        using (XmlHelper.AddElement(writer, "Tag"))
                        {
                            // Each tag's name is looked up through the session, one call per tag.
                            TagInfo tag = Tag.GetInfo(curTag.TagId, m_connection.Session);
                            writer.WriteAttributeString("Name", tag.Name);

                            writer.WriteAttributeString("IsSecurity", curTag.IsSecure ? "true" : "false");   
                        }
                    }
                }

                foreach (SystemColumn curColumn in m_entryPropertyColumns)
                {
                    using (XmlHelper.AddElement(writer, "Property"))
                    {
                        string thecol = row.GetValue(curColumn, m_strings);
                        writer.WriteAttributeString("Name", EntrySorter.GetColumnName(curColumn, m_strings));
                        writer.WriteAttributeString("ColumnType", curColumn.ToString());
                        // An empty template name is shown with the localized "no template" text.
                        // The continue still leaves the using block, so the Property element is
                        // closed.
                        if (curColumn == SystemColumn.TemplateName && string.IsNullOrEmpty(thecol))
                        {
                            writer.WriteString(m_strings.GetString("STR_NO_TEMPLATE_ASSIGNED"));
                            continue;
                        }
                        writer.WriteString(thecol);
                    }
                }
            }
        }
#endregion // AddMetadataForCurrentRow

        /// <summary>
        /// Writes one UserProperty per entry in UserColumns. Items can be a SystemColumn, for an
        /// entry property, or a string, for a field name. Any other type writes an empty
        /// UserProperty element.
        /// </summary>
        private void WriteUserProperties(XmlWriter writer, EntryRowWrapper row)
        {
            //get entry of type shortcut or document
            EntryInfo entry = row.Entry;
            if (entry == null)
            {
                //entry was null... this is really weird, but the Search API allows it to happen
                //so be quiet and bail out silently
                return;
            }

            //use the target's info if it's a shortcut
            if (entry.EntryType == EntryType.Shortcut)
            {
                entry = m_connection.OpenEntries.GetEntry(((ShortcutInfo)entry).TargetId, OpenOption.UseCached,
                                                           ShortcutOption.FollowShortcut);
            }

            // UserProperties is written after Thumbnails, and uses the same shortcut-target rule
            // as Metadata.
            using (XmlHelper.AddElement(writer, "UserProperties"))
            {
               
                FieldValueCollection fields = entry.GetFieldValues();
                foreach (object col in this.UserColumns)
                {
                    using (XmlHelper.AddElement(writer, "UserProperty"))
                    {
                        if (col is SystemColumn)
                        {
                            SystemColumn sCol = (SystemColumn)col;
                            writer.WriteAttributeString("Name", EntrySorter.GetColumnName(sCol, m_strings));
                            writer.WriteAttributeString("PropertyType", "COLUMN");
                            writer.WriteAttributeString("ColumnType", sCol.ToString());
                            writer.WriteString(row.GetValue(sCol, m_strings));
                        }
                        else if (col is String)
                        {
                            string fieldName = (string)col;
                            writer.WriteAttributeString("Name", fieldName);
                            writer.WriteAttributeString("PropertyType", "FIELD");
                            // A field column on an entry with no field values writes an empty
                            // value rather than being skipped.
                            if(fields == null)
                            {
                                writer.WriteString("");
                            }
                            else
                            {
                                writer.WriteString(GetFieldDataByName(fields, fieldName));
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Helper function to return the string data for a fieldname
        /// </summary>
        /// <param name="fields">The fields to look in</param>
        /// <param name="fieldName">The field name to find</param>
        /// <returns>The data as a string</returns>
        private string GetFieldDataByName(FieldValueCollection fields, string fieldName)
        {
            Object fieldData;
            // A field that the entry does not have gives an empty string.
            if (!fields.TryGetValue(fieldName, out fieldData))
            {
                return "";
            }
            
            FieldInfo fi = Field.GetInfo(fieldName, m_connection.Session);
            return Util.FieldValueHelper.GetFieldAsString(fi, fieldData, m_bUsingHijri);
        }


#region Merge in  into WLEngine

        /// <summary>
        /// Maps a field type to a composite format string: short date, long time, or general
        /// date-time. Any other type gives an empty string.
        /// </summary>
        private static string GetDateTimeFormatString(FieldType ft)
        {
            string formatString = string.Empty;

            switch (ft)
            {
                case FieldType.Date:
                    formatString = "{0:d}";
                    break;
                case FieldType.Time:
                    formatString = "{0:T}";
                    break;
                case FieldType.DateAndTime:
                    formatString = "{0:G}";
                    break;
            }
            return formatString;
        }


        /// <summary>
        /// Rounds to the given number of significant digits. For example, 1234.5 with 3 digits:
        /// floor(log10) = 3, so the factor is 10^(3-3+1) = 10, 123.45 rounds to 123, and the result
        /// is 1230. Zero is returned unchanged because log10(0) is undefined.
        /// </summary>
        static public double roundSigFigure(double value, int sigdigits)
        {
            if (value == 0)
            {
                return value;
            }

            double logput = System.Math.Log10(value);
            double factor = Math.Pow(10, System.Math.Floor(logput) - sigdigits + 1);

            double encap = Math.Round(value / factor);
            value = encap * factor;

            return value;
        }

        /// <summary>
        /// Formats a byte count with the first unit whose next power of 1024 exceeds the size,
        /// rounded to 3 significant digits. For example, 500 gives "500 b", and 1536 gives
        /// 1536/1024 = 1.5, written "1.5 KB".
        /// </summary>
        static public string FormatFileSize(long size)
        {
            string formatString = string.Empty;
            string[] sizes = { "", "b", "KB", "MB", "GB", "TB" };

            if (0 == size)
            {
                // Zero is handled apart so that it reads "0 b" rather than going through the unit
                // loop.
                return "0 b";
            }

            for (int x = 0; x < sizes.Length; x++)
            {
                // Index 0 is a blank placeholder, so the unit at index x pairs with the divisor
                // 1024^(x-1).
                if (x != 0)
                {
                    if (size < Math.Pow(1024, x))
                    {
                        double multiple = roundSigFigure(size / Math.Pow(1024, x - 1), 3);


                        formatString = String.Format("{0} {1}", multiple, sizes[x]);

                        break;
                    }
                }
            }
            // Sizes of 1024^5 bytes or more match no unit and return an empty string.
            return formatString;
        }
#endregion
    }
#endregion
}
