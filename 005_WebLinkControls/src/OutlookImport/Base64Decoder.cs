/*
 * Decodes base64 text that arrives split over lines into one byte array. Each time the joined text
 * reaches whole four-character groups, those groups are converted, and the rest carries into the
 * next line.
 */
namespace WebLinkControls.OutlookImport
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;

    public class Base64Decoder
    {
        public byte[] Decode(IEnumerable<string> inputLines)
        {
            var concatenated = string.Empty;

            var outStream = new MemoryStream();
            foreach (var line in inputLines)
            {
                concatenated += line;

                if (concatenated.Length >= 4)
                {
                    // Base 64 encoded data is grouped in sets of 4 characters.
                    int charsToGroup = (concatenated.Length / 4) * 4;
                    string inputToConvert = concatenated.Length == charsToGroup ? concatenated : concatenated.Substring(0, charsToGroup);

                    var buffer = Convert.FromBase64String(inputToConvert);
                    outStream.Write(buffer, 0, buffer.Length);
                    // Keeping the leftover lets a group split across two lines decode as one; with
                    // 10 accumulated characters, 8 are converted now and 2 are carried.
                    concatenated = concatenated.Substring(inputToConvert.Length);
                }
            }

            // A leftover that is not a whole group reaches Convert.FromBase64String here, which
            // then throws FormatException.
            if (concatenated.Length > 0)
            {
                var buffer = Convert.FromBase64String(concatenated);
                outStream.Write(buffer, 0, buffer.Length);
            }

            return outStream.ToArray();
        }
    }
}
