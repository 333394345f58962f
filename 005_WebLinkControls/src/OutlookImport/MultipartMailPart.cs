/*
 * Builds a multipart mail part. It takes every remaining line as its source and requires a
 * Content-Type of multipart alternative, mixed or related. MultipartMixedParser then splits the
 * stored lines into child parts.
 */
namespace WebLinkControls.OutlookImport
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    internal sealed class MultipartMailPart : MailPart
    {
        public List<MailPart> Parts = new List<MailPart>();

        internal MultipartMailPart(List<EmailHeader> headers, LineReader lines)
        {
            // ReadAll drains the LineReader, so the caller's reader is used up after this.
            this.SourceLines.AddRange(lines.ReadAll());

            // SingleOrDefault throws InvalidOperationException if there is more than one
            // Content-Type header.
            var contentType = headers.Where(h => h.Name == MailPart.Keywords.ContentType).SingleOrDefault();
            if (contentType == null
                || (contentType.ParsedValue != MailPart.Keywords.MultipartAlternative
                    && contentType.ParsedValue != MailPart.Keywords.MultipartMixed
                    && contentType.ParsedValue != MailPart.Keywords.MultipartRelated))
            {
                throw new Exception("Unsupported Content-Type");
            }

            var extractor = new MultipartMixedParser(contentType);
            this.Parts.AddRange(extractor.ExtractParts(this.SourceLines));
        }
    }
}
