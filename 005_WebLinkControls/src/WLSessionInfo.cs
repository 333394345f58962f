using System;
using System.Collections.Concurrent;
using Obnevio.WebAccess.WebStorage;

namespace WebLinkControls
{
    /// <summary>
    /// What is known of a web session beyond its own storage: the virtual directory and repository
    /// it logged in to and when it was last active. Kept in the global web storage under
    /// "SessionInfo/&lt;session id&gt;" and cached in this process.
    /// </summary>
    [Serializable]
    public class WLSessionInfo
    {
        private const string STORAGE_KEY_PREFIX = "SessionInfo/";

        private static ConcurrentDictionary<string, WLSessionInfo> s_cachedSessionInfo = new ConcurrentDictionary<string, WLSessionInfo>();

        private WLSessionInfo(string sessionId)
        {
            SessionId = sessionId;
        }

        public string SessionId { get; private set; }

        public string LoggedInRepository { get; set; }

        public string LoggedInVirtualDirectory { get; set; }

        // DateTime.MinValue until the session is marked active
        public DateTime LastActivityUtc { get; set; }

        /// <summary>
        /// The info of the session: the cached one, else the stored one, else a new one. A new one
        /// is kept (cached and stored) at once when persist is set, otherwise only once it is saved.
        /// </summary>
        public static WLSessionInfo GetCachedSessionInfo(string sessionId, bool persist)
        {
            WLSessionInfo sessionInfo;
            if (s_cachedSessionInfo.TryGetValue(sessionId, out sessionInfo))
            {
                return sessionInfo;
            }

            sessionInfo = GetStorage(sessionId).Read();
            if (sessionInfo != null)
            {
                return s_cachedSessionInfo.GetOrAdd(sessionId, sessionInfo);
            }

            sessionInfo = new WLSessionInfo(sessionId);
            if (persist)
            {
                sessionInfo.Save();
            }
            return sessionInfo;
        }

        /// <summary>
        /// Stores the info and caches it.
        /// </summary>
        public void Save()
        {
            s_cachedSessionInfo[SessionId] = this;
            GetStorage(SessionId).Write(this);
        }

        /// <summary>
        /// Forgets the session's info, in the cache and in the global storage.
        /// </summary>
        public static void RemoveCachedSessionInfo(string sessionId)
        {
            WLSessionInfo removed;
            s_cachedSessionInfo.TryRemove(sessionId, out removed);
            GetStorage(sessionId).Write(null);
        }

        /// <summary>
        /// Empties the cache of this process; later reads come from the global storage.
        /// </summary>
        public static void FlushCachedSessions()
        {
            s_cachedSessionInfo.Clear();
        }

        private static IStorageCell<WLSessionInfo> GetStorage(string sessionId)
        {
            return WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID).GetStorage<WLSessionInfo>(STORAGE_KEY_PREFIX + sessionId, WebStorageTech.Persistent, WebStorageType.Application);
        }
    }
}
