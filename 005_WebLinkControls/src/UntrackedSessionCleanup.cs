/*
 * Closes repository sessions that the keep-alive mechanism pings but that no tracked web
 * connection owns. BeginListeningForPingSessions hooks the session ping event and, at most once
 * every 15 minutes, passes the full keep-alive map to HandlePingSessionEvent. That method removes
 * the GUIDs found by RetrieveAllWLConnectionSessionGuids in the persisted connections, then closes
 * those leftover sessions that qualify.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

namespace WebLinkControls
{
    public class UntrackedSessionCleanup
    {
        /// <summary>
        /// Set at construction, so the first cleanup can run no sooner than 15 minutes after the
        /// object is created.
        /// </summary>
        DateTime last_cleanup_time;
        IWebStorageHelper storageHelper;
        const int cleanupFrequencyInMinutes = 15;

        public UntrackedSessionCleanup(IWebStorageHelper storageHelper)
        {
            this.storageHelper = storageHelper;
            last_cleanup_time = DateTime.UtcNow;
        }

        public void BeginListeningForPingSessions()
        {
#pragma warning disable 0618
            Session.RASessionsPinged += (s, args) =>
            {
                // Cleanup can be turned off with EnableUntrackedSessionCleanup; true is passed as
                // the fallback value.
                if (!WLConfigHelper.GetBooleanValue(ConfigurationManager.AppSettings["EnableUntrackedSessionCleanup"], true))
                    return;
               
                if (DateTime.UtcNow - last_cleanup_time < TimeSpan.FromMinutes(cleanupFrequencyInMinutes))
                    return;

                // The timestamp is updated before the null check, so a ping without a session map
                // still uses up the 15-minute window.
                last_cleanup_time = DateTime.UtcNow;
                
                if (args.AllKeepAliveSessions == null)
                    return;

                HandlePingSessionEvent(args.AllKeepAliveSessions);
            };
#pragma warning restore 0618
        }

        internal void HandlePingSessionEvent(IDictionary<Guid, Obnevio.RepositoryAccess.ISession> allKeepAliveSessions)
        {
            try
            {
                var repositorySessions = RetrieveAllWLConnectionSessionGuids();

                // List of all sessions in the keep-alive list that weblink is not managing
                var untrackedSessions = allKeepAliveSessions.Select(kvp => kvp.Key).Except(repositorySessions).ToList();

                Logger.WriteLogEntry(string.Format("HandlePingSessionEvent found {0} sessions and {1} untracked sessions.",
                    repositorySessions.Count,
                    untrackedSessions.Count),
                    WLLogLevel.FLOW_TRACE);

                foreach (var sessionGuid in untrackedSessions)
                {
                    var lfSession = allKeepAliveSessions[sessionGuid];
                    // A session is closed only if it is connected, kept alive, and logged in
                    // longer than TimeoutDuration minutes; with a timeout of 30, a session logged
                    // in 20 minutes ago is skipped.
                    if (!(lfSession.IsConnected && lfSession.KeepAlive && DateTime.UtcNow - lfSession.LogInTimeUtc > TimeSpan.FromMinutes(WLConfigHelper.TimeoutDuration)))
                        continue;
                    try
                    {
                        Logger.WriteLogEntry("Closing session " + PersistentBase.SafeSessionId(lfSession.Guid.ToString()), WLLogLevel.ERROR);
                        // A repository exception on close is ignored, any other exception is
                        // logged, and the loop carries on with the next session.
                        lfSession.Close();
                    }
                    catch (ObnevioRepositoryException) { }
                    catch (Exception ex)
                    {
                        Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
                    }
                }
            }
            catch (Exception ex)
            {
                // The outer catch also covers failures while reading web storage, so the event
                // handler never throws.
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
        }


        /// <summary>
        /// Reads the repository-name set stored under SessionIdsByRepository in global storage,
        /// then gathers the session GUIDs of each name's persisted connections; names with no
        /// connections add nothing.
        /// </summary>
        public IList<Guid> RetrieveAllWLConnectionSessionGuids()
        {
            var globaStateServer = storageHelper.GetGlobalWebStorage();
            var repoNames = globaStateServer.GetSet<string>("SessionIdsByRepository", WebStorageTech.Persistent, WebStorageType.Application);

            var guidList = new List<Guid>();
            foreach (var repoName in repoNames)
            {
                // openSessionStateServer is the partitioned webstorage for the given lfSession
                var openSessionStateServer = storageHelper.GetWebStorage(repoName);
                var WLConnectionList = storageHelper.GetPersistedConnections(openSessionStateServer, repoName);
                if (WLConnectionList.Count() > 0)
                    guidList.AddRange(storageHelper.GetLFSSessionGuidsFromConnectionList(WLConnectionList));
            }
            return guidList;
        } 
    }
}
