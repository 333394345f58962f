// The designer's handlers carry the attribute that WebLinkControls' dispatcher looks for.
global using WLWebMethod = WebLinkControls.HttpHandlers.WLWebMethod;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Web;
using Obnevio.RepositoryAccess;
using Obnevio.WebLink.Resources;
using WebLinkControls;
using WLConfigUtility;

namespace WLWebDesigner.HttpHandlers
{
    /// <summary>
    /// Base of the designer's handlers: the request protocol of WebLinkControls' base (POST
    /// Handler.ashx/Method, JSON body, {"data": ...} answer), plus what the designer needs to work on
    /// any virtual directory of the configuration: its account, its repositories and connections
    /// to them made in the designer's own session.
    /// </summary>
    public abstract class BaseIHttpHandlerClass : WebLinkControls.HttpHandlers.BaseIHttpHandlerClass
    {
        /// <summary>
        /// The account whose configuration the designer edits ("" for the local configuration).
        /// </summary>
        protected string GetAccountId()
        {
            return WLConnectionManager.GetAccountId();
        }

        /// <summary>
        /// Names of the virtual directories in the configuration, in configuration order.
        /// </summary>
        protected string[] GetVirtualDirectoryNamesHelper()
        {
            IConfigurationData config = WLConfigHelper.GetConfiguration(GetAccountId());
            config.Refresh();
            return config.VirtualDirectories.Select(vdir => vdir.Name).ToArray();
        }

        /// <summary>
        /// Repository names of the login entries of the virtual directory.
        /// </summary>
        protected string[] GetRepoNamesHelper(string vdirName)
        {
            return GetVirtualDirectory(vdirName).LoginEntries.Select(entry => entry.Database).ToArray();
        }

        /// <summary>
        /// Repository names of the login entries that log in automatically.
        /// </summary>
        protected string[] GetAutoLoginRepoNamesHelper(string vdirName)
        {
            return GetVirtualDirectory(vdirName).LoginEntries.Where(entry => entry.AutoLogin).Select(entry => entry.Database).ToArray();
        }

        /// <summary>
        /// DBIDs of the login entries that log in automatically, in the order of
        /// GetAutoLoginRepoNamesHelper.
        /// </summary>
        protected int[] GetAutoLoginDBIDNamesHelper(string vdirName)
        {
            return GetVirtualDirectory(vdirName).LoginEntries.Where(entry => entry.AutoLogin).Select(entry => entry.DBID).ToArray();
        }

        /// <summary>
        /// Maps each given repository name to the display name of its first login entry; a name
        /// without an entry maps to itself.
        /// </summary>
        protected Dictionary<string, string> GetRepoDisplayNamesMapHelper(string vdirName, string[] repoNames)
        {
            WLVirtualDirectory virtualDir = GetVirtualDirectory(vdirName);
            var displayNames = new Dictionary<string, string>();
            foreach (string repoName in repoNames)
            {
                if (displayNames.ContainsKey(repoName))
                {
                    continue;
                }
                LoginEntry entry = virtualDir.GetLoginEntryByRepoName(repoName);
                displayNames.Add(repoName, entry != null && !string.IsNullOrEmpty(entry.DisplayName) ? entry.DisplayName : repoName);
            }
            return displayNames;
        }

        /// <summary>
        /// The WebLink query string that opens the virtual directory's default repository.
        /// </summary>
        protected string GetQueryStringParams(string vdirName)
        {
            LoginEntry entry = GetVirtualDirectory(vdirName).GetDefaultLoginEntry();
            return entry == null ? "" : GetQueryStringParams(vdirName, entry.Database, entry.DBID);
        }

        /// <summary>
        /// The WebLink query string that opens a repository: "repo=..." in cloud mode, else
        /// "repo=...&amp;dbid=..."; a dbid of -1 takes the DBID of the repository's login entry.
        /// </summary>
        protected string GetQueryStringParams(string vdirName, string repoName, int dbid)
        {
            if (WLConfigHelper.CloudMode)
            {
                return "repo=" + Uri.EscapeDataString(repoName);
            }
            if (dbid == -1)
            {
                dbid = GetLoginEntry(vdirName, repoName, -1).DBID;
            }
            return "repo=" + Uri.EscapeDataString(repoName) + "&dbid=" + dbid;
        }

        /// <summary>
        /// Letters and digits chosen at random.
        /// </summary>
        protected static string RandomString(int length)
        {
            const string chars = "abcdefghijklmnopqrstuvwxyz0123456789";
            var buf = new byte[length];
            using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
            {
                rng.GetBytes(buf);
            }
            var result = new StringBuilder(length);
            foreach (byte b in buf)
            {
                result.Append(chars[b % chars.Length]);
            }
            return result.ToString();
        }

