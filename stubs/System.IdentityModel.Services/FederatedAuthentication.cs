// Plain stand-in for System.IdentityModel.Services (WS-Federation sign-in), which Mono lacks: the modules sign no one in.
using System.IdentityModel.Services.Configuration;
using System.Web;

namespace System.IdentityModel.Services
{
    /// <summary>
    /// The federation modules of the running site: those registered in its web.config, else null.
    /// </summary>
    public static class FederatedAuthentication
    {
        /// <summary>
        /// This stub hands out one default configuration built in code, with empty WS-Federation
        /// settings and a chunked cookie handler. It reads nothing from the site's configuration,
        /// unlike the .NET class, which builds it from the system.identityModel.services section.
        /// </summary>
        private static readonly FederationConfiguration s_configuration = new FederationConfiguration();

        public static WSFederationAuthenticationModule WSFederationAuthenticationModule
        {
            get { return FindModule<WSFederationAuthenticationModule>(); }
        }

        public static SessionAuthenticationModule SessionAuthenticationModule
        {
            get { return FindModule<SessionAuthenticationModule>(); }
        }

        public static FederationConfiguration FederationConfiguration
        {
            get { return s_configuration; }
        }

        private static T FindModule<T>() where T : class, IHttpModule
        {
            HttpContext context = HttpContext.Current;
            if (context == null || context.ApplicationInstance == null)
            {
                return null;
            }
            HttpModuleCollection modules = context.ApplicationInstance.Modules;
            for (int i = 0; i < modules.Count; i++)
            {
                T module = modules[i] as T;
                if (module != null)
                {
                    return module;
                }
            }
            return null;
        }
    }

    public class FederationConfiguration
    {
        public FederationConfiguration()
        {
            WsFederationConfiguration = new WsFederationConfiguration();
            CookieHandler = new ChunkedCookieHandler();
        }

        public WsFederationConfiguration WsFederationConfiguration { get; set; }
        public CookieHandler CookieHandler { get; set; }
    }

    public abstract class CookieHandler
    {
        /// <summary>
        /// Name of the sign-in cookie; "FedAuth" unless set.
        /// </summary>
        public string Name { get; set; } = "FedAuth";
    }

    public sealed class ChunkedCookieHandler : CookieHandler
    {
    }
}
