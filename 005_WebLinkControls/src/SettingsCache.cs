using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;

using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;
using Obnevio.RepositoryAccess;
using Web.Util;

namespace WebLinkControls
{
    public class SettingsCache
    {
        private IStateServer m_stateServer;

        private ISet<string> m_loadedCurrentUserSettings;

        private UserSettings m_userSettingsObj;

        // attribute keys are of the form currentUserCachedAttributes-KEY
        private const string currentUserPersistedKey = "currentUserCachedAttributes-";
        private const string everyonePersistedKey = "everyoneCachedAttributes-";
        
        /// <summary>
        /// Constructs a SettingsCache object bound to the settings for the given connection.
        /// </summary>
        /// <param name="conn"></param>
        public SettingsCache(WLConnection conn, IStateServer stateServer)
        {
            m_stateServer = stateServer;

            // The key set lives in session state, so keys recorded by earlier requests are seen by
            // later SettingsCache instances in the same session.
            m_loadedCurrentUserSettings = stateServer.GetSet("cachedCurrentUserAttributes", WebStorageTech.Session, WebStorageType.State);
        }

        /// <summary>
        /// Retrieves the application settings for the given connection
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        public UserSettings GetUserSettings(WLConnection conn)
        {
            // The null and Expired check happens outside the lock, so two threads can both reload;
            // the last assignment wins.
            if (m_userSettingsObj == null || m_userSettingsObj.Expired)
            {
                using (new LockWrapper(this))
                {
                    m_userSettingsObj = UserSettings.GetUserSettings(conn);
                }
            }
            return m_userSettingsObj;
        }


        /// <summary>
        /// Clears all of the cached trustee attribute objects from the session.
        /// This includes the current user trustee attributes and the everyone trustee attributes.
        /// </summary>
        public void ClearTrusteeAttributeSessionCache()
        {
            // local session based caching
            m_EveryoneTrustee = null;
            m_CurrentTrustee = null;
            m_currentTrusteeSID = "";

            foreach (IPersistedObject<TrusteeAttributeCache> persistedAttrObj in
                from prefix in m_loadedCurrentUserSettings
                select m_stateServer.GetPersistedObject<TrusteeAttributeCache>(currentUserPersistedKey + prefix, WebStorageTech.Session, WebStorageType.State))
            {
                // Values are cleared through the state server before the key set is emptied,
                // otherwise the keys to find them would be lost.
                persistedAttrObj.Value = null;
            }
            // Clearing the key set also means SaveUserSettings will no longer save any unsaved
            // changes from the cleared objects.
            m_loadedCurrentUserSettings.Clear();

            // guest everyone (World SID) caching
            ClearEveryoneAttributes();
        }

        /// <summary>
        /// Gets or adds a cached trustee attribute dictionary and returns it.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="factory"></param>
        /// <returns></returns>
        public TrusteeAttributeCache GetOrAddUserAttribute(string key, Func<TrusteeAttributeCollection> factory)
        {
            IPersistedObject<TrusteeAttributeCache> cachedAttrObj = m_stateServer.GetPersistedObject<TrusteeAttributeCache>(currentUserPersistedKey + key, WebStorageTech.Session, WebStorageType.State);
            // The factory runs only when nothing is cached under this key, and its collection is
            // copied once into a case-insensitive dictionary.
            if (cachedAttrObj.Value == null)
            {
                cachedAttrObj.Value = new TrusteeAttributeCache
                {
                    cachedAttributes = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase),
                    trusteeAttrObj = factory()
                };

                // copy the attribute dictionary to our attribute string mapping
                foreach (KeyValuePair<string, string> item in cachedAttrObj.Value.trusteeAttrObj)
                {
                    cachedAttrObj.Value.cachedAttributes[item.Key] = item.Value;
                }

                // Recording the key lets SaveUserSettings and ClearTrusteeAttributeSessionCache
                // find this object later.
                m_loadedCurrentUserSettings.Add(key);
            }
            return cachedAttrObj.Value;
        }