        /// <summary>
        /// The session's connection to the repository, logged in with the stored credentials of
        /// its login entry when it is not logged in yet.
        /// </summary>
        protected WLConnection GetConnection(string vdirName, string repoName, int dbid)
        {
            return GetConnection(vdirName, repoName, dbid, "", "", false);
        }

        /// <summary>
        /// The session's connection to the repository. Empty credentials mean those of the login
        /// entry. With forceLogin, a connection the session holds is logged out first and a new one
        /// is logged in with the given credentials.
        /// </summary>
        protected WLConnection GetConnection(string vdirName, string repoName, int dbid, string username, string password, bool forceLogin)
        {
            LoginEntry entry = GetLoginEntry(vdirName, repoName, dbid);
            if (!forceLogin)
            {
                return GetConnection(vdirName, entry.Database, username, password);
            }
            return Connect(vdirName, entry, username, password, entry.UseWindowsAuthentication);
        }

        /// <summary>
        /// Logs in to the repository as the Windows user of the request.
        /// </summary>
        protected WLConnection GetWindowsConnection(string vdirName, string repoName)
        {
            return Connect(vdirName, GetLoginEntry(vdirName, repoName, -1), "", "", true);
        }

        protected WLConnection GetConnectionWithCheckForManageTrustee(string vdirName, string repoName, int dbid, string username, string password, bool forceLogin)
        {
            return CheckForManageTrustee(vdirName, GetConnection(vdirName, repoName, dbid, username, password, forceLogin));
        }

        protected WLConnection GetWindowsConnectionWithCheckForManageTrustee(string vdirName, string repoName)
        {
            return CheckForManageTrustee(vdirName, GetWindowsConnection(vdirName, repoName));
        }

        /// <summary>
        /// The connection the session holds for the repository, without logging in; it may not be
        /// connected.
        /// </summary>
        protected WLConnection GetExistingConnection(string vdirName, string repoName, int dbid)
        {
            LoginEntry entry = GetLoginEntry(vdirName, repoName, dbid);
            return WLConnectionManager.GetConnectionHelper(HttpContext.Current.Session, vdirName, entry.Database);
        }

        /// <summary>
        /// Logs the session out of a repository in every virtual directory, or out of all
        /// repositories when repoName is null.
        /// </summary>
        protected void LogOut(string repoName)
        {
            var conManager = WLConnectionManager.GetConnectionManager(HttpContext.Current.Session);
            if (repoName == null)
            {
                conManager.DisconnectAll();
                return;
            }
            foreach (string vdirName in GetVirtualDirectoryNamesHelper())
            {
                conManager.Disconnect(vdirName, repoName, "");
            }
        }

        private WLVirtualDirectory GetVirtualDirectory(string vdirName)
        {
            WLVirtualDirectory virtualDir;
            if (!WLConfigHelper.GetConfiguration(GetAccountId()).TryGetWLVirtualDirectory(vdirName, out virtualDir))
            {
                throw new ArgumentException("unknown virtual directory: " + vdirName);
            }
            return virtualDir;
        }

        /// <summary>
        /// The login entry of the DBID, or of the repository name when dbid is -1.
        /// </summary>
        private LoginEntry GetLoginEntry(string vdirName, string repoName, int dbid)
        {
            WLVirtualDirectory virtualDir = GetVirtualDirectory(vdirName);
            LoginEntry entry = dbid == -1 ? virtualDir.GetLoginEntryByRepoName(repoName) : virtualDir.GetLoginEntryByDBID(dbid);
            if (entry == null)
            {
                throw new ArgumentException("unknown repository: " + repoName);
            }
            return entry;
        }

        private WLConnection Connect(string vdirName, LoginEntry entry, string username, string password, bool useWinAuth)
        {
            HttpContext context = HttpContext.Current;
            var conManager = WLConnectionManager.GetConnectionManager(context.Session);
            conManager.Disconnect(vdirName, entry.Database, "");
            conManager.Connect(
                vdirName,
                entry.Database,
                entry.Server,
                username,
                password,
                InstallDir.Path,
                context.Request,
                context.Response,
                useWinAuth,
                entry.UseSSL,
                entry.DBID.ToString());
            return conManager.GetConnectionByVdirAndRepoName(vdirName, entry.Database, false);
        }

        /// <summary>
        /// Keeps the connection only when its user may manage trustees; otherwise logs it out.
        /// </summary>
        private WLConnection CheckForManageTrustee(string vdirName, WLConnection connection)
        {
            if (connection.IsConnected() && !connection.Session.HasAllPrivileges(Privileges.UserManagement))
            {
                WLConnectionManager.GetConnectionManager(HttpContext.Current.Session).Disconnect(vdirName, connection.Name, "");
                throw new Exception(StringTable.GetString("STR_MANAGE_TRUSTEE_USER_ERROR"));
            }
            return connection;
        }
    }
}
