/*
 * Decodes quoted-printable lines into text. An '=' followed by two characters is read as one hex
 * byte. An '=' with fewer than two characters after it is a soft break that joins the line to the
 * next, and every other line end becomes CRLF. One overload turns each byte into the char of the
 * same code; the other gathers consecutive bytes and decodes them through a given Encoding, so
 * multi-byte characters come out whole.
 */
namespace WebLinkControls.OutlookImport
{
    using System.Collections.Generic;
    using System.Text;

    public class QuotedPrintableDecoder
    {
        public string Decode(IEnumerable<string> inputLines)
        {
            var builder = new StringBuilder();

            foreach (var line in inputLines)
            {
                bool softBreak = false;
                builder.Append(this.DecodeLine(line, ref softBreak));
                // A CRLF follows the last line too, so the result ends in CRLF unless the input
                // ended on a soft break.
                if (!softBreak)
                {
                    builder.Append("\r\n");
                }
            }

            return builder.ToString();
        }

        public string Decode(IEnumerable<string> inputLines, Encoding encoding)
        {
            var builder = new StringBuilder();

            // Holds encoded bytes not yet decoded, passed by ref so they carry over a soft break:
            // '=C3=' then '=A9' on the next line are decoded together as one two-byte UTF-8
            // character.
            List<byte> buffer = null;

            foreach (var line in inputLines)
            {
                bool softBreak = false;
                builder.Append(this.DecodeLine(line, encoding, ref softBreak, ref buffer));
                if (!softBreak)
                {
                    if (buffer != null)
                    {
                        builder.Append(encoding.GetString(buffer.ToArray()));
                        buffer = null;
                    }

                    builder.Append("\r\n");
                }
            }

            // Flushes bytes still pending when the input ends on a soft break.
            if (buffer != null)
            {
                builder.Append(encoding.GetString(buffer.ToArray()));
            }

            return builder.ToString();
        }

        private string DecodeLine(string line, ref bool softBreak)
        {
            var builder = new StringBuilder();

            int index = 0;
            while (index < line.Length)
            {
                if (line[index] == '=')
                {
                    // '=E9' becomes the char with code 0xE9; a trailing '=' or '=A' sets softBreak
                    // and skips only the '=', so any following character is copied as is.
                    if (index + 2 < line.Length)
                    {
                        builder.Append((char)int.Parse(line.Substring(index + 1, 2), System.Globalization.NumberStyles.HexNumber));
                        index += 3;
                    }
                    else
                    {
                        softBreak = true;
                        index++;
                    }
                }
                else
                {
                    builder.Append(line[index]);
                    index++;
                }
            }

            return builder.ToString();
        }

        private string DecodeLine(string line, Encoding encoding, ref bool softBreak, ref List<byte> buffer)
        {
            var builder = new StringBuilder();

            int index = 0;
            while (index < line.Length)
            {
                if (line[index] == '=')
                {
                    if (index + 2 < line.Length)
                    {
                        if (buffer == null)
                        {
                            buffer = new List<byte>();
                        }

                        // int.Parse throws FormatException when the two characters are not hex,
                        // such as '=ZZ'.
                        int b = int.Parse(line.Substring(index + 1, 2), System.Globalization.NumberStyles.HexNumber);
                        buffer.Add((byte)b);

                        index += 3;
                    }
                    else
                    {
                        index++;
                        softBreak = true;
                    }
                }
                else
                {
                    // A literal character ends a run of encoded bytes, so the pending bytes are
                    // decoded before it to keep the output in order.
                    if (buffer != null)
                    {
                        builder.Append(new string(encoding.GetChars(buffer.ToArray())));
                        buffer = null;
                    }

                    builder.Append(line[index]);
                    index++;
                }
            }

            return builder.ToString();
        }
    }
}
