/*
 * Cleans up per-session state when a federated logout ends a session. It logs the session ID
 * through SafeSessionId, then ends the WLSession and clears in-process web storage. Each step has
 * its own try/catch, so a failure in the first still lets the second run.
 */
using System;
using System.Web;
using System.Web.SessionState;
using Web.Util.FederatedAuthentication;
using WLConfigUtility;
using WLWebDesigner;
using WebLinkControls;
using Obnevio.WebAccess.WebStorage;

namespace WLWebDesigner
{
    public class WLDFederatedLogoutModule : FederatedLogoutModule
    {
        protected override void DoCleanup(string sessionID)
        {
            Logger.WriteLogEntry("DoCleanup " + PersistentBase.SafeSessionId(sessionID), WLLogLevel.DEBUGGING);
            try
            {
                WLSession.SessionEnded(sessionID);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
            try
            {
                WebStorageUtil.ClearSessionInProcStorage(sessionID);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.ERROR);
            }
        }
    }
}