        public bool TryGetAddUserAttribute(string key, out TrusteeAttributeCache attributes)
        {
            IPersistedObject<TrusteeAttributeCache> cachedAttrObj = m_stateServer.GetPersistedObject<TrusteeAttributeCache>(currentUserPersistedKey + key, WebStorageTech.Session, WebStorageType.State);
            attributes = cachedAttrObj.Value;
            // Only reads; unlike GetOrAddUserAttribute it never creates an entry, despite the
            // name.
            return attributes != null;
        }

        public void RemoveUserAttribute(string key)
        {
            IPersistedObject<TrusteeAttributeCache> cachedAttrObj = m_stateServer.GetPersistedObject<TrusteeAttributeCache>(currentUserPersistedKey + key, WebStorageTech.Session, WebStorageType.State);
            // The key stays in m_loadedCurrentUserSettings; later loops then see a null value and
            // skip it.
            cachedAttrObj.Value = null;
        }

        /// <summary>
        /// Saves the cached user trustee attribute changes into the repository server.
        /// </summary>
        public void SaveUserSettings()
        {
            foreach (string prefix in m_loadedCurrentUserSettings)
            {
                IPersistedObject<TrusteeAttributeCache> cachedAttrObj = m_stateServer.GetPersistedObject<TrusteeAttributeCache>(currentUserPersistedKey + prefix, WebStorageTech.Session, WebStorageType.State);
                try
                {
                    TrusteeAttributeCache attributes = cachedAttrObj.Value;
                    if (attributes != null)
                        using (new LockWrapper(attributes))
                        {
                            // Only collections that are modified and whose session is still logged
                            // in are written back.
                            if (WLConnectionManager.IsLoggedIn(attributes.trusteeAttrObj.Session) && attributes.trusteeAttrObj.IsModified)
                            {
                                attributes.trusteeAttrObj.Save();

                                if (WebStorageUtil.PersistentStorageMode())
                                {
                                    // Remove User Settings if not using local storage
                                    m_loadedCurrentUserSettings.Remove(prefix);
                                    cachedAttrObj.Value = null;
                                }
                            }
                        }
                }
                catch (NoConnectionException err)
                {
                    Logger.WriteLogEntry(err, WLLogLevel.Warning);
                    // One lost connection stops the loop, so later keys are not saved in this
                    // call.
                    return;
                }
            }
        }

        #region Guest Everyone World Adapters

        protected TrusteeInfo m_EveryoneTrustee;

        /// <summary>
        /// Returns the everyone trustee object for faster performance than on-the-fly queued queries.
        /// This method caches the query without the question of the everyone trustee attributes being
        /// modified on the server.
        /// </summary>
        /// <param name="conn">WLConnection object, relying on the RepositoryAccess.Session object from the WLConnection.</param>
        /// <returns></returns>
        public TrusteeInfo EveryoneTrustee(Session session)
        {
            bool stale = false;
            try
            {
                // IsConnected may throw on a disposed trustee, so any failure is treated as stale.
                stale = m_EveryoneTrustee == null || !m_EveryoneTrustee.IsConnected;
            }
            catch (Exception)
            {
                stale = true;
            }

            if (stale)
            {
                try
                {
                    // A failed lookup is swallowed and the previous, possibly null or
                    // disconnected, trustee is returned.
                    m_EveryoneTrustee = Trustee.GetInfo(new SecurityIdentifier(WellKnownSidType.WorldSid, null), session);
                }
                catch (Exception) { }
            }
            return m_EveryoneTrustee;
        }
        #endregion

        #region Guest Everyone World Caching

