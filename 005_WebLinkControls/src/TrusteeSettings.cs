using System;
using Obnevio.RepositoryAccess;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// User settings stored as attributes on the connection's trustee, with the Everyone trustee as
    /// a fallback.
    /// </summary>
    public class TrusteeSettings : UserSettings
    {
        #region Private Members
        /// <summary>
        /// SecurableTrustee is a property
        /// It is a Trustee defined in RepositoryAccess as an IUser, IGroup, or
        /// IEveryoneTrustee.
        /// </summary>
        private TrusteeInfo m_trustee;

        private TrusteeInfo m_EveryoneTrustee;
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="conn">
        /// Connection that is currently in use.
        /// </param>
        public TrusteeSettings(WLConnection conn) : base(conn)
        {
            m_trustee = conn.TrusteeInfo;
            // Sets the start of the MAXAGE_SECONDS window checked by Expired.
            initTime = DateTime.Now;
            m_EveryoneTrustee = conn.SettingsCache.EveryoneTrustee(conn.Session);
        }

        #region Properties

        /// <summary>
        /// SecurableTrustee is a Trustee defined in RepositoryAccess as an IUser,
        /// IGroup, or IEveryoneTrustee.
        /// </summary>
        public override TrusteeInfo SecurableTrustee
        {
            get { return m_trustee; }
        }

        /// <summary>
        /// Returns the everyone trustee.
        /// </summary>
        public override TrusteeInfo GetEveryoneTrustee
        {
            get { return m_EveryoneTrustee; }
        }

        /// <summary>
        /// Returns the User Session
        /// </summary>
        public override Session Session
        {
            get { return m_conn.Session; }
        }

        /// <summary>
		/// This key uniquely identifies an attribute in the list.
		/// </summary>
		/// <param name="s">
		/// The attribute name that can uniquely identify a key in the list
		/// </param>
		/// <returns>
		/// Returns the value that lies in the attribute list corresponding to the specified key.
		/// </returns>
		public override string this[string s]
        {
            get
            {
                return GetUserAttribute(s);
            }
            set
            {
                SetUserAttribute(s, value);

                // While WaitToUpdate is set, changes stay in the cache until Update is called
                // explicitly.
                if (!m_waitToUpdate)
                {
                    Update();
                }
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Saves the cached user settings.
        /// </summary>
        public override void Update()
        {
            // Save failures are logged and swallowed only for read-only trustees; for other
            // trustees they are rethrown.
            try
            {
                m_conn.SettingsCache.SaveUserSettings();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Verbose);
                if (!m_trustee.ReadOnlyAccess)
                {
                    throw;
                }
            }

        }

        /// <summary>
        /// Checks if the user is a Obnevio account as opposed to a 
        /// Active Directory or LDAP account
        /// </summary>
        public override bool IsObnevioAccount
        {
            get
            {
                // Only the User trustee type counts as a repository account.
                return (m_trustee.TrusteeType == TrusteeType.User);
            }
        }

        /// <summary>
        /// Returns the type of Trustee for this current user
        /// </summary>
        public override TrusteeType TrusteeType
        {
            get
            {
                return m_trustee.TrusteeType;
            }
        }

        #endregion
    }
}
