using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Text;
using System.Linq;

using Obnevio.RepositoryAccess;
using Obnevio.WebAccess.WebStorage;
using WLConfigUtility;

namespace WebLinkControls
{
    internal class StringUtil
    {
        /// <summary>
        /// Counter is shared across a batch so that non-ASCII names get distinct numbered names.
        /// </summary>
        public static string GetSanitizedZipName(string inVal, ref int counter)
        {
            if (string.IsNullOrEmpty(inVal)) return string.Empty;
            string ret = inVal;
            // If the name cannot be parsed as a path, the full input is cleaned instead.
            try { ret = Path.GetFileName(inVal); }
            catch (Exception Ex) { Logger.WriteLogEntry(Ex, WLLogLevel.ERROR); }
            // removes illegal windows characters like / \ : * ?
            //fsd 3.17.2 removes only illegal characters Path.GetInvalidFileNameChars()
            ret = RemoveIllegalFileNameChar(ret);

            // An accent does not show in the download folder zip, so this first coverts accent
            // characters to non accent.
            ret = ret.Normalize(NormalizationForm.FormD);
            // Decomposing and then removing combining marks turns é into e.
            ret = Regex.Replace(ret, @"[\u0300-\u036F]", "");
            // if significant characters are no longer with in ASCII range [ \u0000-\u007F ], rename document name as number.
            // Japanese, Chinese and other CJK or special characters would not download, show in the
            // zip file or open.
            if (Regex.IsMatch(ret, @"[^\u0000-\u007F]"))
            {
                counter += 1;
                // With counter at 6 and input "報告.pdf" the name becomes "00007.pdf".
                ret = string.Format("{0:00000}{1}", counter, Path.GetExtension(ret));
            }

            return ret;
        }

        /// <summary>
        /// Replaces each character that Windows forbids in file names with an underscore.
        /// </summary>
        public static string RemoveIllegalFileNameChar(string input)
        {
            var invalidPathCharacters = new StringBuilder();
            foreach (var character in Path.GetInvalidFileNameChars())
            {
               invalidPathCharacters.Append(Regex.Escape(character.ToString()) + "|");
            }

            // remove last separator
            invalidPathCharacters.Remove(invalidPathCharacters.Length - 1, 1);
            return Regex.Replace(input, invalidPathCharacters.ToString(), "_");
        }

		public static string ChangeExtension(string filename, string extension)
		{
			if (string.IsNullOrEmpty(extension) == false)
			{
				extension = extension.Replace(".", "");
				// Comparison ignores case, so "A.PDF" with "pdf" gives "A.pdf" rather than
				// "A.PDF.pdf".
				if (filename.ToLower().EndsWith("." + extension.ToLower()))
					filename = filename.Substring(0, (filename.Length - (extension.Length + 1)));
				return filename + "." + extension;
			}

			return filename;
		}

        /// <summary>
        /// Accepts integers and also yes/true as 1 and no/false as 0, ignoring case; anything else
        /// yields defVal.
        /// </summary>
        public static int GetIntValue(string value, int defVal)
        {
            if (string.IsNullOrEmpty(value))
                return defVal;

            int convertedVal;
            if (Int32.TryParse(value, out convertedVal))
                return convertedVal;

            value = value.ToLower();

            if (value == "yes" || value == "true")
                return 1;
            else if (value == "no" || value == "false")
                return 0;

            return defVal;
        }
    }
}
