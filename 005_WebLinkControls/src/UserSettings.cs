using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Security.Principal;
using Web.Util;
using Obnevio.RepositoryAccess;
using WLConfigUtility;

namespace WebLinkControls
{
    /// <summary>
    /// An abstract class that enables a person to retrieve attributes dealing with 
    /// the site settings and preferences of an individual person.
    /// </summary>
    public abstract class UserSettings
    {
        #region Constants
        /// <summary>
        /// The max time that elapse is 900000 milliseconds (15 minutes)
        /// </summary>
        private static readonly int TRUSTEE_ATTRIBUTE_MAX_AGE = 15*60*1000;

        /// <summary>
        /// The max time that elapse is 1800000 milliseconds (30 minutes)
        /// </summary>
        private static readonly int EVERYONE_ATTRIBUTE_MAP_TIMEOUT = 30*60*1000;

        /// <summary>
        /// The maximum time to keep an attribute is 15 seconds, as per discussion with QA.
        /// This coincides with the webcancel that PDK reccommends.
        /// </summary>
        public const int MAXAGE_SECONDS = 15;

        /// <summary>
        /// When a user attribute is set, other attributes with the same category are also updated
        /// Since TAP has a limitation on attribute value size, we set the prefix to say that it's 
        /// a multi attribute.  Otherwise, just set it as usual
        /// </summary>
        public const string MULTIATTRIBUTE = "MULTI-ATTR:";
        /// <summary>
        /// Chunk keys are the name followed by the index, for example "[SETTINGS]X0" and
        /// "[SETTINGS]X1".
        /// </summary>
        public const string MULTIFORMAT = "{0}{1}";
        /// <summary>
        /// The older chunk key format has a trailing "$" and is still read as a fallback.
        /// </summary>
        public const string OLD_MULTIFORMAT = "{0}{1}$";
        /// <summary>
        /// Values of MAXSIZE (3000) characters or more are split into chunks of at most 3000
        /// characters.
        /// </summary>
        public const int MAXSIZE = 3000;

        #endregion

        protected DateTime initTime;

        /// <summary>
        /// Writes a value, splitting it into chunks when it is too long. For example, a
        /// 7000-character value stores "MULTI-ATTR:3" under the name and chunks of 3000, 3000 and
        /// 1000 under name0, name1 and name2. Chunks from an earlier, longer value that are above
        /// the new count are then deleted.
        /// </summary>
        private void SetAttribute(string name, string value, Func<string,string> attributeGetter, Action<string, string> attributeSetter)
        {
            int prevCount = 0;
            string attributeValue = attributeGetter(name);
            if (attributeValue != null
                && attributeValue.StartsWith(MULTIATTRIBUTE))
            {
                // remove any previous multi pointers.
                string numPrevAttrs = attributeValue.Substring(MULTIATTRIBUTE.Length);
                // A marker that cannot be parsed leaves prevCount at 0, so no old chunks are
                // deleted.
                Int32.TryParse(numPrevAttrs, out prevCount);
            }

            int attrCount = 0;

            // A null value removes the attribute, and a short value is stored directly, which
            // gives an attrCount of 0 and deletes every earlier chunk.
            if ((value == null)
                || (value.Length < MAXSIZE))
            {
                attributeSetter(name, value);
            }
            else
            {
                decimal numAttrs = (decimal)value.Length / MAXSIZE;
                attrCount = decimal.ToInt32(decimal.Ceiling(numAttrs));

                attributeSetter(name, MULTIATTRIBUTE + attrCount.ToString());
                for (int i = 0; i < attrCount; ++i)
                {
                    string valAttrKey = String.Format(MULTIFORMAT, name, i);
                    int stringLength = Math.Min(MAXSIZE, value.Length - (i * MAXSIZE));
                    attributeSetter(valAttrKey, value.Substring(i * MAXSIZE, stringLength));
                }
            }

            // delete any other multi
            for (int i = attrCount; i < prevCount; ++i)
            {
                try
                {
                    string valAttrKey = String.Format(MULTIFORMAT, name, i);
                    attributeSetter(valAttrKey, null);
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Verbose);
                }
            }
        }

