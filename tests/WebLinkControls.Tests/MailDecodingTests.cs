using System.Text;
using WebLinkControls.OutlookImport;
using Xunit;

namespace WebLinkControls.Tests
{
    // The e-mail preview of an .eml document decodes its quoted-printable and base64 bodies with these decoders.
    public class MailDecodingTests
    {
        [Fact]
        public void QuotedPrintableJoinsSoftBreaksAndDecodesUtf8Runs()
        {
            var decoder = new QuotedPrintableDecoder();
            string text = decoder.Decode(new[] { "Caf=C3=A9 au =", "lait", "second line" }, Encoding.UTF8);
            Assert.Equal("Café au lait\r\nsecond line\r\n", text);
        }

        [Fact]
        public void Base64DecodesAcrossLines()
        {
            var bytes = new Base64Decoder().Decode(new[] { "SGVsbG", "8sIHdvcmxk" });
            Assert.Equal("Hello, world", Encoding.ASCII.GetString(bytes));
        }
    }
}
