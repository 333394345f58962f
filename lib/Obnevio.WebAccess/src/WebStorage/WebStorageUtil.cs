using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web.Configuration;
using WLConfigUtility;

namespace Obnevio.WebAccess.WebStorage
{
    /// <summary>
    /// Entry point of the web storage. Each session id (and "&lt;global&gt;" for what all sessions
    /// share) has its own storage, kept in this process. Persistent mode is on when the app
    /// setting PersistentWebStorageFolder names a folder: the storages are then also kept there,
    /// so they outlive the process and can be shared by servers using the same folder.
    /// </summary>
    public static class WebStorageUtil
    {
        public const string PERSISTENT_FOLDER_SETTING = "PersistentWebStorageFolder";
        public const string GLOBAL_STORAGE_ID = "<global>";

        private static readonly ConcurrentDictionary<string, StateServer> s_storages = new ConcurrentDictionary<string, StateServer>();

        public static IStateServer GetWebStorage(string sessionId)
        {
            string id = sessionId ?? "";
            StateServer storage = s_storages.GetOrAdd(id, key => new StateServer(key, PersistentFolder));
            storage.Touch();
            return storage;
        }

        public static bool PersistentStorageMode()
        {
            return !string.IsNullOrEmpty(PersistentFolder);
        }

        private static string PersistentFolder
        {
            get { return ConfigurationManager.AppSettings[PERSISTENT_FOLDER_SETTING]; }
        }

        /// <summary>
        /// Drops what this process keeps for the session (the persistent copy stays).
        /// </summary>
        public static void ClearSessionInProcStorage(string sessionId)
        {
            StateServer removed;
            s_storages.TryRemove(sessionId ?? "", out removed);
        }

        /// <summary>
        /// Drops from this process the storages of sessions not used for longer than the session
        /// timeout; the global storage stays.
        /// </summary>
        public static void ExpireSessions()
        {
            DateTime limit = DateTime.UtcNow - SessionTimeout;
            foreach (var storage in s_storages.ToArray())
            {
                if (storage.Key != GLOBAL_STORAGE_ID && storage.Value.LastAccessUtc < limit)
                {
                    ClearSessionInProcStorage(storage.Key);
                    Logger.WriteLogEntry("Web storage of session " + PersistentBase.SafeSessionId(storage.Key) + " expired", WLLogLevel.Debug);
                }
            }
        }

        /// <summary>
        /// Persistent mode: deletes the stored files of sessions that no server has written for
        /// longer than the session timeout; the global storage stays.
        /// </summary>
        public static void CleanupExpiredSessions()
        {
            string root = PersistentFolder;
            if (string.IsNullOrEmpty(root) || !Directory.Exists(root))
            {
                return;
            }
            DateTime limit = DateTime.UtcNow - SessionTimeout;
            // Sessions this process used lately are kept whatever their files say.
            var keep = new System.Collections.Generic.HashSet<string>(
                s_storages.Where(s => s.Value.LastAccessUtc >= limit).Select(s => StateServer.FolderName(s.Key)));
            keep.Add(StateServer.FolderName(GLOBAL_STORAGE_ID));
            foreach (DirectoryInfo folder in new DirectoryInfo(root).GetDirectories())
            {
                if (keep.Contains(folder.Name))
                {
                    continue;
                }
                DateTime lastWrite = folder.GetFiles().Select(f => f.LastWriteTimeUtc).DefaultIfEmpty(folder.LastWriteTimeUtc).Max();
                if (lastWrite < limit)
                {
                    try
                    {
                        folder.Delete(true);
                    }
                    catch (Exception ex)
                    {
                        Logger.WriteLogEntry(ex, WLLogLevel.Error);
                    }
                }
            }
        }

        /// <summary>
        /// The session timeout of system.web/sessionState (20 minutes unless configured).
        /// </summary>
        internal static TimeSpan SessionTimeout
        {
            get
            {
                try
                {
                    SessionStateSection section = WebConfigurationManager.GetSection("system.web/sessionState") as SessionStateSection;
                    if (section != null)
                    {
                        return section.Timeout;
                    }
                }
                catch (Exception)
                {
                }
                return TimeSpan.FromMinutes(20);
            }
        }
    }
}
