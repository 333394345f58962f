/*
 * Keeps per-session, lazily built caches for one connection: trustee and account info, the server
 * handle, settings, field, word-location and page caches, an image cache, and name-keyed property
 * dictionaries for templates, fields and tags. Most getters build their value from the passed
 * WLConnection on first call and return the stored instance afterward. Locking happens only in
 * Init and Clear, which guard the image cache and the initialized flag. Clear drops the settings,
 * field and page caches and disposes the image cache, and the next BitmapCache read runs Init
 * again to rebuild it. The three property helpers parse multi-line key=value text through
 * DeserializeFromString.
 */
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Caching;
using Web.Util;
using WebLinkCommon;
using WebLinkControls.Tiling;

namespace WebLinkControls
{
    public class RepositoryCacheManager
    {

        System.Guid InstanceGuid;
        /// <summary>
        /// Guards m_initialized and m_BitmapCache in Init and Clear; the other lazy fields are
        /// filled without it.
        /// </summary>
        object m_lock = new Object();

        public string SessionID { get; internal set; }

        private bool m_initialized = false;

        private TrusteeInfo m_trInfo;

        private Obnevio.RepositoryAccess.UserInfo m_lfUserInfo;

        private Obnevio.RepositoryAccess.Server m_server;

        private SettingsCache m_settingsCache = null;

        private FieldCache m_fieldCache;

        private Dictionary<string, WLConnection.PropertyCollection> m_templateProperties;

        private Dictionary<string, WLConnection.PropertyCollection> m_fieldProperties;

        private Dictionary<string, WLConnection.PropertyCollection> m_tagProperties;

        private WordLocationCache m_WordLocationCache;

        private PageCache m_PageCache;

        /// <summary>
        /// -1 marks the everyone-level minimum as not yet read; GetGroupWatermarkIntensity fills it
        /// once and Clear does not reset it.
        /// </summary>
        private int m_minimumWatermarkIntensity = -1;

        public RepositoryCacheManager(WLConnection conn, Guid InstanceGuid)
        {
            // SessionID must be set before Init, because the ImageCache created there is keyed by
            // it.
            this.SessionID = conn.SessionID;
            this.InstanceGuid = InstanceGuid;
            Init();
        }

