using System;
using System.Collections.Generic;
using Obnevio.RepositoryAccess;
using WebLinkControls;

namespace WLWebDesigner.HttpHandlers
{
    /// <summary>
    /// Finds the repository's trustees for the designer's user picker.
    /// </summary>
    public class TrusteeHandler
    {
        private readonly WLConnection m_connection;

        public TrusteeHandler(WLConnection connection)
        {
            m_connection = connection;
        }

        /// <summary>
        /// The trustee whose name is the search string; empty when the repository has none.
        /// </summary>
        public List<WebTrustee> GetUserList(string searchString)
        {
            var users = new List<WebTrustee>();
            if (string.IsNullOrEmpty(searchString))
            {
                return users;
            }
            TrusteeInfo info;
            try
            {
                info = Trustee.GetInfo(searchString, m_connection.Session);
            }
            catch (ObnevioRepositoryException)
            {
                return users;
            }
            // The repository holds its own users and groups; the icon is the one UserSettingsService
            // gives them.
            users.Add(new WebTrustee
            {
                name = info.Name,
                sid = info.Sid.ToString(),
                trusteeType = info.TrusteeType == TrusteeType.eObnevioGroup ? WebTrusteeType.ObnevioGroup : WebTrusteeType.ObnevioUser,
                iconClass = "userIcon lfUserIcon"
            });
            return users;
        }
    }
}
