/*
 * Builds a fake request for a page with a given User-Agent and checks whether UnsupportedBrowser
 * sends it to the unsupported page.
 */
using System.IO;
using System.Web;
using System.Web.Hosting;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class UnsupportedBrowserTests
    {
        /// <summary>
        /// Answers the User-Agent header with the string given; every other header comes from the
        /// base request.
        /// </summary>
        private class BrowserRequest : SimpleWorkerRequest
        {
            private readonly string m_userAgent;

            public BrowserRequest(string page, string userAgent)
                : base("/", Path.GetTempPath(), page, "", new StringWriter())
            {
                m_userAgent = userAgent;
            }

            public override string GetKnownRequestHeader(int index)
            {
                return index == HeaderUserAgent ? m_userAgent : base.GetKnownRequestHeader(index);
            }
        }

        [Theory]
        [InlineData("Welcome.aspx", "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.1; Trident/6.0)", true)]
        [InlineData("BrowserUnsupported.aspx", "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.1; Trident/6.0)", false)]
        [InlineData("styles/main.css", "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1)", false)]
        [InlineData("Welcome.aspx", "Mozilla/5.0 (Windows NT 10.0; Win64; x64; rv:128.0) Gecko/20100101 Firefox/128.0", false)]
        [InlineData("Welcome.aspx", "Mozilla/5.0 (Windows NT 10.0; Trident/7.0; rv:11.0) like Gecko", false)]
        public void OnlyPagesForOldInternetExplorerGoToTheUnsupportedPage(string page, string userAgent, bool expected)
        {
            HttpRequest request = new HttpContext(new BrowserRequest(page, userAgent)).Request;
            Assert.Equal(expected, UnsupportedBrowser.RedirectToBrowserUnsupportedPage(request));
        }
    }
}
