// Plain stand-in for System.IdentityModel.Services (WS-Federation sign-in), which Mono lacks: the modules sign no one in.
using System.Collections.Generic;
using System.Linq;
using System.Web;

namespace System.IdentityModel.Services
{
    /// <summary>
    /// WS-Federation passive sign-in module. Registered, it keeps its settings and builds the
    /// sign-in and sign-out URLs of the configured issuer; it does not process sign-in responses.
    /// </summary>
    public class WSFederationAuthenticationModule : IHttpModule
    {
        public string Issuer { get; set; }
        public string Realm { get; set; }
        public string HomeRealm { get; set; }
        public bool PassiveRedirectEnabled { get; set; }
        public bool PersistentCookiesOnPassiveRedirects { get; set; }

        public event EventHandler<AuthorizationFailedEventArgs> AuthorizationFailed;

        public void Init(HttpApplication context)
        {
        }

        public void Dispose()
        {
        }

        protected virtual void OnAuthorizationFailed(AuthorizationFailedEventArgs e)
        {
            AuthorizationFailed?.Invoke(this, e);
        }

        /// <summary>
        /// The sign-in request to the issuer for this realm; returnUrl comes back as the context.
        /// </summary>
        public SignInRequestMessage CreateSignInRequest(string uniqueId, string returnUrl, bool rememberMeSet)
        {
            var parameters = new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("wa", "wsignin1.0"),
                new KeyValuePair<string, string>("wtrealm", Realm),
                new KeyValuePair<string, string>("wctx", "rm=" + (rememberMeSet ? "1" : "0") + "&id=" + uniqueId + "&ru=" + returnUrl)
            };
            if (!string.IsNullOrEmpty(HomeRealm))
            {
                parameters.Add(new KeyValuePair<string, string>("whr", HomeRealm));
            }
            return new SignInRequestMessage(BuildUrl(Issuer, parameters));
        }

        /// <summary>
        /// The issuer's sign-out URL for the realm; signOutQueryString is appended as it is.
        /// </summary>
        public static string GetFederationPassiveSignOutUrl(string issuer, string signOutReply, string signOutQueryString)
        {
            var parameters = new List<KeyValuePair<string, string>>
            {
                new KeyValuePair<string, string>("wa", "wsignout1.0")
            };
            if (!string.IsNullOrEmpty(signOutReply))
            {
                parameters.Add(new KeyValuePair<string, string>("wreply", signOutReply));
            }
            string url = BuildUrl(issuer, parameters);
            if (!string.IsNullOrEmpty(signOutQueryString))
            {
                url += "&" + signOutQueryString.TrimStart('?', '&');
            }
            return url;
        }

        private static string BuildUrl(string issuer, IEnumerable<KeyValuePair<string, string>> parameters)
        {
            string query = string.Join("&", parameters.Select(p => p.Key + "=" + Uri.EscapeDataString(p.Value ?? "")));
            return (issuer ?? "") + ((issuer ?? "").Contains("?") ? "&" : "?") + query;
        }
    }

    /// <summary>
    /// Session module of federated sign-in. Nobody is signed in here, so there is no session token.
    /// </summary>
    public class SessionAuthenticationModule : IHttpModule
    {
        public SessionSecurityToken ContextSessionSecurityToken { get; set; }

        public void Init(HttpApplication context)
        {
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Forgets the session token and expires the sign-in cookie in the response.
        /// </summary>
        public void DeleteSessionTokenCookie()
        {
            ContextSessionSecurityToken = null;
            HttpContext context = HttpContext.Current;
            if (context != null)
            {
                string name = FederatedAuthentication.FederationConfiguration.CookieHandler.Name;
                context.Response.Cookies.Add(new HttpCookie(name, "") { Expires = DateTime.Now.AddDays(-1) });
            }
        }
    }

    public class SessionSecurityToken
    {
    }

    public class SignInRequestMessage
    {
        public SignInRequestMessage(string requestUrl)
        {
            RequestUrl = requestUrl;
        }

        public string RequestUrl { get; private set; }
    }

    public class AuthorizationFailedEventArgs : EventArgs
    {
        public bool RedirectToIdentityProvider { get; set; }
    }
}

namespace System.IdentityModel.Services.Configuration
{
    public class WsFederationConfiguration
    {
        public string Issuer { get; set; }
        public string Realm { get; set; }
        public string HomeRealm { get; set; }
        public bool PassiveRedirectEnabled { get; set; }
    }
}
