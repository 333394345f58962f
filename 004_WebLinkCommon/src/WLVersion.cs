using System.Diagnostics;
using System.Reflection;

namespace WebLinkCommon
{
    /// <summary>
    /// The product version, and URLs of static resources that carry it so a browser fetches
    /// them again after an upgrade.
    /// </summary>
    public static class WLVersion
    {
        private static string s_version = null;

        /// <summary>
        /// The file version of this assembly (its assembly version when it has none).
        /// </summary>
        public static string Version
        {
            get
            {
                if (s_version == null)
                {
                    Assembly assembly = typeof(WLVersion).Assembly;
                    string version = null;
                    try
                    {
                        version = FileVersionInfo.GetVersionInfo(assembly.Location).FileVersion;
                    }
                    catch (System.Exception)
                    {
                    }
                    s_version = string.IsNullOrEmpty(version) ? assembly.GetName().Version.ToString() : version;
                }
                return s_version;
            }
        }

        /// <summary>
        /// The path with the version as a query value, e.g. "app.js" gives "app.js?v=10.2.0.1".
        /// </summary>
        public static string GetStaticResourceURL(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return path;
            }
            return path + (path.Contains("?") ? "&" : "?") + "v=" + System.Uri.EscapeDataString(Version);
        }
    }
}
