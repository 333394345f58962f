/*
 * Builds a block of HTML script tags, one per JavaScript file found in a folder under the
 * application's base directory, so a page can include them. A null or empty folder yields an empty
 * string.
 */
using System.IO;
using System.Text;

namespace WebLinkCommon
{
    public class AngularBundles
    {
        public static string GetAngularJSBundles(string bundlePath)
        {
            StringBuilder sb = new StringBuilder();
            string property = @"<script type=""application/javascript"" src=""{0}"" ></script>";

            if (!string.IsNullOrEmpty(bundlePath))
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, bundlePath));

                foreach (FileInfo f in directoryInfo.GetFiles())
                {
                    // A name such as app.js is included and app.js.map is skipped; each tag points
                    // at the folder joined with the name returned by
                    // WLVersion.GetStaticResourceURL.
                    if (f.Name.Contains(".js") && !f.Name.Contains("js.map"))
                    {
                        string staticResourceURL = WLVersion.GetStaticResourceURL(f.Name);
                        // Don't want to prevent caching by adding a version querystring
#pragma warning disable MVC3004 // Validate generated <link>  and <script> tags to ensure they do not contain a version querystring
                        string scriptTag = string.Format(property, Path.Combine(bundlePath, staticResourceURL));
#pragma warning restore MVC3004 // Validate generated <link>  and <script> tags to ensure they do not contain a version querystring
                        sb.AppendLine(scriptTag);
                    }
                }
            }
            return sb.ToString();
        }
    }
}