        public void Init()
        {
            // Unlocked fast path; the flag is checked again inside the lock so two threads racing
            // here create only one ImageCache.
            if (m_initialized)
            {
                return;
            }
            using (new LockWrapper(m_lock))
            {
                if (!m_initialized)
                {
                    try
                    {
                        if (m_BitmapCache == null)
                        {
                            m_BitmapCache = new ImageCache(SessionID);
                        }
                    }
                    catch (Exception e)
                    {
                       WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.ERROR);
                    }
                    // Set even when ImageCache construction threw and was logged, so BitmapCache
                    // then returns null and no retry happens until Clear resets the flag.
                    m_initialized = true;
                }
            }
        }
        public void Clear(bool disposing = true)
        {
            using (new LockWrapper(m_lock))
            {
                // Trustee, account and server info, the property dictionaries, the word-location
                // cache and the watermark minimum are kept; only the caches below are reset.
                this.m_initialized = false;
                this.m_settingsCache = null;
                this.m_fieldCache = null;
                this.m_PageCache = null;

                if (m_BitmapCache != null)
                {
                    try
                    {
                        m_BitmapCache.Dispose();
                    }
                    catch (Exception e)
                    {
                        WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.WARNING);
                    }
                    m_BitmapCache = null;
                }
            }
        }

        public TrusteeInfo GetTrusteeInfo(WLConnection conn)
        {
            try
            {
                if (m_trInfo == null)
                {
                    // Any exception is swallowed and null returned; since m_trInfo stays null, the
                    // next call tries again.
                    m_trInfo = Trustee.GetInfo(conn.Session.UserIdentity, conn.Session);
                }
            }
            catch (Exception) { }
            return m_trInfo;
        }

        public Obnevio.RepositoryAccess.UserInfo GetLFUserInfo(WLConnection conn)
        {
            if (m_lfUserInfo == null)
            {
                // The account lookup runs only for user trustees; for any other type, or when
                // trustee info failed, this returns null.
                if (GetTrusteeInfo(conn) != null && GetTrusteeInfo(conn).TrusteeType == TrusteeType.User)
                {
                    m_lfUserInfo =  (Obnevio.RepositoryAccess.UserInfo)Obnevio.RepositoryAccess.Account.GetInfo(conn.Session.UserIdentity, conn.Session);
                }
            }
            return m_lfUserInfo;
        }

        public Obnevio.RepositoryAccess.Server GetServer(WLConnection conn)
        {
            if (m_server == null)
            {
                m_server = conn.RepoReg.GetServer();
                // Refresh runs only on the first fetch; later calls return the same object without
                // refreshing it.
                m_server.Refresh();
            }
            return m_server;
        }

        public SettingsCache GetSettingsCache(WLConnection conn)
        {
            if (m_settingsCache == null)
            {
                // Settings are backed by the web storage that belongs to this session ID.
                var ws = WebStorageUtil.GetWebStorage(this.SessionID);
                m_settingsCache = new SettingsCache(conn, ws);
            }

            return m_settingsCache;
        }

        public FieldCache FieldCache
        {
            get
            {
                if (m_fieldCache == null)
                {
                    m_fieldCache = new FieldCache();
                }
                return m_fieldCache;
            }
        }

        /// <summary>
        /// Lazily loads template properties keyed by template name, taken from each response href
        /// after the "+LF/pset/" marker; for example an unescaped href ending in "+LF/pset/Invoice"
        /// gives the key "Invoice".
        /// </summary>
        public Dictionary<string, WLConnection.PropertyCollection> GetTemplatePropertiesHelper(WLConnection conn)
        {
            if (m_templateProperties == null)
            {
                Dictionary<string, WLConnection.PropertyCollection> tempDict = new Dictionary<string, WLConnection.PropertyCollection>();
                try
                {
                    List<PropValue> bodyProps = new List<PropValue>();
                    bodyProps.Add(new PropValue() { Name = "LF:Name", Namespace = "http://obnevio.com/namespaces/cr/fields/" });
                    List<PropResponse> templateNameList = Template.GetExtendedProperties(bodyProps, conn.Session);
                    foreach (PropResponse r in templateNameList)
                    {
                        // Only the first propstat of each response is checked, and only responses
                        // whose status text contains "200" are kept.
                        if (r.PropStat[0].Status.Contains("200"))
                        {
                            string TemplateName = System.Uri.UnescapeDataString(r.Href);
                            // If the marker is absent, IndexOf returns -1 and valuestart becomes
                            // 8, so the key is whatever follows index 8 of the href.
                            int valuestart = TemplateName.IndexOf("+LF/pset/") + "+LF/pset/".Length;

                            var temp = new WLConnection.PropertyCollection();
                            foreach (PropValue p in r.PropStat[0].Props)
                            {
                                // Each prop overwrites languages, so with several props only the
                                // last one parsed survives.
                                temp.languages = DeserializeFromString(p.Value);
                            }
                            // A duplicate name makes Add throw; the catch below logs it, and the
                            // entries added before it are still kept.
                            tempDict.Add(TemplateName.Substring(valuestart), temp);
                        }
                    }

                }
                catch (Exception e)
                {
                    WLConfigUtility.Logger.WriteLogEntry(e.Message, WLConfigUtility.WLLogLevel.ERROR);
                }
               // Assigned even after a failure, so a partial or empty dictionary stays cached and
               // is not reloaded, since Clear does not reset it.
               m_templateProperties = tempDict;
            }
            return m_templateProperties;
        }

        /// <summary>
        /// Same scheme as the template helper, keyed by the text after "+LF/prop/"; a missing
        /// marker gives valuestart 8.
        /// </summary>
        public Dictionary<string, WLConnection.PropertyCollection> GetFieldPropertiesHelper(WLConnection conn)
        {
            if (m_fieldProperties == null)
            {
                Dictionary<string, WLConnection.PropertyCollection> tempDict = new Dictionary<string, WLConnection.PropertyCollection>();
                try
                {
                    List<PropValue> bodyProps = new List<PropValue>();
                    bodyProps.Add(new PropValue() { Name = "LF:Name", Namespace = "http://obnevio.com/namespaces/cr/fields/" });
                    List<PropResponse> fieldNameList = Field.GetExtendedProperties(bodyProps, conn.Session);
                    foreach (PropResponse r in fieldNameList)
                    {
                        if (r.PropStat[0].Status.Contains("200"))
                        {
                            string FieldName = System.Uri.UnescapeDataString(r.Href);
                            int valuestart = FieldName.IndexOf("+LF/prop/") + "+LF/prop/".Length;

                            var temp = new WLConnection.PropertyCollection();
                            foreach (PropValue p in r.PropStat[0].Props)
                            {
                                temp.languages = DeserializeFromString(p.Value);
                            }
                            tempDict.Add(FieldName.Substring(valuestart), temp);
                        }
                    }

                }
                catch (Exception e)
                {
                    WLConfigUtility.Logger.WriteLogEntry(e.Message, WLConfigUtility.WLLogLevel.ERROR);
                }
               m_fieldProperties = tempDict;
            }
            return m_fieldProperties;
        }

        /// <summary>
        /// Same scheme as the template helper, keyed by the text after "+LF/tag/"; that marker is 8
        /// characters, so a missing one gives valuestart 7.
        /// </summary>
        public Dictionary<string, WLConnection.PropertyCollection> GetTagPropertiesHelper(WLConnection conn)
        {
            if (m_tagProperties == null)
            {
                Dictionary<string, WLConnection.PropertyCollection> tempDict = new Dictionary<string, WLConnection.PropertyCollection>();
                try
                {
                    List<PropValue> bodyProps = new List<PropValue>();
                    bodyProps.Add(new PropValue() { Name = "LF:Name", Namespace = "http://obnevio.com/namespaces/cr/fields/" });
                    List<PropResponse> tagNameList = Tag.GetExtendedProperties(bodyProps, conn.Session);
                    foreach (PropResponse r in tagNameList)
                    {
                        if (r.PropStat[0].Status.Contains("200"))
                        {
                            string TagName = System.Uri.UnescapeDataString(r.Href);
                            int valuestart = TagName.IndexOf("+LF/tag/") + "+LF/tag/".Length;

                            var temp = new WLConnection.PropertyCollection();
                            foreach (PropValue p in r.PropStat[0].Props)
                            {
                                temp.languages = DeserializeFromString(p.Value);
                            }
                            tempDict.Add(TagName.Substring(valuestart), temp);
                        }
                    }

                }
                catch (Exception e)
                {
                    WLConfigUtility.Logger.WriteLogEntry(e.Message, WLConfigUtility.WLLogLevel.ERROR);
                }
               m_tagProperties = tempDict;
            }
            return m_tagProperties;
        }

        /// <summary>
        /// Parses one property per line; for example "Name = Invoice\r\nfr=Facture" gives the pairs
        /// ("name","Invoice") and ("fr","Facture"). Returns null for null, empty or line-break-only
        /// input.
        /// </summary>
        public static WLConnection.PropertyPair[] DeserializeFromString(string serialized)
        {
            if (string.IsNullOrEmpty(serialized))
            {
                return null;
            }
            List<String> delimitedproperties = serialized.Split(new char[] { '\r', '\n' }).ToList();
            // Splitting on CR and LF separately leaves an empty entry between them in "\r\n";
            // removing empties drops those, while whitespace-only lines stay and then throw for
            // lacking '='.
            delimitedproperties.RemoveAll(item => string.IsNullOrEmpty(item));

            if (delimitedproperties == null || delimitedproperties.Count == 0)
            {
                return null;
            }
            List<WLConnection.PropertyPair> properties = new List<WLConnection.PropertyPair>();
            foreach (string p in delimitedproperties)
            {
                if (!string.IsNullOrEmpty(p))
                {
                    int seperatorindex = p.IndexOf('=');
                    if (seperatorindex == -1)
                    {
                        // Helpers call this inside their try, so a malformed line ends that
                        // helper's loading loop and gets logged.
                        throw new Exception("Could not parse serialized properties");
                    }
                    // Only the first '=' splits, so "a=b=c" yields key "a" and value "b=c"; keys
                    // are lowercased, values keep their case.
                    string keystring = p.Substring(0, seperatorindex).Trim().ToLower();
                    string valuestring = p.Substring(seperatorindex + 1);
                    string valuestringfix = valuestring.Trim();
                    properties.Add(new WLConnection.PropertyPair() { key = keystring, value = valuestringfix });
                }
            }
            return properties.ToArray();
        }
        /// <summary>
        /// Created on first read and kept across Clear.
        /// </summary>
        public WordLocationCache WordLocationCache
        {
            get
            {
                if(m_WordLocationCache == null)
                {
                    m_WordLocationCache = new WordLocationCache();
                }
                return m_WordLocationCache;
            }
        }

       /// <summary>
       /// Built with the connection from the first call; Clear discards it so the next call builds
       /// a new one from the then-current connection.
       /// </summary>
       public PageCache GetPageCache(WLConnection conn)
        {
            if (m_PageCache == null)
            {
                m_PageCache = new PageCache(conn);
            }

        return m_PageCache;
        }

        private ImageCache m_BitmapCache;
        public ImageCache BitmapCache
        {
            get
            {
                // Calling Init here rebuilds the image cache after Clear; it returns at once when
                // already initialized.
                Init();
                return m_BitmapCache;
            }
        }

        /// <summary>
        /// Returns the larger of the everyone-level minimum and the user's own intensity, each
        /// capped at 100 and defaulting to 30; for example minimum "50" and user "20" give 50,
        /// while user "120" is capped to 100 and gives 100.
        /// </summary>
        public int GetGroupWatermarkIntensity(WLConnection conn)
        {
            if (conn == null)
            {
                // Without a connection no settings can be read, so the default 30 is returned.
                return 30;
            }
            var userSettings = conn.SettingsCache.GetUserSettings(conn);
            if (m_minimumWatermarkIntensity == -1)
            {
                // Read once per manager; later changes to this setting are not picked up, while
                // the user value below is re-read on every call.
                var minimumWatermarkIntensityString = userSettings.GetEveryoneAttribute("[Settings]MinimumWatermarkIntensity");
                m_minimumWatermarkIntensity = 30;
                // TryParse writes 0 to the field when it fails, so the else branch restores the
                // default 30.
                if (!string.IsNullOrEmpty(minimumWatermarkIntensityString) && Int32.TryParse(minimumWatermarkIntensityString, out m_minimumWatermarkIntensity))
                {
                    m_minimumWatermarkIntensity = Math.Min(m_minimumWatermarkIntensity, 100);
                }
                else
                {
                    m_minimumWatermarkIntensity = 30;
                }
            }
            // Values below the minimum are not clamped here; the final Math.Max lifts them to the
            // minimum.
            var userWatermarkIntensity = userSettings.GetUserAttribute("[Settings]WatermarkIntensity", true);
            var watermarkIntensity = 30;
            if (!string.IsNullOrEmpty(userWatermarkIntensity) && Int32.TryParse(userWatermarkIntensity, out watermarkIntensity))
            {
                watermarkIntensity = Math.Min(watermarkIntensity, 100);
            }
            else
            {
                watermarkIntensity = 30;
            }
            return Math.Max(m_minimumWatermarkIntensity, watermarkIntensity);
        }
    }

    /// <summary>
    /// Pairs a cloud ticket with the time at which it expires.
    /// </summary>
    public class CloudTicketWithExpirationInfo
    {
        public Obnevio.RepositoryAccess.CloudTicket ticket;
        public DateTime expiration;
    }
}
