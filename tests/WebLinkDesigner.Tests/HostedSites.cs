using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using Microsoft.Win32;

namespace WebLinkDesigner.Tests
{
    /// <summary>
    /// The built designer and WebLink sites hosted in this process the way the start command serves them: temporary
    /// copies of their web roots under /Designer and /WebLink, on one install folder holding the sample configuration,
    /// which Mono's registry store (MONO_REGISTRY_PATH, read at the first registry access) names as InstallPath.
    /// </summary>
    public static class HostedSites
    {
        public const string Browser = "Mozilla/5.0 (X11; Linux x86_64; rv:120.0) Gecko/20100101 Firefox/120.0";
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "designer-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string InstallPath = Path.Combine(Root, "install") + Path.DirectorySeparatorChar;
        private static readonly string Checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."));
        private static readonly Lazy<SiteHost> s_designer = new Lazy<SiteHost>(() => Start("Designer", Path.Combine("002_WebLinkDesigner", "src", "WLWebDesigner")));
        private static readonly Lazy<SiteHost> s_webLink = new Lazy<SiteHost>(() => Start("WebLink", Path.Combine("003_WebLink", "src")));

        static HostedSites()
        {
            Directory.CreateDirectory(InstallPath);
            File.Copy(Path.Combine(Checkout, "lib", "WLConfigUtility", "sample", "WebLinkConfig.xml"), Path.Combine(InstallPath, "WebLinkConfig.xml"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Obnevio\Obnevio WebLink"))
            {
                key.SetValue("InstallPath", InstallPath);
            }
        }

        public static SiteHost Designer { get { return s_designer.Value; } }

        /// <summary>
        /// Unloads the sites that were started: their application domains end the threads the sites start (the
        /// WebLink site's session monitor never ends by itself), so this process can exit. Then removes the copies.
        /// </summary>
        public static void Stop()
        {
            foreach (Lazy<SiteHost> host in new[] { s_designer, s_webLink }.Where(h => h.IsValueCreated))
            {
                AppDomain.Unload(host.Value.Domain);
            }
            try { Directory.Delete(Root, true); } catch (IOException) { }
        }

        public static SiteHost WebLink { get { return s_webLink.Value; } }

        private static SiteHost Start(string name, string webRoot)
        {
            string site = Path.Combine(Root, name);
            CopyFolder(Path.Combine(Checkout, webRoot), site);
            string hostAssembly = typeof(SiteHost).Assembly.Location;
            File.Copy(hostAssembly, Path.Combine(site, "bin", Path.GetFileName(hostAssembly)), true);
            return (SiteHost)ApplicationHost.CreateApplicationHost(typeof(SiteHost), "/" + name, site);
        }

        private static void CopyFolder(string source, string target)
        {
            Directory.CreateDirectory(target);
            foreach (string file in Directory.GetFiles(source))
            {
                File.Copy(file, Path.Combine(target, Path.GetFileName(file)));
            }
            foreach (string folder in Directory.GetDirectories(source).Where(f => Path.GetFileName(f) != "obj"))
            {
                CopyFolder(folder, Path.Combine(target, Path.GetFileName(folder)));
            }
        }
    }

    /// <summary>
    /// Runs requests in a hosted site's application domain.
    /// </summary>
    public class SiteHost : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public AppDomain Domain
        {
            get { return AppDomain.CurrentDomain; }
        }

        /// <summary>
        /// A GET of the app-relative page, or a POST of the JSON body when there is one.
        /// </summary>
        public SiteResponse Process(string page, string query, string jsonBody, string cookies)
        {
            using (var output = new StringWriter())
            {
                var request = new SiteRequest(page, query, output, jsonBody, cookies);
                HttpRuntime.ProcessRequest(request);
                request.Done.WaitOne(TimeSpan.FromMinutes(1));
                return new SiteResponse { Status = request.Status, Headers = request.Headers.ToArray(), Body = output.ToString() };
            }
        }
    }

    internal class SiteRequest : SimpleWorkerRequest
    {
        public readonly ManualResetEvent Done = new ManualResetEvent(false);
        public int Status = 200;
        public readonly List<string> Headers = new List<string>();
        private readonly byte[] m_body;
        private readonly string m_cookies;

        public SiteRequest(string page, string query, TextWriter output, string jsonBody, string cookies)
            : base(page, query, output)
        {
            m_body = jsonBody == null ? null : Encoding.UTF8.GetBytes(jsonBody);
            m_cookies = cookies;
        }

        public override string GetHttpVerbName()
        {
            return m_body == null ? "GET" : "POST";
        }

        public override string GetKnownRequestHeader(int index)
        {
            switch (index)
            {
                case HeaderUserAgent:
                    return HostedSites.Browser;
                case HeaderCookie:
                    return m_cookies;
                case HeaderContentType:
                    return m_body == null ? null : "application/json";
                case HeaderContentLength:
                    return m_body == null ? null : m_body.Length.ToString();
            }
            return base.GetKnownRequestHeader(index);
        }

        public override byte[] GetPreloadedEntityBody()
        {
            return m_body;
        }

        public override bool IsEntireEntityBodyIsPreloaded()
        {
            return true;
        }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            Status = statusCode;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            Headers.Add(GetKnownResponseHeaderName(index) + ": " + value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            Headers.Add(name + ": " + value);
        }

        public override void EndOfRequest()
        {
            base.EndOfRequest();
            Done.Set();
        }
    }

    /// <summary>
    /// Stops the hosted sites once the tests of a class that uses them have run.
    /// </summary>
    public sealed class HostedSitesFixture : IDisposable
    {
        public void Dispose()
        {
            HostedSites.Stop();
        }
    }

    [Serializable]
    public class SiteResponse
    {
        public int Status;
        public string[] Headers;
        public string Body;

        public string Header(string name)
        {
            return Headers.Where(h => h.StartsWith(name + ": ", StringComparison.OrdinalIgnoreCase)).Select(h => h.Substring(name.Length + 2)).FirstOrDefault();
        }
    }
}
