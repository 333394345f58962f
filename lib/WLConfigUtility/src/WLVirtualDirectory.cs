/*
 * Holds the settings of one virtual directory as a case-insensitive map of names to stored
 * strings, read through typed getters that fall back along the chain of default-settings objects
 * and then to a built-in default. An object can be built in code or read from XML, and ToXml
 * writes back the same shape the XML constructor reads. An object with no defaults is itself the
 * default settings: its values are attributes of its own element, and it writes neither login
 * entries nor bookmarks. Setters store invariant-culture text, and assigning null removes the
 * value so the fallback applies again.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>
    /// The settings of one WebLink virtual directory (site). Each setting has an effective value
    /// (X: the value assigned to this directory, else the configuration's DefaultSettings, else the
    /// built-in default) and an assigned form (AssignedX: only what this directory sets).
    /// Stored as &lt;VirtualDirectory Name SiteID&gt;&lt;Settings .../&gt;&lt;LoginEntry .../&gt;*&lt;Bookmarks/&gt;&lt;/VirtualDirectory&gt;.
    /// </summary>
    public class WLVirtualDirectory
    {
        /// <summary>
        /// Child element that holds a directory's own values; the default settings have none,
        /// because their values sit on their own element.
        /// </summary>
        private const string SETTINGS_ELEMENT = "Settings";

        /// <summary>
        /// Link to the next object in the fallback chain; null marks this object as the default
        /// settings, which changes how it is read from XML and written back.
        /// </summary>
        private readonly WLVirtualDirectory m_defaults;
        /// <summary>
        /// Only values assigned here, never fallback values; keys ignore case, so "smtpserver" and
        /// "SMTPServer" address the same entry.
        /// </summary>
        private readonly Dictionary<string, string> m_values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Not readonly because ClearRepositories replaces the whole list.
        /// </summary>
        private List<LoginEntry> m_loginEntries = new List<LoginEntry>();
        private BookmarkConfiguration m_bookmarks = new BookmarkConfiguration();

        /// <summary>
        /// Starts with no assigned values, so every setting reads from defaultSettings, then from
        /// its built-in default.
        /// </summary>
        public WLVirtualDirectory(WLVirtualDirectory defaultSettings, string name, int siteId)
        {
            m_defaults = defaultSettings;
            Name = name;
            SiteID = siteId;
        }

        internal WLVirtualDirectory(WLVirtualDirectory defaultSettings, XElement element)
        {
            m_defaults = defaultSettings;
            // A missing Name becomes empty; a SiteID that is missing or not an integer becomes 1,
            // e.g. SiteID="abc" gives 1.
            Name = (string)element.Attribute("Name") ?? string.Empty;
            int siteId;
            SiteID = int.TryParse((string)element.Attribute("SiteID"), out siteId) ? siteId : 1;
            // The default settings carry their values as attributes of their own element.
            XElement settings = defaultSettings == null ? element : element.Element(SETTINGS_ELEMENT);
            // A directory element without a Settings child keeps no assigned values and reads
            // everything through the fallback.
            if (settings != null)
            {
                foreach (XAttribute attribute in settings.Attributes())
                {
                    // On the default settings' element, Name and SiteID share the element with the
                    // values, so they are skipped rather than read as settings.
                    if (defaultSettings == null && (attribute.Name == "Name" || attribute.Name == "SiteID"))
                    {
                        continue;
                    }
                    // Because keys ignore case, attributes that differ only in case collapse into
                    // one entry, and the later one wins.
                    m_values[attribute.Name.LocalName] = attribute.Value;
                }
            }
            // Login entries and bookmarks are read for the default settings too, but ToXml writes
            // them only for a directory that has defaults.
            foreach (XElement entry in element.Elements(LoginEntry.ELEMENT))
            {
                m_loginEntries.Add(new LoginEntry(entry));
            }
            // Passes the Bookmarks child as found, which is null when the element has none.
            m_bookmarks = new BookmarkConfiguration(element.Element(BookmarkConfiguration.ELEMENT));
        }

        /// <summary>The configuration that holds this directory (saved by SaveBookmarkConfiguration).</summary>
        internal WLConfig Owner { get; set; }

        public string Name { get; set; }

        public int SiteID { get; set; }

        /// <summary>The account whose custom files (search forms) this directory uses; not stored.</summary>
        public string AccountId { get; set; }

        #region Repositories

        /// <summary>
        /// Returns the live list, so entries added through it are kept and written by ToXml.
        /// </summary>
        public List<LoginEntry> LoginEntries
        {
            get { return m_loginEntries; }
        }

        public void AddRepository(RepositoryInfo info)
        {
            m_loginEntries.Add(new LoginEntry(info));
        }

        /// <summary>
        /// Assigns a new list instead of clearing, so a list taken earlier from LoginEntries keeps
        /// its entries and is no longer the stored one.
        /// </summary>
        public void ClearRepositories()
        {
            m_loginEntries = new List<LoginEntry>();
        }

        /// <summary>
        /// First entry with that DBID, or null when none matches.
        /// </summary>
        public LoginEntry GetLoginEntryByDBID(int dbid)
        {
            return m_loginEntries.Find(delegate(LoginEntry entry) { return entry.DBID == dbid; });
        }

        public LoginEntry GetLoginEntryByRepoName(string repoName)
        {
            return m_loginEntries.Find(delegate(LoginEntry entry)
            {
                // Database names match ignoring case; the first match wins.
                return string.Equals(entry.Database, repoName, StringComparison.OrdinalIgnoreCase);
            });
        }

        /// <summary>The entry of DefaultDBID, else the first entry, else null.</summary>
        public LoginEntry GetDefaultLoginEntry()
        {
            // Uses the effective DefaultDBID, which may come from the default settings, and does
            // not check EnableDefaultDBID. With DefaultDBID 0 and no entry of DBID 0, the first
            // entry is returned.
            LoginEntry entry = GetLoginEntryByDBID(DefaultDBID);
            if (entry == null && m_loginEntries.Count > 0)
            {
                entry = m_loginEntries[0];
            }
            return entry;
        }

        #endregion

        #region Bookmarks and search forms

        public BookmarkConfiguration BookmarkConfiguration
        {
            get { return m_bookmarks; }
        }

        /// <summary>Keeps the bookmarks and saves the configuration that holds this directory.</summary>
        public void SaveBookmarkConfiguration(BookmarkConfiguration configuration)
        {
            // Null is kept as an empty configuration so ToXml can always write m_bookmarks;
            // without an Owner the change stays in memory only.
            m_bookmarks = configuration ?? new BookmarkConfiguration();
            if (Owner != null)
            {
                Owner.Save();
            }
        }

        /// <summary>The search forms of this directory, kept among the account's custom files.</summary>
        public SearchFormListing SearchFormListing
        {
            // A new listing is built on each read, with a null AccountId passed as an empty
            // string.
            get { return new SearchFormListing(new CustomizationHelper(AccountId ?? string.Empty, WLConfigHelper.UseWebStorage, Name)); }
        }

        #endregion

        #region Welcome page and navigation

        /// <summary>
        /// Each setting has an effective getter (assigned, else default settings, else the literal
        /// default here) and, for many, an Assigned form that reads this directory only; both forms
        /// write the same key.
        /// </summary>
        public string CustomTitle { get { return GetString("CustomTitle", string.Empty); } set { Set("CustomTitle", value); } }
        public string CustomWelcomeText { get { return GetString("CustomWelcomeText", string.Empty); } set { Set("CustomWelcomeText", value); } }
        public bool HideWelcomeSearch { get { return GetBool("HideWelcomeSearch", false); } set { Set("HideWelcomeSearch", value); } }
        public bool ShowBrowseLink { get { return GetBool("ShowBrowseLink", true); } set { Set("ShowBrowseLink", value); } }
        public bool ShowSearchLink { get { return GetBool("ShowSearchLink", true); } set { Set("ShowSearchLink", value); } }
        public bool ShowHomeLink { get { return GetBool("ShowHomeLink", true); } set { Set("ShowHomeLink", value); } }
        public bool ShowPreferencesLink { get { return GetBool("ShowPreferencesLink", true); } set { Set("ShowPreferencesLink", value); } }
        public bool EnableWelcomeGridView { get { return GetBool("EnableWelcomeGridView", false); } set { Set("EnableWelcomeGridView", value); } }
        public bool EnableSearchGridView { get { return GetBool("EnableSearchGridView", false); } set { Set("EnableSearchGridView", value); } }
        public bool EnableCustomSearchGridView { get { return GetBool("EnableCustomSearchGridView", false); } set { Set("EnableCustomSearchGridView", value); } }

        #endregion

        #region Document viewer and watermark

        /// <summary>PAN or ZOOM.</summary>
        public string ImageViewerCursor { get { return GetString("ImageViewerCursor", "PAN"); } set { Set("ImageViewerCursor", value); } }
        /// <summary>
        /// Returns null when only the default settings set the cursor, while ImageViewerCursor
        /// would return that inherited value.
        /// </summary>
        public string AssignedImageViewerCursor { get { return GetAssigned("ImageViewerCursor"); } set { Set("ImageViewerCursor", value); } }
        public string ImageViewerZoom { get { return GetString("ImageViewerZoom", string.Empty); } }
        public string AssignedImageViewerZoom { get { return GetAssigned("ImageViewerZoom"); } set { Set("ImageViewerZoom", value); } }
        public bool ShowDocViewBreadcrumb { get { return GetBool("ShowDocViewBreadcrumb", true); } }
        /// <summary>
        /// The assigned form parses with bool.TryParse, so stored text that is not true or false in
        /// some casing reads as null; the effective getter parses through
        /// WLConfigHelper.GetBooleanValue instead.
        /// </summary>
        public bool? AssignedShowDocViewBreadcrumb { get { return GetAssignedBool("ShowDocViewBreadcrumb"); } set { Set("ShowDocViewBreadcrumb", value); } }
        public bool HighlightSearchEngineParameters { get { return GetBool("HighlightSearchEngineParameters", true); } }
        public bool? AssignedHighlightSearchEngineParameters { get { return GetAssignedBool("HighlightSearchEngineParameters"); } set { Set("HighlightSearchEngineParameters", value); } }
        public bool DisableDocViewerAnnDefault { get { return GetBool("DisableDocViewerAnnDefault", false); } }
        public bool? AssignedDisableDocViewerAnnDefault { get { return GetAssignedBool("DisableDocViewerAnnDefault"); } set { Set("DisableDocViewerAnnDefault", value); } }
        /// <summary>
        /// Reads the key EnableWatermark, the same key AssignedEnableWatermark writes.
        /// </summary>
        public bool EnableWM { get { return GetBool("EnableWatermark", false); } }
        public bool? AssignedEnableWatermark { get { return GetAssignedBool("EnableWatermark"); } set { Set("EnableWatermark", value); } }
        public string WatermarkText { get { return GetString("WatermarkText", string.Empty); } }
        public string AssignedWatermarkText { get { return GetAssigned("WatermarkText"); } set { Set("WatermarkText", value); } }
        public bool PreferEdocOnPDFDownload { get { return GetBool("PreferEdocOnPDFDownload", false); } }

        #endregion

        #region Search

        /// <summary>Letters of the quick-search kinds offered: T text, E entry name, F fields, A annotations (default T and E, as QuickSearchOptions without a configuration).</summary>
        public string QuickSearchTypes { get { return GetString("QuickSearchTypes", "TE"); } }
        public string AssignedQuickSearchTypes { get { return GetAssigned("QuickSearchTypes"); } set { Set("QuickSearchTypes", value); } }
        /// <summary>OFF, LETTERS or PERCENTAGE.</summary>
        public string SearchFuzzyType { get { return GetString("SearchFuzzyType", "OFF"); } }
        public string AssignedSearchFuzzyType { get { return GetAssigned("SearchFuzzyType"); } set { Set("SearchFuzzyType", value); } }
        /// <summary>
        /// Text that is not an invariant integer, such as "" or "2.5", gives the built-in 0.
        /// </summary>
        public int SearchFuzzyParam { get { return GetInt("SearchFuzzyParam", 0); } }
        public int AssignedSearchFuzzyParam { get { return GetInt("SearchFuzzyParam", 0); } set { Set("SearchFuzzyParam", value); } }
        public bool ResolveShortcuts { get { return GetBool("ResolveShortcuts", true); } }
        public bool? AssignedResolveShortcuts { get { return GetAssignedBool("ResolveShortcuts"); } set { Set("ResolveShortcuts", value); } }
        public int MinFieldsInTemplateSearch { get { return GetInt("MinFieldsInTemplateSearch", 1); } }
        /// <summary>
        /// Null when unset here or not an integer, e.g. "1.5" gives null rather than 1.
        /// </summary>
        public int? AssignedMinFieldsInTemplateSearch { get { return GetAssignedInt("MinFieldsInTemplateSearch"); } set { Set("MinFieldsInTemplateSearch", value); } }
        public string SearchResultsSortColumn { get { return GetString("SearchResultsSortColumn", string.Empty); } set { Set("SearchResultsSortColumn", value); } }
        /// <summary>A (ascending) or D (descending).</summary>
        public string SearchResultsSortDirection { get { return GetString("SearchResultsSortDirection", "A"); } set { Set("SearchResultsSortDirection", value); } }

        #endregion

        #region E-mail

        public bool EnableEmail { get { return GetBool("EnableEmail", true); } }
        public bool? AssignedEnableEmail { get { return GetAssignedBool("EnableEmail"); } set { Set("EnableEmail", value); } }
        public string SMTPServer { get { return GetString("SMTPServer", string.Empty); } }
        public string AssignedSMTPServer { get { return GetAssigned("SMTPServer"); } set { Set("SMTPServer", value); } }
        public string ReplyAddress { get { return GetString("ReplyAddress", string.Empty); } }
        public string AssignedReplyAddress { get { return GetAssigned("ReplyAddress"); } set { Set("ReplyAddress", value); } }
        public string ProviderString { get { return GetString("ProviderString", string.Empty); } }
        public string AssignedProviderString { get { return GetAssigned("ProviderString"); } set { Set("ProviderString", value); } }
        public bool SmtpSsl { get { return GetBool("SmtpSsl", false); } }
        public bool? AssignedSmtpSsl { get { return GetAssignedBool("SmtpSsl"); } set { Set("SmtpSsl", value); } }
        public bool PasswordRequired { get { return GetBool("PasswordRequired", false); } }
        public bool? AssignedPasswordRequired { get { return GetAssignedBool("PasswordRequired"); } set { Set("PasswordRequired", value); } }
        public string Username { get { return GetString("Username", string.Empty); } }
        public string AssignedUsername { get { return GetAssigned("Username"); } set { Set("Username", value); } }
        /// <summary>The SMTP password, encrypted (IConfigurationData.Encrypt).</summary>
        public string Password { get { return GetString("Password", string.Empty); } }
        public string AssignedPassword { get { return GetAssigned("Password"); } set { Set("Password", value); } }
        public bool EnableCAPTCHA { get { return GetBool("EnableCAPTCHA", false); } }
        public bool? AssignedEnableCAPTCHA { get { return GetAssignedBool("EnableCAPTCHA"); } set { Set("EnableCAPTCHA", value); } }
        public bool EnableThrottling { get { return GetBool("EnableThrottling", false); } }
        public bool? AssignedEnableThrottling { get { return GetAssignedBool("EnableThrottling"); } set { Set("EnableThrottling", value); } }

        #endregion

        #region Login, security and logging

        /// <summary>
        /// Used by GetDefaultLoginEntry to pick the login entry; 0 when nothing in the chain sets
        /// it.
        /// </summary>
        public int DefaultDBID { get { return GetInt("DefaultDBID", 0); } }
        public int? AssignedDefaultDBID { get { return GetAssignedInt("DefaultDBID"); } set { Set("DefaultDBID", value); } }
        public bool EnableDefaultDBID { get { return GetBool("EnableDefaultDBID", true); } set { Set("EnableDefaultDBID", value); } }
        /// <summary>A WLLogLevel value: entries at least this severe are logged.</summary>
        public int LogLevel { get { return GetInt("LogLevel", (int)WLLogLevel.Error); } }
        /// <summary>
        /// Stored as the number's text, so assigning WLLogLevel.Warning (2) writes "2", and entries
        /// of levels 0 to 2 are then logged.
        /// </summary>
        public int? AssignedLogLevel { get { return GetAssignedInt("LogLevel"); } set { Set("LogLevel", value); } }
        public bool LFDSEnabled { get { return GetBool("LFDSEnabled", false); } set { Set("LFDSEnabled", value); } }
        public string LFDSIssuerURL { get { return GetString("LFDSIssuerURL", string.Empty); } set { Set("LFDSIssuerURL", value); } }
        public bool UseSSL { get { return GetBool("UseSSL", false); } set { Set("UseSSL", value); } }
        public string ServerURL { get { return GetString("ServerURL", string.Empty); } set { Set("ServerURL", value); } }
        /// <summary>The trustee whose settings the designer edits as the public user's.</summary>
        public string PublicUserSID { get { return GetString("PublicUserSID", string.Empty); } set { Set("PublicUserSID", value); } }

        #endregion

        #region Temporary folders

        /// <summary>
        /// Without a value in the chain, the folder is InstallDir.Path\Cache\&lt;Name&gt;\PDF, e.g.
        /// Name "Sales" gives ...\Cache\Sales\PDF; the default path is computed on every read, even
        /// when a value is set.
        /// </summary>
        public string TemporaryPDFCache
        {
            get { return GetString("TemporaryPDFCache", DefaultCacheFolder("PDF")); }
        }

        public string TemporaryImageCache
        {
            get { return GetString("TemporaryImageCache", DefaultCacheFolder("Images")); }
        }

        private string DefaultCacheFolder(string kind)
        {
            // A null or empty Name drops that level, since combining with an empty part returns
            // the first path, giving ...\Cache\PDF.
            return Path.Combine(Path.Combine(Path.Combine(InstallDir.Path, "Cache"), Name ?? string.Empty), kind);
        }

        #endregion

        #region Storage

        /// <summary>
        /// For a directory, writes Name and SiteID attributes, a Settings child with the values,
        /// the login entries and the bookmarks; for the default settings, writes the values as
        /// attributes of the element itself and nothing else.
        /// </summary>
        internal XElement ToXml(string elementName)
        {
            XElement element = new XElement(elementName);
            XElement settings = element;
            if (m_defaults != null)
            {
                element.SetAttributeValue("Name", Name);
                element.SetAttributeValue("SiteID", SiteID);
                settings = new XElement(SETTINGS_ELEMENT);
                element.Add(settings);
            }
            foreach (KeyValuePair<string, string> pair in m_values)
            {
                // Only assigned values are written, so inherited values are not copied into each
                // directory.
                settings.SetAttributeValue(pair.Key, pair.Value);
            }
            if (m_defaults != null)
            {
                foreach (LoginEntry entry in m_loginEntries)
                {
                    element.Add(entry.ToXml());
                }
                element.Add(m_bookmarks.ToXml());
            }
            return element;
        }

        /// <summary>
        /// Null means not set here; an assigned empty string counts as set.
        /// </summary>
        private string GetAssigned(string name)
        {
            string value;
            return m_values.TryGetValue(name, out value) ? value : null;
        }

        /// <summary>The assigned value, else the default settings' value, else null.</summary>
        private string GetRaw(string name)
        {
            string value = GetAssigned(name);
            // Walks up the defaults chain until a value is found. An assigned empty string stops
            // the walk, e.g. SMTPServer="" on a directory hides the default settings' server.
            if (value == null && m_defaults != null)
            {
                value = m_defaults.GetRaw(name);
            }
            return value;
        }

        /// <summary>
        /// Null removes the value so the fallback takes over again; a bool? or int? without a value
        /// also arrives as null, since boxing it gives null. Other values become invariant text,
        /// e.g. true becomes "True" and 1234 becomes "1234".
        /// </summary>
        private void Set(string name, object value)
        {
            if (value == null)
            {
                m_values.Remove(name);
            }
            else
            {
                m_values[name] = Convert.ToString(value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// An inherited or assigned empty string is returned as is; only a value absent from the
        /// whole chain gives defaultValue.
        /// </summary>
        private string GetString(string name, string defaultValue)
        {
            return GetRaw(name) ?? defaultValue;
        }

        private bool GetBool(string name, bool defaultValue)
        {
            return WLConfigHelper.GetBooleanValue(GetRaw(name), defaultValue);
        }

        /// <summary>
        /// The first value found in the chain is parsed; if it is not an integer the result is the
        /// built-in default, not a value set further up the chain.
        /// </summary>
        private int GetInt(string name, int defaultValue)
        {
            int result;
            return int.TryParse(GetRaw(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : defaultValue;
        }

        private bool? GetAssignedBool(string name)
        {
            bool result;
            return bool.TryParse(GetAssigned(name), out result) ? result : (bool?)null;
        }

        private int? GetAssignedInt(string name)
        {
            int result;
            return int.TryParse(GetAssigned(name), NumberStyles.Integer, CultureInfo.InvariantCulture, out result) ? result : (int?)null;
        }

        #endregion
    }
}
