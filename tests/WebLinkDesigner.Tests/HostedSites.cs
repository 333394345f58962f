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
            // One repository server for both sites: a copy of the sample repository that both read and write.
            CopyFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RepositoryData"), Path.Combine(Root, "RepositoryData"));
            Environment.SetEnvironmentVariable("ObnevioRepositoryData", Path.Combine(Root, "RepositoryData"));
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
            foreach (string testPage in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestPages")))
            {
                File.Copy(testPage, Path.Combine(site, Path.GetFileName(testPage)));
            }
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
            return Process(page, query, jsonBody, cookies, "application/json");
        }

        /// <summary>
        /// A GET of the app-relative page, or a POST of the body of the given content type when there is one.
        /// </summary>
        public SiteResponse Process(string page, string query, string body, string cookies, string contentType)
        {
            using (var output = new StringWriter())
            {
                var request = new SiteRequest(page, query, output, body, cookies, contentType);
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
        private readonly string m_contentType;
        private readonly string m_page;
        private readonly TextWriter m_output;

        public SiteRequest(string page, string query, TextWriter output, string body, string cookies, string contentType)
            : base(page, query, output)
        {
            m_page = page;
            m_output = output;
            m_body = body == null ? null : Encoding.UTF8.GetBytes(body);
            m_cookies = cookies;
            m_contentType = contentType;
        }

        // The whole page path names the file, but for the path info that follows a handler (Handler.ashx/Method).
        private string FilePart
        {
            get { return m_page.Contains(".ashx/") ? m_page.Substring(0, m_page.IndexOf(".ashx/") + 5) : m_page; }
        }

        public override string GetUriPath()
        {
            return GetAppPath() + "/" + m_page;
        }

        public override string GetFilePath()
        {
            return GetAppPath() + "/" + FilePart;
        }

        public override string GetPathInfo()
        {
            return m_page.Substring(FilePart.Length);
        }

        public override string GetFilePathTranslated()
        {
            return MapPath(GetFilePath());
        }

        // A static file the site sends, as text (the tests read stylesheets).
        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = new StreamReader(filename))
            {
                m_output.Write(file.ReadToEnd());
            }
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
                    return m_body == null ? null : m_contentType;
                case HeaderContentLength:
                    return m_body == null ? null : m_body.Length.ToString();
            }
            return base.GetKnownRequestHeader(index);
        }

        public override byte[] GetPreloadedEntityBody()
        {
            return m_body;
        }

        /// <summary>
        /// The sites' CustomFiles folders are the install folder's, as the web server maps them (start.sh).
        /// </summary>
        public override string MapPath(string virtualPath)
        {
            string prefix = HttpRuntime.AppDomainAppVirtualPath + "/CustomFiles/";
            if (virtualPath != null && virtualPath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                string install = Path.Combine(Path.GetDirectoryName(HttpRuntime.AppDomainAppPath.TrimEnd(Path.DirectorySeparatorChar)), "install", "CustomFiles");
                return Path.Combine(install, virtualPath.Substring(prefix.Length).Replace('/', Path.DirectorySeparatorChar));
            }
            return base.MapPath(virtualPath);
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
    /// The test classes that use the hosted sites: they share one start of the sites.
    /// </summary>
    [Xunit.CollectionDefinition("Hosted sites")]
    public class HostedSitesCollection : Xunit.ICollectionFixture<HostedSitesFixture>
    {
    }

    /// <summary>
    /// Stops the hosted sites once the tests of the classes that use them have run.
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

    /// <summary>
    /// A browser on one hosted site: keeps the cookies the site sets, so that its session lasts from request to request.
    /// </summary>
    public class Visitor
    {
        private readonly SiteHost m_site;
        private readonly Dictionary<string, string> m_cookies = new Dictionary<string, string>();

        public Visitor(SiteHost site)
        {
            m_site = site;
        }

        /// <summary>
        /// A visitor signed in to the sample repository behind the licence check (SignInBehindLicence.aspx).
        /// </summary>
        public static Visitor SignedIn(SiteHost site, string user, string password)
        {
            var visitor = new Visitor(site);
            SiteResponse answer = visitor.Visit("SignInBehindLicence.aspx?user=" + user + "&password=" + password);
            if (!answer.Body.Contains("signed in"))
            {
                throw new InvalidOperationException("sign-in behind the licence check failed: " + answer.Body);
            }
            return visitor;
        }

        /// <summary>
        /// A GET of the app-relative URL, or a POST of the body (JSON, or a form when the content type says so).
        /// </summary>
        public SiteResponse Visit(string appUrl, string body = null, string contentType = "application/json")
        {
            string[] parts = appUrl.Split(new[] { '?' }, 2);
            string cookies = string.Join("; ", m_cookies.Select(c => c.Key + "=" + c.Value));
            SiteResponse response = m_site.Process(parts[0], parts.Length > 1 ? parts[1] : "", body, cookies, contentType);
            foreach (string setCookie in response.Headers.Where(h => h.StartsWith("Set-Cookie: ")))
            {
                string pair = setCookie.Substring(12).Split(';')[0];
                m_cookies[pair.Substring(0, pair.IndexOf('='))] = pair.Substring(pair.IndexOf('=') + 1);
            }
            return response;
        }
    }
}
