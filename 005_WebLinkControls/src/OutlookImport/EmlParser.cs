/*
 * Reads an .eml message from a sequence of lines and builds an Eml from it. Header lines up to the
 * first empty line are grouped with their indented continuation lines, and each group becomes an
 * EmailHeader split by regex into a name, a value and semicolon-separated properties. EmlParser
 * maps the known headers onto the Eml: it decodes the subject, reads the dates, collects
 * recipients and checks the MIME version. It then uses the top-level Content-Type to split the
 * body into parts through MultipartMixedParser and MailPart.ReadMailPart. Eml.Save writes the kept
 * header and part lines back out and can leave out attachments by index, while
 * EmlAttachmentRemover filters boundary-delimited sections straight from a stream.
 */
using System;
using System.Collections.Generic;
using System.Linq;
namespace WebLinkControls.OutlookImport
{
    /// <summary>
    /// One logical header, built from its first line plus any folded continuation lines; parsing
    /// runs in the constructor, so every property is set once construction returns.
    /// </summary>
    internal class EmailHeader
    {
        public string Name { get; set; } = null;
        public string RawValue { get; set; } = null;
        public string ParsedValue { get; set; } = null;

        /// <summary>
        /// Lines exactly as read, indentation included, so Eml.Save can write the header back
        /// unchanged.
        /// </summary>
        public readonly List<string> SourceLines = new();
        /// <summary>
        /// Name/value pairs found after the first ';', in source order; a value wrapped in double
        /// quotes loses one pair of quotes.
        /// </summary>
        public readonly List<Web.Util.Pair<string, string>> ParsedProperties = new();

        public EmailHeader(IEnumerable<string> lines)
        {
            // Lines must be stored before Parse runs, because Parse reads only SourceLines.
            this.SourceLines.AddRange(lines);
            Parse();
        }

        /// <summary>
        /// For Content-Type "text/plain; charset=utf-8" this returns "Content-Type: text/plain;
        /// charset: utf-8; ".
        /// </summary>
        public override string ToString()
        {
            System.Text.StringBuilder message = new();

            message.Append(this.Name + ": " + this.ParsedValue + "; ");

            foreach (var p in this.ParsedProperties)
                message.Append(p.First + ": " + p.Second + "; ");

            return message.ToString();
        }

        private void Parse()
        {
            // Unfolds the header: each line loses its leading whitespace and the lines are joined
            // with one space, so "Subject: Hello" followed by "\t world" becomes "Subject: Hello
            // world".
            string strLine = string.Join(" ", this.SourceLines.Select(s => s.TrimStart()));

            var m = headerRe.Match(strLine);
            if(m.Success)
            {
                this.Name = m.Groups[1].Value;
                // RawValue is taken from the joined line rather than from the regex, so it keeps
                // the properties and quotes; everything after the first colon, trimmed, e.g. "a,
                // b" for "To: a, b".
                this.RawValue = strLine.Substring(this.Name.Length + 1).Trim();

                // ParsedValue ends at the first ';', so "multipart/mixed; boundary=x" gives
                // "multipart/mixed".
                this.ParsedValue = m.Groups[2].Value;
                // Groups 3 and 4 capture once per repeated property, and group 4 can match empty
                // text, so captures at the same index form a name/value pair.
                for(int i = 0; i < m.Groups[3].Captures.Count; ++i)
                {
                    string name = m.Groups[3].Captures[i].Value;
                    string value = m.Groups[4].Captures[i].Value;
                    // Only values longer than two characters are unquoted; "\"abc\"" becomes
                    // "abc", while an empty "\"\"" stays as it is.
                    if (value.Length > 2 && value[0] == '\"' && value[value.Length - 1] == '\"')
                        value = value.Substring(1, value.Length - 2);

                    this.ParsedProperties.Add(new Web.Util.Pair<string, string>(name, value));
                }
            }
            else
            {
                // A line with no colon fails the match and gets empty strings; EmlParser skips
                // headers whose name is empty.
                this.Name = "";
                this.ParsedValue = "";
                this.RawValue = "";
            }
        }

        /// <summary>
        /// Cuts the text at the first '(' to drop a trailing comment, parses it with the invariant
        /// culture and converts the result to UTC; a value at 10:00 with offset +0200 comes back as
        /// 08:00 UTC.
        /// </summary>
        public static bool TryParseDate(string strDate, out DateTime dateTime)
        {
            // we have to strip any comment in the string because date.Parse can't handle it
            int parens = strDate.IndexOf('(');
            if (parens >= 0)
                strDate = strDate.Substring(0, parens);

            if (DateTime.TryParse(strDate, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out dateTime))
            {
                dateTime = dateTime.ToUniversalTime(); // the date parser assumes we're in local time
                return true;
            }

            return false;
        }

        // matches a header + the first few properties
        private static readonly System.Text.RegularExpressions.Regex headerRe = new(@"([^:]+):\s*([^;]*)(?:;\s*([^=]+)=?((?:""[^""]*"")|(?:[^;]*)))*");
    }

