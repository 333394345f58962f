using System;
using System.Web;

namespace WebLinkCommon
{
    public class CookieUtil
    {
        public static void SetSecure(HttpCookie cookie, HttpRequest request)
        {
            if (request == null)
            {
                return;
            }
            bool isSecureDirect = request.IsSecureConnection;
            // Requests behind a TLS-terminating proxy arrive as plain HTTP, so the forwarded
            // protocol header is checked too.
            bool isSecureToProxy = string.Equals(request.Headers["X-Forwarded-Proto"], "https");
            if (isSecureDirect || isSecureToProxy)
            {
                cookie.Secure = true;
                // SameSite=None is only set together with Secure, since browsers reject
                // SameSite=None cookies that are not secure.
                SetSameSiteNone(cookie);
            }

        }

        // A method of its own, so that a runtime whose HttpCookie has no SameSite (Mono) fails only when a secure
        // cookie asks for it, not on every cookie.
        private static void SetSameSiteNone(HttpCookie cookie)
        {
            cookie.SameSite = SameSiteMode.None;
        }

        public static void SetHttpOnly(HttpCookie cookie)
        {
            cookie.HttpOnly = true;
        }
    }
}
