using System;
using System.IO;
using Microsoft.Deployment.WindowsInstaller;
using Microsoft.Web.Administration;
using Xunit;

namespace WLManagedCA.Tests
{
    // SetWebSiteDescProp run as the installer runs it, against the sites of the IIS stand-in.
    public class SetWebSiteDescPropTests : IDisposable
    {
        private readonly string sitesFile = Path.Combine(Path.GetTempPath(), "wlmanagedca-sites-" + Guid.NewGuid().ToString("N") + ".config");
        private readonly string oldConfig = Environment.GetEnvironmentVariable(ServerManager.ConfigVariable);

        public SetWebSiteDescPropTests()
        {
            Environment.SetEnvironmentVariable(ServerManager.ConfigVariable, sitesFile);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable(ServerManager.ConfigVariable, oldConfig);
            File.Delete(sitesFile);
        }

        private static string Site(string name, int id, params string[] bindings)
        {
            var xml = $"<site name=\"{name}\" id=\"{id}\"><application path=\"/\" /><bindings>";
            foreach (var binding in bindings)
            {
                xml += $"<binding protocol=\"http\" bindingInformation=\"{binding}\" />";
            }
            return xml + "</bindings></site>";
        }

        private Session Run(string defaultWebSiteName)
        {
            var session = new Session(new StringWriter());
            session["DEFAULTWEBSITENAME"] = defaultWebSiteName;
            Assert.Equal(ActionResult.Success, CustomActions.SetWebSiteDescProp(session));
            return session;
        }

        public static TheoryData<string, string> SiteChoices => new TheoryData<string, string>
        {
            // the site with id 1 wins over a port 80 site listed before it
            { Site("Public", 3, "*:80:") + Site("Main", 1, "*:8080:"), "Main" },
            // else the first site whose first binding is on port 80 (a later port 80 binding and "*:80" without host part do not count)
            { Site("Second80", 2, "*:8080:", "*:80:") + Site("Short", 4, "*:80") + Site("Public", 3, "*:80:www") + Site("Other", 5, "*:80:"), "Public" },
            // else the first site
            { Site("Secure", 6, "*:443:") + Site("NoBinding", 7), "Secure" },
            // IIS without sites
            { "", "Default Web Site" },
            // no IIS at all (the stand-in finds no configuration)
            { null, "Default Web Site" },
        };

        [Theory]
        [MemberData(nameof(SiteChoices))]
        public void EmptyNameIsSetFromTheSites(string sites, string expected)
        {
            if (sites != null)
            {
                File.WriteAllText(sitesFile, "<sites>" + sites + "</sites>");
            }

            Assert.Equal(expected, Run("")["DEFAULTWEBSITENAME"]);
        }

        [Fact]
        public void GivenNameIsLeftAlone()
        {
            File.WriteAllText(sitesFile, "<sites>" + Site("Main", 1, "*:80:") + "</sites>");

            Assert.Equal("Chosen Site", Run("Chosen Site")["DEFAULTWEBSITENAME"]);
        }
    }
}
