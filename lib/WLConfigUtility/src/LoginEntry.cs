/*
 * Holds one repository login choice of a virtual directory and moves it between three forms: a
 * RepositoryInfo from the designer, a LoginEntry XML element, and the settable properties in
 * between. The element constructor fills every property with a default when its attribute is
 * absent. ToXml writes the properties back and leaves out the three optional strings when they are
 * null, so a later read gives null again. RepositoryInfo is the read-only input form, and the
 * copying constructor takes over its values one for one.
 */
using System;
using System.Xml.Linq;

namespace WLConfigUtility
{
    /// <summary>
    /// A repository that a virtual directory offers at login, with its connection settings and,
    /// for automatic login, the stored credentials (the password encrypted).
    /// </summary>
    public class LoginEntry
    {
        internal const string ELEMENT = "LoginEntry";

        public LoginEntry()
        {
        }

        /// <summary>
        /// Copies every value as given, including Password, which is not encrypted or checked here.
        /// </summary>
        internal LoginEntry(RepositoryInfo info)
        {
            DBID = info.DBID;
            Database = info.Database;
            Server = info.Server;
            DisplayName = info.DisplayName;
            Username = info.Username;
            Password = info.Password;
            UseWindowsAuthentication = info.UseWindowsAuthentication;
            DefaultDomain = info.DefaultDomain;
            AutoLogin = info.AutoLogin;
            ShowLatestVersionOnly = info.ShowLatestVersionOnly;
            UseSSL = info.UseSSL;
            UseLFDS = info.UseLFDS;
        }

        internal LoginEntry(XElement element)
        {
            int dbid;
            // A missing or non-numeric DBID becomes 0.
            DBID = int.TryParse((string)element.Attribute("DBID"), out dbid) ? dbid : 0;
            Database = (string)element.Attribute("Database") ?? string.Empty;
            Server = (string)element.Attribute("Server") ?? string.Empty;
            // DisplayName falls back to Database after Database has taken its empty default, so an
            // element with neither attribute gets ""; an empty DisplayName attribute stays empty
            // and does not fall back.
            DisplayName = (string)element.Attribute("DisplayName") ?? Database;
            // Username, Password and DefaultDomain stay null when absent, and ToXml relies on that
            // null to leave them out again.
            Username = (string)element.Attribute("Username");
            Password = (string)element.Attribute("Password");
            DefaultDomain = (string)element.Attribute("DefaultDomain");
            // Each flag is false when its attribute is absent.
            UseWindowsAuthentication = WLConfigHelper.GetBooleanValue((string)element.Attribute("UseWindowsAuthentication"), false);
            AutoLogin = WLConfigHelper.GetBooleanValue((string)element.Attribute("AutoLogin"), false);
            ShowLatestVersionOnly = WLConfigHelper.GetBooleanValue((string)element.Attribute("ShowLatestVersionOnly"), false);
            UseSSL = WLConfigHelper.GetBooleanValue((string)element.Attribute("UseSSL"), false);
            UseLFDS = WLConfigHelper.GetBooleanValue((string)element.Attribute("UseLFDS"), false);
        }

        /// <summary>Minutes a session lasts without requests.</summary>
        public static int TimeoutDuration
        {
            // The same value for every entry, read from WLConfigHelper on each call.
            get { return WLConfigHelper.TimeoutDuration; }
        }

        public int DBID { get; set; }
        public string Database { get; set; }
        public string Server { get; set; }
        public string DisplayName { get; set; }
        public string Username { get; set; }
        /// <summary>Encrypted; read it through IConfigurationData.Decrypt.</summary>
        public string Password { get; set; }
        public string DefaultDomain { get; set; }
        public bool UseWindowsAuthentication { get; set; }
        public bool AutoLogin { get; set; }
        public bool ShowLatestVersionOnly { get; set; }
        public bool UseSSL { get; set; }
        public bool UseLFDS { get; set; }

        /// <summary>Automatic Windows login without a stored account: the anonymous user of the site.</summary>
        public bool UseAnonymousAuthentication()
        {
            // True only when all three hold: Windows authentication, automatic login, and a
            // Username that is null or ""; a stored Username makes it false.
            return UseWindowsAuthentication && AutoLogin && string.IsNullOrEmpty(Username);
        }

        internal XElement ToXml()
        {
            // Database, Server and DisplayName are always written, with null written as ""; a null
            // DisplayName therefore reads back as "" instead of falling back to Database.
            XElement element = new XElement(ELEMENT,
                new XAttribute("DBID", DBID),
                new XAttribute("Database", Database ?? string.Empty),
                new XAttribute("Server", Server ?? string.Empty),
                new XAttribute("DisplayName", DisplayName ?? string.Empty),
                new XAttribute("UseWindowsAuthentication", UseWindowsAuthentication),
                new XAttribute("AutoLogin", AutoLogin),
                new XAttribute("ShowLatestVersionOnly", ShowLatestVersionOnly),
                new XAttribute("UseSSL", UseSSL),
                new XAttribute("UseLFDS", UseLFDS));
            // Written only when set, so a null round-trips as null while "" is kept as an empty
            // attribute.
            if (Username != null)
            {
                element.SetAttributeValue("Username", Username);
            }
            if (Password != null)
            {
                element.SetAttributeValue("Password", Password);
            }
            if (DefaultDomain != null)
            {
                element.SetAttributeValue("DefaultDomain", DefaultDomain);
            }
            return element;
        }
    }

    /// <summary>The settings of a repository the designer adds to a virtual directory.</summary>
    public class RepositoryInfo
    {
        /// <summary>
        /// The parameter order differs from the property order of LoginEntry: password comes before
        /// useWindowsAuthentication and defaultDomain after it, so positional callers must keep
        /// this order.
        /// </summary>
        public RepositoryInfo(int dbid, string database, string server, string displayName, string username, string password,
            bool useWindowsAuthentication, string defaultDomain, bool autoLogin, bool showLatestVersionOnly, bool useSSL, bool useLFDS)
        {
            DBID = dbid;
            Database = database;
            Server = server;
            DisplayName = displayName;
            Username = username;
            Password = password;
            UseWindowsAuthentication = useWindowsAuthentication;
            DefaultDomain = defaultDomain;
            AutoLogin = autoLogin;
            ShowLatestVersionOnly = showLatestVersionOnly;
            UseSSL = useSSL;
            UseLFDS = useLFDS;
        }

        /// <summary>
        /// The setters are private, so the values are fixed once the object is constructed.
        /// </summary>
        public int DBID { get; private set; }
        public string Database { get; private set; }
        public string Server { get; private set; }
        public string DisplayName { get; private set; }
        public string Username { get; private set; }
        public string Password { get; private set; }
        public bool UseWindowsAuthentication { get; private set; }
        public string DefaultDomain { get; private set; }
        public bool AutoLogin { get; private set; }
        public bool ShowLatestVersionOnly { get; private set; }
        public bool UseSSL { get; private set; }
        public bool UseLFDS { get; private set; }
    }
}