        /// <summary>
        /// Gets and Caches the Everyone World SID Trustee Attribute Collection.
        /// </summary>
        /// <param name="conn">The repository connection used to pull the world attributes if they are not cached yet.</param>
        /// <returns></returns>
        public Dictionary<string,string> GetEveryoneAttributes(WLConnection conn)
        {
            IPersistedObject<Dictionary<string,string>> cachedAttrObj = m_stateServer.GetPersistedObject<Dictionary<string,string>>(everyonePersistedKey, WebStorageTech.Session, WebStorageType.State);

            if (cachedAttrObj.Value == null)
            {
                // The empty dictionary is stored before the server call, so if GetAttributes
                // throws, later calls see an empty cache and never retry until cleared.
                cachedAttrObj.Value = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
                // S-1-1-0 is the well-known Everyone (World) SID, the same trustee EveryoneTrustee
                // looks up via WellKnownSidType.WorldSid.
                TrusteeAttributeCollection attrObj = Trustee.GetAttributes(new SecurityIdentifier("S-1-1-0"), conn.Session);

                // copy the attribute dictionary to our attribute string mapping
                foreach (KeyValuePair<string, string> item in attrObj)
                {
                    cachedAttrObj.Value[item.Key] = item.Value;
                }
            }
            return cachedAttrObj.Value;
        }

        /// <summary>
        /// Retrieves a cached attribute for the "Everyone" World SID Trustee Attribute Collection.  This will
        /// grab all of the World SID Trustee Attributes from the server the first time, then cache for subsequent calls.
        /// </summary>
        /// <param name="conn">The WLConnection object from which to pull a RepositoryAccess Session object for the server call to get the World SID Trustee Attributes.</param>
        /// <returns></returns>
        public string GetEveryoneAttribute(WLConnection conn, string key)
        {
            // try to access the cached world attribute
            Dictionary<string, string> dict = GetEveryoneAttributes(conn);

            string val = "";
            // A missing key returns null, while the dictionary's case-insensitive comparer lets
            // keys match in any case.
            if (dict == null || !dict.TryGetValue(key, out val))
                return null;

            return val;
        }

        /// <summary>
        /// Clears the cached Everyone Attributes from the session cache.
        /// </summary>
        public void ClearEveryoneAttributes()
        {
            IPersistedObject<Dictionary<string,string>> cachedAttrObj = m_stateServer.GetPersistedObject<Dictionary<string,string>>(everyonePersistedKey, WebStorageTech.Session, WebStorageType.State);
            cachedAttrObj.Value = null;
        }
        #endregion

        #region Seperate Everyone and Trustee Session Cache Methods
        protected TrusteeInfo m_CurrentTrustee;
        protected string m_currentTrusteeSID;

        /// <summary>
        /// Returns the current user's trustee object for faster performance than on-the-fly queued queries.
        /// The trustee is fetched again only when the cached one is missing or no longer connected.
        /// </summary>
        /// <param name="session">The RepositoryAccess.Session object of the current user.</param>
        /// <returns></returns>
        public TrusteeInfo CurrentTrustee(Session session)
        {
            bool stale = false;
            try
            {
                stale = m_CurrentTrustee == null || !m_CurrentTrustee.IsConnected;
            }
            catch (Exception)
            {
                stale = true;
            }

            if (stale)
            {
                // Unlike EveryoneTrustee this is not wrapped in a try, so lookup failures reach
                // the caller.
                m_CurrentTrustee = Trustee.GetInfo(session.UserIdentity, session);
                // The SID string is refreshed together with the trustee so CurrentTrusteeSID
                // matches the cached object.
                m_currentTrusteeSID = m_CurrentTrustee.Sid.ToString();
            }
            return m_CurrentTrustee;
        }

        /// <summary>
        /// This method relies on a preceding call to CurrentTrustee for CurrentUser() creation.
        /// </summary>
        public String CurrentTrusteeSID
        {
            get
            {
                // Null before the first CurrentTrustee call and empty after
                // ClearTrusteeAttributeSessionCache.
                return m_currentTrusteeSID;
            }
        }
        #endregion
    }
}