    /// <summary>
    /// Turns the header block at the front of a LineReader into EmailHeader objects, one per
    /// unfolded header.
    /// </summary>
    internal static class EmlHeaderParser
    {
        public static IEnumerable<EmailHeader> ParseHeaders(LineReader lines)
        {
            // Lazy: header lines are pulled from the reader only as the result is enumerated, so
            // callers call ToList before reading the body.
            var unfolded = UnfoldHeaders(ExtractHeaderLines(lines));

            foreach (var element in unfolded)
                yield return new EmailHeader(element);
        }

        private static IEnumerable<string> ExtractHeaderLines(LineReader lines)
        {
            string line;
            // Stops at the first null or empty line; a line holding only whitespace does not stop
            // it and is treated as a continuation line.
            while (!string.IsNullOrEmpty(line = lines.Pop()))
                yield return line;
        }

        /// <summary>
        /// A line that starts with whitespace joins the current group, and any other line closes
        /// that group and starts a new one; ["To: a,", " b", "Subject: c"] yields [["To: a,", "
        /// b"], ["Subject: c"]].
        /// </summary>
        private static IEnumerable<List<string>> UnfoldHeaders(IEnumerable<string> headers)
        {
            List<string> unfoldedHeader = new();
            foreach (string hdr in headers)
            {
                // The length check guards the index for an empty string.
                if (hdr.Length > 0 && char.IsWhiteSpace(hdr[0]))
                {
                    unfoldedHeader.Add(hdr);
                }
                else
                {
                    if (unfoldedHeader.Count > 0)
                        yield return unfoldedHeader;

                    // A new list rather than Clear, because the previous group has already been
                    // yielded and the consumer may still hold it.
                    unfoldedHeader = new() { hdr };
                }
            }

            if (unfoldedHeader.Count > 0)
                yield return unfoldedHeader;
        }
    }

    /// <summary>
    /// In-memory message filled by EmlParser; it keeps the raw headers and parts so that Save can
    /// write them back.
    /// </summary>
    internal sealed class Eml : IEmail, IDisposable
    {
        public string Subject { get; set; }
        /// <summary>
        /// To yields display names, or the address where a recipient has none, while the CC and
        /// BCC arrays yield addresses.
        /// </summary>
        public IEnumerable<string> To => this.Recipients.Where(recip => recip.Type == RecipientType.To).Select(addr => string.IsNullOrEmpty(addr.DisplayName) ? addr.Email : addr.DisplayName);

        /// <summary>
        /// Recomputed by filtering Recipients on every access.
        /// </summary>
        public string[] BCCEmailAddress => this.Recipients.Where(recip => recip.Type == RecipientType.BCC).Select(recip => recip.Email).ToArray();
        public string[] CCEmailAddress => this.Recipients.Where(recip => recip.Type == RecipientType.CC).Select(recip => recip.Email).ToArray();

        public string From { get; set; }
        public string FromEmail { get; set; }
        public string ReceivedByEmail { get; set; }
        public IEnumerable<IRecipient> Recipients { get; set; }

        /// <summary>
        /// Comma-and-space join, e.g. "a, b"; an empty string when there are no BCC recipients.
        /// </summary>
        public string RecipientsBCC { get => String.Join(", ", this.BCCEmailAddress); }

        public string RecipientsCC { get => String.Join(", ", this.CCEmailAddress); }

        public DateTime TimeReceived { get; set; }

        public DateTime TimeSent { get; set; }

        public string XPriority { get; set; }

        /// <summary>
        /// Every parsed header in source order, including headers the parser does not map, so Save
        /// reproduces them.
        /// </summary>
        internal readonly List<EmailHeader> Headers = new();

        /// <summary>
        /// Body parts in order; attachments among them are picked out by IsAttachment.
        /// </summary>
        public readonly List<MailPart> Parts = new();

        public Eml()
        {
            this.Recipients = new List<IRecipient>();
        }

        public void Dispose()
        {

        }

        /// <summary>
        /// Builds the full Attachments list on each call just to count it.
        /// </summary>
        public int AttachmentCount
        {
            get
            {
                return this.Attachments.Count();
            }
        }

        public List<IGenericAttachment> Attachments
        {
            get
            {
                // Cast requires every part whose IsAttachment is true to implement
                // IGenericAttachment, as Attachment does.
                return Parts.Where(att => att.IsAttachment).Cast<IGenericAttachment>().ToList();
            }
        }

        /// <summary>
        /// Writes every part; no attachment is left out on this path.
        /// </summary>
        public void Save(string path)
        {
            using (System.IO.FileStream fs = System.IO.File.OpenWrite(path))
            {
                Save(fs, false, null);
            }
        }


