using System;
using System.IO;
using System.Collections;
using System.Xml;
using System.Security;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Configuration;
using System.Web.Hosting;
using System.Web.SessionState;
using System.Web.UI;
using System.Configuration;
using System.IdentityModel.Services;
using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using Obnevio.IdentityModel;
using Obnevio.SecurityTokenService;
using LfIntegrationInterfaces;
using TimeZoneConverter;
using WebLinkCommon;
using WLConfigUtility;
using WebLinkControls.Performance;
using static WebLinkControls.WebLinkLogin;

namespace WebLinkControls
{
    /// <summary>
    /// One instance serves one web session and is reached through that session's object. The web
    /// storage handles, strings and license-derived fields are per instance. The connection count,
    /// mode flags, licensed languages and logged-in caches are static and shared by every session
    /// in the process.
    /// </summary>
    public sealed class WLConnectionManager
    {
        // the persistent web storage repository
        IStateServer m_webStorage;

        // the persistent web storage repository for global definitions
        IStateServer m_globalWebStorage;

        // our string resources
        Internationalizer m_strings = null;

        // assembly version string
        string m_assemblyVersion;

        /// <summary>
        /// Process-wide count of connections made through any manager. It is raised atomically
        /// after each successful Connect or PostConnection and lowered when ForceDisconnect ends a
        /// connection. Connect compares it with MAX_DEMO_USERS under a demo license. The
        /// constructor sets it back to zero.
        /// </summary>
        static int m_connectionCount = 0;

        /// <summary>
        /// Null means the setting has not been read yet. After the first read the parsed value
        /// stays cached for the life of the process, so a changed app setting needs a restart to
        /// take effect.
        /// </summary>
        private static bool? s_cloudMode = null;
        /// <summary>
        /// Cached in the same lazy way as s_cloudMode. It is only ever read after cloud mode has
        /// been confirmed.
        /// </summary>
        private static bool? s_anonymousAcsAuth = null;

        /// <summary>
        /// Filled once by EnsureLicensedLanguages. An empty list means IsLanguageLicensed and
        /// FindDefaultLanguage accept every language. It must be loaded before either of those
        /// methods runs, since both read Count and Contains on it directly.
        /// </summary>
        private static List<string> m_LicensedLanguages = null;

        /// <summary>
        /// Fallback copy of each session's logged-in virtual directory, keyed by ASP.NET session
        /// ID. The LoggedInVdir setter writes it, and LoggedInVdirFromSessionId reads it when the
        /// cached session info holds no value.
        /// </summary>
        private static ConcurrentDictionary<string, string> s_loggedinvdirCache = new ConcurrentDictionary<string, string>();
        /// <summary>
        /// The same fallback for the logged-in repository name. ClearLoggedinRepositoryCache
        /// removes a session's entry from it.
        /// </summary>
        private static ConcurrentDictionary<string, string> s_loggedinrepoCache = new ConcurrentDictionary<string, string>();

        // enumeration for impersonating
        private enum LOGON_TYPE : int
        {
            LOGON32_LOGON_INTERACTIVE = 2,
            LOGON32_LOGON_NETWORK = 3,
            /// <summary>
            /// Values mirror the Win32 LogonUser logon-type constants. LogonAsWindowsUser passes
            /// this cleartext network type with the typed domain, user and password.
            /// </summary>
            LOGON32_LOGON_NETWORK_CLEARTEXT = 8,
        }

        // enumeration for impersonation
        private enum LOGON_PROVIDER : int
        {
            /// <summary>
            /// Values mirror the Win32 logon provider constants. Only the default provider is
            /// passed to LogonUser.
            /// </summary>
            LOGON32_PROVIDER_DEFAULT = 0,
            LOGON32_PROVIDER_WINNT35 = 1,
            LOGON32_PROVIDER_WINNT40 = 2,
            LOGON32_PROVIDER_WINNT50 = 3
        }

        // function to impersonate
        [DllImport("advapi32.dll", SetLastError = true)]
        private static extern bool LogonUser(
        string lpszUsername, string lpszDomain, string lpszPassword,
        int dwLogonType, int dwLogonProvider, out IntPtr phToken);

        /// <summary>
        /// Releases the token handle that LogonUser returns, once the impersonated login has
        /// finished or failed.
        /// </summary>
        [DllImport(@"kernel32.dll",
        CharSet = CharSet.Auto)]
        public static extern bool CloseHandle(IntPtr handle);

        // identifier for the session
        public string SessionID { get; internal set; }

        // hold an error message for anyone who wants it
        public string ErrorMsg { get; set; }

        // minimum version control
        System.Version m_minVersion = new System.Version(10, 2);

        /// <summary>
        /// Binds the manager to one session ID. m_webStorage holds that session's connections and
        /// its sets of known names. m_globalWebStorage is opened under a fixed key and holds data
        /// shared across sessions, such as the session-ID set and the per-repository session lists.
        /// </summary>
        public WLConnectionManager(String sessionID)
        {
            SessionID = sessionID;
            m_webStorage = WebStorageUtil.GetWebStorage(SessionID);
            m_globalWebStorage = WebStorageUtil.GetWebStorage("<global>");
            m_strings = new Internationalizer();
            m_strings.LoadStrings();

            // Resets the shared static counter, so the demo check in Connect counts only
            // connections made since the most recent manager was constructed.
            m_connectionCount = 0;

            // Load the assembly version for default application name
            System.Reflection.Assembly assemblyVersion = System.Reflection.Assembly.GetExecutingAssembly();
            // File version of this assembly. It goes into the application name given to repository
            // sessions on the non-claims login path.
            m_assemblyVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(assemblyVersion.Location).FileVersion;
        }

        /// <summary>
        /// Static entry point for pages. Because the manager lives on the session object, every
        /// request of one session gets the same instance and therefore the same storage.
        /// </summary>
        public static WLConnectionManager GetConnectionManager(HttpSessionState Session)
        {
            var ws = WLSession.GetSessionObject(Session);
            return ws.ConnectionManager;
        }

        /// <summary>
        /// Parsed from the CloudMode app setting, defaulting to false. Two first reads racing each
        /// other may both parse the setting, but they store the same value.
        /// </summary>
        public static bool CloudMode
        {
            get
            {
                if (!s_cloudMode.HasValue)
                {
                    s_cloudMode = UserSettings.GetBooleanValue(ConfigurationManager.AppSettings["CloudMode"], false);
                }
                return s_cloudMode.Value;
            }
        }

        /// <summary>
        /// Cloud mode gates this flag: outside cloud mode it is false whatever the
        /// AnonymousAuthentication setting says. When it is true, Connect skips its configuration
        /// refresh.
        /// </summary>
        public static bool AnonymousAcsAuth
        {
            get
            {
                if (!CloudMode)
                {
                    // anonymous connection only support in CloudMode
                    return false;
                }
                if (!s_anonymousAcsAuth.HasValue)
                {
                    s_anonymousAcsAuth = UserSettings.GetBooleanValue(ConfigurationManager.AppSettings["AnonymousAuthentication"], false);
                }
                return s_anonymousAcsAuth.Value;
            }
        }

        /// <summary>
        /// Replaces the stored connection for the vdir and repository with a new one built on the
        /// given session and hands it back through conn. The repository name comes from the session
        /// when one is given and from the registration otherwise. It returns false and leaves conn
        /// unchanged when storage holds no live connection for that key;
        /// GetPersistedConnectionAndKeepAlive has already nulled any stale one by then.
        /// </summary>
        bool UpdateRepositoryReference(Session sess, RepositoryRegistration repoReg, string vdirName, ref WLConnection conn)
        {
            string repoName = "";
            if (sess != null)
            {
                repoName = sess.Repository.Name;
            }
            else
            {
                repoName = repoReg.Name;
            }

            IPersistedObject<WLConnection> persistedConn = GetPersistedConnectionAndKeepAlive(vdirName, repoName);
            if (persistedConn.Value == null)
            {
                return false;
            }

            // The old connection is terminated before the swap. A failure there is only traced, so
            // the replacement still happens.
            try
            {
                persistedConn.Value.TerminateConnection();
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
            }

            // The replacement carries no database ID, unlike the connections stored by
            // AddConnectionReference after a full login.
            conn = new WLConnection(m_strings, sess, repoReg, SessionID, null);
            conn.VdirName = vdirName;
            persistedConn.Value = conn;
            return true;
        }

        /// <summary>
        /// Stores a fresh connection for the vdir and repository once a login in Connect has
        /// succeeded. Any live connection already stored has its cache cleared first. Assigning
        /// persistedConn.Value is what writes the new connection under this session's storage key.
        /// </summary>
        private void AddConnectionReference(string vdirName, string repoName, Session sess, RepositoryRegistration repoReg, string dbid)
        {
            IPersistedObject<WLConnection> persistedConn = GetPersistedConnectionAndKeepAlive(vdirName, repoName);
            WLConnection conn = persistedConn.Value;
            if (conn != null)
            {
                conn.ClearCache(true);
            }

            conn = new WLConnection(m_strings, sess, repoReg, SessionID, dbid);
            conn.VdirName = vdirName;
            persistedConn.Value = conn;
        }

        private static void InitializeConnection(WLConnection conn, Session sess, HttpSessionState session)
        {
        }

        /// <summary>
        /// Re-attaches a connection and records it as the logged-in one. If a repository is already
        /// recorded as logged in, that connection has the same name, and its session has dropped,
        /// the stored entry is rebuilt around sess through UpdateRepositoryReference. If nothing is
        /// recorded yet, sess is simply assigned. Errors in this middle step are traced and do not
        /// stop the count increment and logged-in updates at the end.
        /// </summary>
        public void PostConnection(WLConnection conn, Session sess)
        {
            conn.ClearCache(false);
            // In persistent storage mode the trustee attribute cache is dropped as well, on top of
            // the general cache clear above.
            if (WebStorageUtil.PersistentStorageMode())
            {
                conn.SettingsCache.ClearTrusteeAttributeSessionCache();
            }

            try
            {
                if (!String.IsNullOrEmpty(LoggedInRepo))
                {
                    WLConnection loggedInConn = GetLoggedInConnection(HttpContext.Current.Session);
                    try
                    {
                        Session loggedInSess = (loggedInConn == null ? null : loggedInConn.Session);

                        // Rebuilds only when the same repository is logged in and its session is
                        // no longer connected. A live logged-in session is left untouched.
                        if (loggedInConn != null && loggedInConn.Name == conn.Name && loggedInSess != null && !loggedInSess.IsConnected)
                        {
                            UpdateRepositoryReference(sess, loggedInConn.RepoReg, conn.VdirName, ref conn);
                        }
                    }
                    catch (Exception exp)
                    {
                        Logger.WriteLogEntry(exp, WLLogLevel.Exception);
                        // If inspecting the logged-in connection threw, the entry is still rebuilt
                        // around the new session.
                        UpdateRepositoryReference(sess, loggedInConn.RepoReg, conn.VdirName, ref conn);
                    }
                }
                else
                {
                    conn.Session = sess;
                }

                InitializeConnection(conn, sess, HttpContext.Current.Session);
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
            }

            // The increment is atomic because the counter is shared by all sessions. The two
            // setters that follow write to session info and to the static fallback caches, and
            // they throw when there is no current HTTP session.
            Interlocked.Increment(ref m_connectionCount);
            LoggedInRepo = conn.Name;
            LoggedInVdir = conn.VdirName;
        }

        public static string GetAccountId()
        {
            return "";
        }

        public static string GetAccountId(string repoName)
        {
            return "";
        }

