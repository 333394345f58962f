/*
 * Keeps the search results and display settings for a connection and returns them as one snapshot.
 * Most values come in through write-only setters. Several fields are public (listing, search,
 * Params, thumbnailMaxSize, entryProperties, contextHitMaxListSize, numColumns, showEmptyFields),
 * so callers can also write them directly. CurrentListingObject reads everything under the
 * connection's search-listing lock and passes it positionally to the ActiveSearchListingObject
 * constructor. The Listing setter disposes a replaced SearchResultListing, but a direct write to
 * the public listing field skips that disposal.
 */
using System;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;
using Web.Util;
using WLConfigUtility;
using Obnevio.WebAccess.WebStorage;

namespace WebLinkControls
{
    /// <summary>
    /// Current documents found in search.
    /// </summary>
    [Serializable]
    public class ActiveSearchListing : ActiveListingBase
    {
        /// <summary>
        /// Passed to the snapshot as its command field.
        /// </summary>
        private string m_command;
        /// <summary>
        /// Both lists are handed to the snapshot by reference, so later changes to them are visible
        /// through snapshots already taken.
        /// </summary>
        private List<SearchListingColumn> m_columns;
        private List<ListingRow> m_results;
        /// <summary>
        /// The entry properties listing setting.
        /// </summary>
        public string[] entryProperties;
        /// <summary>
        /// These display settings, together with the two below, fill five DisplayType constructor
        /// parameters that sit next to each other in the snapshot constructor.
        /// </summary>
        private DisplayType m_entryPropsDisplay;
        private DisplayType m_contextHitDisplay;

        private DisplayType m_metadataDisplay;
        /// <summary>
        /// A public field with no setter, so it can be written without going through any property.
        /// </summary>
        public int contextHitMaxListSize;
        public int numColumns;
        /// <summary>
        /// The empty fields listing setting.
        /// </summary>
        public bool showEmptyFields;
        /// <summary>
        /// For variable size user selected fields
        /// </summary>
        private DisplayType m_userSelectedFieldsDisplay;
        /// <summary>
        /// The thumbnails listing setting.
        /// </summary>
        private DisplayType m_thumbnailsDisplay;
        /// <summary>
        /// A public field; the snapshot receives it as its thumbnailMaxSize.
        /// </summary>
        public int thumbnailMaxSize;

        private bool m_showUserPropertiesAsList;
        private bool m_showMetadataAsList;
        private bool m_showEmptyUserProperties;
        /// <summary>
        /// Sorting state: the columns and the direction flag below travel to the snapshot as a
        /// pair.
        /// </summary>
        private SortColumn[] m_sortColumns;
        private bool m_sortAscending;
        private int m_hitCount;
        /// <summary>
        /// Supplies ActiveSearchListingLock, which CurrentListingObject takes.
        /// </summary>
        public WLConnection m_conn;
        private string[] m_propertiesOrder;

        /// <summary>
        /// Assigning this field directly bypasses the disposal of the old listing that the Listing
        /// setter performs.
        /// </summary>
        public SearchResultListing listing;
        public SearchListingSettings Params;
        /// <summary>
        /// Written either directly or through the Search setter; neither path disposes the previous
        /// Search.
        /// </summary>
        public Search search;
        private bool m_hideRelevanceColumn;
        /// <summary>
        /// Stored in the snapshot's ColumnsCookieLastModified field.
        /// </summary>
        private string m_columnCookieLastModified;

        public ActiveSearchListing(WLConnection conn)
        {
            this.m_conn = conn;
        }
        public ActiveSearchListingObject CurrentListingObject
        {
            get
            {
                // All fields are read inside the lock wrapper, which is disposed when the using
                // block exits.
                using (LockWrapper lw = new LockWrapper(m_conn.ActiveSearchListingLock))
                {
                    // Arguments are positional and several neighbours share a type (five
                    // DisplayType values, three bools), so a swapped pair would still compile;
                    // keep this order in step with the constructor's parameter list.
                    return new ActiveSearchListingObject(m_command, m_columns, m_results, m_entryPropsDisplay, m_contextHitDisplay,
                        m_metadataDisplay, m_userSelectedFieldsDisplay, m_thumbnailsDisplay, m_showUserPropertiesAsList,
                        m_showMetadataAsList, m_showEmptyUserProperties, m_sortColumns, m_sortAscending, m_hitCount,
                        m_propertiesOrder,
                        listing, search, thumbnailMaxSize, entryProperties, contextHitMaxListSize, numColumns, showEmptyFields, Params, this.m_hideRelevanceColumn, this.m_columnCookieLastModified);
                }
            }
        }

        public SearchResultListing Listing
        {
            set
            {
                // Skips disposal when the same listing is assigned again, so the stored instance
                // stays usable.
                if (!object.ReferenceEquals(this.listing, value))
                {
                    DisposeListingObject(this.listing);
                }
                this.listing = value;
            }
        }
        /// <summary>
        /// Unlike Listing, this setter stores the new value without disposing the old one.
        /// </summary>
        public Search Search
        {
            set { this.search = value; }
        }

