using System;
using System.Web;
using System.CodeDom;
using System.Security.Permissions;
using WebLinkCommon;

namespace WLWebDesigner
{
    /// <summary>
    /// Specifies the different types of trustees
    /// </summary>
    [Serializable]
    public enum WebTrusteeType
    {
        /// <summary>
        /// The trustee type is unknown.
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// A user defined in the repository security database.
        /// </summary>
        ObnevioUser = 1,

        /// <summary>
        /// A group defined in the repository security database.
        /// </summary>
        ObnevioGroup = 2,

        /// <summary>
        /// A user defined in Windows NT/2000/XP.
        /// </summary>
        WindowsUser = 3,

        /// <summary>
        /// A group defined in Windows NT/2000/XP.
        /// </summary>
        WindowsGroup = 4,

        /// <summary>
        /// A user defined in a LDAP server.
        /// </summary>
        LdapUser = 5,

        /// <summary>
        /// A group defined in a LDAP server.
        /// </summary>
        LdapGroup = 6,

        /// <summary>
        /// A special trustee indicating all authenticated users.
        /// </summary>
        Everyone = 7,

        /// <summary>
        /// Special trustee: The Entry Creator trustee.
        /// </summary>
        Creator = 8,

        /// <summary>
        /// A user defined in the directory server.
        /// </summary>
        LfdsUser = 9,

        /// <summary>
        /// A group defined in the directory server.
        /// </summary>
        LfdsGroup = 10,
    }
}