        private static string ParseRepoFromRawUrl(string repoName)
        {
            string rawurl = HttpContext.Current.Request.RawUrl;

            int reposition = rawurl.IndexOf("repo=", StringComparison.OrdinalIgnoreCase);
            if (reposition > -1)
            {
                repoName = rawurl.Substring(reposition + 5);
                int idx = repoName.IndexOf("&");
                if (idx > -1)
                {
                    repoName = repoName.Substring(0, idx);
                }
                Logger.WriteLogEntry("parsed repoName from rawurl: " + repoName, WLLogLevel.Debug);
            }

            return repoName;
        }

        /// <summary>
        /// Taken from the license on each ValidateLicense call. It stays null until the first
        /// validation on this manager.
        /// </summary>
        public string RegisteredCompany
        {
            get
            {
                return m_RegisteredCompany;
            }
        }
        private string m_RegisteredCompany;

        /// <summary>
        /// Server version that Connect reads from its new session object just before validating the
        /// license.
        /// </summary>
        public string Version
        {
            get
            {
                return m_strVersion;
            }
        }

        private string m_strVersion;


        /// <summary>
        /// Set from the license by ValidateLicense and read by the demo check in Connect.
        /// </summary>
        private bool m_IsDemo;

        // hard-coded product ID for the demo license
        const int DEMO_PRODUCT_ID = 19;

        /// <summary>
        /// Connection cap applied by Connect under a demo license, compared with the shared
        /// m_connectionCount.
        /// </summary>
        const int MAX_DEMO_USERS = 25;
        const int MAX_DEMO_HOURS = 2;
        const string ProductName = "WebLink";
        const string DemoFeatureName = "DEMO";

        const string PROGRAM_KEY = "SOFTWARE\\Obnevio\\Obnevio WebLink";      //used for registry information
        const string DEFAULT_LICENSE_PATH = "C:\\Program Files\\Obnevio\\WebLink 8\\";

        /// <summary>
        /// Fetches the server's serial number for the license check. The server connection is
        /// marked secure when the caller asks for it or the registry settings require it for that
        /// server name, and this happens before Serial is read.
        /// </summary>
        static string GetServerSerial(RepositoryRegistration repoReg, bool secure)
        {
            using (var callTimer = new CallTimer())
            {
                Server server = repoReg.GetServer();
                RegistrySettings rs = new RegistrySettings();

                if (secure || rs.UseSecureConnection(server.Name))
                {
                    server.IsConnectionSecure = true;
                }

                return server.Serial;
            }
        }

        /// <summary>
        /// Returns true only when all of these hold: the license loads, its version is at least
        /// m_minVersion (10.2), the server serial is allowed (cloud licenses skip this), the
        /// repository and user fit the repository and security limits, and any expiration date has
        /// not passed. On failure ErrorMessage holds a localized reason. A version or serial
        /// mismatch sets no message of its own and gets the generic bad-license text at the end.
        /// The registered company and demo flag are also stored from the license.
        /// </summary>
        public bool ValidateLicense(RepositoryRegistration repoReg,
            String LicensePath, string userName, bool secure, out String ErrorMessage)
        {
            ErrorMessage = "";

            Logger.WriteLogEntry("Validating license in " + LicensePath + " & retrieving serial number from server " + repoReg.ServerName, WLLogLevel.Debug);

            // get the serial number of the server
            string ServerSerial = GetServerSerial(repoReg, secure);

            // Get the registry key for our application
            Logger.WriteLogEntry("Checking WebLink license", WLLogLevel.SpecialTracing);
            LicenseInfo licenseInfo;

            try
            {
                // A LicenseException stops validation at once, with a message built from the
                // install path and the exception's error code.
                licenseInfo = License.LicenseInfo;
            }
            catch (LicenseException exception)
            {
                ErrorMessage = string.Format(m_strings.GetString("STR_INVALID_LICENSE"), InstallDir.Path, exception.ErrorCode);
                Logger.WriteLogEntry(ErrorMessage, WLLogLevel.Critical);
                return false;
            }

            //quick fix for empty key of webDLL
            if (licenseInfo != null)
            {
                // A blank or whitespace version would make the System.Version constructor below
                // throw, so the cached license is cleared and loaded again first.
                if (string.IsNullOrEmpty(licenseInfo.Version) || string.IsNullOrEmpty(licenseInfo.Version.Trim()))
                {
                    License.ClearLicense();
                    licenseInfo = License.LicenseInfo;
                }
            }

            m_RegisteredCompany = licenseInfo.RegisteredCompany;
            m_IsDemo = licenseInfo.IsDemo;

            // Get the license version from the key
            System.Version LicVersion = new System.Version(licenseInfo.Version);

            // check that the license version number is >= allowed
            if (LicVersion < m_minVersion)
            {
                // Example: a license version of 10.1 is below the 10.2 minimum, so only this log
                // entry is written and the method falls through to the generic bad-license
                // message.
                Logger.WriteLogEntry("Invalid license version (" + LicVersion.ToString() + "). The minimum version number is " + m_minVersion.ToString(), WLLogLevel.Critical);
            }
            else if (!licenseInfo.IsCloud && ServerSerial != null && !licenseInfo.AllowedServerSerials.Exists(matchString => ServerSerial.Equals(matchString, StringComparison.InvariantCultureIgnoreCase)))
            {
                // Reached for a non-cloud license when a serial was read and no allowed serial
                // matches it, ignoring case. A null serial skips this check entirely.
                Logger.WriteLogEntry("Could not find a CONN feature for server serial number: " + ServerSerial, WLLogLevel.Critical);
            }
            else
            {

                // Repository names are upper-cased before the limit checks, so names differing
                // only in case count as one repository.
                string RepositoryName = GetRepositoryNameToValidate(repoReg.Name);
                string vdirName = WLConfigHelper.GetVirtualDirectoryName();

                if (String.IsNullOrEmpty(userName))
                {
                    // When no user name is supplied, the process's Windows identity is counted
                    // against the security limit.
                    userName = WindowsIdentity.GetCurrent().Name;
                }

                // ResultToString maps the result: a repository-limit or security-limit breach
                // yields a message, and any other result yields null, which lets the method
                // continue to the expiry check.
                AppendResult result = IsAllowed(RepositoryName, userName, vdirName, licenseInfo.AllowedRepositoryCount, licenseInfo.SecurityLimit);
                ErrorMessage = ResultToString(result, licenseInfo, RepositoryName);
                if (ErrorMessage != null)
                {
                    Logger.WriteLogEntry(ErrorMessage, WLLogLevel.Critical);
                }
                else
                {
                    bool expired = false;
                    if (licenseInfo.ExpirationDate != null)        // The license key has an expiration date.
                    {
                        // Compares dates only. A license expiring on a given day still passes for
                        // all of that day and fails from the next day on.
                        if (DateTime.Today > licenseInfo.ExpirationDate.Value.Date)      // license has expired
                        {
                            Logger.WriteLogEntry("The WebLink license for this site has expired.", WLLogLevel.Critical);
                            ErrorMessage = m_strings.GetString("STR_LICENSE_EXPIRED");
                            expired = true;
                        }
                    }
                    if (!expired)
                    {
                        Logger.WriteLogEntry("Found license", WLLogLevel.SpecialTracing);
                        return true;
                    }
                }
            }

            // Covers the version and serial failures, which log an entry but leave ErrorMessage
            // empty.
            if (ErrorMessage.Length == 0)
            {
                Logger.WriteLogEntry("Could not find a valid WebLink license.", WLLogLevel.Critical);
                ErrorMessage = m_strings.GetString("STR_BAD_LICENSE");
            }
            return false;       // no valid license was found
        }

        /// <summary>
        /// Upper-invariant form used as the key for license counting; for example Repo1 becomes
        /// REPO1.
        /// </summary>
        private static string GetRepositoryNameToValidate(String RepositoryName)
        {
            return RepositoryName.ToUpperInvariant();
        }

        string GetServerNameToValidate(String ServerName)
        {
            string UpName = ServerName.ToUpperInvariant();

            int LoginPort = UpName.IndexOf(":");
            if (LoginPort > 0)
                UpName = UpName.Substring(0, LoginPort);

            return UpName;
        }

        /// <summary>
        /// Logs in with the stored credentials of the login entry whose database ID is dbid in the
        /// current virtual directory. Entries using Windows authentication pass no password, and
        /// pass a user name only when anonymous authentication is set for the entry. It throws when
        /// the virtual directory or the entry is missing, and int.Parse throws first if dbid is not
        /// numeric.
        /// </summary>
        public void CreateDefaultConnection(HttpContext context, string dbid)
        {
            WLVirtualDirectory vd;
            WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(WLConfigHelper.GetVirtualDirectoryName(), out vd);
            if (vd != null)
            {
                LoginEntry entry = vd.GetLoginEntryByDBID(int.Parse(dbid));

                if (entry != null)
                {
                    string databaseName;
                    string serverName;

                    string userName = "", password = "";
                    databaseName = entry.Database;
                    serverName = entry.Server;

                    if (!entry.UseWindowsAuthentication)
                    {
                        userName = entry.Username;
                        password = entry.Password;
                    }
                    else if (entry.UseWindowsAuthentication && entry.UseAnonymousAuthentication())
                    {
                        userName = entry.Username;
                    }

                    string machineTag = WLConnectionManager.GetMachineTag(context.Request, context.Response);

                    // The install directory is passed as the license path, and the dbid string is
                    // forwarded unchanged.
                    Connect(vd.Name, databaseName, serverName, userName, password, InstallDir.Path, machineTag, context.Request, entry.UseWindowsAuthentication, entry.UseSSL, dbid.ToString());
                    return;
                }
            }

            throw new Exception("Unable to get connection information");
        }

        /// <summary>
        /// Returns a per-browser identifier kept in an HttpOnly cookie. When the request carries no
        /// such cookie, a new GUID is generated and the cookie is set for one day. Connect appends
        /// the tag to the repository session's application name, and the tag also decides whether
        /// that session may share a license. Null request or response throws
        /// NullReferenceException.
        /// </summary>
        public static string GetMachineTag(HttpRequest Request, HttpResponse Response)
        {
            if (Request == null)
                throw new NullReferenceException();

            if (Response == null)
                throw new NullReferenceException();

            string machineTag = string.Empty;

            HttpCookie cookie = Request.Cookies.Get("MachineTag");
            if (cookie == null)
            {
                machineTag = Guid.NewGuid().ToString();

                cookie = new HttpCookie("MachineTag", machineTag);
                cookie.HttpOnly = true;
                CookieUtil.SetSecure(cookie, Request);

                // The expiry is not renewed when the cookie is read back, so a browser receives a
                // new tag one day after the current one was issued.
                cookie.Expires = DateTime.Now.AddDays(1);

                Response.SetCookie(cookie);
            }
            else
            {
                machineTag = cookie.Value;
            }

            return machineTag;
        }

        // Called by connect.aspx.cs
        public void Connect(string vdirName, string DatabaseName, string ServerName, string UserName, string Password,
            string LicensePath, Page page, bool ssl, string dbid)
        {
            // Always passes true for Windows authentication, unlike the overload that takes that
            // flag as an argument.
            string machineTag = GetMachineTag(page.Request, page.Response);
            Connect(vdirName, DatabaseName, ServerName, UserName, Password, LicensePath, machineTag, page.Request, true, ssl, dbid);
        }

        /// <summary>
        /// Builds a registration from a server name that may carry a port, as parsed by
        /// GetLFServer, and delegates to the registration overload.
        /// </summary>
        static public bool TestConnection(string serverName, string database, string user, string password, bool useSSL)
        {
            Server server = GetLFServer(serverName, useSSL);
            RepositoryRegistration reg = new RepositoryRegistration(server, database);
            return TestConnection(reg, user, password, useSSL);
        }