        /// <summary>
        /// Each user class has a Update method which updates the data contained in this class.
        /// Whenever there is an outside change to the data, like when the repository changes,
        /// Update is called to refresh the data
        /// </summary>
        public abstract void Update();

        /// <summary>
        /// Checks if the user is a Obnevio account as opposed to a LDAP or AD account
        /// </summary>
        public abstract bool IsObnevioAccount {get;}

        /// <summary>
        /// Returns the type of Trustee for this current user
        /// </summary>
        public abstract TrusteeType TrusteeType { get;}
        
        #region Protected Attributes

        /// <summary>
        /// AttributableTrustee is for the generic object type that can point to a Trustee.
        /// In security, a trustee is an entity where you can change the rights.
        /// </summary>
        public abstract TrusteeInfo SecurableTrustee { get;}

        /// <summary>
        /// Returns the everyone trustee.
        /// </summary>
        public abstract TrusteeInfo GetEveryoneTrustee { get; }

        /// <summary>
        /// Returns the User Session
        /// </summary>
        public abstract Session Session { get; }

        /// <summary>
        /// Gets or sets an attribute by name.
        /// </summary>
        /// <param name="s">Attribute name</param>
        public abstract string this[string s] { get; set; }

        #endregion

        #region Private Members

        /// <summary>
        /// When WaitToUpdate is on, the updates made to the underlying TrusteeAttributes object is 
        /// not immediately updated.  Turning waitToUpdate off and calling update manually
        /// is good for when you have a ongoing transaction with the trustee object
        /// </summary>
        protected bool m_waitToUpdate;

        #endregion

        #region Properties
        /// <summary>
        /// Check if we need to update
        /// </summary>
        public bool Expired
        {
            // Settings are considered expired MAXAGE_SECONDS (15) after construction.
            get { return (DateTime.Now.Subtract(initTime).TotalSeconds > MAXAGE_SECONDS); }
        }

        #endregion

        protected WLConnection m_conn;
        #region Constructor
        /// <summary>
        /// Creates the settings for the given connection.
        /// </summary>
        /// <param name="conn">The current connection</param>
        public UserSettings(WLConnection conn)
        {
            m_conn = conn;
        }
        #endregion


        #region Methods

        /// <summary>
        /// Gets an Attribute that starts with the [ ] convention given an attribute name.
        /// </summary>
        /// <param name="name">The name of the attribute</param>
        /// <returns>The value associated with the attribute</returns>
        protected string GetAttributeFromCurrentUser(string name)
        {
            string retVal = null;

            // Make sure we have the right set of maps ready
            string prefix = ExtractPrefix(name);
            TrusteeAttributeCache cache = null;
            // The cache key is the connection name plus the upper-cased prefix, and it must match
            // the key built in EnsurePrefixInMaps.
            if (m_conn.SettingsCache.TryGetAddUserAttribute(m_conn.Name + ":" + prefix, out cache))
            {
                using (new LockWrapper(cache))
                {
                    // First, try to read to find the key in local settings.
                    cache.cachedAttributes.TryGetValue(name, out retVal);
                }
            }

            return retVal;
        }

        protected string GetAttributeFromEveryoneUser(string name)
        {
            return m_conn.SettingsCache.GetEveryoneAttribute(m_conn, name);
        }

        /// <summary>
        /// Get one attribute by name. If not found, look in exact same key for everyone group.
        /// </summary>
        /// <param name="name">Name of the attribute</param>
        /// <param name="excludeEveryone">Don't grab Everyone group's value (if the user's value doesn't exist).</param>
        /// <returns>Attribute or NULL</returns>
        protected string GetRawAttribute(string name, bool excludeEveryone = false)
        {
            // Extract out the prefix from [ ] in attribute, which identifies the
            // collection of attributes that the attribute is located in.
            string prefix = ExtractPrefix(name);
            // Throws for names without a [PREFIX]; this happens outside the try block, so callers
            // receive the ArgumentException.
            EnsurePrefixInMaps(prefix);

            string attrValue = null;

            try
            {
                // First, try to read to find the key in local settings.
                attrValue = GetAttributeFromCurrentUser(name);

                // With excludeEveryone set, a missing user value stays null, so writes never count
                // the Everyone trustee's chunks as the user's own.
                if (attrValue == null && !excludeEveryone)
                {
                    // If it's not found, try to look it up on the everyone trustee. 
                    attrValue = GetAttributeFromEveryoneUser(name);
                }
            }
            catch (Exception ex) // When adminControl doesn't have root(1) access
            {
                Logger.WriteLogEntry(ex, WLLogLevel.Verbose);
            }

            return attrValue;
        }

