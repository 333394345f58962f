/*
 * Tests that drive the designer site in process through HostedSites.Designer, read the JSON its
 * handlers answer, and then check the files under the install folder and the pages of the WebLink
 * site to see that a change was kept. Every class in the "Hosted sites" collection uses the same
 * install folder and the same repository copy, so a setting that one test saves is still in place
 * for the tests that run after it.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Web.Script.Serialization;
using System.Xml.Linq;
using Xunit;

namespace WebLinkDesigner.Tests
{
    /// <summary>
    /// The designer site as an administrator on this machine meets it: the shell page, the string table script and
    /// the JSON handlers (POST Handler.ashx/Method) that read and change the configuration the WebLink site serves.
    /// </summary>
    [Collection("Hosted sites")]
    public class DesignerSiteTests
    {
        /// <summary>
        /// The serializer builds request bodies from anonymous objects, whose property names become
        /// the JSON keys. It also parses answers, turning JSON objects into Dictionary&lt;string,
        /// object&gt; and arrays into ArrayList.
        /// </summary>
        private static readonly JavaScriptSerializer Json = new JavaScriptSerializer();

        /// <summary>The "data" of a handler's answer.</summary>
        private static object Call(string handlerMethod, object arguments)
        {
            // A non-null body makes this a POST with empty query and cookies. The assertion
            // message carries the status and body so a failing handler shows its error text.
            SiteResponse response = HostedSites.Designer.Process(handlerMethod, "", Json.Serialize(arguments), "");
            Assert.True(200 == response.Status, handlerMethod + ": " + response.Status + " " + response.Body);
            // Split drops any parameter, so "application/json; charset=utf-8" compares as
            // "application/json".
            Assert.Equal("application/json", response.Header("Content-Type").Split(';')[0]);
            var answer = Json.Deserialize<Dictionary<string, object>>(response.Body);
            // An answer without a "data" key gives null rather than throwing.
            return answer.ContainsKey("data") ? answer["data"] : null;
        }

        [Fact]
        public void IndexRendersTheTitleAndTheFirstVirtualDirectory()
        {
            // A null body makes the request a GET.
            SiteResponse index = HostedSites.Designer.Process("Index.aspx", "", null, "");

            Assert.Equal(200, index.Status);
            Assert.Contains("<title>WebLink Designer</title>", index.Body);
            Assert.Contains("window.loginInfos = {\"vdirName\":\"WebLink\"};", index.Body);
            Assert.Contains("<script src=\"JavascriptStrings.ashx", index.Body);
        }

        [Fact]
        public void JavascriptStringsAnswersTheStringTableScript()
        {
            SiteResponse script = HostedSites.Designer.Process("JavascriptStrings.ashx", "", null, "");

            Assert.Equal(200, script.Status);
            Assert.StartsWith("application/javascript", script.Header("Content-Type"));
            Assert.Contains("window.stringCollection = {", script.Body);
            Assert.Contains("\"DEFAULT_WELCOME_TITLE\":\"Welcome to WebLink\"", script.Body);
            Assert.Contains("window.GetString = function(key)", script.Body);
        }

        [Fact]
        public void NavigationOptionsAreReadAndSavedInTheShippedConfigurationAndTheWebLinkSiteFollows()
        {
            // Casting to IEnumerable makes xUnit compare the elements rather than the array types,
            // since the list comes back as an ArrayList.
            Assert.Equal(new object[] { "WebLink" }, (IEnumerable)Call("ConfigurationService.ashx/GetVirtualDirectoryNames", new { }));
            var options = (Dictionary<string, object>)Call("ConfigurationService.ashx/GetNavigationOptions", new { vdirName = "WebLink" });
            Assert.Equal(true, options["showBrowse"]);
            Assert.Equal(true, options["showSearch"]);

            // All four flags are sent, and the handler's data is true when the save succeeds.
            Assert.Equal(true, Call("ConfigurationService.ashx/SaveNavigationOptions", new
            {
                vdirName = "WebLink",
                options = new { showWelcome = true, showBrowse = false, showSearch = true, showPreferences = false }
            }));

            options = (Dictionary<string, object>)Call("ConfigurationService.ashx/GetNavigationOptions", new { vdirName = "WebLink" });
            Assert.Equal(false, options["showBrowse"]);
            Assert.Equal(false, options["showPreferences"]);
            // The saved flag is written as the string "False" on the Settings element of the first
            // VirtualDirectory.
            XElement settings = XDocument.Load(Path.Combine(HostedSites.InstallPath, "WebLinkConfig.xml")).Root.Element("VirtualDirectory").Element("Settings");
            Assert.Equal("False", (string)settings.Attribute("ShowBrowseLink"));
            // The WebLink site reads the configuration again when its sign-in page is opened.
            Assert.Equal(200, HostedSites.WebLink.Process("Login.aspx", "cr=1", null, "AcceptsCookies=1").Status);
            SiteResponse links = HostedSites.WebLink.Process("SharedService.ashx/ShowLinks", "", "{\"repoName\":\"\"}", "");
            var shown = (Dictionary<string, object>)Json.Deserialize<Dictionary<string, object>>(links.Body)["data"];
            Assert.Equal(false, shown["ShowBrowseLink"]);
            Assert.Equal(false, shown["ShowMyWeblink"]);
            Assert.Equal(true, shown["ShowSearchLink"]);
            // The pages a signed-in visitor opens show the links that are left.
            SiteResponse welcome = Visitor.SignedIn(HostedSites.WebLink, "admin", "admin").Visit("Welcome.aspx?repo=Sample&dbid=0");
            Assert.DoesNotContain("class=\"NavLink\">Browse</a>", welcome.Body);
            Assert.Contains("class=\"NavLink\">Search</a>", welcome.Body);
        }

        [Fact]
        public void SaveThemeWritesTheColoursIntoCustomWebLinkStylesAndTheyAreReadBack()
        {
            var colors = (Dictionary<string, object>)Call("ThemeService.ashx/GetDefaultColors", new { });
            // The first default colour entry is expected to be the background one.
            var background = (Dictionary<string, object>)((ArrayList)colors["colors"])[0];
            Assert.Equal("BACKGROUND_SET", background["key"]);
            Assert.Equal("#FAFAFA", background["color"]);
            // Only the dictionary inside the default set is changed, so SaveTheme receives every
            // default colour with one of them altered.
            background["color"] = "#123456";
            object images = Call("ThemeService.ashx/GetDefaultImages", new { });

            // With preview false the theme is written for the WebLink virtual directory. The data
            // is a query string for the sample repository.
            Assert.Equal("repo=Sample&dbid=0", Call("ThemeService.ashx/SaveTheme", new { vdirName = "WebLink", colors, images, preview = false }));

            // The file lies under the install folder because the host maps CustomFiles paths
            // there.
            string css = File.ReadAllText(Path.Combine(HostedSites.InstallPath, "CustomFiles", "WebLink", "CustomWebLinkStyles.css"));
            Assert.StartsWith("/**== Begin WebLink Designer Generated Code ==**/", css);
            // Line endings are normalised so the match holds whether the generator wrote CRLF or
            // LF.
            Assert.Contains("body, .PageBackground\n{\n\tbackground-color: #123456;\n}", css.Replace("\r\n", "\n"));
            Assert.Contains("/**== End WebLink Designer Generated Code ==**/", css);
            var saved = (Dictionary<string, object>)Call("ThemeService.ashx/GetBasicColors", new { vdirName = "WebLink" });
            Assert.Equal("#123456", ((Dictionary<string, object>)((ArrayList)saved["colors"])[0])["color"]);
        }

        [Fact]
        public void NavigationServiceAnswersTheVersions()
        {
            var about = (Dictionary<string, object>)Call("NavigationService.ashx/GetAboutInfo", new { });

            // Each expected version is read from the file of the assembly the test process loaded.
            Assert.Equal(FileVersionInfo.GetVersionInfo(typeof(WLWebDesigner.Index).Assembly.Location).FileVersion, about["designerVersion"]);
            Assert.Equal(FileVersionInfo.GetVersionInfo(typeof(Obnevio.RepositoryAccess.Session).Assembly.Location).FileVersion, about["raVersion"]);
        }

        [Fact]
        public void SigningInToARepositoryEndsInTheLicenceRefusal()
        {
            // No licence is copied into the install folder, so Login answers with the refusal
            // message as its data.
            object message = Call("RepositoryService.ashx/Login", new { vdirName = "WebLink", repoName = "Sample", username = "admin", password = "admin", needsManageTrustee = false });

            Assert.Equal("The license in " + HostedSites.InstallPath + " is missing or not valid (error 1001).", message);
            // After the refusal the repository still reports that a login is needed.
            Assert.Equal(true, Call("RepositoryService.ashx/GetNeedsLogin", new { vdirName = "WebLink", repoName = "Sample", dbid = 0 }));
        }
    }
}