        public string Command
        {
            set { this.m_command = value; }
        }
        public List<SearchListingColumn> Columns
        {
            set { this.m_columns = value; }
        }
        public List<ListingRow> Results
        {
            set { this.m_results = value; }
        }
        public DisplayType EntryPropsDisplay
        {
            set { this.m_entryPropsDisplay = value; }
        }
        public DisplayType ContextHitDisplay
        {
            set { this.m_contextHitDisplay = value; }
        }
        public DisplayType MetadataDisplay
        {
            set { this.m_metadataDisplay = value; }
        }
        public DisplayType UserSelectedFieldsDisplay
        {
            set { this.m_userSelectedFieldsDisplay = value; }
        }
        public DisplayType ThumbnailsDisplay
        {
            set { this.m_thumbnailsDisplay = value; }
        }
        public bool ShowUserPropertiesAsList
        {
            set { this.m_showUserPropertiesAsList = value; }
        }
        public bool ShowMetadataAsList
        {
            set { this.m_showMetadataAsList = value; }
        }
        public bool ShowEmptyUserProperties
        {
            set { this.m_showEmptyUserProperties = value; }
        }
        /// <summary>
        /// Sort columns and SortAscending are written separately, so a snapshot taken between the
        /// two calls pairs the new columns with the old direction.
        /// </summary>
        public SortColumn[] SortColumns
        {
            set { this.m_sortColumns = value; }
        }
        public bool SortAscending
        {
            set { this.m_sortAscending = value; }
        }
        public int HitCount
        {
            set { this.m_hitCount = value; }
        }
        public String[] PropertiesOrder
        {
            set { m_propertiesOrder = value; }
        }

        /// <summary>
        /// These two setters feed the last two snapshot constructor arguments.
        /// </summary>
        public bool HideRelevanceColumn { set { m_hideRelevanceColumn = value;} }
        public String ColumnsCookieLastModified{set{m_columnCookieLastModified = value;}}
    }
    /// <summary>
    /// Snapshot returned by CurrentListingObject; searchObject receives the holder's search field.
    /// </summary>
    public class ActiveSearchListingObject
    {
        public string command;
        public List<SearchListingColumn> columns;
        public List<ListingRow> results;
        public DisplayType entryPropsDisplay;
        public DisplayType contextHitDisplay;
        public DisplayType metadataDisplay;
        public DisplayType userSelectedFieldsDisplay;
        public DisplayType thumbnailsDisplay;
        public bool showUserPropertiesAsList;
        public bool showMetadataAsList;
        public bool showEmptyUserProperties;
        public SortColumn[] sortColumns;
        public bool sortAscending;
        public int hitCount;
        public string[] propertiesOrder;
        public SearchResultListing listing;
        public Search searchObject;
        public int thumbnailMaxSize;
        public string[] entryProperties;
        public int contextHitMaxListSize;
        public int numColumns;
        public bool showEmptyFields;
        public SearchListingSettings Params;
        public bool hideRelevanceColumn;
        public String ColumnsCookieLastModified;
        /// <summary>
        /// Copies each argument into the field of the same name, except that columnCookieLastMod
        /// goes to ColumnsCookieLastModified.
        /// </summary>
        public ActiveSearchListingObject(string command, List<SearchListingColumn> columns,
                                List<ListingRow> results, DisplayType entryPropsDisplay,
                                DisplayType contextHitDisplay, DisplayType metadataDisplay,
                                DisplayType userSelectedFieldsDisplay,
                                DisplayType thumbnailsDisplay,
                                bool showUserPropertiesAsList,
                                bool showMetadataAsList,
                                bool showEmptyUserProperties,
                                SortColumn[] sortColumns,
                                bool sortAscending,
                                int hitCount,
                                string[] propertiesOrder, SearchResultListing listing, Search searchObject,
                                int thumbnailMaxSize, string[] entryProperties, int contextHitMaxListSize, int numColumns, bool showEmptyFields
                                , SearchListingSettings Params, bool hideRelevanceColumn, string columnCookieLastMod
        )
        {
            this.command = command;
            this.columns = columns;
            this.results = results;
            this.entryPropsDisplay = entryPropsDisplay;
            this.contextHitDisplay = contextHitDisplay;
            this.metadataDisplay = metadataDisplay;
            this.userSelectedFieldsDisplay = userSelectedFieldsDisplay;
            this.thumbnailsDisplay = thumbnailsDisplay;
            this.showUserPropertiesAsList = showUserPropertiesAsList;
            this.showMetadataAsList = showMetadataAsList;
            this.showEmptyUserProperties = showEmptyUserProperties;
            this.sortColumns = sortColumns;
            this.sortAscending = sortAscending;
            this.hitCount = hitCount;
            this.propertiesOrder = propertiesOrder;
            this.listing = listing;
            this.searchObject = searchObject;
            this.thumbnailMaxSize = thumbnailMaxSize;
            this.entryProperties = entryProperties;
            this.contextHitMaxListSize = contextHitMaxListSize;
            this.numColumns = numColumns;
            this.showEmptyFields = showEmptyFields;
            this.Params = Params;
            this.hideRelevanceColumn = hideRelevanceColumn;
            this.ColumnsCookieLastModified = columnCookieLastMod;
        }
    }
}