        /// <summary>
        /// Writes all header source lines, an empty separator line, then each part's lines. Only
        /// attachments advance the index into bLeaveInMessageArr, and a false entry drops that
        /// attachment; with {true, false}, parts [text, att0, att1, att2] write text, att0 and
        /// att2. Disposing the StreamWriter also closes fs.
        /// </summary>
        public void Save(System.IO.Stream fs, bool bNeedsAttachDelete, bool[] bLeaveInMessageArr)
        {
            using (System.IO.StreamWriter outStream = new(fs))
            {
                //write headers
                foreach (var header in Headers)
                    foreach (var line in header.SourceLines)
                        outStream.WriteLine(line);

                outStream.WriteLine("");

                int attachCount = 0;
                //write body
                foreach (var bodyPart in Parts)
                {
                    bool bLeaveInMessage = true;
                    if (bodyPart.IsAttachment)
                    {
                        // Removal applies only when bNeedsAttachDelete is set; attachments past
                        // the end of the array are kept.
                        if (bNeedsAttachDelete && bLeaveInMessageArr != null && attachCount < bLeaveInMessageArr.Length)
                            bLeaveInMessage = bLeaveInMessageArr[attachCount];

                        ++attachCount;
                    }

                    if (bLeaveInMessage)
                        foreach (var line in bodyPart.SourceLines)
                            outStream.WriteLine(line);
                }
            }
        }
    }


    /// <summary>
    /// One recipient parsed from address header text; Type is set afterwards by the caller.
    /// </summary>
    internal sealed class EmlAddress : IRecipient
    {
        public string DisplayName { get; set; } = "";
        public string Email { get; set; } = "";
        public RecipientType Type { get; set; }

        /// <summary>
        /// Returns "" for null or empty input, otherwise trims, removes one surrounding pair of
        /// double quotes and trims again, so ` "a@b" ` becomes "a@b".
        /// </summary>
        private static string CleanupAddress(string address)
        {
            if (string.IsNullOrEmpty(address))
                return "";

            address = address.Trim();

            // get rid of quotes
            if (!String.IsNullOrEmpty(address) && address[0] == '"' && address[address.Length - 1] == '"')
                address = address.Substring(1, address.Length - 2);

            address = address.Trim();
            return address;
        }

        /// <summary>
        /// Same cleanup as CleanupAddress, applied to display names.
        /// </summary>
        private static string CleanupName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return "";

            name = name.Trim();

            // get rid of quotes
            if (!string.IsNullOrEmpty(name) && name[0] == '"' && name[name.Length - 1] == '"')
                name = name.Substring(1, name.Length - 2);

            name = name.Trim();

            return name;
        }

        /// <summary>
        /// Group 1 is the text before any '&lt;' and group 2 is the text inside the angle brackets;
        /// "Name &lt;box&gt;" gives "Name " and "box".
        /// </summary>
        private static System.Text.RegularExpressions.Regex singleEmailRegex = new(@"\s*([^<>]+)\s*<?([^<>]*)>?", System.Text.RegularExpressions.RegexOptions.Compiled);
        /// <summary>
        /// One match with a repeated group: each repetition captures a name part, where quoted text
        /// may contain commas, and an optional angle-bracket address, with commas between entries.
        /// </summary>
        private static System.Text.RegularExpressions.Regex emailListRegex = new(@"(?:\s*((?:""[^""]*""|[^<>,])+)\s*<?([^<>,]*)>?,?)+", System.Text.RegularExpressions.RegexOptions.Compiled);

        /// <summary>
        /// For a bare "x@y", group 1 is "x@y" and group 2 is empty, so both DisplayName and Email
        /// end up as "x@y". When the regex fails, as it does on empty text, the raw string becomes
        /// Email and DisplayName stays "".
        /// </summary>
        public static EmlAddress ParseAddress(string addressString)
        {
            var match = singleEmailRegex.Match(addressString);

            if (match.Success)
            {
                string dn = CleanupName(match.Groups[1].Value);
                string email = CleanupAddress(match.Groups[2].Value);

                if (string.IsNullOrEmpty(dn))
                    dn = email;

                if (string.IsNullOrEmpty(email))
                    email = dn;

                return new EmlAddress()
                {
                    DisplayName = dn,
                    Email = email
                };
            }

            return new EmlAddress()
            {
                Email = addressString
            };
        }

