using System;
using System.Web;

namespace WebLinkCommon
{
    /// <summary>
    /// Finds page requests from browsers the product does not support (Internet Explorer 10 and
    /// older, which send "MSIE" in their user agent), so they can be shown BrowserUnsupported.aspx.
    /// </summary>
    public static class UnsupportedBrowser
    {
        public const string UNSUPPORTED_PAGE = "BrowserUnsupported.aspx";

        /// <summary>
        /// True for a page request from an unsupported browser; false for the unsupported-browser
        /// page itself and for resources (scripts, images, styles, handlers).
        /// </summary>
        public static bool RedirectToBrowserUnsupportedPage(HttpRequest request)
        {
            if (request == null)
            {
                return false;
            }
            string userAgent = request.UserAgent;
            if (string.IsNullOrEmpty(userAgent) || userAgent.IndexOf("MSIE ", StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }
            string path = request.Path ?? "";
            if (path.EndsWith("/" + UNSUPPORTED_PAGE, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }
            string extension = VirtualPathUtility.GetExtension(path);
            return string.IsNullOrEmpty(extension) || extension.Equals(".aspx", StringComparison.OrdinalIgnoreCase);
        }
    }
}