        /// <summary>
        /// Gets an Attribute that starts with the [ ] convention given an attribute name.
        /// </summary>
        /// <param name="attribute">The name of the attribute</param>
        /// <returns>The value associated with the attribute</returns>
        public string RetrieveAttribute(string attribute, Func<string,string> attributeGetter)
        {
            string retVal = null;

            // for updating large attributes, we do multi-attributes
            string attributeValue = attributeGetter(attribute);
            if (null != attributeValue && attributeValue.StartsWith(MULTIATTRIBUTE))
            {
                string numAttrs = attributeValue.Substring(MULTIATTRIBUTE.Length);
                // Int32.Parse throws on a malformed chunk count, unlike the TryParse used when
                // writing.
                int numAttrsVal = Int32.Parse(numAttrs);
                StringBuilder newBufferAttrBuilder = new StringBuilder();

                for (int i = 0; i < numAttrsVal; ++i)
                {
                    string valAttrKey = String.Format(MULTIFORMAT, attribute, i);
                    string newValue = attributeGetter(valAttrKey);

                    // An empty chunk under the current key format is retried under the old "$" key
                    // format.
                    if (string.IsNullOrEmpty(newValue))
                    {
                        valAttrKey = String.Format(OLD_MULTIFORMAT, attribute, i);
                        newValue = attributeGetter(valAttrKey);
                    }

                    newBufferAttrBuilder.Append(newValue);
                }

                retVal = newBufferAttrBuilder.ToString();
            }
            else
            {
                retVal = attributeValue;
            }
            
            return retVal;
        }

        /// <summary>
        /// Returns the upper-cased text between the leading [ and the first ],
        /// or an empty string if the name has no such prefix.
        /// </summary>
        /// <param name="name">The name of the attribute</param>
        /// <returns>The prefix</returns>
        private string ExtractPrefix(string name)
        {
            // The prefix is upper-cased, so "[Settings]" and "[SETTINGS]" share one cache entry.
            if (name.Length < 2 || name[0] != '[')
                return string.Empty;

            StringBuilder prefix = new StringBuilder();
            for (int i = 1; i < name.Length; ++i)
            {
                if (name[i] == ']')
                    return prefix.ToString();

                prefix.Append(char.ToUpperInvariant(name[i]));
            }

            // No closing bracket.
            return string.Empty;
        }

        /// <summary>
        /// Makes sure the attributes for the given prefix are loaded into the cache.
        /// </summary>
        /// <param name="prefix">Prefix without brackets</param>
        /// <returns>The cached attributes for the prefix</returns>
        protected TrusteeAttributeCache EnsurePrefixInMaps(string prefix)
        {
            if (string.IsNullOrEmpty(prefix))
                throw new ArgumentException("prefix");

            string key = m_conn.Name + ":" + prefix;
            return m_conn.SettingsCache.GetOrAddUserAttribute(key, () => Trustee.GetAttributes(m_conn.Session.UserIdentity, "[" + prefix + "]", m_conn.Session));
        }

        /// <summary>
        /// Gets an Attribute that starts with the [ ] convention given an attribute name.
        /// </summary>
        /// <param name="attribute">The name of the attribute</param>
        /// <returns>The value associated with the attribute</returns>
        protected string RetrieveEveryoneAttribute(string attribute)
        {
            return RetrieveAttribute(attribute, this.GetAttributeFromEveryoneUser);
        }

        /// <summary>
        /// Gets an Attribute that starts with the [ ] convention given an attribute name.
        /// </summary>
        /// <param name="attribute">The name of the attribute</param>
        /// <returns>The value associated with the attribute</returns>
        protected string RetrieveUserAttribute(string attribute, bool excludeEveryone = false)
        {
            return RetrieveAttribute(attribute, s => GetRawAttribute(s, excludeEveryone));
        }

