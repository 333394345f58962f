using System;
using System.Collections.Generic;
using System.Linq;
using Obnevio.WebAccess.WebStorage;
using WebLinkControls;

namespace Obnevio.WebAccess.Web.Util
{
    /// <summary>
    /// The web storage and the persisted connections of WebLink, as UntrackedSessionCleanup reads them.
    /// </summary>
    public class WebStorageHelper : IWebStorageHelper
    {
        public IStateServer GetGlobalWebStorage()
        {
            return WebStorageUtil.GetWebStorage(WebStorageUtil.GLOBAL_STORAGE_ID);
        }

        public IStateServer GetWebStorage(String sessionId)
        {
            return WebStorageUtil.GetWebStorage(sessionId);
        }

        public IEnumerable<IPersistedObject<WLConnection>> GetPersistedConnections(IStateServer webstorage, string sessionId)
        {
            return WLConnectionManager.GetPersistedConnections(sessionId, webstorage);
        }

        /// <summary>
        /// The GUIDs of the connected repository sessions of the connections.
        /// </summary>
        public IList<Guid> GetLFSSessionGuidsFromConnectionList(IEnumerable<IPersistedObject<WLConnection>> persistedConnections)
        {
            return persistedConnections
                .Select(obj => obj.Value)
                .Where(conn => conn != null && conn.Session != null)
                .Select(conn => conn.Session.Guid)
                .ToList();
        }
    }
}
