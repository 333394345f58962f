/*
 * Builds the body of a text/plain mail part from every remaining line. Quoted-printable and base64
 * content is decoded with the charset named in the Content-Type header, or utf-8 when none is
 * named. Under any other transfer encoding the lines are simply joined with CRLF.
 */
namespace WebLinkControls.OutlookImport
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;

    internal sealed class TextMailPart : MailPart
    {
        internal TextMailPart(List<EmailHeader> headers, LineReader lines)
        {
            this.SourceLines.AddRange(lines.ReadAll());

            var contentType = headers.Where(h => h.Name == MailPart.Keywords.ContentType).SingleOrDefault();
            if (contentType == null
                || contentType.ParsedValue != MailPart.Keywords.TextPlain)
            {
                throw new Exception("Unsupported Content-Type");
            }

            // Default to utf-8.
            var encodingName = contentType.ParsedProperties.Where(p => p.First == MailPart.Keywords.Charset).Select(p => p.Second).SingleOrDefault() ?? "utf-8";

            // With no Content-Transfer-Encoding header, cte is null and the lines are joined
            // unchanged.
            var cte = headers.Where(h => h.Name == MailPart.Keywords.ContentTransferEncoding).Select(h => h.ParsedValue).SingleOrDefault();
            if (cte == MailPart.Keywords.QuotedPrintable)
            {
                try
                {
                    var encoding = Encoding.GetEncoding(encodingName);

                    this.Body = new QuotedPrintableDecoder().Decode(this.SourceLines, encoding);
                    // Drops the CRLF that QuotedPrintableDecoder appends after the final line, so
                    // lines 'a' and 'b' give a, CRLF, b with no trailing break.
                    if (this.Body.Length >= 2 && this.Body.Substring(this.Body.Length - 2) == "\r\n")
                    {
                        this.Body = this.Body.Substring(0, this.Body.Length - 2);
                    }
                }
                catch (ArgumentException)
                {
                    // Encoding.GetEncoding throws ArgumentException for an unknown charset name,
                    // which leaves the body empty; a FormatException from bad hex or base64 is not
                    // caught here.
                    this.Body = string.Empty;
                }
            }
            else if (cte == MailPart.Keywords.Base64)
            {
                try
                {
                    var encoding = Encoding.GetEncoding(encodingName);

                    var bytes = new Base64Decoder().Decode(this.SourceLines);
                    this.Body = encoding.GetString(bytes);
                }
                catch (ArgumentException)
                {
                    this.Body = string.Empty;
                }
            }
            else
            {
                this.Body = string.Join("\r\n", this.SourceLines);
            }
        }

        public string Body { get; private set; }
    }
}
