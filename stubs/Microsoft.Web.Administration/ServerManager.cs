// Stand-in for IIS: reads the web sites from an XML file instead of the IIS configuration.
// The file is named by the environment variable IIS_SITES_CONFIG, else applicationHost.config beside this assembly;
// each <site name=".." id=".."> element in it (at any depth) holds <application path=".."/> and
// <bindings><binding protocol=".." bindingInformation="address:port:host"/></bindings>, as in IIS's own file.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Web.Administration
{
    public sealed class ServerManager : IDisposable
    {
        public const string ConfigVariable = "IIS_SITES_CONFIG";

        private readonly string configPath;
        private SiteCollection sites;

        public ServerManager()
        {
            configPath = Environment.GetEnvironmentVariable(ConfigVariable);
            if (string.IsNullOrEmpty(configPath))
            {
                configPath = Path.Combine(Path.GetDirectoryName(typeof(ServerManager).Assembly.Location), "applicationHost.config");
            }
        }

        public SiteCollection Sites
        {
            get
            {
                if (sites == null)
                {
                    sites = Load();
                }
                return sites;
            }
        }

        private SiteCollection Load()
        {
            // No file means no IIS on this machine.
            if (!File.Exists(configPath))
            {
                throw new FileNotFoundException("IIS configuration not found: " + configPath, configPath);
            }
            var result = new SiteCollection();
            foreach (var siteElement in XDocument.Load(configPath).Descendants("site"))
            {
                var site = new Site((string)siteElement.Attribute("name"), (long?)siteElement.Attribute("id") ?? 0);
                foreach (var appElement in siteElement.Elements("application"))
                {
                    site.Applications.Add(new Application((string)appElement.Attribute("path")));
                }
                foreach (var bindingElement in siteElement.Elements("bindings").Elements("binding"))
                {
                    site.Bindings.Add(new Binding((string)bindingElement.Attribute("protocol"), (string)bindingElement.Attribute("bindingInformation")));
                }
                result.Add(site);
            }
            return result;
        }

        public void Dispose()
        {
            sites = null;
        }
    }
}