        /// <summary>
        /// Only the first regex match is used, and its captures give the entries in order.
        /// "\"Sales, North\" &lt;s&gt;, t" yields {DisplayName "Sales, North", Email "s"} and
        /// {DisplayName "", Email "t"}, because an entry without angle brackets keeps its text as
        /// Email. Text that does not match at all gives an empty list.
        /// </summary>
        public static List<EmlAddress> ParseList(string list)
        {
            var match = emailListRegex.Match(list);
            if (match.Success)
            {
                var list2 = new List<EmlAddress>();
                var groups = match.Groups;
                for (int i = 0; i < groups[1].Captures.Count; ++i)
                {
                    var namestr = groups[1].Captures[i].Value;
                    var emailstr = groups[2].Captures[i].Value;
                    namestr = CleanupName(namestr);
                    emailstr = CleanupAddress(emailstr);

                    if (string.IsNullOrEmpty(emailstr))
                        list2.Add(new EmlAddress() { DisplayName = "", Email = namestr });
                    else
                        list2.Add(new EmlAddress() { DisplayName = namestr, Email = emailstr });
                }
                return list2;
            }

            return new List<EmlAddress>();
        }
    }

    /// <summary>
    /// Public entry point that turns an .eml file or stream into an IEmail.
    /// </summary>
    public sealed class EmlParser
    {
        /// <summary>
        /// A MIME-Version above 1.0 makes parsing throw.
        /// </summary>
        private static readonly Version SupportedMimeVersion = new(1, 0);

        /// <summary>
        /// Header names are compared through EmlKeyword, which ignores case, so "CC", "Cc" and "cc"
        /// all match.
        /// </summary>
        private class Keywords
        {
            public static readonly EmlKeyword Subject = new("Subject");
            public static readonly EmlKeyword Received = new("Received");
            public static readonly EmlKeyword MimeVersion = new("MIME-Version");
            public static readonly EmlKeyword Date = new("Date");
            public static readonly EmlKeyword ContentType = new("Content-Type");
            public static readonly EmlKeyword To = new("To");
            public static readonly EmlKeyword From = new("From");
            public static readonly EmlKeyword CC = new("cc");
            public static readonly EmlKeyword BCC = new("bcc");
            public static readonly EmlKeyword XPriority = new("X-Priority");
            public static readonly EmlKeyword DeliveredTo = new("Delivered-To");
            public static readonly EmlKeyword MultipartMixed = new("multipart/mixed");
            public static readonly EmlKeyword TextPlain = new("text/plain");
            public static readonly EmlKeyword MultipartRelated = new("multipart/related");
            public static readonly EmlKeyword MultipartAlternative = new("multipart/alternative");
        }

        /// <summary>
        /// Each encoded word is "=?charset?B-or-Q?text?=", and group 5 keeps any text up to the
        /// next '=', so plain words between encoded words stay in the decoded subject.
        /// </summary>
        private static System.Text.RegularExpressions.Regex subjectUtf8Regex = new(@"(=\?([^=?]+)\?([QB])\?([^?]*)\?=([^=]*))+", System.Text.RegularExpressions.RegexOptions.Compiled);

        public EmlParser()
        {

        }

        /// <summary>
        /// Opens the file read-only and closes it once parsing returns.
        /// </summary>
        public IEmail Parse(string path)
        {
            using (System.IO.FileStream fs = System.IO.File.OpenRead(path))
            {
                return Parse(fs);
            }
        }

        /// <summary>
        /// All headers and parts are copied into the Eml inside the using block, because
        /// ParseHeaders materializes them with ToList and AddRange before the reader is disposed.
        /// </summary>
        public IEmail Parse(System.IO.Stream s)
        {
            Eml eml = new();

            using (EmlFileReader rdr = new(s))
            {
                ParseHeaders(rdr, eml);
            }

            return eml;
        }

        /// <summary>
        /// Maps the top-level headers onto eml and then reads the body according to Content-Type.
        /// To, CC and BCC recipients accumulate across repeated headers and are appended at the
        /// end. For a repeated Subject, Date, From or similar header, the last one wins.
        /// </summary>
        private void ParseHeaders(IEnumerable<string> data, Eml eml)
        {
            List<IRecipient> addresses = new();
            LineReader reader = new(data);
            // ToList reads the whole header block before any body parsing starts.
            List<EmailHeader> headers = EmlHeaderParser.ParseHeaders(reader).ToList();
            eml.Headers.AddRange(headers);

            foreach (EmailHeader header in headers.Where(h => h.Name != ""))
            {
                if (header.Name == Keywords.Subject)
                {
                    // decode utf-8 encoded subject if possible
                    try
                    {
                        // Matches against RawValue rather than ParsedValue, because ParsedValue
                        // stops at the first ';' and a subject may contain one; the encoding
                        // letter must be upper-case Q or B for the regex to match.
                        var match = subjectUtf8Regex.Match(header.RawValue);
                        if (match.Success)
                        {
                            // Subject starts with the text before the first encoded word; plain
                            // text after each word is kept unless it is only whitespace between
                            // two encoded words.
                            eml.Subject = header.RawValue.Substring(0, match.Index);
                            var groups = match.Groups;
                            // Trace for "Re: =?utf-8?Q?a_b?= =?utf-8?Q?c?=": the prefix is "Re: ",
                            // the first word decodes to "a b", its whitespace-only trailing text "
                            // " is dropped because another word follows, the second word gives
                            // "c", and the result is "Re: a bc".
                            for (int i = 0; i < groups[1].Captures.Count; ++i)
                            {
                                string charset = groups[2].Captures[i].Value;
                                string encoding = groups[3].Captures[i].Value;
                                string data2 = groups[4].Captures[i].Value;
                                // GetEncoding throws on an unknown charset name, and the catch
                                // below then keeps the raw subject.
                                System.Text.Encoding encoder = System.Text.Encoding.GetEncoding(charset);
                                // Any letter other than B is handled as Q, where '_' stands for a
                                // space.
                                if (encoding == "B")
                                {
                                    byte[] decoded = Convert.FromBase64String(data2);
                                    eml.Subject += new string(encoder.GetChars(decoded));
                                }
                                else
                                {
                                    string msg = new QuotedPrintableHeaderDecoder().Decode(new List<string>() { data2 }, encoder);
                                    eml.Subject += msg;
                                }

                                string between = groups[5].Captures[i].Value;
                                if (i == groups[1].Captures.Count - 1 || between.Trim().Length > 0)
                                    eml.Subject += between;
                            }
                            // Appends whatever follows the matched encoded words, so later text is
                            // not lost.
                            eml.Subject += header.RawValue.Substring(match.Index + match.Length);
                        }
                        else
                        {
                            eml.Subject = header.RawValue;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any decoding failure is logged and the raw value is used, so the rest of
                        // the message still parses.
                        WLConfigUtility.Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.Errors);
                        eml.Subject = header.RawValue;
                    }
                }
                else if (header.Name == Keywords.Date)
                {
                    string date = header.RawValue;
                    // An unparseable Date leaves TimeSent at its default value.
                    if (EmailHeader.TryParseDate(date, out var tm))
                    {
                        eml.TimeSent = tm;
                    }
                }
                else if (header.Name == Keywords.To)
                {
                    // Type is set on the parsed objects themselves before they join the collected
                    // recipients.
                    var strAddresses = ParseAddressees(header.RawValue);
                    foreach (var address in strAddresses)
                    {
                        address.Type = RecipientType.To;
                    }
                    addresses.AddRange(strAddresses);
                }
                else if (header.Name == Keywords.DeliveredTo)
                {
                    // Prefers the address and falls back to the display name when Email is empty.
                    var email = EmlAddress.ParseAddress(header.RawValue);
                    if (!string.IsNullOrEmpty(email.Email))
                        eml.ReceivedByEmail = email.Email;
                    else
                        eml.ReceivedByEmail = email.DisplayName;
                }
                else if (header.Name == Keywords.MimeVersion)
                {
                    // A trailing comment is stripped first, because Version.Parse throws on text
                    // such as "1.0 (comment)".
                    string strVersion = header.RawValue;
                    int parens = strVersion.IndexOf('(');
                    if (parens >= 0)
                        strVersion = strVersion.Substring(0, parens);
                    // Version.Parse throws on text such as "1", which has no minor part; that
                    // exception, like the version check below, leaves Parse uncaught.
                    Version ver = Version.Parse(strVersion.Trim());
                    // "1.0" passes, while "1.1" or "2.0" throws.
                    if (ver > SupportedMimeVersion)
                        throw new ArgumentException("email is unsupported version " + ver);
                }
                else if (header.Name == Keywords.Received)
                {
                    // the date used to be the first property in the list but is now the last
                    Web.Util.Pair<string, string> dateProp = header.ParsedProperties.LastOrDefault();
                    // The date after a Received header's last ';' contains no '=', so the property
                    // regex puts it in the pair's name (First), not its value. With several
                    // Received headers, the last one in header order sets TimeReceived.
                    if (dateProp != null && EmailHeader.TryParseDate(dateProp.First, out DateTime tm))
                    {
                        eml.TimeReceived = tm;
                    }
                }
                else if (header.Name == Keywords.From)
                {
                    // For a bare address, From and FromEmail receive the same text.
                    var from = EmlAddress.ParseAddress(header.RawValue);
                    eml.From = from.DisplayName;
                    eml.FromEmail = from.Email;
                }
                else if (header.Name == Keywords.CC)
                {
                    var ccStr = ParseAddressees(header.RawValue);
                    foreach (var cc in ccStr)
                    {
                        cc.Type = RecipientType.CC;
                    }
                    addresses.AddRange(ccStr);
                }
                else if (header.Name == Keywords.XPriority)
                {
                    // Kept as raw text, e.g. "3 (Normal)" stays whole.
                    eml.XPriority = header.RawValue;
                }
                else if (header.Name == Keywords.BCC)
                {
                    var bcc = ParseAddressees(header.RawValue);
                    foreach (var b in bcc)
                    {
                        b.Type = RecipientType.BCC;
                    }
                    addresses.AddRange(bcc);
                }
            }

            // SingleOrDefault throws when there is more than one Content-Type header; with none,
            // no parts are added.
            EmailHeader contentTypeHeader = headers.Where(h => h.Name == Keywords.ContentType).SingleOrDefault();
            if (contentTypeHeader != null)
            {
                // All three multipart kinds are split the same way, on the boundary property.
                if (contentTypeHeader.ParsedValue == Keywords.MultipartMixed || contentTypeHeader.ParsedValue == Keywords.MultipartRelated || contentTypeHeader.ParsedValue == Keywords.MultipartAlternative)
                {
                    // The constructor throws when the header has no boundary property.
                    MultipartMixedParser parser = new(contentTypeHeader);
                    // Splits data itself rather than reader; separator and terminator lines are
                    // not kept in any part.
                    eml.Parts.AddRange(parser.ExtractParts(data));
                }
                else if (contentTypeHeader.ParsedValue == Keywords.TextPlain)
                {
                    // A single-part text body is the message's text part: the rest of the header's
                    // reader, which already stands at the first body line.
                    eml.Parts.Add(new TextMailPart(headers, reader));
                }
                else
                {
                    // Any other single-part body becomes one part holding all remaining lines,
                    // with no attachment in it.
                    var part = new MailPart();
                    // Takes its lines from data rather than from reader.
                    part.SourceLines.AddRange(data);
                    eml.Parts.Add(part);
                }
            }

            // Concat is lazy, so Recipients stays a sequence over the initial list and the
            // collected addresses, and To, CC and BCC re-run their filters on each access.
            eml.Recipients = eml.Recipients.Concat(addresses);
        }

        private IEnumerable<EmlAddress> ParseAddressees(string line)
        {
            return EmlAddress.ParseList(line);
        }


        /// <summary>
        /// Decodes the Q form used in header words: '_' is a space and "=XX" is a hex byte.
        /// Consecutive bytes are collected and passed to GetChars together, so a character spread
        /// over several "=XX" sequences decodes as one.
        /// </summary>
        public class QuotedPrintableHeaderDecoder
        {
            /// <summary>
            /// Each line is decoded on its own and the results are joined with no separator, so a
            /// run of bytes never spans two lines.
            /// </summary>
            public string Decode(IEnumerable<string> inputLines, System.Text.Encoding encoding)
            {

                System.Text.StringBuilder stringBuilder = new();
                foreach (var line in inputLines)
                    stringBuilder.Append(DecodeLine(line, encoding));

                return stringBuilder.ToString();
            }

            private string DecodeLine(string line, System.Text.Encoding encoding)
            {
                System.Text.StringBuilder stringBuilder = new();
                int i = 0;
                // Null means no bytes are pending; each flush turns the pending bytes into
                // characters before a literal character or space is added.
                List<byte> accumulator = null;
                while (i < line.Length)
                {
                    if (line[i] == '_')
                    {
                        if (accumulator != null)
                        {
                            stringBuilder.Append(new string(encoding.GetChars(accumulator.ToArray())));
                            accumulator = null;
                        }

                        stringBuilder.Append(' '); // the _ is an alternate space form
                        ++i;
                    }
                    else if (line[i] == '=')
                    {
                        // Needs two characters after '=': "ab=4" skips the '=' and then copies '4'
                        // literally, giving "ab4".
                        if (i + 2 < line.Length)
                        {
                            if (accumulator == null) accumulator = new List<byte>();
                            // Non-hex digits such as "=ZZ" make int.Parse throw; on the subject
                            // path that falls back to the raw value.
                            int decodedChar = int.Parse(line.Substring(i + 1, 2), System.Globalization.NumberStyles.HexNumber);
                            accumulator.Add((byte)decodedChar);

                            i += 3;
                        }
                        else
                        {
                            ++i;
                        }
                    }
                    else
                    {
                        if (accumulator != null)
                        {
                            stringBuilder.Append(new string(encoding.GetChars(accumulator.ToArray())));
                            accumulator = null;
                        }

                        stringBuilder.Append(line[i]);
                        ++i;
                    }
                }

                // Flushes bytes still pending at the end of the line.
                if (accumulator != null)
                {
                    stringBuilder.Append(new string(encoding.GetChars(accumulator.ToArray())));
                    accumulator = null;
                }

                return stringBuilder.ToString();
            }

        }
    }


    /// <summary>
    /// Splits body lines into parts at the boundary lines named by a multipart Content-Type header.
    /// </summary>
    internal sealed class MultipartMixedParser
    {
        private string Boundary { get; set; }

        public MultipartMixedParser(EmailHeader contentTypeHeader)
        {
            // The property name must be exactly "boundary", because this is a case-sensitive
            // string comparison; quotes were already removed by EmailHeader, and a duplicate
            // boundary property makes SingleOrDefault throw.
            string boundary = contentTypeHeader.ParsedProperties.Where(p => p.First == "boundary").Select(p => p.Second).SingleOrDefault();
            if (boundary == null)
                throw new Exception("can't get boundary from header: " + contentTypeHeader.ToString());

            this.Boundary = boundary;
        }

        private bool IsSeparator(string line)
        {
            // The line must equal "--" plus the boundary exactly, with no trailing characters.
            return line == "--" + this.Boundary;
        }

        private bool IsTerminator(string line)
        {
            return line == "--" + this.Boundary + "--";
        }

        /// <summary>
        /// Lazy. Lines before the first separator form a part if there are any, everything after
        /// the terminator is ignored, and without a terminator the lines after the last separator
        /// form the final part. ["pre", "--b", "H: v", "", "x", "--b--", "z"] yields parts from
        /// ["pre"] and ["H: v", "", "x"].
        /// </summary>
        public IEnumerable<MailPart> ExtractParts(IEnumerable<string> lines)
        {
            List<string> linesSeen = new();

            foreach (string line in lines)
            {
                if (this.IsTerminator(line))
                    break;
                else if (this.IsSeparator(line))
                {
                    // The list is swapped before yielding, so the following lines go into a fresh
                    // list.
                    List<string> linesSeen2 = linesSeen;
                    linesSeen = new();

                    if (linesSeen2.Count > 0)
                        yield return MailPart.ReadMailPart(linesSeen2);
                }
                else
                {
                    linesSeen.Add(line);
                }
            }

            if (linesSeen.Count > 0)
                yield return MailPart.ReadMailPart(linesSeen);
        }
    }

    /// <summary>
    /// Copies an .eml stream line by line, dropping whole boundary-delimited sections by their
    /// index in removeArray.
    /// </summary>
    public class EmlAttachmentRemover
    {
        private string boundary;
        bool[] removeArray;
        public EmlAttachmentRemover(string boundary, bool[] removeArray)
        {
            this.boundary = boundary;

            this.removeArray = removeArray;
        }

        private bool IsSeparator(string line)
        {
            return line == "--" + this.boundary;
        }

        private bool IsTerminator(string line)
        {
            return line == "--" + this.boundary + "--";
        }

        public void ProcessEml(System.IO.StreamReader inStream, System.IO.StreamWriter outStream)
        {
            // The counter starts at -1, so lines before the first separator are always kept.
            int nAttachCount = -1;
            bool bHasRemovePart = !this.removeArray.All(v => v);

            string line;

            // Every separator and the terminator advance the index, so a separator line belongs to
            // the section it opens. With {false, true}, the preamble, the first separator and part
            // 0 are kept, the second separator and part 1 are dropped, and the terminator, at
            // index 2, is kept together with everything after it. Unlike Eml.Save, every section
            // counts here, not only attachments.
            while ((line = inStream.ReadLine()) != null)
            {
                if (IsSeparator(line))
                {
                    nAttachCount++;
                }
                else if (IsTerminator(line))
                {
                    nAttachCount++;
                }

                if (nAttachCount < 0 || nAttachCount >= this.removeArray.Length || this.removeArray[nAttachCount] == false)
                {
                    outStream.WriteLine(line);
                }
            }
        }
    }


    /// <summary>
    /// Wraps a string that compares equal to other strings ignoring case under the invariant
    /// culture; the operators let header names be compared with == directly.
    /// </summary>
    internal struct EmlKeyword : IEquatable<string>
    {
        internal EmlKeyword(string str)
        {
            this.value = str;
        }

        public override int GetHashCode()
        {
            return value.GetHashCode();
        }

        public override string ToString()
        {
            return value;
        }

        /// <summary>
        /// Strings and other keywords compare ignoring case; any other object falls back to
        /// ValueType equality.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is string str)
            {
                return Equals(str);
            }
            else if (obj is EmlKeyword kw)
            {
                return Equals(kw.value);
            }
            return base.Equals(obj);
        }

        public bool Equals(string other)
        {
            return String.Equals(this.value, other, StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Operators are defined for both operand orders, so a keyword can stand on either side of
        /// == and !=.
        /// </summary>
        public static bool operator ==(EmlKeyword word, string str)
        {
            return word.Equals(str);
        }

        public static bool operator ==(string str, EmlKeyword word)
        {
            return word.Equals(str);
        }

        public static bool operator !=(EmlKeyword word, string str)
        {
            return !word.Equals(str);
        }

        public static bool operator !=(string str, EmlKeyword word)
        {
            return !word.Equals(str);
        }

        private string value;
    }

    /// <summary>
    /// Base body part: a plain MailPart holds raw lines and is never an attachment.
    /// </summary>
    internal class MailPart
    {
        public virtual bool IsAttachment { get => false; }

        /// <summary>
        /// Checks in a fixed order: an attachment or inline disposition gives Attachment, then
        /// text/plain gives TextMailPart, then a multipart type gives MultipartMailPart, and
        /// anything else stays a raw part. Because disposition is checked first, an inline
        /// text/plain part becomes an Attachment. A duplicate Content-Disposition or Content-Type
        /// makes SingleOrDefault throw.
        /// </summary>
        public static MailPart ReadMailPart(IEnumerable<string> lines)
        {
            LineReader reader = new(lines);

            List<EmailHeader> headers = EmlHeaderParser.ParseHeaders(reader).ToList();
            EmailHeader dispositionHeader = headers.Where(header => header.Name == Keywords.ContentDisposition).SingleOrDefault();
            EmailHeader contentHeader = headers.Where(header => header.Name == Keywords.ContentType).SingleOrDefault();

            if (dispositionHeader != null)
            {
                if (dispositionHeader.ParsedValue == Keywords.Attachment || dispositionHeader.ParsedValue == Keywords.Inline)
                {
                    return new Attachment(dispositionHeader, headers, reader);
                }
            }

            // attachments with no disposition are nested mime types - I don't think we want to save these
            if (contentHeader != null && contentHeader.ParsedValue == Keywords.TextPlain)
            {
                return new TextMailPart(headers, reader);
            }

            if (contentHeader != null)
            {
                if (contentHeader.ParsedValue == Keywords.MultipartAlternative || contentHeader.ParsedValue == Keywords.MultipartMixed || contentHeader.ParsedValue == Keywords.MultipartRelated)
                {
                    return new MultipartMailPart(headers, reader);
                }
            }

            var mailPart = new MailPart();
            // Takes its lines from lines, not from what remains in reader.
            mailPart.SourceLines.AddRange(lines);
            return mailPart;
        }

        public readonly List<string> SourceLines = new();

        /// <summary>
        /// Header and parameter names used by parts, all compared ignoring case.
        /// </summary>
        protected class Keywords
        {
            public static readonly EmlKeyword ContentType = new("Content-Type");
            public static readonly EmlKeyword ContentTransferEncoding = new("Content-Transfer-Encoding");
            public static readonly EmlKeyword ContentDisposition = new("Content-Disposition");
            public static readonly EmlKeyword Charset = new("charset");
            public static readonly EmlKeyword Filename = new EmlKeyword("filename");

            public static readonly EmlKeyword Attachment = new("attachment");
            public static readonly EmlKeyword Inline = new("inline");

            public static readonly EmlKeyword Name = new("name");

            public static readonly EmlKeyword TextPlain = new EmlKeyword("text/plain");

            public static readonly EmlKeyword MultipartMixed = new("multipart/mixed");
            public static readonly EmlKeyword MultipartRelated = new("multipart/related");
            public static readonly EmlKeyword MultipartAlternative = new("multipart/alternative");

            public static readonly EmlKeyword Base64 = new("base64");
            public static readonly EmlKeyword QuotedPrintable = new("quoted-printable");
        }
    }

    /// <summary>
    /// Attachment part holding the lines after its own headers, decoded into Data according to
    /// Content-Transfer-Encoding, with a filename resolved in several fallback steps.
    /// </summary>
    internal sealed class Attachment : MailPart, IGenericAttachment
    {
        public override bool IsAttachment { get => true; }

        internal Attachment(EmailHeader disposition, List<EmailHeader> headers, LineReader lines)
        {
            this.headers = headers;
            // ReadAll takes the lines left after the part's header block.
            this.SourceLines.AddRange(lines.ReadAll());

            // First choice is the filename property of Content-Disposition; a duplicate filename
            // property makes SingleOrDefault throw.
            this.Filename = disposition.ParsedProperties.Where(prop => prop.First == Keywords.Filename).Select(prop => prop.Second).SingleOrDefault();


            EmailHeader contentHeader = headers.Where(header => header.Name == Keywords.ContentType).SingleOrDefault();
            if (contentHeader != null)
            {
                var props = contentHeader.ParsedProperties;
                this.ContentType = contentHeader.ParsedValue;
                if (String.IsNullOrEmpty(this.Filename))
                    this.Filename = props.Where(p => p.First == Keywords.Name).Select(p => p.Second).FirstOrDefault() ?? "";

                // An embedded message without a name is named after its own Subject plus ".eml",
                // so "Report" gives "Report.eml" and no subject gives "UNTITLED.eml". ParsedValue
                // is used, so the subject is cut at its first ';' and is not decoded.
                if (String.IsNullOrEmpty(this.Filename) && contentHeader.ParsedValue.Equals("message/rfc822", StringComparison.InvariantCultureIgnoreCase))
                {
                    var attachmentHeaders = EmlHeaderParser.ParseHeaders(new LineReader(this.SourceLines));
                    this.Filename = attachmentHeaders.Where(p => p.Name == "Subject").Select(p => p.ParsedValue).FirstOrDefault() ?? "";
                    if (string.IsNullOrEmpty(this.Filename))
                        this.Filename = "UNTITLED";
                    this.Filename += ".eml";
                }


                // A missing encoding joins the lines with CRLF and stores their ASCII bytes.
                // Base64 and quoted-printable are decoded, with quoted-printable text stored as
                // UTF-8 bytes. Any other value, such as 7bit, leaves Data as an empty array.
                string enc = headers.Where(h => h.Name == Keywords.ContentTransferEncoding).Select(p => p.ParsedValue).SingleOrDefault();

                if (enc == null)
                    this.Data = System.Text.Encoding.ASCII.GetBytes(String.Join("\r\n", this.SourceLines));
                else if (enc == Keywords.Base64)
                    this.Data = new Base64Decoder().Decode(this.SourceLines);
                else if (enc == Keywords.QuotedPrintable)
                {
                    string str = new QuotedPrintableDecoder().Decode(this.SourceLines);
                    this.Data = System.Text.Encoding.UTF8.GetBytes(str);
                }
                else
                    this.Data = new byte[0];
            }

            // Last fallback, which also covers a part that has no Content-Type header.
            if (String.IsNullOrEmpty(this.Filename))
                this.Filename = "UNTITLED";
        }

        public byte[] Data { get; private set; }
        public string Filename { get; private set; }
        public string ContentType { get; private set; }

        public void Save(string filepath)
        {
            byte[] data = this.Data;
            // Data stays null when the part has no Content-Type header, and then no file is
            // written.
            if (data != null)
                System.IO.File.WriteAllBytes(filepath, data);
        }

        private List<EmailHeader> headers;
    }
}
