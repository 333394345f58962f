/*
 * Opens an email file as an IEmail, choosing the reader by file extension, and formats its sender
 * and recipients as text. OpenEmail sends ".msg" files to Message and ".eml" files to EmlParser,
 * ignoring case, and throws NotAnEmailException for anything else. GetDistributionList sorts
 * recipients into To, CC and BCC lists. It then writes localized labels, each followed by a line
 * of comma-joined "name [address]" entries.
 */
using System;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using Obnevio.RepositoryAccess;
using OutlookStorage;
using WebLinkCommon;
using WebLinkControls.OutlookImport;
using WLConfigUtility;

namespace WebLinkControls
{
    public static class Email
    {
        public static IEmail OpenEmail(string msgPath, UserSettings settings)
        {
            // Path.GetExtension includes the dot, for example ".Eml" for "mail.Eml", which then
            // matches the case-insensitive comparison below.
            var ext = Path.GetExtension(msgPath);
            return OpenEmail(msgPath, ext, settings);
        }
        /// <exception cref="NotAnEmailException">Thrown if header data not found</exception>
        public static IEmail OpenEmail(string msgPath, string originalExt, UserSettings settings)
        {
            if(string.Equals(originalExt, ".msg", StringComparison.InvariantCultureIgnoreCase))
            {
                return new Message(msgPath, new OutlookWebServiceSettings(settings));
            }
            if(string.Equals(originalExt, ".eml", StringComparison.InvariantCultureIgnoreCase))
            {
                var parser = new EmlParser();
                return parser.Parse(msgPath);
            }
            // A path with no extension reaches this point with "", giving the message "unknown
            // email extension: ".
            var msg = "unknown email extension: " + originalExt;
            throw new NotAnEmailException(msg);
        }
    }
    public class NotAnEmailException : ArgumentException
    {
        public NotAnEmailException(string msg)
            : base(msg)
        {}
    }
    public static class DistributionList
    {
        /// <summary>
        /// Brackets appear only when an address is present: ("Name", "a@b") gives "Name [a@b]",
        /// ("", "a@b") gives " [a@b]", and ("Name", null) gives "Name".
        /// </summary>
        private static string formatDisplayEntry(string displayName, string emailAddress)
        {
            if(string.IsNullOrEmpty(displayName))
            {
                displayName = string.Empty;
            }
            if(string.IsNullOrEmpty(emailAddress))
            {
                emailAddress = string.Empty;
            }
            return string.Format("{0}{1}{2}{3}",
                                 displayName,
                                 string.IsNullOrEmpty(emailAddress) ? "" : " [",
                                 emailAddress,
                                 string.IsNullOrEmpty(emailAddress) ? "" : "]");
        }
        public static string GetDistributionList(IEmail email)
        {
            var result = new System.Text.StringBuilder();

            var toAddresses = new System.Collections.Generic.List<string>();
            var ccAddresses = new System.Collections.Generic.List<string>();
            var bccAddresses = new System.Collections.Generic.List<string>();

            foreach(var recipient in email.Recipients)
            {
                System.Collections.Generic.List<string> addList = null;
                switch(recipient.Type)
                {
                    case RecipientType.To:
                        addList = toAddresses;
                        break;
                    case RecipientType.CC:
                        addList = ccAddresses;
                        break;
                    // Recipients of type Unknown are listed under the BCC heading.
                    case RecipientType.Unknown:
                        addList = bccAddresses;
                        break;
                }
                addList.Add(formatDisplayEntry(recipient.DisplayName, recipient.Email));
            }

            var strings = new Internationalizer();
            strings.LoadStrings();

            // The output is eight lines: From, To, CC and BCC labels, each followed by its entries
            // joined with a comma and no space; an empty group gives an empty line.
            result.AppendLine(strings.GetString("STR_FROM"));
            result.AppendLine(formatDisplayEntry(email.From, email.FromEmail));
            result.AppendLine(strings.GetString("STR_TO"));
            result.AppendLine(string.Join(",", toAddresses.ToArray()));
            result.AppendLine(strings.GetString("CC_PROMPT"));
            result.AppendLine(string.Join(",", ccAddresses.ToArray()));
            result.AppendLine(strings.GetString("BCC_PROMPT"));
            result.AppendLine(string.Join(",", bccAddresses.ToArray()));

            return result.ToString();
        }
    }
}
