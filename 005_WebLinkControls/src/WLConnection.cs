/*
 * Holds the state of one web client connection to a repository: the repository session, its
 * registration, the data source id, the matching login entry from configuration, and many settings
 * that are fetched lazily and then cached. Caches are kept in three places. A static map keyed by
 * InstanceGuid gives each connection its own RepositoryCacheManager, which many properties
 * delegate to. Web storage, keyed by SessionID, holds the locale, the listings, the open search
 * cache, export keys and PDF jobs across requests. Expiring caches on the instance hold file info,
 * media files and read streams. Only five values are serialized, and the other fields are rebuilt
 * on demand. Destroy or DeleteSessionCache removes a connection's cache manager from the static
 * map.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using System.Diagnostics;

using WebLinkCommon;

using Util;
using Web.Util;

using Obnevio.IdentityModel;
using Obnevio.RepositoryAccess;
using Obnevio.RepositoryAccess.Audit;

using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

// -------------------------------------------------
// WLConnection
// -------------------------------------------------
namespace WebLinkControls
{
    /// <summary>
    /// Implements ISerializable, so only the values written in GetObjectData and read back in the
    /// protected constructor survive serialization. Every other field restarts from its initializer
    /// or default value.
    /// </summary>
    [Serializable]
    public class WLConnection : System.Runtime.Serialization.ISerializable
    {
        // -------------------------------------------------
        // Class properties
        // -------------------------------------------------
        [NonSerialized()]
        private Internationalizer m_strings;
        /// <summary>
        /// Backing field for ConnectionLocale, which fills it from session web storage on first
        /// read.
        /// </summary>
        private ConnectionLocale m_connectionLocale;
        /// <summary>
        /// Static and shared by all instances. It is set by each call to the public constructor and
        /// read by LogError, so it stays null until one connection has been built that way.
        /// </summary>
        private static string m_assemblyVersion;

        /// <summary>
        /// Process-wide map that gives each connection, by InstanceGuid, its own cache manager.
        /// Destroy and DeleteSessionCache remove entries, and the RepositoryCacheManager getter
        /// adds a new one when the guid is missing.
        /// </summary>
        private static ConcurrentDictionary<Guid, RepositoryCacheManager> globalRepositoryCacheMap = new ConcurrentDictionary<Guid, RepositoryCacheManager>();

        // -------------------------------------------------
        // Active connection properties
        // -------------------------------------------------

        // Reference to Repository Access objects
        private RepositoryRegistration m_repoReg;
        /// <summary>
        /// Set and read only through VdirName.
        /// </summary>
        private string m_vdirName;
        private Session m_session;
        /// <summary>
        /// Stored normalized through GetValidDbid whenever a non-empty value is given. While it is
        /// empty, the DBID getter tries to fill it from LoginEntry.
        /// </summary>
        private string m_strDBID;
        /// <summary>
        /// Cached result of the configuration lookup in LoginEntry. It is not serialized, so the
        /// lookup runs again after deserialization.
        /// </summary>
        private LoginEntry m_loginEntry;
        /// <summary>
        /// Field initializers also run before the deserialization constructor body, so this lock is
        /// never null even though it is marked NonSerialized.
        /// </summary>
        [NonSerialized()]
        public readonly Object ActiveFolderListingLock = new Object();
        /// <summary>
        /// Local copy of the folder listing. After the first read it is written back to web storage
        /// on each access.
        /// </summary>
        private ActiveFolderListing m_ActiveFolderListing;
        [NonSerialized()]
        public readonly Object ActiveSearchListingLock = new Object();

        // Session Information
        [NonSerialized()]
        private static UesHelper s_uesHelper;
        /// <summary>
        /// Makes RootFolderId read the user setting only once per instance, even when that read
        /// fails.
        /// </summary>
        private bool m_retrievedRoot;
        /// <summary>
        /// Overwritten from the session on each read of DisplayedExpirationWarning while m_session
        /// is set.
        /// </summary>
        private bool m_DisplayedExpirationWarning;
        /// <summary>
        /// Overwritten from the session on each read of DaysToExpiration while m_session is set,
        /// and 0 otherwise.
        /// </summary>
        private int m_daysToExpiration;
        private string m_displayName;
        private bool m_bLoggedInWithPassword;
        private string m_accountId;
        private bool m_showLatestVersionOnly;

        /// <summary>
        /// Set after the first load attempt in GetAuditReasons, whether that attempt succeeded or
        /// not.
        /// </summary>
        private bool InitializedAuditReasons;
        /// <summary>
        /// Audit reasons grouped by event type. It is filled once per instance by GetAuditReasons.
        /// </summary>
        private ConcurrentDictionary<AuditEventType, List<AuditReason>> AuditReasons;

        /// <summary>
        /// Created on first use by the OpenEntries getter.
        /// </summary>
        [NonSerialized()]
        private OpenEntries m_OpenEntries;

        [NonSerialized()]
        private OpenSearchCache m_openSearchCache;
        /// <summary>
        /// Defaults to the folder id 1. RootFolderId also falls back to 1 when the setting is
        /// missing, not numeric, or not positive.
        /// </summary>
        private int m_rootFolderId = 1;

        private ArrayList m_DefaultColumns = new ArrayList();
        /// <summary>
        /// Reloaded from session web storage by each export-key method before use, so it is only a
        /// working reference.
        /// </summary>
        private IDictionary<string, ExportInfo> m_validExportKeys;

        /// <summary>
        /// Per-connection cache of EFileInfo by document id, filled by GetEFileInfo.
        /// </summary>
        private ExpiringCache<int, EFileInfo> m_mruEFileInfo = new ExpiringCache<int, EFileInfo>();
        /// <summary>
        /// Per-connection cache of MediaFile objects by document id, filled by GetMediaFile and
        /// pruned by IsMediaCached.
        /// </summary>
        private DisposableExpiringCache<int, MediaFile> m_mediaFiles = new DisposableExpiringCache<int, MediaFile>(300);

        /// <summary>
        /// Read streams by document id, filled by GetLfElectFileReadStream on the connection that
        /// belongs to the current request.
        /// </summary>
        [NonSerialized()]
        private ExpiringCache<int, ObnevioReadStream> m_lfElectFileReadStreamCache = new ExpiringCache<int, ObnevioReadStream>(60);

        private static object logLock = new object();

        //A connection object need to at least have a session id, a repository registration, and sessoin objects.
        //Other objects can be created on demand.
        public WLConnection(Internationalizer strings, Session sess, RepositoryRegistration repoReg, string sessionId, string dbid)
        {
            m_strings = strings;
            m_session = sess;
            m_repoReg = repoReg;
            // Normalizes only a non-empty dbid. An empty one leaves the field null, so DBID later
            // falls back to the login entry.
            if (!String.IsNullOrEmpty(dbid))
                m_strDBID = dbid.GetValidDbid();
            m_daysToExpiration = 0;

            // Reads the file version of this assembly into the shared static field that LogError
            // prints at the top of each message.
            Assembly thisAssem = System.Reflection.Assembly.GetExecutingAssembly();
            m_assemblyVersion = FileVersionInfo.GetVersionInfo(thisAssem.Location).FileVersion;

            this.SessionID = sessionId;

            // A new guid for each connection, so two connections in the same web session get
            // separate cache managers and separate storage keys.
            InstanceGuid = Guid.NewGuid();

            // Uses the indexer, so an existing entry for the same guid would be replaced rather
            // than causing an error.
            globalRepositoryCacheMap[InstanceGuid] = new RepositoryCacheManager(this, InstanceGuid);
        }

        public void Destroy()
        {
            // Clearing the caches and closing the session are in separate try blocks, so a failure
            // while clearing the caches is logged and the session is still closed.
            try
            {
                RepositoryCacheManager repositoryCacheManagerToDestroy;
                // Removes the manager from the map before clearing it, so the map no longer hands
                // it out. A later read of RepositoryCacheManager adds a fresh one.
                globalRepositoryCacheMap.TryRemove(InstanceGuid, out repositoryCacheManagerToDestroy);

                if (repositoryCacheManagerToDestroy != null)
                    repositoryCacheManagerToDestroy.Clear(true);
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }

            try
            {
                // close the session and dipose of all associated resources
                if (m_session != null)
                    m_session.Close();
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }
        }

        // The special de-serialization constructor
        protected WLConnection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        {
            // Reads back the five values written by GetObjectData, under the same key names.
            // m_strings and m_assemblyVersion are not set here, and Strings rebuilds the former
            // when it is next read.
            m_session = (Session)info.GetValue("Session", typeof(Session));
            m_repoReg = (RepositoryRegistration)info.GetValue("RepositoryRegistration", typeof(RepositoryRegistration));
            this.SessionID = (string)info.GetValue("SessionID", typeof(string));
            InstanceGuid = (Guid)info.GetValue("InstanceGuid", typeof(Guid));
            // Goes through the DisplayName setter, so a stored name stops the getter from
            // computing a new one.
            DisplayName = (string)info.GetValue("DisplayName", typeof(string));
        }

        public void SetKeepAlive()
        {
            // Only an authenticated session is marked keep-alive. A null or unauthenticated
            // session is left unchanged.
            if (m_session != null && m_session.IsAuthenticated)
            {
                m_session.KeepAlive = true;
            }
        }

        //Serialize all session objects.
        public void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        {
            // The key names must match those read by the deserialization constructor.
            info.AddValue("Session", m_session);
            info.AddValue("RepositoryRegistration", m_repoReg);
            info.AddValue("SessionID", this.SessionID);
            info.AddValue("InstanceGuid", InstanceGuid);
            // Reads through the DisplayName getter, which may first resolve the name from the
            // server or the login entry.
            info.AddValue("DisplayName", DisplayName);
        }

        public Internationalizer Strings
        {
            get
            {
                // Covers instances that were deserialized, where the NonSerialized field starts
                // out null. The strings are loaded the first time they are needed.
                if (m_strings == null)
                {
                    m_strings = new Internationalizer();
                }

                if (!m_strings.LoadedStrings())
                {
                    m_strings.LoadStrings();
                }

                return m_strings;
            }
        }

        public ConnectionLocale ConnectionLocale
        {
            get
            {
                // Loads from storage only while the field is null. If storage has no locale, the
                // getter returns null and tries again on the next read.
                if (m_connectionLocale == null)
                {
                    // Load our connection locale out of web storage
                    IStateServer storage = WebStorageUtil.GetWebStorage(SessionID);
                    IPersistedObject<ConnectionLocale> connLocaleObj = storage.GetPersistedObject<ConnectionLocale>("ConnectionLocale", WebStorageTech.Default, WebStorageType.Session);
                    if (connLocaleObj != null && connLocaleObj.Value != null)
                    {
                        m_connectionLocale = connLocaleObj.Value;
                    }
                }
                return m_connectionLocale;
            }
            set
            {
                m_connectionLocale = value;

                // Save our connection locale to web storage
                IStateServer storage = WebStorageUtil.GetWebStorage(SessionID);
                // Writes through to session web storage on every set, including a null value, so
                // other requests using this SessionID see the change.
                storage.AddPersistedObject("ConnectionLocale", m_connectionLocale, WebStorageTech.Default, WebStorageType.Session);
            }
        }

        // Calculate the timezone offset for the date based on the timezone name of the connection obtained from the server.
        // The timezone offset is in minutes.
        public double GetTimeZoneOffsetForDate(DateTime dt)
        {
            // Without a locale the offset is 0 minutes, so dates stay unshifted.
            if (this.ConnectionLocale == null)
            {
                return 0;
            }
            double offsetMinutes = this.ConnectionLocale.GetTimeZoneOffsetForDate(dt);
            return offsetMinutes;
        }

        // Sesison ID this connection relates to
        public string SessionID { get; set; }
        public string SafeSessionID
        {
            get
            {
                // Passes the raw session id through PersistentBase.SafeSessionId and returns the
                // result.
                return Obnevio.WebAccess.WebStorage.PersistentBase.SafeSessionId(this.SessionID);
            }
        }

        // Instance guid to distinguish this connection from other connections within the same WLSession.
        public Guid InstanceGuid { get; private set; }

        // Contains configuration options for this connection
        public RepositoryRegistration RepoReg { get { return m_repoReg; } }

        // Reference to Repository Access cache objects
        public SettingsCache SettingsCache { get { return RepositoryCacheManager.GetSettingsCache(this); } }
        public string Name 
        {
            get
            {
                if (m_repoReg != null)
                {
                    return m_repoReg.Name;
                }
                else
                {
                    return "";
                }
            }
        }

        public string VdirName
        {
            get
            {
                return m_vdirName;
            }
            set
            {
                m_vdirName = value;
            }
        }
        public TrusteeInfo TrusteeInfo { get { return RepositoryCacheManager.GetTrusteeInfo(this); } }

        // Cache for quick word/field location lookups.
        public WordLocationCache WordLocationCache { get { return RepositoryCacheManager.WordLocationCache; } }

        // Note - the server cache doesn't need to be separate per session as the server is either
        // local or remote
        public Server Server { get { return RepositoryCacheManager.GetServer(this); } }

        public Session Session
        {
            get
            {
                // A session that exists but has lost its connection is reported as null. Methods
                // that must close it use m_session directly instead.
                if (m_session == null || !m_session.IsConnected)
                    return null;

                return m_session;
            }
            internal set
            {
                // A session can be assigned only while none is held. TerminateConnection clears
                // the field, which allows a new assignment.
                if (m_session != null)
                    throw new InvalidOperationException();

                m_session = value;
            }
        }

        public bool IsNullSession()
        {
            return m_session == null;
        }

        // Note, this is an expensive call and should only be called once per page load to determine
        // whether the session is disconnected.
        public bool IsConnected()
        {
            // Checks the field first, so a null session returns false without calling into it.
            return !IsNullSession() && m_session.IsConnected;
        }

        public RepositoryCacheManager RepositoryCacheManager
        {
            get
            {
                // Recreates a manager when the guid has no entry, for example after Destroy or
                // DeleteSessionCache, or for a deserialized instance whose guid was never added in
                // this process.
                return globalRepositoryCacheMap.GetOrAdd(InstanceGuid, (unused) => new RepositoryCacheManager(this, InstanceGuid));
            }
        }

        public static void DeleteSessionCache(String sessionID)
        {
            // Works over a snapshot of the keys, so other threads can add or remove entries while
            // the loop runs.
            var keys = globalRepositoryCacheMap.Keys.ToArray();
            foreach (Guid guid in keys)
            {
                RepositoryCacheManager repositoryCacheManager;
                // Matches on the session id that the manager itself holds, so every connection
                // belonging to that web session is cleared.
                if (globalRepositoryCacheMap.TryGetValue(guid, out repositoryCacheManager) && repositoryCacheManager.SessionID == sessionID)
                {
                    // be sure that a thread doesn't alter the globalRepositoryCacheMap in between checking if the right repository cache manager as with this sessionID and removing it.
                    globalRepositoryCacheMap.TryRemove(guid, out repositoryCacheManager);

                    if (repositoryCacheManager != null)
                    {
                        try
                        {
                            // A failure while clearing is logged as a warning, and the loop goes
                            // on to the remaining managers.
                            repositoryCacheManager.Clear(true);
                        }
                        catch (Exception e)
                        {
                            Logger.WriteLogEntry(e, WLLogLevel.Warning);
                        }
                    }
                }
            }
        }

        // Data source ID for this connection
        public string DBID
        {
            get
            {
                // Fills the id from the login entry on first read. If no login entry matches, the
                // value stays null or empty.
                if (String.IsNullOrEmpty(m_strDBID))
                {
                    if (LoginEntry != null)
                    {
                        m_strDBID = LoginEntry.DBID.ToString();
                    }
                }
                return m_strDBID;
            }
            set
            {
                m_strDBID = value;
                // Normalizes only non-empty values, so setting null or empty clears the id, and
                // the next read falls back to the login entry.
                if (!String.IsNullOrEmpty(m_strDBID))
                    m_strDBID = m_strDBID.GetValidDbid();
            }
        }

        public LoginEntry LoginEntry
        {
            get
            {
                if (m_loginEntry == null)
                {
                    WLVirtualDirectory wlVdir;
                    // Looks up the configuration for the account tied to this repository Name, and
                    // the virtual directory of the current application.
                    WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId(this.Name)).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out wlVdir);
                    foreach (LoginEntry entry in wlVdir.LoginEntries)
                    {
                        // The first entry whose Database equals Name, ignoring case, wins. If none
                        // matches, the field stays null and the lookup repeats on every read.
                        if ((entry != null) && entry.Database.Equals(Name, StringComparison.InvariantCultureIgnoreCase))
                        {
                            m_loginEntry = entry;
                            break;
                        }
                    }
                }

                return m_loginEntry;
            }
        }

        // Contains quick info for the last refreshed folder listing
        public ActiveFolderListing ActiveFolderListing
        {
            get
            {
                // The storage key includes InstanceGuid, so each connection in a web session has
                // its own folder listing.
                string activeFolderListingKey = "ActiveFolderListing/" + InstanceGuid.ToString();
                using (LockWrapper lockWrapper = new LockWrapper(ActiveFolderListingLock))
                {
                    IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
                    // The first read loads the listing from storage, or creates it. Later reads
                    // write the local copy back, so changes made to the returned object are
                    // persisted.
                    if (m_ActiveFolderListing == null)
                    {
                        IPersistedObject<ActiveFolderListing> activeFolderListingWrapper = storage.GetPersistedObject<ActiveFolderListing>(activeFolderListingKey, WebStorageTech.Default, WebStorageType.Session);
                        if (activeFolderListingWrapper.Value == null)
                        {
                            activeFolderListingWrapper.Value = new ActiveFolderListing(this);
                        }
                        m_ActiveFolderListing = activeFolderListingWrapper.Value;
                    }
                    else
                    {
                        storage.AddPersistedObject(activeFolderListingKey, m_ActiveFolderListing, WebStorageTech.Default, WebStorageType.Session);
                    }

                    // Points the listing back at this connection, because a stored listing may
                    // have been created by, or deserialized with, another instance.
                    m_ActiveFolderListing.m_conn = this;
                    return m_ActiveFolderListing;
                }
            }
        }

        public ActiveSearchListing ActiveSearchListing
        {
            get
            {
                string activeSearchListingKey = "ActiveSearchListing/" + InstanceGuid.ToString();
                using (LockWrapper lockWrapper = new LockWrapper(ActiveSearchListingLock))
                {
                    // Load our active search listing out of web storage
                    IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
                    // Unlike the folder listing, this listing is read from storage on every call
                    // and is not cached in a field.
                    IPersistedObject<ActiveSearchListing> activeSearchListingWrapper = storage.GetPersistedObject<ActiveSearchListing>(activeSearchListingKey, WebStorageTech.Default, WebStorageType.Session);
                    if (activeSearchListingWrapper.Value == null)
                    {
                        activeSearchListingWrapper.Value = new ActiveSearchListing(this);
                    }
                    else
                    {
                        // A stored listing whose connection is no longer logged in is replaced.
                        // Its old connection is destroyed first, so that connection's cache
                        // manager and session are released.
                        if (!WLConnectionManager.IsLoggedIn(activeSearchListingWrapper.Value.m_conn))
                        {
                            // if the web storage session is not associated with a current repository session, clear it out to a new active search listing.
                            activeSearchListingWrapper.Value.m_conn.Destroy();
                            activeSearchListingWrapper.Value = new ActiveSearchListing(this);
                        }
                    }

                    // Written back on every call, so a listing created or replaced here is
                    // persisted.
                    storage.AddPersistedObject(activeSearchListingKey, activeSearchListingWrapper.Value, WebStorageTech.Default, WebStorageType.Session);
                    return activeSearchListingWrapper.Value;
                }
            }
        }

        public string DbOrRepoParam
        {
            get
            {
                // In cloud mode the URL carries only the repository name. Otherwise it looks like
                // "dbid=" + DBID + "&repo=" + the escaped Name.
                if (WLConnectionManager.CloudMode)
                {
                    // To keep the URL smaller
                    return "repo=" + Uri.EscapeDataString(Name);
                }
                else
                {
                    // With DBID "3" and Name "My Repo", this gives "dbid=3&repo=My%20Repo".
                    return "dbid=" + DBID + "&repo=" + Uri.EscapeDataString(Name);
                }
            }
        }

        public Boolean MatchesDBID(string strReqDbid)
        {
            // An exact match with this connection's DBID is accepted at once, including when both
            // values are null.
            if (string.Equals(strReqDbid, DBID))
            {
                return true;
            }
            else
            {
                WLVirtualDirectory wlVdir;
                WLConfigHelper.GetConfiguration(WLConnectionManager.GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out wlVdir);
                // When the virtual directory has a single login entry, any requested id counts as
                // a match.
                if (wlVdir.LoginEntries.Count == 1)
                    return true;

                // When this connection holds the default DBID, a request is accepted unless it
                // names the DBID of a configured entry. For example, with default 2 and a request
                // for 5, the result is false if some entry has DBID 5 and true otherwise.
                if (wlVdir.EnableDefaultDBID && string.Equals(wlVdir.DefaultDBID.ToString(), DBID))
                {
                    foreach (LoginEntry entry in wlVdir.LoginEntries)
                    {
                        // An exact match is a match, regardless of default
                        if (entry.DBID.ToString().Equals(strReqDbid))
                            return false;
                    }
                    return true;
                }
                return false;
            }
        }

        public int OpenFolderId
        {
            // Stored on OpenEntries, so it shares that object's lifetime and is not serialized
            // with the connection.
            get { return OpenEntries.OpenFolderId; }
            set { OpenEntries.OpenFolderId = value; }
        }

        public int RootFolderId
        {
            get
            {
                // Reads the "[SETTINGS]RootId" user attribute once. If that read throws, the flag
                // is still set, so the current value is kept and the read is not retried.
                if (!m_retrievedRoot)
                {
                    try
                    {
                        UserSettings userSettings = SettingsCache.GetUserSettings(this);
                        string requestStr = userSettings.GetUserAttribute("[SETTINGS]RootId", true);
                        // A failed TryParse writes 0 to the field, so the next line must reset it
                        // to 1.
                        if (String.IsNullOrEmpty(requestStr) || !Int32.TryParse(requestStr, out m_rootFolderId))
                        {
                            m_rootFolderId = 1;
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry(e, WLLogLevel.Error);
                    }
                    m_retrievedRoot = true;
                }

                // Forces a positive id. A stored "0" or "-4" becomes 1.
                if (m_rootFolderId <= 0)
                {
                    m_rootFolderId = 1;
                }
                return m_rootFolderId;
            }
        }

        public ArrayList DefaultColumns
        {
            get { return m_DefaultColumns; }
        }

        public void AddDefaultColumn(object columnToAdd)
        {
            // Recreates the list if it has been lost, although the field initializer normally
            // provides one.
            if (m_DefaultColumns == null)
            {
                m_DefaultColumns = new ArrayList();
            }
            m_DefaultColumns.Add(columnToAdd);
        }

        internal void ClearCache(bool disposing = true)
        {
            // Clear out all our cached objects. We have to call this after ANY folder change.
            
            RepositoryCacheManager.Clear(disposing);
            // Clearing the manager is not guarded, so its exception propagates before the steps
            // below run. The two cleanups below are guarded separately, so one failing does not
            // skip the other.
            try
            {
                OpenEntries.CloseAll();
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Warning);
            }
            try
            {
                OpenSearchCache.CleanUpAll();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Warning);
            }
        }

        public bool TerminateConnection()
        {
            // Clears the field before closing, so the Session setter will accept a new session and
            // readers see null during the close. Returns false when no session was held.
            Session sessionToClose = this.m_session;
            this.m_session = null;

            if (sessionToClose != null)
            {
                sessionToClose.Close();
                return true;
            }

            return false;
        }

        public bool CleanUpConnection()
        {
            // These cleanups are not guarded. If either throws, the session is not returned to the
            // pool.
            OpenEntries.CloseAll();
            this.OpenSearchCache.CleanUpAll();

            WLConnectionManager connMgr = new WLConnectionManager(SessionID);
            // Passes the Session getter, which yields null for a disconnected session.
            return connMgr.ReturnSessionToPool(Name, Session);
        }

        public static UesHelper UesHelper
        {
            get
            {
                // Created on first use and shared by every connection through the static field.
                if (s_uesHelper == null)
                {
                    s_uesHelper = new UesHelper();
                }

                return s_uesHelper;
            }
        }

        public bool DisplayedExpirationWarning
        {
            get
            {
                // While a session field exists, its PasswordHasExpired value replaces whatever the
                // setter stored. The set value only lasts while m_session is null.
                if (m_session != null)
                {
                    m_DisplayedExpirationWarning = m_session.PasswordHasExpired;
                }
                return m_DisplayedExpirationWarning;
            }
            set
            {
                m_DisplayedExpirationWarning = value;
            }
        }

        public int DaysToExpiration
        {
            get
            {
                // Reads the warning-day count from the session whenever one is held. Otherwise the
                // last value is returned, which starts at 0.
                if (m_session != null)
                {
                    m_daysToExpiration = m_session.PasswordExpirationWarningDays;
                }
                return m_daysToExpiration;
            }
        }

        public string DisplayName
        {
            get
            {
                // For cloud repositories, display name comes from the server
                if (WLConnectionManager.CloudMode)
                {
                    // In cloud mode, the name is resolved only while it is empty and a connected
                    // session exists. A name given by the setter or by deserialization is kept.
                    if (String.IsNullOrEmpty(m_displayName) && Session != null)
                    {
                        // Servers with a version number below 1000, or that return no
                        // "DisplayName" option, fall back to the repository Name. The assignment
                        // inside the condition stores the option when one is returned.
                        if (Session.ServerVersionNumber < 1000 || string.IsNullOrEmpty(m_displayName = RepositoryOptions.GetOption("DisplayName", Session)))
                        {
                            m_displayName = Name;
                        }
                    }
                }

                else if (String.IsNullOrEmpty(m_displayName) && LoginEntry != null)
                {
                    // Outside cloud mode, the name comes from the login entry's display name,
                    // falling back to its Database when that is empty.
                    m_displayName = LoginEntry.DisplayName;
                    if (String.IsNullOrEmpty(m_displayName))
                    {
                        m_displayName = LoginEntry.Database;
                    }
                }
                return m_displayName;
            }
            set
            {
                m_displayName = value;
            }
        }

        public bool LoggedInWithPassword
        {
            get
            {
                // When a login entry is found, the value is always derived from its AutoLogin
                // flag, which overrides the setter.
                if (LoginEntry != null)
                {
                    m_bLoggedInWithPassword = !LoginEntry.AutoLogin;
                }
                return m_bLoggedInWithPassword;
            }
            set
            {
                m_bLoggedInWithPassword = value;
            }
        }

        public string AccountId
        {
            get
            {
                // Cached after the first lookup. A null result leaves the field null, so the
                // lookup runs again next time.
                if (m_accountId == null)
                    m_accountId = WLConnectionManager.GetAccountId();

                return m_accountId;
            }
        }

        public bool ShowLatestVersionOnly
        {
            get
            {
                // When a login entry is found, its setting replaces any value given through the
                // setter.
                if (LoginEntry != null)
                {
                    m_showLatestVersionOnly = LoginEntry.ShowLatestVersionOnly;
                }
                return m_showLatestVersionOnly;
            }
            set
            {
                m_showLatestVersionOnly = value;
            }
        }

        /// <summary>
        /// One key/value string pair held in PropertyCollection.languages.
        /// </summary>
        public class PropertyPair
        {
            public string key;
            public string value;
        }

        /// <summary>
        /// Holds a languages array of PropertyPair. The array is null until it is assigned.
        /// </summary>
        public class PropertyCollection
        {
            public PropertyPair[] languages = null;
        }

        public Dictionary<string, PropertyCollection> GetTemplateProperties(WLConnection conn)
        {
            // The conn argument, not this, is passed to the cache manager's helper. The same holds
            // for the field and tag variants below.
            return RepositoryCacheManager.GetTemplatePropertiesHelper(conn);
        }

        public Dictionary<string, PropertyCollection> GetFieldProperties(WLConnection conn)
        {
            return RepositoryCacheManager.GetFieldPropertiesHelper(conn);
        }

        public Dictionary<string, PropertyCollection> GetTagProperties(WLConnection conn)
        {
            return RepositoryCacheManager.GetTagPropertiesHelper(conn);
        }

        public OpenEntries OpenEntries
        {
            get
            {
                // Created on first use with this connection as its owner. It is not serialized, so
                // a deserialized instance starts a new one.
                if (m_OpenEntries == null)
                {
                    m_OpenEntries = new OpenEntries(this);
                }
                return m_OpenEntries;
            }
        }

        public PageCache PageCache
        {
            get { return RepositoryCacheManager.GetPageCache(this); }
        }

        public WebLinkControls.Tiling.ImageCache BitmapCache
        {
            get { return RepositoryCacheManager.BitmapCache; }
        }

        public FieldCache FieldCache
        {
            get { return RepositoryCacheManager.FieldCache; }
        }

        public OpenSearchCache OpenSearchCache
        {
            get
            {
                // Follows the same pattern as ActiveFolderListing: it loads or creates the cache
                // on first read, then writes the local copy back to storage under a key per
                // InstanceGuid on later reads.
                IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
                if (m_openSearchCache == null)
                {
                    IPersistedObject<OpenSearchCache> openSearchCacheWrapper = storage.GetPersistedObject<OpenSearchCache>("OpenSearchCache/" + InstanceGuid.ToString(), WebStorageTech.Default, WebStorageType.Session);
                    if (openSearchCacheWrapper.Value == null)
                    {
                        openSearchCacheWrapper.Value = new OpenSearchCache();
                    }
                    m_openSearchCache = openSearchCacheWrapper.Value;
                }
                else
                {
                    storage.AddPersistedObject("OpenSearchCache/" + InstanceGuid.ToString(), m_openSearchCache, WebStorageTech.Default, WebStorageType.Session);
                }
                return m_openSearchCache;
            }
        }

        public int GroupWatermarkIntensity
        {
            get { return RepositoryCacheManager.GetGroupWatermarkIntensity(this); }
        }

        public static void LogError(WLLogLevel Level, int ErrNo, string msg, Exception ex)
        {
            // The message is built only when the configured log level is at or above the given
            // level.
            if (LoginInterface.GetLogLevel() >= Level)
            {
                StringBuilder strMessage = new StringBuilder();
                // The first line shows the version from the shared static field, which stays null
                // until a connection has been built with the public constructor.
                strMessage.AppendFormat("WebLink {0}\n", m_assemblyVersion);
                if (!string.IsNullOrEmpty(msg))
                {
                    strMessage.AppendFormat("{0}: {1}\n", "Message", msg);
                }
                if (ex != null)
                {
                    strMessage.AppendFormat("{0}: {1}\n", "Message", ex.Message);
                    strMessage.AppendFormat("{0}: {1}\n", "Stack trace", ex.StackTrace);
                }
                // The error number is always the last line, after the optional message and
                // exception lines.
                strMessage.AppendFormat("{0}: {1}\n", "Error Number", ErrNo);
                Logger.WriteLogEntry(strMessage.ToString(), Level);
            }
        }

        public static void LogError(WLLogLevel Level, int ErrNo, Exception ex)
        {
            WLConnection.LogError(Level, ErrNo, null, ex);
        }

        public static void LogError(WLLogLevel Level, int ErrNo, string Msg)
        {
            WLConnection.LogError(Level, ErrNo, Msg, null);
        }

        public bool HasExportKey(int keyVal, int docID)
        {
            string key = keyVal.ToString();
            bool isKeyExist = false;
            IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
            // The "ExportKeys/" dictionary has no InstanceGuid in its key, so all connections in
            // the same web session share it.
            m_validExportKeys = storage.GetDictionary<ExportInfo>("ExportKeys/", true, WebStorageTech.Default, WebStorageType.Session);
            // Expired keys are purged first, so a key past its expiry is reported as missing.
            this.RemoveExpiredExportKeys();
            if (m_validExportKeys.ContainsKey(key))
            {
                // A key is single-use. It is consumed only when the document id matches:
                // AddExportKey(42, 7) followed by HasExportKey(42, 7) within three minutes returns
                // true once, while HasExportKey(42, 8) returns false and leaves the key in place.
                if (m_validExportKeys[key].DocId == docID)
                {
                    m_validExportKeys.Remove(key);
                    isKeyExist = true;
                }
            }
            return isKeyExist;
        }

        public bool AddExportKey(int keyVal, int docID)
        {
            string key = keyVal.ToString();
            this.RemoveExpiredExportKeys();
            IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
            m_validExportKeys = storage.GetDictionary<ExportInfo>("ExportKeys/", true, WebStorageTech.Default, WebStorageType.Session);
            // An unexpired key that already exists is not replaced. The call returns false, and
            // the key stays tied to its first document.
            if (!m_validExportKeys.ContainsKey(key))
            {
                // The key expires three minutes after it is added, based on local time from
                // DateTime.Now.
                ExportInfo newExport = new ExportInfo()
                {
                    DocId = docID,
                    Expiry = DateTime.Now.Add(TimeSpan.FromMinutes(3))
                };
                m_validExportKeys.Add(key, newExport);
                return true;
            }
            return false;
        }

        private void RemoveExpiredExportKeys()
        {
            IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
            m_validExportKeys = storage.GetDictionary<ExportInfo>("ExportKeys/", true, WebStorageTech.Default, WebStorageType.Session);
            // Expired keys are collected first and removed afterwards, because a dictionary cannot
            // be changed while its keys are being enumerated.
            List<string> keysToRemove = new List<string>();
            foreach (string keyVal in m_validExportKeys.Keys)
            {
                if (m_validExportKeys[keyVal].Expiry < DateTime.Now)
                {
                    keysToRemove.Add(keyVal);
                }
            }
            foreach (string key in keysToRemove)
            {
                m_validExportKeys.Remove(key);
            }
        }

        public ICollection<AuditReason> GetAuditReasons(AuditEventType eventType)
        {
            // The first call loads every audit reason from the session, groups them by event type,
            // and refreshes each one.
            if (!this.InitializedAuditReasons)
            {
                try
                {
                    this.AuditReasons = new ConcurrentDictionary<AuditEventType, List<AuditReason>>();
                    foreach (Tuple<int, AuditEventType> auditReasonAndType in this.Session.GetAuditReasons())
                    {
                        if (!this.AuditReasons.ContainsKey(auditReasonAndType.Item2))
                        {
                            this.AuditReasons[auditReasonAndType.Item2] = new List<AuditReason>();
                        }

                        AuditReason auditReason = new AuditReason(auditReasonAndType.Item1, this.Session);
                        auditReason.Refresh(false);
                        this.AuditReasons[auditReasonAndType.Item2].Add(auditReason);
                    }
                }
                catch (Exception e)
                {
                    Logger.WriteLogEntry(e, WLLogLevel.Error);
                }

                // Set even after a failure, so any reasons loaded before the error are kept and
                // the load is not retried.
                this.InitializedAuditReasons = true;
            }

            // An event type with no reasons gets a new empty list, which is not stored.
            if (!this.AuditReasons.ContainsKey(eventType))
            {
                return new List<AuditReason>();
            }

            // Returns the cached list itself, so a caller that changes it also changes what later
            // callers see.
            return this.AuditReasons[eventType];
        }

        // pulls from web storage the info needed from the pdf job and re-initializes to associate it with the session extension.
        public PdfCreatorThread GetPdfCreatorThread(string tok)
        {
            PdfCreatorThread pdfCreatorThread = null;

            try
            {
                // Reads the job stored under "PdfJob/" plus the token. Any error is logged and
                // null is returned.
                IStateServer storage = WebStorageUtil.GetWebStorage(this.SessionID);
                IStorageCell<PdfCreatorThread> pdfJob = storage.GetStorage<PdfCreatorThread>("PdfJob/" + tok, WebStorageTech.Default, WebStorageType.Session);
                pdfCreatorThread = pdfJob.Read();
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry(e, WLLogLevel.Error);
            }

            return pdfCreatorThread;
        }

        public static EFileInfo GetEFileInfo(int docId, WLConnection conn)
        {
            // Document id 0 returns a new, empty EFileInfo, which is not cached.
            if (docId == 0)
            {
                return new EFileInfo();
            }

            // The factory runs only when the id is absent from conn's cache, and it builds the
            // info from conn's current Session.
            return conn.m_mruEFileInfo.GetOrAdd(docId, (int id) => new EFileInfo(conn.Session, id));
        }

        public bool IsMediaCached(int id, bool checkInitialized /* Check whether the MediaFile is fully initialized */ )
        {
            // The session id and display name are taken once, and a cached file must match both.
            string sessionId = this.SessionID;
            string repository = this.DisplayName;

            MediaFile mediaFile = null;
            if (this.m_mediaFiles.TryGetValue(id, out mediaFile))
            {
                // When checkInitialized is false, the Initialized test is skipped.
                if (!checkInitialized || mediaFile.Initialized)
                {
                    if (!mediaFile.Disposed && String.Equals(mediaFile.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) && String.Equals(mediaFile.Repository, repository, StringComparison.OrdinalIgnoreCase))
                    {
                        EntryInfo entry = this.OpenEntries.GetEntry(id, OpenOption.UseCached, ShortcutOption.FollowShortcut);
                        // The file is still current only if the entry, after following a shortcut,
                        // has the same id and last-modified time, and the file still exists on
                        // disk.
                        return mediaFile.Id == entry.Id && mediaFile.LastChanged == entry.LastModifiedTime && System.IO.File.Exists(mediaFile.FilePath);
                    }
                }
            }

            // Reached with a found entry only when it failed the initialized, disposed, session or
            // repository checks. That entry is removed from the cache.
            if (mediaFile != null)
            {
                m_mediaFiles.Remove(id);
            }

            return false;
        }

        public MediaFile GetMediaFile(int id)
        {
            // Resolves the connection from the current HTTP request, so this overload works only
            // during a request. It also uses that connection's caches rather than this instance's.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            return GetMediaFile(id, GetEFileInfo(id, conn), conn.GetLfElectFileReadStream(id));
        }

        public MediaFile GetMediaFile(int id, EFileInfo eFileInfo, ObnevioReadStream readStream)
        {
            string sessionId = this.SessionID;
            string repository = this.DisplayName;

            MediaFile mediaFile = null;

            // A cached file is reused only when IsMediaCached passed its checks and the entry is
            // still present. Otherwise GetOrAdd builds a file when the id is absent.
            if (!IsMediaCached(id, false) || !m_mediaFiles.TryGetValue(id, out mediaFile))
            {
                mediaFile = m_mediaFiles.GetOrAdd(id, (docId) => 
                {
                    // Looks up the entry first, so a document that cannot be opened fails before a
                    // MediaFile is constructed and initialized.
                    EntryInfo entry = this.OpenEntries.GetEntry(docId, OpenOption.UseCached, ShortcutOption.FollowShortcut); // Make sure the entry is valid
                    MediaFile mediaFileObj = new MediaFile(sessionId, repository, docId, eFileInfo, readStream);
                    mediaFileObj.Init();
                    return mediaFileObj;
                });
            }
            else
            {
                // Writes the reused file back under the same id.
                m_mediaFiles[id] = mediaFile;
            }
            return mediaFile;
        }

        public ObnevioReadStream GetLfElectFileReadStream(int id)
        {
            ObnevioReadStream readStream;
            // The stream cache used belongs to the connection of the current request, while the
            // document is looked up through this instance's OpenEntries.
            WLConnection conn = WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, HttpContext.Current.Request, true);
            if (!conn.m_lfElectFileReadStreamCache.TryGetValue(id, out readStream))
            {
                readStream = conn.m_lfElectFileReadStreamCache.GetOrAdd(id, (docId) =>
                {
                    DocumentInfo entry = (DocumentInfo)this.OpenEntries.GetEntry(docId, OpenOption.UseCached, ShortcutOption.FollowShortcut); // Make sure the entry is valid
                    string elecDocFileExtension;
                    // Assumes the entry is a document. The extension reported by ReadEdoc is not
                    // used.
                    return entry.ReadEdoc(out elecDocFileExtension);
                });
            }
            else
            {
                // Writes the cached stream back under the same id.
                conn.m_lfElectFileReadStreamCache[id] = readStream;
            }

            return readStream;
        }
    }
}
