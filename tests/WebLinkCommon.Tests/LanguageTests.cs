/*
 * Sets the thread culture from a fake request's Accept-Language header, or from stored language
 * strings, and checks the culture names that result. Each test changes thread-wide culture, so the
 * fixture restores it afterwards.
 */
using System.Globalization;
using System.IO;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using Xunit;

namespace WebLinkCommon.Tests
{
    public class LanguageTests : System.IDisposable
    {
        /// <summary>
        /// Saved when the fixture is created and put back in Dispose. This keeps the culture set
        /// here away from later tests on the same thread.
        /// </summary>
        private readonly CultureInfo m_culture = Thread.CurrentThread.CurrentCulture;
        private readonly CultureInfo m_uiCulture = Thread.CurrentThread.CurrentUICulture;

        public void Dispose()
        {
            Thread.CurrentThread.CurrentCulture = m_culture;
            Thread.CurrentThread.CurrentUICulture = m_uiCulture;
        }

        /// <summary>
        /// A request with no server behind it whose Accept-Language header is the string given, or
        /// null.
        /// </summary>
        private class BrowserRequest : SimpleWorkerRequest
        {
            private readonly string m_acceptLanguage;

            public BrowserRequest(string acceptLanguage)
                : base("/", Path.GetTempPath(), "Welcome.aspx", "", new StringWriter())
            {
                m_acceptLanguage = acceptLanguage;
            }

            public override string GetKnownRequestHeader(int index)
            {
                return index == HeaderAcceptLanguage ? m_acceptLanguage : base.GetKnownRequestHeader(index);
            }
        }

        private static string CultureForRequest(string acceptLanguage)
        {
            // Starts from the invariant culture, so a culture left over from an earlier case
            // cannot satisfy the assertion.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            Thread.CurrentThread.CurrentUICulture = CultureInfo.InvariantCulture;
            Language.SetThreadCulture(new HttpContext(new BrowserRequest(acceptLanguage)).Request);
            // The request form sets both cultures to the same name.
            Assert.Equal(Thread.CurrentThread.CurrentCulture.Name, Thread.CurrentThread.CurrentUICulture.Name);
            return Thread.CurrentThread.CurrentCulture.Name;
        }

        [Theory]
        [InlineData("fr-CA,en;q=0.8", "fr-CA")]
        [InlineData("xx-bogus,de-DE;q=0.5", "de-DE")]
        [InlineData("zh-Hant", "zh-HK")]
        [InlineData(null, "en-US")]
        [InlineData("qq-zz", "en-US")]
        public void TheCultureComesFromTheBrowsersFirstKnownLanguageElseEnglish(string acceptLanguage, string expected)
        {
            Assert.Equal(expected, CultureForRequest(acceptLanguage));
        }

        [Fact]
        public void AStoredLanguageSetsTheUiCultureAndAnEmptyCultureFollowsIt()
        {
            // The first argument sets the UI culture and the second sets the culture. An empty
            // second argument makes the culture copy the first.
            Language.SetThreadCulture("de-DE", "en-GB");
            Assert.Equal("de-DE", Thread.CurrentThread.CurrentUICulture.Name);
            Assert.Equal("en-GB", Thread.CurrentThread.CurrentCulture.Name);

            Language.SetThreadCulture("fr-FR", "");
            Assert.Equal("fr-FR", Thread.CurrentThread.CurrentUICulture.Name);
            Assert.Equal("fr-FR", Thread.CurrentThread.CurrentCulture.Name);
        }
    }
}
