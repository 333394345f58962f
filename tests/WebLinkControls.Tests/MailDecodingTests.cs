using System.IO;
using System.Linq;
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

        [Fact]
        public void EmlHeadersGiveEveryRecipientAndTheWholeSubject()
        {
            string eml = "MIME-Version: 1.0 (Mailer 2.1)\r\n" +
                "To: a@x.example, b@x.example\r\n" +
                "Subject: Re: =?UTF-8?B?Q2Fmw6k=?= and =?UTF-8?B?Y3LDqG1l?= today\r\n" +
                "\r\n" +
                "body\r\n";
            // a MIME-Version with a comment used to make the whole parse throw
            IEmail mail = new EmlParser().Parse(new MemoryStream(Encoding.UTF8.GetBytes(eml)));
            Assert.Equal(new[] { "a@x.example", "b@x.example" }, mail.Recipients.Select(r => r.Email));
            // a recipient with no display name is named by the address
            Assert.Equal(new[] { "a@x.example", "b@x.example" }, ((Eml)mail).To);
            Assert.Equal("Re: Café and crème today", mail.Subject);
        }
    }
}