        /// <summary>
        /// Opens a short-lived session with the versioned application name and closes it again. A
        /// login failure surfaces as an exception from LogIn, so the method either returns true or
        /// throws.
        /// </summary>
        static public bool TestConnection(RepositoryRegistration repoReg, string user, string password, bool useSSL)
        {
            String appName = "WebLink (" + WebLinkCommon.WLVersion.Version + ")";
            Internationalizer strings = new Internationalizer();
            strings.LoadStrings();
            Session sess = new Session();
            sess.ApplicationName = appName;
            sess.IsSecure = useSSL;

            if (user.Contains("\\"))
            {
                string[] usernameSplit = user.Split('\\');
                if (usernameSplit.Length != 2)
                {
                    // we don't want to requery the webstorage backend to check on the value so we will hardcode "INVALID_USERNAME" to match the resource string
                    throw new Exception(strings.GetString("INVALID_USERNAME"));
                }
            }
            else
            {
                sess.LogIn(user, password, repoReg);
            }

            sess.Close();
            return true;
        }

        // Called by logon.aspx.cs
        public void Connect(string vdirName, string DatabaseName, string ServerName, string UserName, string Password,
            string LicensePath, Page page, bool isWindowsAuth, bool ssl, string dbid)
        {
            // Derives the machine tag from the page's request and response, then calls the shared
            // private Connect with the caller's Windows-authentication flag.
            string machineTag = GetMachineTag(page.Request, page.Response);
            Connect(vdirName, DatabaseName, ServerName, UserName, Password, LicensePath, machineTag, page.Request, isWindowsAuth, ssl, dbid);
        }

        // Called by connect.aspx.cs, logon.aspx.cs
        public void Connect(string vdirName, string DatabaseName, string ServerName, string UserName, string Password,
            string LicensePath, HttpRequest request, HttpResponse response, bool isWindowsAuth, bool ssl, string dbid)
        {
            // Same as the page overloads, but for callers that hold the request and response
            // directly.
            string machineTag = GetMachineTag(request, response);
            Connect(vdirName, DatabaseName, ServerName, UserName, Password, LicensePath, machineTag, request, isWindowsAuth, ssl, dbid);
        }

        /// <summary>
        /// Runs after a successful login. LoginUser receives the upper-cased repository name, the
        /// user and the virtual directory together with the license's repository count and security
        /// limit. A breach is logged and thrown as ApplicationException, which aborts Connect
        /// before the connection is stored.
        /// </summary>
        void PostConnectionValidation(String RepositoryName, string userName)
        {
            string repositoryName = GetRepositoryNameToValidate(RepositoryName);
            string vdirname = WLConfigHelper.GetVirtualDirectoryName();
            LicenseInfo licenseinfo = License.LicenseInfo;
            AppendResult result = LoginUser(repositoryName, userName, vdirname,
                    licenseinfo.AllowedRepositoryCount, licenseinfo.SecurityLimit);
            String errorMessage = ResultToString(result, licenseinfo, repositoryName);
            if (errorMessage != null)
            {
                Logger.WriteLogEntry(errorMessage, WLLogLevel.Critical);
                throw new ApplicationException(errorMessage);
            }
        }

