/*
 * Decides whether a request comes from a mobile browser. A fullui query value forces the desktop
 * answer. Otherwise the request counts as mobile if the browser capabilities say so, if the Accept
 * header names a WAP content type, or if the user agent contains one of the listed smartphone
 * markers.
 */
using System;
using System.Linq;
using System.Web;

namespace Util
{
    public static class MobileBrowsersUtil
    {
        public static bool IsMobileBrowser(this System.Web.HttpRequest request)
        {
            // Check the disable mobile queryString.
            if (!string.IsNullOrEmpty(request.QueryString["fullui"]))
            {
                // Any non-empty fullui value, even false, wins over every check below.
                return false; // Use default.
            }

            if (request.Browser.IsMobileDevice)
            {
                return true;
            }
            // A missing Accept header is treated as empty so the Contains checks don't throw.
            string allHttpAcceptTypes = request.ServerVariables["HTTP_ACCEPT"] ?? "";
            if (allHttpAcceptTypes.Contains("text/vnd.wap.wml"))
            {
                return true;
            }
            if (allHttpAcceptTypes.Contains("application/vnd.wap.xhtml+xml"))
            {
                return true;
            }

            // also do smartphone detection
            if (request.UserAgent != null && IsSmartPhone(request.UserAgent)) { return true; }

            return false;
        }

        private static bool IsSmartPhone(String userAgentString)
        {
            // Each test looks for a lowercase marker; whether case is ignored depends on
            // StringExtensions.HasSubString.
            return IsIPhone(userAgentString) ||
                IsIPod(userAgentString) ||
                IsAndroid(userAgentString) ||
                IsSymbianOS(userAgentString) ||
                IsBlackberry(userAgentString);
        }

        private static bool IsIPhone(String userAgentString)
        {
            // The ipod exclusion doesn't change IsSmartPhone's result, since IsIPod is checked
            // next in the same OR.
            return (StringExtensions.HasSubString(userAgentString, "iphone") && !StringExtensions.HasSubString(userAgentString, "ipod"));
        }

        private static bool IsIPod(String userAgentString)
        {
            return StringExtensions.HasSubString(userAgentString, "ipod");
        }

        private static bool IsAndroid(String userAgentString)
        {
            return StringExtensions.HasSubString(userAgentString, "android");
        }

        private static bool IsSymbianOS(String userAgentString)
        {
            return StringExtensions.HasSubString(userAgentString, "series60") ||
                StringExtensions.HasSubString(userAgentString, "series70") ||
                StringExtensions.HasSubString(userAgentString, "series80") ||
                StringExtensions.HasSubString(userAgentString, "series90");
        }

        private static bool IsBlackberry(String userAgentString)
        {
            return StringExtensions.HasSubString(userAgentString, "blackberry");
        }
    }
}