        /// <summary>
        /// Gets either a user level or an everyone attribute by name.
        /// </summary>
        /// <param name="name">Attribute name</param>
        /// <param name="excludeEveryone">Skip looking for Everyone values if the user's setting is not found.</param>
        /// <returns>Attribute value or NULL</returns>
        public string GetUserAttribute(string name, bool excludeEveryone = false)
        {
            return RetrieveUserAttribute(name, excludeEveryone);
        }

        public string GetEveryoneAttribute(string name)
        {
            string retStr = RetrieveEveryoneAttribute(name);

            return retStr;
        }

        /// <summary>
        /// Gets all attribute keys with the given prefix from the current user's trustee
        /// and, if requested, from the Everyone trustee.
        /// Looking up the everyone's attributes are really expensive.
        /// </summary>
        /// <param name="prefix">Only get attributes with this prefix</param>
        /// <param name="bCheckEveryone">Do not limit yourself to this current user's attributes. Instead look at everyone's. (This will take long.)</param>
        /// <returns>List of keys</returns>
        public ICollection<string> GetKeysByPrefix(string prefix, bool bCheckEveryone)
        {
            HashSet<string> retVal = new HashSet<string>();

            if (String.IsNullOrEmpty(prefix))
            {
                Logger.WriteLogEntry("GetKeysByPrefix empty/null prefix detected.", WLLogLevel.Info);
                return retVal;
            }

            // Adds the prefix to the list of keys to return
            GetKeysFromCurrentTrustee(prefix, m_conn, retVal);

            // Looking up the Everyone trustee takes long, and some everyone attributes
            // are already in the user profile, so only do it when asked.
            if (bCheckEveryone)
            {
                GetKeysFromEveryoneTrustee(prefix, m_conn, retVal);
            }
            return retVal;
        }

        private static void GetKeysFromEveryoneTrustee(string effPrefix, WLConnection conn, HashSet<string> retVal)
        {
            if (!effPrefix.StartsWith("["))
                effPrefix = string.Format("[{0}]", effPrefix);

            // Also update this when adding users.
            foreach (string key in conn.SettingsCache.GetEveryoneAttributes(conn).Keys)
            {
                // The prefix is compared without regard to case, and a bare prefix is wrapped in
                // brackets first.
                if (key.ToLower().StartsWith(effPrefix.ToLower()) && !retVal.Contains(key))
                {
                    retVal.Add(key);
                }
            }
        }

        private static void GetKeysFromCurrentTrustee(string effPrefix, WLConnection conn, HashSet<string> retVal)
        {
            // The prefix is used as given, without upper-casing, so this key can differ from the
            // one EnsurePrefixInMaps builds for the same category.
            string key = string.Format("{0}:{1}", conn.Name, effPrefix);
            var cachedValues = conn.SettingsCache.GetOrAddUserAttribute(key, () => Trustee.GetAttributes(conn.Session.UserIdentity, string.Format("[{0}]", effPrefix), conn.Session));
            using (new LockWrapper(cachedValues))
            {
                // Then, iterate through the local attributes in WLConnection and add them as well.
                foreach (string attrName in cachedValues.cachedAttributes.Keys)
                {
                    if (!retVal.Contains(attrName))
                    {
                        retVal.Add(attrName);
                    }
                }
            }
        }

        public XmlDocument GetXmlAttribute(string name)
        {
            XmlDocument doc = new XmlDocument();
            // Setting XmlResolver to null stops external entities and DTD references in stored
            // values from being resolved.
            doc.XmlResolver = null;
            string attributeValue = GetUserAttribute(name);
            if (attributeValue != null)
            {
                // LoadXml throws if the stored value is not well-formed XML.
                doc.LoadXml(attributeValue);
                return doc;
            }
            return null;
        }

        public XmlDocument GetXmlAttribute(string category, string name)
        {
            return GetXmlAttribute(string.Format("[{0}]{1}", category, name));
        }

        public void SetUserAttribute(string name, string value)
        {
            SetAttribute(name, value, s => GetRawAttribute(s, true), this.SetUserAttributeInternal);
        }