        /// <summary>
        /// Returns null for any result other than a repository or security limit breach. The
        /// messages embed the licensed limit plus either the current repository list or the user
        /// list for the repository. For example, a repository limit of 2 gives the
        /// exceeded-repositories text filled with 2 and the list.
        /// </summary>
        private String ResultToString(AppendResult result, LicenseInfo licInfo, string repoName)
        {
            if (result == AppendResult.ReposLimit)
            {
                string msg = m_strings.GetString("STR_ALLOWED_REPO_EXCEEDED");
                return string.Format(msg, licInfo.AllowedRepositoryCount, GetRepositoryList());
            }
            else if (result == AppendResult.SecurityLimit)
            {
                string msg = m_strings.GetString("STR_ALLOWED_SECURITY_PROF_EXCEEDED");
                return string.Format(msg, licInfo.SecurityLimit,
                    GetUserList(repoName));
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Repository name-and-password login, used on the path where no Windows credentials apply.
        /// </summary>
        void LogonLfAuth(Session sess, RepositoryRegistration repoReg, string username, string password)
        {
            sess.LogIn(username, password, repoReg);
        }

        /// <summary>
        /// Logs in as the request's authenticated Windows user by impersonating it for the duration
        /// of LogIn. The using block reverts the impersonation even when LogIn throws. A null or
        /// anonymous identity is refused with AccessDeniedException before any login attempt.
        /// </summary>
        void LogonAsCurrentUserIdentity(Session sess, RepositoryRegistration repoReg, WindowsIdentity winId)
        {
            if (winId == null)
            {
                throw new AccessDeniedException("Unauthorized - no Windows identity");
            }
            using (winId.Impersonate())
            {
                if (winId.IsAnonymous)
                {
                    throw new AccessDeniedException("Unauthorized");
                }
                sess.LogIn(repoReg);
            }
        }

        /// <summary>
        /// Logs in under the Windows identity IIS associates with the current request, which for an
        /// anonymous request is the anonymous account. Both the finally block and the using block
        /// end the impersonation.
        /// </summary>
        void LogonAsAnonUserIdentity(Session sess, RepositoryRegistration repoReg)
        {
            using (var impersonationContext = HttpContext.Current.Request.LogonUserIdentity.Impersonate())
            {
                try
                {
                    sess.LogIn(repoReg);
                }
                finally
                {
                    impersonationContext.Undo();
                }
            }
        }

        /// <summary>
        /// Logs on with an explicit Windows domain, user and password through LogonUser, then
        /// impersonates the resulting token while the repository session logs in, so the repository
        /// sees that Windows user. The token handle is closed after both success and failure. When
        /// LogonUser itself fails, the Win32 error code is logged and a localized bad-domain-login
        /// message is thrown.
        /// </summary>
        void LogonAsWindowsUser(Session sess, RepositoryRegistration repoReg, string domain, string username, string password)
        {
            IntPtr result;
            var success = LogonUser(username, domain, password, (int)LOGON_TYPE.LOGON32_LOGON_NETWORK_CLEARTEXT, (int)LOGON_PROVIDER.LOGON32_PROVIDER_DEFAULT, out result);

            if (success)
            {
                WindowsImpersonationContext impersonationContext = null;
                try
                {
                    impersonationContext = WindowsIdentity.Impersonate(result);
                    sess.LogIn(repoReg);
                }
                catch (Exception exp)
                {
                    if (impersonationContext != null)
                    {
                        impersonationContext.Undo();
                    }

                    CloseHandle(result);
                    throw exp;
                }

                // on success, undo the impersonation and return the token if it hasn't already been closed
                impersonationContext.Undo();
                if (result != IntPtr.Zero)
                {
                    CloseHandle(result);
                }

            }
            else
            {
                // Reading the error code works because the import sets SetLastError, and it has to
                // happen before any other native call can overwrite it.
                int tmp = Marshal.GetLastWin32Error();
                Logger.WriteLogEntry(string.Format("Failed to login as Windows user {0}\\{1} with Windows error: {2}", domain, username, tmp), WLLogLevel.Error);
                throw new Exception(m_strings.GetString("STR_BAD_LOGIN_DOMAIN"));
            }
        }

        private void TryDisconnectStaleSession(string vdirName, string repoName)
        {
            // Try disconnecting in case there is a stale connection.
            try
            {
                if (IsLoggedIn(GetConnectionByVdirAndRepoName(vdirName, repoName)))
                {
                    Disconnect(vdirName, repoName, "");
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.SpecialTracing);
            }
        }

        private CloudTicket GetCloudTicketWithFeatureCheck(CloudTicketRequestSettings ctrSettings)
        {
            using (var callTimer = new CallTimer())
            {
                // Call CloudTicket.GetTicket again if fails to check whether
                // the feature is not enabled. This helps reduce extra call to
                // RepositoryApiSettings.SupportsCatalystFeature.
                CloudTicket cloudTicket;
                try
                {
                    cloudTicket = CloudTicket.GetTicket(ctrSettings);
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Error);

                    string responseText = (string)ex.Data["ResponseText"];
                    if (responseText.Contains("FeatureNotEnabledException"))
                    {
                        // domain is not using the service. return not available error.
                        throw new ObnevioRepositoryException(9538);
                    }
                    cloudTicket = CloudTicket.GetTicket(ctrSettings);
                }
                return cloudTicket;
            }
        }

        /// <summary>
        /// Shared login path behind the public Connect overloads. It returns early when a live
        /// connection for the vdir and repository already exists, checking once outside and once
        /// inside a per-session in-process lock so two requests of one session cannot both log in.
        /// Under the lock it enforces the demo cap, resolves the server, validates the license,
        /// reads LFDS and default-domain settings, logs in, checks for an expired password,
        /// rechecks license limits for the user and resolves a database ID. Only after all of that
        /// does it store the connection. A failure before that last step throws without storing a
        /// new connection.
        /// </summary>
        private void Connect(string vdirName, string repoName, string serverName, string username, string password,
            string licensePath, string machineTag, HttpRequest request, bool useWinAuth, bool ssl, string dbid)
        {
            using (var callTimer = new CallTimer())
            {
                Logger.WriteLogEntry("Connect(): repository '" + repoName +
                    "' (dbid=" + dbid + ") on server '" + serverName + (ssl ? "' (SSL)" : "'") +
                    " with account '" + username + "'",
                    WLLogLevel.SpecialTracing);
                // Outside anonymous mode the account configuration is refreshed on each connect,
                // so edited login entries take effect without a restart.
                if (!AnonymousAcsAuth)
                {
                    // reload configurations from accounts file periodically
                    WLConfigHelper.GetConfiguration(GetAccountId(repoName)).Refresh();
                }

                // A lookup by name builds an unconnected placeholder when none is stored, so conn
                // is normally non-null here. IsLoggedIn is what separates a live session from that
                // placeholder.
                WLConnection conn = GetConnectionByVdirAndRepoName(vdirName, repoName);
                if (conn != null)
                {
                    // has connection already been created when locked
                    if (IsLoggedIn(conn))
                    {
                        Logger.WriteLogEntry("Already have a connection open, not locking thread", WLLogLevel.SpecialTracing);
                        return;
                    }
                    // A connection that is no longer logged in is destroyed before the new login
                    // replaces it.
                    conn.Destroy();
                }

                // Lock around creating an individual connection to prevent
                // setting HttpSession at the same time with the same username and password
                using (new DistributedLockWrapper(HttpContext.Current.Session.SessionID, "Connect" + HttpContext.Current.Session.SessionID, DistributedLockWrapper.LockMode.InProc))
                {
                    // test connection again under lock
                    conn = GetConnectionByVdirAndRepoName(vdirName, repoName);
                    // Repeats the check under the lock, because another request of this session
                    // may have finished logging in while this one waited.
                    if (conn != null)
                    {
                        // has connection already been created when locked
                        if (IsLoggedIn(conn))
                        {
                            Logger.WriteLogEntry("Already have a connection open", WLLogLevel.SpecialTracing);
                            return;
                        }
                        conn.Destroy();
                    }

                    Logger.WriteLogEntry("Could not find an open connection", WLLogLevel.SpecialTracing);

                    string ErrorMessage;
                    Session sess = new Session();
                    RepositoryRegistration repoReg = null;

                    // enforce demo limits
                    if (m_IsDemo && m_connectionCount >= MAX_DEMO_USERS)
                    {
                        // Demo licenses cap the shared connection count at 25. The flag is the one
                        // set by an earlier ValidateLicense call on this manager.
                        throw new Exception(m_strings.GetString("STR_DEMO_USER_LIMIT"));
                    }

                    // GetLFServer splits an optional port off serverName; for example, host:8443
                    // registers port 8443.
                    Server server = GetLFServer(serverName, ssl);
                    repoReg = new RepositoryRegistration(server, repoName);

                    RegistrySettings rs = new RegistrySettings();

                    if (ssl || rs.UseSecureConnection(serverName))
                    {
                        // TLS is switched on only when the server name ends with the
                        // registration's own port, for example host:443 with port 443. A name
                        // without a port gets no TLS flags here even when SSL was requested.
                        if (serverName.EndsWith(string.Format(":{0}", repoReg.Port)))
                        {
                            repoReg.UseTls = true;
                            repoReg.SecurePort = repoReg.Port;
                            sess.IsSecure = true;
                        }
                    }

                    rs.Dispose();

                    // Store the Server version in configuration
                    m_strVersion = sess.ServerVersion;

                    // validate the license
                    if (!ValidateLicense(repoReg, licensePath, username, ssl, out ErrorMessage))
                    {
                        throw new ApplicationException(ErrorMessage);
                    }

                    // fill the IsActiveDirectory property in the LoginEntry if needed
                    WLVirtualDirectory WLVD;
                    // Defaults used when no login entry matches: LFDS off and no default domain.
                    bool useLFDS = false;
                    string defaultDomain = "";
                    if (WLConfigHelper.GetConfiguration(GetAccountId(repoName)).TryGetWLVirtualDirectory(vdirName, out WLVD))
                    {
                        foreach (LoginEntry le in WLVD.LoginEntries)
                        {
                            if (le.Database.Equals(repoName, StringComparison.OrdinalIgnoreCase))
                            {
                                // An empty or -1 dbid takes the first entry for the repository.
                                // Otherwise the entry's DBID must match, and int.Parse throws on a
                                // non-numeric value.
                                if (String.IsNullOrEmpty(dbid) || dbid.Equals("-1") || le.DBID == int.Parse(dbid))
                                {
                                    useLFDS = WLVD.LFDSEnabled && le.UseLFDS;
                                    defaultDomain = le.DefaultDomain;
                                    break;
                                }
                            }
                        }
                    }

                    // log into the repository using the username and password specified on the login form
                    if (CloudMode || (useLFDS && String.IsNullOrEmpty(username)))
                    {
                        // Claims login path, used in cloud mode, or when LFDS is on and no user
                        // name was typed.
                        string appName = "WebLink (" + WebLinkCommon.WLVersion.Version + ")";
                        if (String.IsNullOrEmpty(machineTag))
                        {
                            sess.ApplicationName = appName;
                        }
                        else
                        {
                            sess.ApplicationName = string.Format("{0} [MachineTag={1}]", appName, machineTag);
                        }

                        // Either persistent storage mode or a Windows-authenticated entry turns
                        // automatic reconnection off for this session.
                        if (WebStorageUtil.PersistentStorageMode() | useWinAuth)
                        {
                            sess.AutoReconnect = false;
                        }

                        // LF auth, SAML claims
                        var claimsId = HttpContext.Current.User.Identity as System.Security.Claims.ClaimsIdentity;
                        // The current user's claims identity supplies a session key in cloud mode
                        // and a bootstrap token otherwise. A failed claims login throws out of
                        // Connect.
                        AuthenticateSessionWithClaims(sess, repoReg, claimsId);
                    }
                    else
                    {
                        if (username != null)
                        {
                            // Only spaces are trimmed; tabs and other whitespace stay in the name.
                            username = username.Trim(' ');
                        }

                        // integration plugin
                        ILoginModule plugin = (ILoginModule)ConfigurationManager.GetSection("obnevio.integrations/loginModule");
                        object pluginData = null;
                        // An optional login module from configuration may rewrite the username and
                        // password and keep state in pluginData for OnAfterLogin. A false return
                        // denies access before any repository login.
                        if (plugin != null && !plugin.OnBeforeLogin(serverName, repoName, request, ref username, ref password, ref pluginData))
                        {
                            throw new Exception(m_strings.GetString("STR_ACCESS_IS_DENIED"));
                        }

                        // Without a machine tag the session may share a license. With one, the tag
                        // is added to the application name and license sharing is turned off; for
                        // example the name ends in [MachineTag=<guid>].
                        if (String.IsNullOrEmpty(machineTag))
                        {
                            sess.ApplicationName = "WebLink (" + m_assemblyVersion + ")";
                            sess.CanShareLicense = true;
                        }
                        else
                        {
                            sess.ApplicationName = string.Format("{0} [MachineTag={1}]", "WebLink (" + m_assemblyVersion + ")", machineTag);
                            sess.CanShareLicense = false;
                        }


                        // first parse the username field if it contains the domain
                        int domainSeparator = -1;
                        // These hold the split user and domain for a Windows logon. They start as
                        // the name as typed and an empty domain.
                        string unParsedValue_Username = "";
                        string unParsedValue_DomainName = "";
                        if (!string.IsNullOrEmpty(username))
                        {
                            unParsedValue_Username = username;
                            unParsedValue_DomainName = "";

                            domainSeparator = username.IndexOf(@"\");
                        }

                        if ((useWinAuth || domainSeparator >= 0) && !string.IsNullOrEmpty(password))	// Windows Authentication
                        {
                            // username and domain; logon as that user
                            // username and NO domain, AND NOT using default domain; should be impossible, the multi-domain support was added to handle username@domain
                            // username and NO domain, using default domain; logon as this user and pass in a domain from the login form's Remember Me checkbox
                            // NO username and NO domain; use current as this user; logon as current user

                            // Logging in as a specified Windows user on login page (for WLAuth)
                            if (domainSeparator < 0)
                            {
                                // Parse UPN in username, e.g. username@domain
                                int upnSeparator = username.IndexOf("@");
                                if (upnSeparator > -1)
                                {
                                    unParsedValue_Username = username.Substring(0, upnSeparator);
                                    unParsedValue_DomainName = username.Substring(upnSeparator + 1);
                                }

                                // use UPN domain, default domain or user's current domain
                                else if (!String.IsNullOrEmpty(defaultDomain))
                                {
                                    // No separator at all: the login entry's default domain is
                                    // used with the name as typed.
                                    unParsedValue_DomainName = defaultDomain;
                                }
                                else
                                {
                                    // Windows authentication
                                    string currentUser = WindowsIdentity.GetCurrent().Name;
                                    domainSeparator = currentUser.IndexOf("\\");
                                    // Last resort: the domain part of the process identity is
                                    // used, so DOMAIN\account yields DOMAIN.
                                    unParsedValue_DomainName = currentUser.Substring(0, domainSeparator);
                                }
                            }
                            else
                            {
                                unParsedValue_DomainName = username.Substring(0, domainSeparator);
                                unParsedValue_Username = username.Substring(domainSeparator + 1);
                            }

                            LogonAsWindowsUser(sess, repoReg, unParsedValue_DomainName, unParsedValue_Username, password);
                        }
                        else if (useWinAuth)
                        {
                            // Windows authentication without a password. With no user name either,
                            // the request's own authenticated Windows identity is used.
                            if (string.IsNullOrEmpty(username))
                            {
                                if (HttpContext.Current.Request.IsAuthenticated)
                                {
                                    WindowsIdentity identity = HttpContext.Current.User.Identity as WindowsIdentity;
                                    LogonAsCurrentUserIdentity(sess, repoReg, identity);
                                }
                                else
                                {
                                    // Ensure 401 return code when users don't explicitly logout.
                                    HttpContext.Current.Response.StatusCode = 401;
                                    HttpContext.Current.Response.StatusDescription = "Unauthorized";
                                    // Response.End aborts the request, so the rest of Connect does
                                    // not run and the browser receives the 401 challenge.
                                    HttpContext.Current.Response.End();
                                }
                            }
                            else    // (have username and no password)
                            {
                                // A user name without a password logs in as the request's Windows
                                // identity, not as the typed name.
                                LogonAsAnonUserIdentity(sess, repoReg);
                            }
                        }
                        else    // Obnevio Authentication
                        {
                            if (string.IsNullOrEmpty(username))
                            {
                                // Repository authentication needs a user name; the password may be
                                // empty.
                                throw new Exception(m_strings.GetString("STR_BAD_LOGIN"));
                            }
                            else
                            {
                                LogonLfAuth(sess, repoReg, username, password);
                            }
                        }

                        // test to see if we have been logged in
                        var PasswordHasExpired = sess.PasswordHasExpired;

                        // hack for an expired password when no password is given
                        bool PasswordHasExpiredAndNoPassword = false;
                        // For a user name with no password, the expired flag is read a second time
                        // inside a catch. If that read throws, the flag simply stays false.
                        if (!String.IsNullOrEmpty(username) && String.IsNullOrEmpty(password))
                        {
                            try
                            {
                                // repository will throw invalidoperation exception when first access db if password has expired and the password is not set.
                                PasswordHasExpiredAndNoPassword = sess.PasswordHasExpired;
                            }
                            catch (Exception)
                            {
                            }
                        }

                        // An expired password closes the new session and throws the localized
                        // expired-password message, so nothing is stored.
                        if (PasswordHasExpired || PasswordHasExpiredAndNoPassword)
                        {
                            if (sess != null)
                            {
                                sess.Close();
                            }

                            throw new Exception(m_strings.GetString("STR_PASSWORD_EXPIRED"));
                        }


                        // plugin
                        if (plugin != null)
                        {
                            // OnAfterLogin receives the possibly rewritten username and the state
                            // from OnBeforeLogin. It runs only on the non-claims path.
                            plugin.OnAfterLogin(serverName, repoName, username, pluginData);
                        }
                    }

                    // test to see if we can access the repository
                    string user = username;
                    // Claims and identity logins may leave username empty, in which case the
                    // process's Windows identity is counted against the license.
                    if (string.IsNullOrEmpty(user))
                    {
                        user = WindowsIdentity.GetCurrent().Name;
                    }
                    // A license-limit breach here throws after the repository login itself has
                    // already succeeded.
                    PostConnectionValidation(repoName, user);

                    // assign the correct foreign key to the LFXSession
                    if ((!CloudMode && String.IsNullOrEmpty(dbid)) || String.Equals(dbid, "-1"))
                    {
                        // search dbid in query string
                        dbid = request.QueryString["DBID"];
                        // A DBID query value may be a comma list, and only the part before the
                        // first comma is kept; for example, 3,7 gives 3.
                        if (dbid != null)
                        {
                            int delimiter = dbid.IndexOf(',');
                            if (delimiter >= 0)
                            {
                                dbid = dbid.Substring(0, delimiter);
                            }
                        }

                        // search dbid in login entry
                        if (String.IsNullOrEmpty(dbid) || dbid.Equals("-1"))
                        {
                            // With no usable query value, the first login entry whose database
                            // matches the repository name supplies the ID.
                            WLConfigHelper.GetConfiguration(GetAccountId(repoName)).TryGetWLVirtualDirectory(vdirName, out WLVD);
                            foreach (LoginEntry le in WLVD.LoginEntries)
                            {
                                if (le.Database.Equals(repoName, StringComparison.OrdinalIgnoreCase))
                                {
                                    dbid = le.DBID.ToString();
                                    break;
                                }
                            }
                        }
                    }

                    // set session information
                    Logger.WriteLogEntry("Successfully connected", WLLogLevel.SpecialTracing);
                    // The logged-in names are recorded before the connection is stored, and both
                    // setters need a current HTTP session.
                    LoggedInRepo = repoName;
                    LoggedInVdir = vdirName;
                    // AddConnectionReference keeps sess, the registration and the resolved dbid in
                    // session storage. The count increment then feeds the demo check.
                    AddConnectionReference(vdirName, repoName, sess, repoReg, dbid);
                    Interlocked.Increment(ref m_connectionCount);
                    try
                    {
                        // Failures while recording activity or adding the session ID to the global
                        // set are only logged; the login stands.
                        WLSession.MarkSessionActivity(SessionID);
                        // Shared set of session IDs that have connected. Disconnect removes an ID
                        // when it is given one.
                        var sessionIds = m_globalWebStorage.GetSet("SessionIdsByRepository", WebStorageTech.Volatile, WebStorageType.Server);
                        sessionIds.Add(SessionID);
                        Logger.WriteLogEntry($"Storing session ID {PersistentBase.SafeSessionId(SessionID)}.", WLLogLevel.SpecialTracing);
                    }
                    catch (Exception exp)
                    {
                        Logger.WriteLogEntry("Failed to store session ID in SessionIdsByRepository", WLLogLevel.Exception);
                        Logger.WriteLogEntry(exp, WLLogLevel.Exception);
                    }
                    try
                    {
                        // The repository connection-limit check runs in the background and is not
                        // awaited, so its outcome does not affect this login.
                        Task.Run(() => SessionExpirationThread.CheckForRepoConnectionLimit(repoName));
                    }
                    catch (Exception) { }
                    Logger.WriteLogEntry("Exiting Connect()", WLLogLevel.SpecialTracing);
                }
            }
        }

        private static DateTime GetExpirationTime(CloudTicket ticket)
        {
            var xmlDoc = new XmlDocument() { XmlResolver = null, PreserveWhitespace = true };
            xmlDoc.LoadXml(ticket.GetSamlToken());
            var ns = new XmlNamespaceManager(xmlDoc.NameTable);
            ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion");
            var conditionsNodes = xmlDoc.SelectNodes("/saml:Assertion/saml:Conditions", ns);
            var minExpirationTime = DateTime.UtcNow + TimeSpan.FromHours(12);
            foreach (XmlNode node in conditionsNodes)
            {
                var expirationTime = node.Attributes["NotOnOrAfter"]?.Value;
                if (!string.IsNullOrEmpty(expirationTime))
                {
                    var expirationDateTime = DateTime.Parse(expirationTime, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
                    minExpirationTime = (expirationDateTime < minExpirationTime) ? expirationDateTime : minExpirationTime;
                }
            }
            return minExpirationTime;
        }

        private static bool HasAccess(CloudTicket ticket, string repoName)
        {
            try
            {
                var xmlDoc = new XmlDocument() { XmlResolver = null, PreserveWhitespace = true };
                xmlDoc.LoadXml(ticket.GetSamlToken());
                var ns = new XmlNamespaceManager(xmlDoc.NameTable);
                ns.AddNamespace("saml", "urn:oasis:names:tc:SAML:2.0:assertion");
                var rolesNodes = xmlDoc.SelectNodes("/saml:Assertion/saml:AttributeStatement/saml:Attribute[@Name='http://obnevio.com/identity/claims/catalyst/roles']/saml:AttributeValue", ns);
                foreach (XmlNode node in rolesNodes)
                {
                    var text = node.InnerText;
                    if (text.Contains(repoName) && text.Contains("CreateSession"))
                    {
                        return true;
                    }
                }
                return false;
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
                return false;
            }
        }

        /// <summary>
        /// Builds and refreshes a Server from a name with an optional port. The default port is 443
        /// with SSL and 80 without. A trailing :number after the first colon overrides it and is
        /// cut from the name, so host:8080 gives host on port 8080. If that part is not a number,
        /// the name is kept whole and TryParse sets the port to 0. The first attempt turns WMI
        /// fallback off; if its refresh fails, a second attempt with default settings runs, and if
        /// that also fails the first exception is thrown.
        /// </summary>
        private static Server GetLFServer(string serverName, bool useSSL)
        {
            int serverport = useSSL ? 443 : 80;
            int delimiter = serverName.IndexOf(":");
            if (delimiter > 0 &&
                int.TryParse(serverName.Substring(delimiter + 1), out serverport))
            {
                serverName = serverName.Substring(0, delimiter);
            }

            Server server = null;
            try
            {
                server = new Server(serverName, serverport, useSSL);
                server.FallBackToWmi = false;
                server.Refresh();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.SpecialTracing);
                try
                {
                    server = new Server(serverName, serverport, useSSL);
                    server.Refresh();
                }
                catch (Exception exp)
                {
                    Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
                    throw ex;
                }
            }

            return server;
        }

        private Session GetSessionFromPool(string repoName)
        {
            using (var callTimer = new CallTimer())
            {
                try
                {
                    var storage = m_globalWebStorage.GetStorage<List<Session>>("RepoSessions/" + repoName, WebStorageTech.Volatile, WebStorageType.Server);
                    var lst = storage.Read();
                    if (lst == null || lst.Count == 0)
                    {
                        return null;
                    }
                    var s = lst.First();
                    lst.Remove(s);
                    storage.Write(lst);
                    return s;
                }
                catch (Exception exp)
                {
                    Logger.WriteLogEntry(exp, WLLogLevel.Error);
                    return null;
                }
            }
        }

        /// <summary>
        /// Appends sess to a per-repository list kept in global storage under a key built from the
        /// repository name. A read failure is logged and a fresh list is started, which the write
        /// then stores in place of the old one. The method returns false only for a null session.
        /// </summary>
        public bool ReturnSessionToPool(string repoName, Session sess)
        {
            if (sess == null)
            {
                return false;
            }

            var storage = m_globalWebStorage.GetStorage<List<Session>>("RepoSessions/" + repoName, WebStorageTech.Volatile, WebStorageType.Server);
            List<Session> lst = null;
            try
            {
                lst = storage.Read();
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }
            if (lst == null)
            {
                lst = new List<Session>();
            }
            lst.Add(sess);
            storage.Write(lst);

            return true;
        }

        /// <summary>
        /// In cloud mode it logs in with the value of the first claim whose type contains
        /// sessionkey in any case, passed as the password with a fixed marker user name. Otherwise
        /// it builds a ticket from the claims identity's bootstrap token. Repository errors other
        /// than the one handled below are logged as critical and thrown again.
        /// </summary>
        private static void AuthenticateSessionWithClaims(Session sess, RepositoryRegistration repoReg, System.Security.Claims.ClaimsIdentity claimsId)
        {
            if (CloudMode)
            {
                var sessionKeyClaim = claimsId.Claims.Where(c => c.Type.ToLower().Contains("sessionkey")).FirstOrDefault();
                sess.LogIn("SESSION_KEY$", sessionKeyClaim.Value, repoReg);
                return;
            }

            try
            {
                var bootstrapTokenXml = GetBootstrapTokenXml(claimsId);
                var bootstrapTicket = new Ticket(bootstrapTokenXml);
                sess.LogIn(repoReg, bootstrapTicket);
            }
            catch (ObnevioRepositoryException repoEx)
            {
                // Error code 9534, which the log entry below labels an expired token, is the only
                // error that triggers one retry with a renewed token from the identity service.
                if (repoEx.ErrorCode == 9534)
                {
                    Logger.WriteLogEntry("Expired SAML token - trying to renew", WLLogLevel.Error);
                    try
                    {
                        var renewedBootstrapTokenXml = ((LFIdentityService)LFDSIdentityService.DefaultInstance).GetSecurityTokenString(claimsId, true);
                        var bootstrapTicket = new Ticket(renewedBootstrapTokenXml);
                        sess.LogIn(repoReg, bootstrapTicket);
                    }
                    catch (Exception exp)
                    {
                        // Clear the current session cookie to allow the user to log back in.
                        var smAuthModule = FederatedAuthentication.SessionAuthenticationModule;
                        // If the retry fails, removing the federation session cookie lets the user
                        // sign in again on the next request. The original repository error is
                        // logged, then the retry's exception is thrown.
                        if (smAuthModule != null && smAuthModule.ContextSessionSecurityToken != null)
                        {
                            smAuthModule.DeleteSessionTokenCookie();
                        }
                        Logger.WriteLogEntry(repoEx, WLLogLevel.Critical);
                        throw exp;
                    }
                }
                else
                {
                    Logger.WriteLogEntry(repoEx, WLLogLevel.Critical);
                    throw repoEx;
                }
            }
            catch (Exception exp)
            {
                // Any other failure, such as a missing bootstrap token, fails the login too, so
                // Connect does not keep a session that never logged in.
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
                throw;
            }
        }

        /// <summary>
        /// Returns the raw bootstrap token string when the context holds one. Otherwise it writes
        /// the parsed SAML 2.0 token out as XML through a Saml2SecurityTokenHandler. It returns
        /// null when the identity carries no BootstrapContext.
        /// </summary>
        private static string GetBootstrapTokenXml(System.Security.Claims.ClaimsIdentity claimsId)
        {
            string ret = null;
            var bootstrapContext = claimsId.BootstrapContext as System.IdentityModel.Tokens.BootstrapContext;
            if (bootstrapContext != null)
            {
                if (bootstrapContext.Token == null)
                {
                    // the default format bootstrap token might need to be serialized
                    var defaultBootstrapToken = bootstrapContext.SecurityToken as System.IdentityModel.Tokens.Saml2SecurityToken;
                    var tokenHandler = new System.IdentityModel.Tokens.Saml2SecurityTokenHandler(new System.IdentityModel.Tokens.SamlSecurityTokenRequirement());
                    var bootstrapTokenBuilder = new System.Text.StringBuilder();
                    using (XmlWriter writer = XmlWriter.Create(bootstrapTokenBuilder))
                    {
                        tokenHandler.WriteToken(writer, defaultBootstrapToken);
                    }
                    ret = bootstrapTokenBuilder.ToString();
                }
                else
                {
                    ret = bootstrapContext.Token;
                }
            }
            return ret;
        }

        /// <summary>
        /// Collects the live repository sessions stored for a session ID and serializes them, so
        /// LogoutSerializedSessions can later log them out. Only the names in that session's
        /// KnownRepositories set are read, not the configured login entries. It returns null when
        /// nothing was found or serialization fails; lookup errors are logged and keep whatever was
        /// already collected.
        /// </summary>
        public static byte[] GetSerializedSessions(string sessionId)
        {
            var sessions = new List<Session>();
            try
            {
                var webStorage = WebStorageUtil.GetWebStorage(sessionId);
                var vdirRepoList = GetAllKnownRepositoriesFromStorage(webStorage);
                // Each stored name becomes a connection key through the one-argument
                // GetWLConnectionPersistedString, which adds the default virtual directory in
                // cloud mode.
                var cellsToSave = vdirRepoList.Select(vdirRepoString => webStorage.GetStorage<WLConnection>(GetWLConnectionPersistedString(vdirRepoString), WebStorageTech.Volatile, WebStorageType.Server));
                foreach (var cell in cellsToSave)
                {
                    var c = cell.Read();
                    if (c != null && !c.IsNullSession())
                    {
                        sessions.Add(c.Session);
                    }
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }

            if (sessions.Count == 0)
            {
                return null;
            }

            try
            {
                return PersistentBase.Serialize(sessions);
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
                return null;
            }
        }

        /// <summary>
        /// Reverses GetSerializedSessions: it deserializes the list and logs each session out.
        /// Individual failures are traced at debug level, so one failed logout does not stop the
        /// rest. Null or empty input does nothing.
        /// </summary>
        public static void LogoutSerializedSessions(byte[] serializedSessionList)
        {
            if (serializedSessionList == null || serializedSessionList.Length == 0)
            {
                return;
            }

            try
            {
                var sessions = PersistentBase.Deserialize<List<Session>>(serializedSessionList);

                foreach (var session in sessions)
                {
                    try
                    {
                        session.LogOut();
                    }
                    catch (Exception exp)
                    {
                        Logger.WriteLogEntry(exp, WLLogLevel.Debug);
                    }
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }
        }

        // used by notification scheduler
        public static void LogoutSession(string sessionId)
        {
            // Destroys every stored connection of the given session ID, including keys derived
            // from configured login entries, and persists each cell as empty. Each connection is
            // handled in its own try, so one failure does not stop the others.
            try
            {
                var webStorage = WebStorageUtil.GetWebStorage(sessionId);
                var vdirRepoList = GetAllKnownRepositories(sessionId, webStorage);
                var cellsToSave = vdirRepoList.Select(vdirRepoString => webStorage.GetPersistedObject<WLConnection>(GetWLConnectionPersistedString(vdirRepoString), WebStorageTech.Volatile, WebStorageType.Server));
                foreach (var cell in cellsToSave)
                {
                    var persistedConn = cell.Value;
                    if (persistedConn != null)
                    {
                        try
                        {
                            Logger.WriteLogEntry(string.Format("Calling destroy for sessionid {0} : session guid: {1}", PersistentBase.SafeSessionId(sessionId), persistedConn.Session?.Guid), WLLogLevel.SpecialTracing);
                            persistedConn.Destroy();

                            // Clearing the value and persisting explicitly stores the empty entry,
                            // so a later lookup builds a new unconnected connection instead of
                            // reusing the destroyed one.
                            cell.Value = null;
                            ((IPersistable)cell).Persist();

                        }
                        catch (Exception exp)
                        {
                            Logger.WriteLogEntry(exp, WLLogLevel.Error);
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }
        }

        /// <summary>
        /// Decrements the shared count only when TerminateConnection returns true.
        /// </summary>
        private void ForceDisconnect(WLConnection conn)
        {
            string repoName = conn.Name;
            Logger.WriteLogEntry("ForceDisconnect: " + repoName, WLLogLevel.Debug);
            if (conn.TerminateConnection())
            {
                Interlocked.Decrement(ref m_connectionCount);
            }
        }

        // test an existing connection to see if its session is still valid
        public static bool IsLoggedIn(Session sess)
        {
            // A session counts as logged in when reading the Autolockout repository option
            // succeeds. A null session or one with no repository is not logged in.
            // InvalidOperationException is passed on to the caller, while NoConnectionException
            // and every other exception mean not logged in.
            using (var callTimer = new CallTimer())
            {
                // first check to see if the session is null
                if ((sess == null) || (sess.Repository == null))
                {
                    return false;
                }

                try
                {
                    RepositoryOptions.GetOption("Autolockout", sess);
                    return true;
                }
                catch (InvalidOperationException)
                {
                    throw;
                }
                catch (NoConnectionException noConn)
                {
                    Logger.WriteLogEntry("NoConnectionException: Session is not logged in. Message: " + noConn.Message, WLLogLevel.SpecialTracing);
                    return false;
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry("Exception: Session is not logged in. Message: " + ex.Message, WLLogLevel.SpecialTracing);
                    return false;
                }
            }
        }

        // test an existing connection to see if its logged in
        public static bool IsLoggedIn(WLConnection conn)
        {

            // Unlike the session overload, this one never throws. A null connection, a null
            // session and any exception from the check, InvalidOperationException included, all
            // give false.
            if (conn == null)
                return false;

            Session sess = null;

            try
            {
                if (conn.IsNullSession()) return false;

                sess = conn.Session;
                return IsLoggedIn(sess);
            }
            catch (Exception)
            {
                return false;
            }
        }


        // log off of the repository
        public void Disconnect(string vdirName, string repoName, string sessionId)
        {
            // Logs out the stored connection for the vdir and repository if it is live, clears its
            // trustee attribute cache while an HTTP session exists, and drops sessionId from the
            // global session-ID set when one is given. Each step has its own catch, so a failed
            // logout still lets the later cleanup run. An empty sessionId leaves the global set
            // alone.
            Logger.WriteLogEntry("Disconnect: " + vdirName + "-" + repoName + " (session " + sessionId + ")", WLLogLevel.SpecialTracing);

            WLConnection conn = null;
            try
            {
                conn = GetConnectionByVdirAndRepoName(vdirName, repoName);
                if (IsLoggedIn(conn))
                {
                    ForceDisconnect(conn);
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry("Error while logging out of repository: " + exp.Message,
                      WLLogLevel.SpecialTracing);
            }

            // Must catch any exception that is thrown when the Session object is Cleared.
            try
            {
                // Runs even when the connection was not logged in, because conn was fetched before
                // the login check.
                if (System.Web.HttpContext.Current != null && System.Web.HttpContext.Current.Session != null &&
                    conn != null)
                {
                    conn.SettingsCache.ClearTrusteeAttributeSessionCache();
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
            }

            if (!string.IsNullOrEmpty(sessionId))
            {
                try
                {
                    var sessionIds = m_globalWebStorage.GetSet("SessionIdsByRepository", WebStorageTech.Volatile, WebStorageType.Server);
                    sessionIds.Remove(sessionId);
                }
                catch (Exception exp)
                {
                    Logger.WriteLogEntry("Failed to remove session ID in SessionIdsByRepository", WLLogLevel.Exception);
                    Logger.WriteLogEntry(exp, WLLogLevel.Exception);
                }
            }
        }

        // Logoff of all the repositories held with the same sessionId and persisted cache in StateServer
        public void DisconnectAll()
        {
            // Walks every stored connection of this session, including those named by the
            // configuration. For each one it ends the connection and clears its trustee cache,
            // with errors traced step by step so every connection is visited. The global
            // session-ID set is not touched here.
            var connList = GetPersistedConnections().Select(obj => obj.Value);
            foreach (WLConnection conn in connList)
            {
                try
                {
                    if (conn != null)
                    {
                        ForceDisconnect(conn);
                    }
                }
                catch (Exception exp)
                {
                    Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
                }

                // Must catch any exception that is thrown when the Session object is Cleared.
                try
                {
                    if (conn != null)
                    {
                        conn.SettingsCache.ClearTrusteeAttributeSessionCache();
                    }
                }
                catch (Exception exp)
                {
                    Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
                }
            }
        }

        public static string VDirNameFromRequest(HttpRequest request)
        {
            // For an application at the site root, ApplicationPath is a single slash and the
            // result is empty.
            return request.ApplicationPath.Substring(1); // Without the '/' e.g. "WebLink8"
        }

        /// <summary>
        /// Finds the login entry whose DBID as text equals dbid exactly, so 03 does not match 3,
        /// and returns its database name. Any lookup error, a missing virtual directory included,
        /// is traced, and the method returns an empty name.
        /// </summary>
        public static string RepoNameFromDbid(string vdirName, string dbid)
        {
            try
            {
                WLVirtualDirectory WLVD;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out WLVD);
                foreach (LoginEntry le in WLVD.LoginEntries)
                {
                    if (le.DBID.ToString() == dbid)
                    {
                        return le.Database;
                    }
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
            }

            return "";
        }

        // get the Server from a given DBID
        public static string ServerNameFromDbid(string vdirName, string dbid)
        {
            // Uses the same exact text match on DBID as RepoNameFromDbid, but returns the entry's
            // server text, which may include a port that GetLFServer later splits off.
            try
            {
                WLVirtualDirectory WLVD;
                WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out WLVD);
                foreach (LoginEntry le in WLVD.LoginEntries)
                {
                    if (le.DBID.ToString() == dbid)
                    {
                        return le.Server;
                    }
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
            }

            return "";
        }

        /// <summary>
        /// Prefers the repository saved in cached session info and falls back to the static
        /// in-process cache when that is empty. It returns an empty name when neither has one, and
        /// throws for a null or empty session ID.
        /// </summary>
        public static string LoggedInRepoFromSessionId(string sessionId)
        {
            if (String.IsNullOrEmpty(sessionId))
            {
                throw new Exception("sessionId is null");
            }

            var sessionInfo = WLSessionInfo.GetCachedSessionInfo(sessionId, persist: false);
            string repo = sessionInfo.LoggedInRepository;

            if (string.IsNullOrEmpty(repo))
            {
                s_loggedinrepoCache.TryGetValue(sessionId, out repo);
            }

            return repo ?? "";
        }

        /// <summary>
        /// Uses the same lookup order as LoggedInRepoFromSessionId, applied to the virtual
        /// directory.
        /// </summary>
        public static string LoggedInVdirFromSessionId(string sessionId)
        {
            if (String.IsNullOrEmpty(sessionId))
            {
                throw new Exception("sessionId is null");
            }

            var sessionInfo = WLSessionInfo.GetCachedSessionInfo(sessionId, persist: false);
            string vdir = sessionInfo.LoggedInVirtualDirectory;

            if (string.IsNullOrEmpty(vdir))
            {
                s_loggedinvdirCache.TryGetValue(sessionId, out vdir);
            }

            return vdir ?? "";
        }

        /// <summary>
        /// Reads and writes the logged-in repository for the current HTTP session. Values are
        /// stored lower-cased in both the static cache and the session info, which is saved at
        /// once; for example Repo1 is stored as repo1. Null or empty values are stored as given.
        /// Both accessors throw when there is no current HTTP context or session.
        /// </summary>
        static string LoggedInRepo
        {
            get
            {
                if (HttpContext.Current != null)
                {
                    return LoggedInRepoFromSessionId(HttpContext.Current.Session.SessionID);
                }
                else
                {
                    throw new Exception("HttpContext.Current is null");
                }
            }
            set
            {
                string savedRepo = String.IsNullOrEmpty(value) ? value : value.ToLower();
                var s = HttpContext.Current == null ? null : HttpContext.Current.Session;
                if (s == null)
                {
                    throw new Exception("session state is null");
                }
                s_loggedinrepoCache[s.SessionID] = savedRepo;
                var sessionInfo = WLSessionInfo.GetCachedSessionInfo(s.SessionID, false);
                sessionInfo.LoggedInRepository = savedRepo;
                sessionInfo.Save();
            }
        }
        /// <summary>
        /// Follows the same storage rules as LoggedInRepo, applied to the virtual directory name.
        /// </summary>
        static string LoggedInVdir
        {
            get
            {
                if (HttpContext.Current != null)
                {
                    return LoggedInVdirFromSessionId(HttpContext.Current.Session.SessionID);
                }
                else
                {
                    throw new Exception("HttpContext.Current is null");
                }
            }
            set
            {

                string savedVdir = String.IsNullOrEmpty(value) ? value : value.ToLower();
                var s = HttpContext.Current == null ? null : HttpContext.Current.Session;
                if (s == null)
                {
                    throw new Exception("session state is null");
                }
                s_loggedinvdirCache[s.SessionID] = savedVdir;
                var sessionInfo = WLSessionInfo.GetCachedSessionInfo(s.SessionID, false);
                sessionInfo.LoggedInVirtualDirectory = savedVdir;
                sessionInfo.Save();
            }
        }

        /// <summary>
        /// Resolves the recorded vdir and repository for the session and fetches that connection.
        /// With no repository recorded the name is empty, and GetConnectionByVdirAndRepoName
        /// throws.
        /// </summary>
        public WLConnection GetLoggedInConnection(HttpSessionState sess)
        {
            return GetConnectionByVdirAndRepoName(LoggedInVdirFromSessionId(sess.SessionID), LoggedInRepoFromSessionId(sess.SessionID));
        }

        /// <summary>
        /// Same as the session overload, keyed by a raw session ID.
        /// </summary>
        public WLConnection GetLoggedInConnection(string sessionID)
        {
            return GetConnectionByVdirAndRepoName(LoggedInVdirFromSessionId(sessionID), LoggedInRepoFromSessionId(sessionID));
        }

        /// <summary>
        /// Returns the storage cell for the connection. A stored connection whose session is no
        /// longer logged in is destroyed and the cell set to null; a live one has its keep-alive
        /// refreshed. Callers read a null Value as nothing reusable.
        /// </summary>
        IPersistedObject<WLConnection> GetPersistedConnectionAndKeepAlive(string vdirName, string repoName)
        {
            using (var callTimer = new CallTimer())
            {
                var persistedConn = GetPersistedConnection(vdirName, repoName);
                if (persistedConn.Value != null && !IsLoggedIn(persistedConn.Value))
                {
                    persistedConn.Value.Destroy();
                    persistedConn.Value = null;
                }

                if (persistedConn.Value != null)
                {
                    persistedConn.Value.SetKeepAlive();
                }

                return persistedConn;
            }
        }

        /// <summary>
        /// Turns a stored vdir-repo string into a connection key. In cloud mode, a string that does
        /// not contain the default virtual directory name gets that name as a prefix, so repo1
        /// becomes vdir-repo1. The text is lower-cased and prefixed with WLConnection-.
        /// </summary>
        internal static string GetWLConnectionPersistedString(string vdirRepoString)
        {
            if (CloudMode)
            {
                var vdir = WLConfigHelper.DefaultVirtualDirectoryName.ToLower();
                if (vdirRepoString.ToLower().IndexOf(vdir) < 0)
                {
                    vdirRepoString = vdir + "-" + vdirRepoString.ToLower();
                }
            }
            return "WLConnection-" + vdirRepoString.ToLower();
        }

        /// <summary>
        /// Key built from separate names, all lower-cased. For example vdir App and repository
        /// Repo1 give WLConnection-app-repo1, the same key the one-argument form makes from
        /// app-repo1 outside cloud mode.
        /// </summary>
        internal static string GetWLConnectionPersistedString(string vdirName, string repoName)
        {
            return "WLConnection-" + vdirName.ToLower() + "-" + repoName.ToLower();
        }

        /// <summary>
        /// Every stored connection lives in this session's storage as a volatile server-side entry
        /// under that key.
        /// </summary>
        internal IPersistedObject<WLConnection> GetPersistedConnection(string vdirName, string repoName)
        {
            var persistedConn = m_webStorage.GetPersistedObject<WLConnection>(GetWLConnectionPersistedString(vdirName, repoName), WebStorageTech.Volatile, WebStorageType.Server);
            return persistedConn;
        }

        /// <summary>
        /// Yields the cells of every known vdir-repo string for this session and keeps only those
        /// holding a connection. The query is lazy, so storage is read when the result is
        /// enumerated.
        /// </summary>
        IEnumerable<IPersistedObject<WLConnection>> GetPersistedConnections()
        {
            return GetAllKnownRepositories(SessionID, m_webStorage)
                .Select(vdirRepoString => m_webStorage.GetPersistedObject<WLConnection>(GetWLConnectionPersistedString(vdirRepoString), WebStorageTech.Volatile, WebStorageType.Server))
                .Where(obj => obj.Value != null);
        }

        /// <summary>
        /// Static form of the same enumeration, taking the session ID and storage explicitly.
        /// </summary>
        public static IEnumerable<IPersistedObject<WLConnection>> GetPersistedConnections(string sessionId, IStateServer webStorage)
        {
            return GetAllKnownRepositories(sessionId, webStorage)
                .Select(appPathRepoString => webStorage.GetPersistedObject<WLConnection>(GetWLConnectionPersistedString(appPathRepoString), WebStorageTech.Volatile, WebStorageType.Server))
                .Where(obj => obj.Value != null);
        }

        // find the correct connection
        public WLConnection GetConnectionByVdirAndRepoName(string vdirName, string repoName, bool forceNew = false)
        {
            // Returns the stored connection for the pair, or builds a new unconnected one from the
            // first login entry whose database matches repoName ignoring case, taking that entry's
            // server and SSL flag. forceNew destroys a stored connection first and rebuilds it. An
            // empty vdir takes the default in cloud mode and throws otherwise; an empty repository
            // name, or one with no login entry, throws.
            using (var callTimer = new CallTimer())
            {
                if (String.IsNullOrEmpty(vdirName))
                {
                    if (CloudMode)
                    {
                        vdirName = WLConfigUtility.WLConfigHelper.DefaultVirtualDirectoryName;
                    }
                    else
                    {
                        throw new Exception("vdirName cannot be empty");
                    }
                }
                if (String.IsNullOrEmpty(repoName))
                {
                    throw new Exception("repoName cannot be empty");
                }

                var persistedConn = GetPersistedConnectionAndKeepAlive(vdirName, repoName);
                if (persistedConn.Value == null || forceNew)
                {
                    try
                    {
                        if (persistedConn.Value != null)
                        {
                            persistedConn.Value.Destroy();
                        }
                    }
                    catch (Exception exp)
                    {
                        Logger.WriteLogEntry(exp, WLLogLevel.SpecialTracing);
                    }

                    bool anyRepositoryFound = false;
                    String repoServer = "";
                    bool repoUseSSL = false;
                    WLVirtualDirectory WLVD;
                    WLConfigHelper.GetConfiguration(GetAccountId(repoName)).TryGetWLVirtualDirectory(vdirName, out WLVD);
                    foreach (LoginEntry le in WLVD.LoginEntries)
                    {
                        if (le.Database.ToString().Equals(repoName, StringComparison.InvariantCultureIgnoreCase))
                        {
                            repoServer = le.Server;
                            repoUseSSL = le.UseSSL;
                            anyRepositoryFound = true;
                            break;
                        }
                    }

                    if (!anyRepositoryFound)
                    {
                        throw new ArgumentException("unknown repository: " + repoName);
                    }

                    RepositoryRegistration repoReg = new RepositoryRegistration(repoServer, repoName) { UseTls = repoUseSSL };

                    // Recording the names here lets the enumeration helpers rebuild storage keys
                    // for this connection later.
                    var sessionKnownVdirNamesSet = m_webStorage.GetSet("KnownVirtualDirectories", WebStorageTech.Volatile, WebStorageType.Server);
                    sessionKnownVdirNamesSet.Add(vdirName);
                    var sessionKnownRepoNamesSet = m_webStorage.GetSet("KnownRepositories", WebStorageTech.Volatile, WebStorageType.Server);
                    sessionKnownRepoNamesSet.Add(repoName);

                    // Created with a null session; a successful login in Connect later stores a
                    // connected replacement through AddConnectionReference.
                    var conn = new WLConnection(m_strings, null, repoReg, SessionID, null);
                    conn.VdirName = vdirName;
                    persistedConn.Value = conn;
                }

                return persistedConn.Value;
            }
        }

        /// <summary>
        /// Picks the connection for a request. The repo query value wins; otherwise, outside cloud
        /// mode, a dbid query value is turned into a repository name through the current virtual
        /// directory's login entries. Either value may be a comma list of which only the first item
        /// counts, so repo=A,B selects A. With no repository found it returns the session's
        /// logged-in connection, or null when fallBackToLoggedInConnection is false; a null request
        /// goes straight to that fallback.
        /// </summary>
        public static WLConnection GetConnectionHelper(HttpSessionState session, HttpRequest request, bool fallBackToLoggedInConnection = true)
        {
            WLConnection conn = null;
            string vdir = "", repo = "";
            if (request != null)
            {
                vdir = VDirNameFromRequest(request);
                repo = request.QueryString["repo"];
                if (string.IsNullOrEmpty(repo))
                {
                    if (!CloudMode)
                    {
                        var dbid = request.QueryString["dbid"];
                        if (!string.IsNullOrEmpty(dbid))
                        {
                            int delimiter = dbid.IndexOf(",");
                            if (delimiter >= 0)
                            {
                                dbid = dbid.Substring(0, delimiter);
                            }
                            repo = RepoNameFromDbid(vdir, dbid);
                        }
                    }
                }
                else
                {
                    int delimiter = repo.IndexOf(",");
                    if (delimiter >= 0)
                    {
                        repo = repo.Substring(0, delimiter);
                    }
                }
            }

            if (String.IsNullOrEmpty(repo))
            {
                if (fallBackToLoggedInConnection)
                {
                    conn = GetLoggedInConnectionHelper(session);
                }
            }
            else
            {
                conn = GetConnectionHelper(session, vdir, repo);
            }

            return conn;
        }

        /// <summary>
        /// Goes through the session object's manager, so the lookup uses that session's storage.
        /// </summary>
        public static WLConnection GetConnectionHelper(HttpSessionState session, string vdirName, string repoName)
        {
            WLSession ws = WLSession.GetSessionObject(session);
            WLConnection conn = ws.ConnectionManager.GetConnectionByVdirAndRepoName(vdirName, repoName);
            return conn;
        }

        /// <summary>
        /// Fallback used by the request form when no repository could be named.
        /// </summary>
        static WLConnection GetLoggedInConnectionHelper(HttpSessionState Session)
        {
            WLSession ws = WLSession.GetSessionObject(Session);
            WLConnection conn = ws.ConnectionManager.GetLoggedInConnection(Session);
            return conn;
        }

        // get the concatenation of all repositories.
        public static List<string> GetAllKnownRepositories(string sessionId, IStateServer webStorage)
        {
            // Starts with the names held in storage, then adds a vdir-repo string for every login
            // entry of the current virtual directory and of each other virtual directory this
            // session has used, skipping exact duplicates. A configuration error for one directory
            // is traced and the rest still run. In cloud mode the account ID comes from the
            // request's connection, so this method calls back into GetConnectionHelper.
            List<string> vdirRepoNameList = GetAllKnownRepositoriesFromStorage(webStorage);

            // Also add all repositories in current vdir's config file
            try
            {
                WLVirtualDirectory vd;
                var vdirName = WLConfigHelper.GetVirtualDirectoryName();

                string accountId = "";
                if (CloudMode && System.Web.HttpContext.Current != null)
                {
                    var conn = GetConnectionHelper(System.Web.HttpContext.Current.Session, System.Web.HttpContext.Current.Request);
                    accountId = GetAccountId(conn.Name);
                }
                WLConfigHelper.GetConfiguration(accountId).TryGetWLVirtualDirectory(vdirName, out vd);

                foreach (LoginEntry le in vd.LoginEntries)
                {
                    if (!vdirRepoNameList.Contains(vd.Name + "-" + le.Database))
                    {
                        vdirRepoNameList.Add(vd.Name + "-" + le.Database);
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteLogEntry("failed to retrieve repositories based on configuration", WLLogLevel.SpecialTracing);
                Logger.WriteLogEntry(e, WLLogLevel.SpecialTracing);
            }

            // Check all vdirs too in case user switched mutliple vdir (which should never happen but just in case)
            foreach (string vdirName in webStorage.GetSet("KnownVirtualDirectories", WebStorageTech.Volatile, WebStorageType.Server))
            {
                // The current virtual directory was already handled above; the case-insensitive
                // comparison keeps it from being read twice.
                if (!string.Equals(vdirName, WLConfigHelper.GetVirtualDirectoryName(), StringComparison.InvariantCultureIgnoreCase))
                {
                    try
                    {
                        WLVirtualDirectory vd;

                        string accountId = "";
                        if (CloudMode)
                        {
                            var conn = GetConnectionHelper(System.Web.HttpContext.Current.Session, System.Web.HttpContext.Current.Request);
                            accountId = GetAccountId(conn.Name);
                        }
                        WLConfigHelper.GetConfiguration(accountId).TryGetWLVirtualDirectory(vdirName, out vd);

                        foreach (LoginEntry le in vd.LoginEntries)
                        {
                            if (!vdirRepoNameList.Contains(vd.Name + "-" + le.Database))
                            {
                                vdirRepoNameList.Add(vd.Name + "-" + le.Database);
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.WriteLogEntry("failed to retrieve repositories based on configuration", WLLogLevel.SpecialTracing);
                        Logger.WriteLogEntry(e, WLLogLevel.SpecialTracing);
                    }
                }
            }

            return vdirRepoNameList;
        }

        // get the concatenation of repositories stored in storage.
        private static List<string> GetAllKnownRepositoriesFromStorage(IStateServer webStorage)
        {
            // Copies the set into a new list so callers can append configured entries without
            // changing storage.
            List<string> vdirRepoNameList = new List<string>();
            // KnownRepositories is a set of known vdir-repo names of the session's connection instances, it has nothing to do with repository shortcut configurations;
            var knownRepos = webStorage.GetSet("KnownRepositories", WebStorageTech.Volatile, WebStorageType.Server);
            foreach (string repoName in knownRepos)
            {
                vdirRepoNameList.Add(repoName);
            }
            return vdirRepoNameList;
        }

        /// <summary>
        /// Clears the cache of every stored connection of this session, using the same flag as
        /// AddConnectionReference. The null filter here repeats the one inside
        /// GetPersistedConnections.
        /// </summary>
        public void ClearAllRepositoryCaches()
        {
            var list = GetPersistedConnections().Where(obj => obj.Value != null);
            foreach (var conn in list)
            {
                conn.Value.ClearCache(true);
            }
        }

        /// <summary>
        /// Removes only the static repository fallback; the virtual directory cache and the saved
        /// session info keep their values.
        /// </summary>
        public static void ClearLoggedinRepositoryCache(string sessionId)
        {
            string repo;
            s_loggedinrepoCache.TryRemove(sessionId, out repo);
        }


        /// <summary>
        /// validates to ensure the session language is licensed.
        /// </summary>
        public static void ValidateLanguage(HttpSessionState session, HttpRequest request)
        {
            // Loads the licensed languages before anything below reads them.
            EnsureLicensedLanguages();

            CultureInfo cultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture;
            string sessionLanguage = cultureInfo.Name;
            bool updateValue = false;
            // A stored session language that differs from the thread's UI culture marks the
            // culture for reset, for example session fr while the thread runs en-US.
            if (session != null && session["SessionLanguage"] != null)
            {
                sessionLanguage = (string)session["SessionLanguage"];
                if (!sessionLanguage.Equals(cultureInfo.Name, StringComparison.CurrentCultureIgnoreCase))
                {
                    updateValue = true;
                }
            }

            // An unlicensed language is replaced by the first licensed one from the browser's list
            // and saved in the session, so session must not be null on this path.
            if (!IsLanguageLicensed(sessionLanguage))
            {
                sessionLanguage = FindDefaultLanguage(request.UserLanguages);
                session["SessionLanguage"] = sessionLanguage;
                updateValue = true;
            }
            if (updateValue)
            {
                // The thread culture changes only when needed, so a request whose culture already
                // matches is left alone.
                SetThreadCulture(sessionLanguage);
            }
        }

        /// <summary>
        /// Sets both the formatting culture and the UI culture of the current thread. zh-Hans is
        /// set as zh-CN and zh-Hant as zh-HK; any other tag goes straight to CreateSpecificCulture,
        /// which throws for a name it does not know.
        /// </summary>
        public static void SetThreadCulture(string cultureString)
        {
            if (cultureString.Equals("zh-Hans", StringComparison.CurrentCultureIgnoreCase))
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("zh-CN");
                System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.CreateSpecificCulture("zh-CN");
            }
            else if (cultureString.Equals("zh-Hant", StringComparison.CurrentCultureIgnoreCase))
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("zh-HK");
                System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.CreateSpecificCulture("zh-HK");
            }
            else
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture(cultureString);
                System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo.CreateSpecificCulture(cultureString);
            }
        }

        /// <summary>
        /// Reduces a tag to its upper-case primary language before the lookup, except Chinese tags
        /// with a hyphen, which keep their script or region. So fr-CA becomes FR, zh becomes
        /// zh-Hans, and zh-Hant is looked up as ZH-HANT. An empty licensed list accepts everything.
        /// EnsureLicensedLanguages must have run first.
        /// </summary>
        public static bool IsLanguageLicensed(string lang)
        {
            if (!lang.ToLower().StartsWith("zh-") && lang.Contains("-"))
            {
                lang = lang.Substring(0, lang.IndexOf('-'));
            }
            lang = lang.ToUpper();
            if (lang == "ZH")
            {
                lang = "zh-Hans";
            }
            if (m_LicensedLanguages.Count == 0)
            {
                return true;
            }
            return m_LicensedLanguages.Contains(lang);
        }

        /// <summary>
        /// returns the first licensed language tag in user's accepted languages list
        /// </summary>
        /// <param name="acceptLanguages">user's accepted languages</param>
        /// <returns>culture string of the first licensed language in user's accepted languages list</returns>
        public static string FindDefaultLanguage(string[] acceptLanguages)
        {
            // Null means the browser sent no language list. The loop is then skipped and the
            // licensed fallback at the end applies.
            if (acceptLanguages == null)
            {
                acceptLanguages = new string[0];
            }
            for (int i = 0; i < acceptLanguages.Length; i++)
            {
                var lang = acceptLanguages[i];
                // Quality weights are stripped, so fr-CA;q=0.8 becomes fr-CA, and temp then holds
                // the upper-case primary language FR.
                if (lang.Contains(";"))
                {
                    lang = lang.Substring(0, lang.IndexOf(';'));
                }
                string temp = lang;
                if (temp.Contains("-"))
                {
                    temp = temp.Substring(0, temp.IndexOf('-'));
                }
                temp = temp.ToUpper();
                // With an empty licensed list only the first browser language matters, and it is
                // returned as its bare upper-case primary tag.
                if (i == 0 && m_LicensedLanguages.Count == 0)
                {
                    // unlicensed system supports all languages. Return first user language.
                    return temp;
                }
                // A bare zh prefers simplified over traditional when either is licensed; otherwise
                // the loop moves on to the next language.
                if (lang.Equals("zh"))
                {
                    if (m_LicensedLanguages.Contains("zh-Hans"))
                    {
                        return "zh-Hans";
                    }
                    else if (m_LicensedLanguages.Contains("zh-Hant"))
                    {
                        return "zh-Hant";
                    }
                }
                else if (lang.StartsWith("zh", StringComparison.CurrentCultureIgnoreCase))
                {
                    // Other Chinese tags are checked through the upper-cased name of their parent
                    // culture, and the browser tag itself is returned when that parent is
                    // licensed.
                    CultureInfo ci = CultureInfo.CreateSpecificCulture(lang);
                    if (ci.Parent != null)
                    {
                        String parentLang = ci.Parent.Name;
                        temp = parentLang;
                    }
                    else
                    {
                        // default to simplified chinese on server's platform.
                        temp = "zh-Hans";
                    }
                    temp = temp.ToUpper();
                    if (m_LicensedLanguages.Contains(temp))
                    {
                        return lang;
                    }
                }
                else if (m_LicensedLanguages.Contains(temp))
                {
                    return temp;
                }
            }

            // No browser language matched. An unrestricted license falls back to en, otherwise to
            // the first licensed language.
            if (m_LicensedLanguages.Count == 0)
            {
                return "en";
            }
            return m_LicensedLanguages[0];
        }

        /// <summary>
        /// Loads the license's language list once per process. If reading the license throws, an
        /// empty list is stored, which the language checks treat as every language allowed.
        /// </summary>
        public static void EnsureLicensedLanguages()
        {
            if (m_LicensedLanguages == null)
            {
                try
                {
                    m_LicensedLanguages = License.LicenseInfo.LicensedLanguages;
                }
                catch (Exception)
                {
                    m_LicensedLanguages = new List<string>();
                }
            }
        }

        /// <summary>
        /// Ends the current HTTP session's work. It logs out and abandons the stored session state,
        /// disconnects the named repository when both names are given, and sends an empty session
        /// cookie. Outside cloud mode, a configured directory without LFDS returns an empty string
        /// right there. Otherwise it expires the named session cookie if present and, when
        /// WS-Federation is configured, removes the federation token cookie and returns the passive
        /// sign-out URL; errors are logged and lead to the next step or an empty string.
        /// </summary>
        public string Logout(string vdirName, string repositoryName, HttpContext context)
        {
            try
            {
                WLSession.LogoutSession(HttpContext.Current.Session.SessionID);
                WLSession.AbandonSession(HttpContext.Current.Session.SessionID);
                if (!String.IsNullOrEmpty(vdirName) && !String.IsNullOrEmpty(repositoryName))
                {
                    Disconnect(vdirName, repositoryName, PersistentBase.SafeSessionId(HttpContext.Current.Session.SessionID));
                }

                // The empty cookie uses the name configured for session state, overwriting the
                // browser's session ID value.
                context.Response.Cookies.Add(GetSessionCookie(context.Request, ""));

                WLVirtualDirectory vd;
                if (!CloudMode && WLConfigUtility.WLConfigHelper.GetConfiguration(GetAccountId(repositoryName)).TryGetWLVirtualDirectory(vdirName, out vd)
                    && !vd.LFDSEnabled)
                {
                    return "";
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }

            try
            {
                if (HttpContext.Current.Request.Cookies["WebLinkSession"] != null)
                {
                    HttpCookie cookie = new HttpCookie("WebLinkSession");
                    // A cookie with a past expiry makes the browser delete it.
                    cookie.Expires = DateTime.Now.AddDays(-1d);

                    CookieUtil.SetSecure(cookie, HttpContext.Current.Request);

                    HttpContext.Current.Response.Cookies.Add(cookie);
                }

                var wsFed = FederatedAuthentication.WSFederationAuthenticationModule;
                if (wsFed != null)
                {
                    // log out of federation
                    var signOutUrl = WSFederationAuthenticationModule.GetFederationPassiveSignOutUrl(
                                            wsFed.Issuer, wsFed.Realm, null);

                    // The sign-out URL is built from the module's issuer and realm before the
                    // local token cookie is removed.
                    var sm = FederatedAuthentication.SessionAuthenticationModule;
                    if (sm != null && sm.ContextSessionSecurityToken != null)
                    {
                        sm.DeleteSessionTokenCookie();
                    }

                    return signOutUrl;
                }
            }
            catch (Exception exp)
            {
                Logger.WriteLogEntry(exp, WLLogLevel.Error);
            }
            return "";
        }

        /// <summary>
        /// Builds a cookie named after the session-state cookie name in configuration. It is
        /// HttpOnly, marked secure according to the request, and holds the given value.
        /// </summary>
        static HttpCookie GetSessionCookie(HttpRequest request, string value)
        {
            string cookieName = ((SessionStateSection)ConfigurationManager.GetSection(@"system.web/sessionState")).CookieName;

            var cookie = new HttpCookie(cookieName, value);
            cookie.HttpOnly = true;
            CookieUtil.SetSecure(cookie, request);

            return cookie;
        }
    }
}
