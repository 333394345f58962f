using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// A web session of WebLink: its connection manager, kept in the ASP.NET session, and the
    /// bookkeeping by session id in the global web storage (activity, abandoned sessions, the
    /// logged-in sessions of "SessionIdsByRepository") that the session monitors work on.
    /// </summary>
    [Serializable]
    public class WLSession
    {
        private const string SESSION_KEY = "WLSession";
        private const string ABANDONED_SESSIONS = "AbandonedSessions";
        private const string SESSION_IDS = "SessionIdsByRepository";

        private string m_sessionId;

        // rebuilt after the session state was read back from an out-of-process store
        [NonSerialized]
        private WLConnectionManager m_connectionManager;

        private WLSession(string sessionId)
        {
            m_sessionId = sessionId;
        }

        public WLConnectionManager ConnectionManager
        {
            get
            {
                if (m_connectionManager == null)
                {
                    m_connectionManager = new WLConnectionManager(m_sessionId);
                }
                return m_connectionManager;
            }
        }

        /// <summary>
        /// The WLSession of the ASP.NET session, made on first use.
        /// </summary>
        public static WLSession GetSessionObject(HttpSessionState session)
        {
            lock (session.SyncRoot)
            {
                WLSession ws = session[SESSION_KEY] as WLSession;
                if (ws == null)
                {
                    ws = new WLSession(session.SessionID);
                    session[SESSION_KEY] = ws;
                }
                return ws;
            }
        }

        /// <summary>
        /// Leaves a message for the error page of the session.
        /// </summary>
        public static void SetErrorMessage(HttpSessionState session, string message)
        {
            GetSessionObject(session).ConnectionManager.ErrorMsg = message;
        }

        public static void MarkSessionActivity(string sessionId)
        {
            var sessionInfo = WLSessionInfo.GetCachedSessionInfo(sessionId, persist: false);
            sessionInfo.LastActivityUtc = DateTime.UtcNow;
            sessionInfo.Save();
        }

        /// <summary>
        /// Seconds since the session was last marked active; double.MaxValue for a session never
        /// marked (or already forgotten).
        /// </summary>
        public static double GetSessionIdleTime(string sessionId)
        {
            var sessionInfo = WLSessionInfo.GetCachedSessionInfo(sessionId, persist: false);
            if (sessionInfo.LastActivityUtc == DateTime.MinValue)
            {
                return double.MaxValue;
            }
            return (DateTime.UtcNow - sessionInfo.LastActivityUtc).TotalSeconds;
        }

        /// <summary>
        /// Logs out the repository sessions of the web session; it is no longer abandoned.
        /// </summary>
        public static void LogoutSession(string sessionId)
        {
            WLConnectionManager.LogoutSession(sessionId);
            GlobalStorage.GetSet(ABANDONED_SESSIONS, WebStorageTech.Persistent, WebStorageType.Application).Remove(sessionId);
        }

        /// <summary>
        /// Drops what this process keeps for the web session: its storage, the repository caches
        /// of its connections and its logged-in repository.
        /// </summary>
        public static void RemoveSession(string sessionId)
        {
            WLConnection.DeleteSessionCache(sessionId);
            WLConnectionManager.ClearLoggedinRepositoryCache(sessionId);
            WebStorageUtil.ClearSessionInProcStorage(sessionId);
        }

        /// <summary>
        /// Gives the web session up: it is recorded as abandoned until it is logged out, and when
        /// it is the session of the current request, the ASP.NET session is abandoned.
        /// </summary>
        public static void AbandonSession(string sessionId)
        {
            GlobalStorage.GetSet(ABANDONED_SESSIONS, WebStorageTech.Persistent, WebStorageType.Application).Add(sessionId);

            HttpContext context = HttpContext.Current;
            if (context != null && context.Session != null && context.Session.SessionID == sessionId)
            {
                context.Session.Abandon();
            }
        }

        /// <summary>
        /// The abandoned sessions not yet logged out; the record of them is emptied.
        /// </summary>
        public static IList<string> PopAbandonedSessions()
        {
            var abandonedSessions = GlobalStorage.GetSet(ABANDONED_SESSIONS, WebStorageTech.Persistent, WebStorageType.Application);
            var sessionIds = abandonedSessions.ToList();
            abandonedSessions.ExceptWith(sessionIds);
            return sessionIds;
        }

        /// <summary>
        /// The ASP.NET session has ended: its repository sessions are logged out and the monitors
        /// forget it.
        /// </summary>
        public static void SessionEnded(string sessionId)
        {
            Logger.WriteLogEntry("Session ended " + PersistentBase.SafeSessionId(sessionId), WLLogLevel.DEBUG);
            LogoutSession(sessionId);
            GlobalStorage.GetSet(SESSION_IDS, WebStorageTech.Persistent, WebStorageType.Application).Remove(sessionId);
            WLSessionInfo.RemoveCachedSessionInfo(sessionId);
        }

        private static IStateServer GlobalStorage
        {
            get { return WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID); }
        }
    }
}
