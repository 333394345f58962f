/*
 * Builds Content-Security-Policy header values and script tags that carry the page nonce, so
 * inline scripts wrapped here match the nonce the header allows.
 */
using System.Web;

namespace WebLinkCommon
{
    public class ContentSecurityPolicy
    {
        public static string GenerateCSPHeaders(bool useSecurityHeaders, string pageNonce)
        {
            string cspHeaders;

            if (useSecurityHeaders)
            {
                var baseCSP = "base-uri 'self'";
                var scriptSources = "script-src 'self' 'unsafe-eval' 'nonce-" + pageNonce + "'";
                // With nonce abc this gives script-src 'self' 'unsafe-eval' 'nonce-abc'; base-uri
                // 'self'.
                cspHeaders = scriptSources + "; " + baseCSP;
            }
            else
            {
                cspHeaders = "base-uri 'self'";
            }

            return cspHeaders;
        }

        public static string SurroundScriptWithSecureTags(string script, string pageNonce)
        {
            var leadingTag = "<script type=\"application/javascript\" nonce=\"" + pageNonce + "\">";
            var closingTag = "</script>";

            return leadingTag + script + closingTag;
        }
    }
}
