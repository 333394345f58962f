/*
 * Declares web storage lookups as an interface: a global or per-session state server, a session's
 * persisted connections read from that server, and the session GUIDs taken from those connections.
 */
using Obnevio.WebAccess.WebStorage;
using System;
using System.Collections.Generic;

namespace WebLinkControls
{
    /// <summary>
    /// helper interface to extract methods from Obnevio.WebAccess.Web.Util.WebStorageHelper
    /// </summary>
    public interface IWebStorageHelper
    {
        IStateServer GetGlobalWebStorage();
        IStateServer GetWebStorage(String sessionId);

        IEnumerable<IPersistedObject<WLConnection>> GetPersistedConnections(IStateServer webstorage, string sessionId);
        IList<Guid> GetLFSSessionGuidsFromConnectionList(IEnumerable<IPersistedObject<WLConnection>> persistedConnections);
    }
}
