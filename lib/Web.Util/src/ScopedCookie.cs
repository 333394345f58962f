using System;
using System.Web;

namespace Web.Util
{
    /// <summary>
    /// Cookies scoped to the application: their path is the application's path, spelled the way
    /// the browser requested it (browsers compare cookie paths case-sensitively) and ending in
    /// "/" so that a sibling application whose name starts the same does not get them.
    /// </summary>
    public static class ScopedCookie
    {
        public static string GetPath(HttpRequest request)
        {
            string appPath = request.ApplicationPath ?? "/";
            string requestPath = request.Path ?? "";
            string path = appPath;
            if (requestPath.StartsWith(appPath, StringComparison.OrdinalIgnoreCase))
            {
                path = requestPath.Substring(0, appPath.Length);
            }
            if (!path.EndsWith("/"))
            {
                path += "/";
            }
            return path;
        }

        public static HttpCookie MakeScopedCookie(string name, HttpRequest request)
        {
            HttpCookie cookie = new HttpCookie(name);
            cookie.Path = GetPath(request);
            return cookie;
        }
    }
}