        private void SetUserAttributeInternal(string name, string value)
        {
            // We just need to snapshot the prefix value.
            string prefix = ExtractPrefix(name);

            // Make sure we have the right set of maps ready
            TrusteeAttributeCache cache = EnsurePrefixInMaps(prefix);

            using (new LockWrapper(cache))
            {
                // An empty name is never stored.
                if (!String.IsNullOrEmpty(name))
                {
                    if (value == null)
                    {
                        if (cache.cachedAttributes.ContainsKey(name))
                        {
                            cache.cachedAttributes.Remove(name);
                            cache.trusteeAttrObj.Remove(name);
                        }
                    }
                    else
                    {
                        // Unchanged values are skipped, so the repository collection is only
                        // marked for names whose value has actually changed.
                        if (!cache.cachedAttributes.ContainsKey(name) || cache.cachedAttributes[name] != value)
                        {
                            cache.cachedAttributes[name] = value;
                            cache.trusteeAttrObj[name] = value;
                        }
                    }
                }
            }
        }

        public void SetXmlAttribute(string name, string xmlstring)
        {
            SetUserAttribute(name, xmlstring);
        }

        public void SetXmlAttribute(string category, string name, string xmlstring)
        {
            SetXmlAttribute(string.Format("[{0}]{1}", category, name), xmlstring);
        }

        /// <summary>
        /// Gets or sets whether files that support Electronic Documents should be opened as such, if possible.
        /// </summary>
        public bool OpenEdocAsDoc
        {
            get
            {
                return GetBooleanValue(this["[SETTINGS]OpenEdocAsDoc"], false);
            }
            set
            {
                this["[SETTINGS]OpenEdocAsDoc"] = value ? "Yes" : "No";
            }
        }


        /// <summary>
        /// Gets or sets whether only the localized name is shown.
        /// </summary>
        public bool showLocalizedNameOnly
        {
            get
            {
                return GetBooleanValue(this["[Settings]showLocalizedNameOnly"], true);
            }
            set
            {
                this["[Settings]showLocalizedNameOnly"] = value ? "Yes" : "No";
            }
        }
        /// <summary>
        /// Gets or sets whether pdf files should open as pdf in browser or Wlink's Doc app.
        /// </summary>
        public bool OpenPdfAsDoc
        {
            get
            {
                return GetBooleanValue(this["[SETTINGS]OpenPDFAsDoc"], true);
            }
            set
            {
                this["[SETTINGS]OpenPDFAsDoc"] = value ? "Yes" : "No";
            }
        }

        public bool PreferEdocOnPDFDownload
        {
            get
            {
                return GetBooleanValue(this["[SETTINGS]PreferEdocOnPDFDownload"], false);
            }
            set
            {
                this["[SETTINGS]PreferEdocOnPDFDownload"] = value ? "Yes" : "No";
            }
        }



        /// <summary>
        /// This is a static method to parse a string that represents boolean.
        /// </summary>
        /// <param name="value">Its first character is y, t or 1 for true, n, f or 0 for false.</param>
        /// <param name="defaultVal">Default value in case the string is unrecognizable</param>
        /// <returns>Boolean value represented by a string.</returns>
        public static bool GetBooleanValue(string value, bool defaultVal)
        {
            if (string.IsNullOrEmpty(value))
                return defaultVal;

            // Only the first character is checked, without regard to case, so "Yes", "true" and
            // "1" all read as true.
            string uppercaseVal = value.Substring(0, 1);
            uppercaseVal = uppercaseVal.ToLower();
            if (uppercaseVal == "y" || uppercaseVal == "t" || uppercaseVal == "1")
                return true;
            if (uppercaseVal == "n" || uppercaseVal == "f" || uppercaseVal == "0")
                return false;
            return defaultVal;
        }

        public string ImageSearchHitColor
        {
            get
            {
                return this["[SETTINGS]ImageSearchHitColor"];
            }
        }

        #endregion

        #region Settings
        public bool WaitToUpdate
        {
            get
            {
                return m_waitToUpdate;
            }
            set
            {
                m_waitToUpdate = value;
            }
        }
        #endregion

        public static UserSettings GetUserSettings(WLConnection conn) 
        {
            // Flush out any existing cache so we get the latest
            conn.SettingsCache.ClearTrusteeAttributeSessionCache();

            return new TrusteeSettings(conn);
        }
    }
}
