using System.IO;
using System.Web;
using System.Web.Hosting;
using Xunit;

namespace WebLinkControls.Tests
{
    // Every control and handler reads its text through Internationalizer, in the language the request asks for.
    public class InternationalizerTests
    {
        private class LanguageRequest : SimpleWorkerRequest
        {
            private readonly string m_acceptLanguage;

            public LanguageRequest(string acceptLanguage)
                : base("/WebLink", Path.GetTempPath(), "Browse.aspx", "", TextWriter.Null)
            {
                m_acceptLanguage = acceptLanguage;
            }

            public override string GetKnownRequestHeader(int index)
            {
                return index == HeaderAcceptLanguage ? m_acceptLanguage : base.GetKnownRequestHeader(index);
            }
        }

        [Fact]
        public void PicksTheRequestsLanguageAndFallsBackToEnglish()
        {
            Assert.Equal("fr-CA", Internationalizer.UserLanguagesParser("fr-CA;q=0.8"));
            Assert.Equal("de-DE", Internationalizer.UserLanguagesParser("de"));
            Assert.Equal("en-US", Internationalizer.UserLanguagesParser("zz"));

            // French has no strings of its own: the neutral English text is given, and an unknown key comes back as itself.
            var strings = new Internationalizer();
            strings.LoadStrings(new HttpContext(new LanguageRequest("fr-FR,fr;q=0.9,en;q=0.5")));
            Assert.True(strings.LoadedStrings());
            Assert.Equal("All pages have text", strings.GetString("STR_OCR_ALL"));
            Assert.Equal("All pages have text", strings.Localize(Ocr_State.OCR_ALL));
            Assert.Equal("NO_SUCH_KEY", strings.GetString("NO_SUCH_KEY"));
        }
    }
}
