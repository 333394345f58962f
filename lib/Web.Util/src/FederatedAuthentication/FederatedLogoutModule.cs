using System;
using System.Web;

namespace Web.Util.FederatedAuthentication
{
    /// <summary>
    /// HTTP module for WS-Federation sign-out: when the identity provider signs the user out of
    /// this site (a request with wa=wsignout1.0 or wa=wsignoutcleanup1.0), the session of that
    /// request is handed to DoCleanup, which the site overrides to end its own session data.
    /// </summary>
    public abstract class FederatedLogoutModule : IHttpModule
    {
        /// <summary>
        /// The WS-Federation action parameter and its sign-out values.
        /// </summary>
        public const string ActionParameter = "wa";
        public const string SignOutAction = "wsignout1.0";
        public const string SignOutCleanupAction = "wsignoutcleanup1.0";

        public virtual void Init(HttpApplication context)
        {
            // The session is known only once request state has been acquired.
            context.PostAcquireRequestState += OnPostAcquireRequestState;
        }

        public virtual void Dispose()
        {
        }

        private void OnPostAcquireRequestState(object sender, EventArgs e)
        {
            HttpContext context = ((HttpApplication)sender).Context;
            if (context == null || context.Session == null || !IsSignOutRequest(context.Request))
            {
                return;
            }
            DoCleanup(context.Session.SessionID);
        }

        /// <summary>
        /// True for a WS-Federation sign-out or sign-out cleanup request.
        /// </summary>
        public static bool IsSignOutRequest(HttpRequest request)
        {
            string action = request.QueryString[ActionParameter];
            return string.Equals(action, SignOutAction, StringComparison.Ordinal)
                || string.Equals(action, SignOutCleanupAction, StringComparison.Ordinal);
        }

        /// <summary>
        /// Ends what the site keeps for the signed-out session.
        /// </summary>
        protected virtual void DoCleanup(string sessionID)
        {
        }
    }
}
