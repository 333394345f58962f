using System;
using System.Collections.Generic;
using System.Threading;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// Background loop that closes web sessions idle longer than the configured timeout.
    /// </summary>
    public class SessionExpirationThread
	{
        public static int MONITOR_INTERVAL_MS = 300000; // 5 minutes between wake up
		
		public static void MonitorSessions()
		{
            // Logged at ERROR level so the start of the monitor shows up whatever log level is
            // configured.
            Logger.WriteLogEntry("Entering MonitorSessions", WLLogLevel.ERROR);

			while (true)
			{
				try
				{
                    Logger.WriteLogEntry("MonitorSessions - timer triggered", WLLogLevel.FLOW_TRACE);
                    // Sleep prior to main work since we need a little time for other processes to start up when the
                    // application first initializes. If weblink is at timeout = 90 then the session KeepAlive will not
                    // update and therefore the sessions will timeout despite the user actively using the application.
                    // The sessions will be closed and users must reopen weblink. 
					Thread.Sleep(MONITOR_INTERVAL_MS);

                    var globaStateServer = WebStorageUtil.GetWebStorage("<global>");
                    var repoNames = globaStateServer.GetSet<string>("SessionIdsByRepository", WebStorageTech.Persistent, WebStorageType.Application);

                    // Timeout is in minutes while idle time is compared in seconds, so 20 minutes
                    // means 1200 seconds.
                    int timeoutDuration = LoginEntry.TimeoutDuration;
                    // when session timeout is set to -1, then do not automatically timeout
                    if (timeoutDuration < 0)
                        continue;
                    //Get idle time for each session
                    foreach (var repoName in repoNames)
                    {
                        var idleTime = WLSession.GetSessionIdleTime(repoName);
                        if (idleTime >= timeoutDuration * 60)
                        {                            
                            Logger.WriteLogEntry("Cleaning up session " + PersistentBase.SafeSessionId(repoName), WLLogLevel.DEBUG);
                            CleanUpSession(repoName);
                            // Removes the entry from the set being enumerated; if that throws, the
                            // rest of this pass is skipped and retried next interval.
                            repoNames.Remove(repoName);
                        }
                    }                    
				}
				catch (ThreadAbortException te)
				{
                    WLConnection.LogError(WLLogLevel.ERROR, 0, "MonitorSessions - Thread aborted ", te);
					// Ends the loop on abort; every other exception only skips the current pass.
					break; // end thread
				}
				catch (Exception ex)
				{
                    WLConnection.LogError(WLLogLevel.ERROR, 0, "Error expiring session", ex);
				}
			}
		}

        public static void CheckForRepoConnectionLimit(string repoName)
        {
        }

		/// <summary>
		/// Each cleanup stage has its own try block so a failure in logout still lets the cached
		/// session info be removed.
		/// </summary>
		private static void CleanUpSession(string sessionId)
		{				
			// Clean up web storage
			try
			{
                WLConnectionManager.LogoutSession(sessionId);
                WLSession.RemoveSession(sessionId);
                WLSession.AbandonSession(sessionId);

			} 
			catch (Exception ex)
			{
				Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
			}

            //remove session info cache from Global
            try
            {
                WLSessionInfo.RemoveCachedSessionInfo(sessionId);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
		}
    }
}
