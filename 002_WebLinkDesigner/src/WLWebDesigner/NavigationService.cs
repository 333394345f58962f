/*
 * Web methods that fill the designer's navigation bar and about dialog: the signed-in user's name,
 * the account and sign-out URLs, and product versions. User names come from GetUserNameHelper,
 * which prefers a name-identifier claim. For self-hosted Windows authentication it falls back to
 * the Windows identity name. The account and sign-out URLs are produced only in cloud mode;
 * otherwise, or on error, they are empty strings. Failures are logged and a default value returned
 * rather than an exception.
 */
using Obnevio.RepositoryAccess;
using System;
using System.Configuration;
using System.Diagnostics;
using System.IdentityModel.Services;
using System.Linq;
using System.Reflection;
using System.Security.Claims;
using System.Security.Principal;
using System.Web;
using System.Web.Configuration;
using WLConfigUtility;
using WLWebDesigner.HttpHandlers;

namespace WLWebDesigner
{
    ///<sumary>
    /// Web service for retrieving components used in navigation bar
    ///</sumary>
    public class NavigationService : BaseIHttpHandlerClass
    {
        [WLWebMethod]
        public string GetUserName()
        {
            // Starts with the account ID so that value is returned if the helper throws; an empty
            // helper result still replaces it.
            string userNameStr = GetAccountId();
            try
            {
                userNameStr = GetUserNameHelper();
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.INFO);
            }
            return userNameStr;
        }

        [WLWebMethod]
        public static string GetMyAccountUrl()
        {
            if (!WLConfigHelper.CloudMode)
            {
                return "";
            }

            try
            {
                String domain = ConfigurationManager.AppSettings["Domain"];
                // The Domain setting is spliced into a fixed URL; a missing setting concatenates
                // as empty instead of throwing.
                return "https://acs." + domain + "/CustomerPortal/Administration#/my_account";
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.CRITICAL);
                return "";
            }
        }

        [WLWebMethod]
        public static string GetSignoutUrl()
        {
            if (!WLConfigHelper.CloudMode)
            {
                return "";
            }

            try
            {
                WSFederationAuthenticationModule federationAuth = FederatedAuthentication.WSFederationAuthenticationModule;
                if (federationAuth == null)
                {
                    return "";
                }

                // Builds a passive WS-Federation sign-out URL from the module's configured issuer
                // and realm, with no reply URL.
                return WSFederationAuthenticationModule.GetFederationPassiveSignOutUrl(federationAuth.Issuer, federationAuth.Realm, null);
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.CRITICAL);
                return "";
            }
        }

        [WLWebMethod]
        public AboutInfo GetAboutInfo()
        {
            AboutInfo info = new AboutInfo();

            try
            {
                // wl designer version
                Assembly designerAssemby = Assembly.GetExecutingAssembly();
                // Versions are the file versions of this assembly and of the assembly defining
                // Session. If a later step throws, the fields already set are still returned.
                info.designerVersion = FileVersionInfo.GetVersionInfo(designerAssemby.Location).FileVersion;

                // ra version
                Assembly raAssemby = Assembly.GetAssembly(typeof(Session));
                info.raVersion = FileVersionInfo.GetVersionInfo(raAssemby.Location).FileVersion;

                // Account and user are filled only in cloud mode; otherwise they stay null.
                if (WLConfigHelper.CloudMode)
                {
                    // Account Name
                    info.accountId = GetAccountId();

                                      // User Name
                    info.userName = GetUserNameHelper();
                }
            }
            catch (Exception ex)
            {
                Logger.WriteLogEntry(ex, WLLogLevel.CRITICAL);
            }

            return info;
        }

        private string GetUserNameHelper()
        {
            string userNameStr = string.Empty;

            ClaimsIdentity claimsIdentity = HttpContext.Current.User.Identity as ClaimsIdentity;
            if (claimsIdentity != null)
            {
                // Takes the first claim whose lowercased type contains "nameidentifier", so that
                // claim type is accepted under any namespace.
                Claim claim = claimsIdentity.Claims.Where(c => c.Type.ToLower().Contains("nameidentifier")).FirstOrDefault();
                if (claim != null)
                {
                    userNameStr = claim.Value;
                }
            }

            // The Windows fallback applies only to self-hosted installs using Windows
            // authentication. In other modes, or for an anonymous user, the result stays empty.
            if (string.IsNullOrEmpty(userNameStr) && !WLConfigHelper.CloudMode)
            {
                var section = WebConfigurationManager.OpenWebConfiguration("~").GetSectionGroup("system.web") as SystemWebSectionGroup;
                var authenticationMode = section.Authentication;
                WindowsIdentity userIdentity = null;
                if (authenticationMode.Mode == AuthenticationMode.Windows)
                {
                    userIdentity = HttpContext.Current.User.Identity as WindowsIdentity;
                    if (!userIdentity.IsAnonymous)
                    {
                        userNameStr = userIdentity.Name;
                    }
                }
            }
            return userNameStr;
        }
    }

    [Serializable]
    public class AboutInfo
    {
        public string designerVersion;
        public string raVersion;
        public string accountId;
        public string userName;
        public string repoHost;
    }
}
