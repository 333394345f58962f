// Stand-in for the identity-service client's Ticket: holds the security token XML a session logs in with.
using System;

namespace Obnevio.IdentityModel
{
    /// <summary>
    /// A sign-in ticket made from a security token's XML.
    /// </summary>
    public class Ticket
    {
        public Ticket(string tokenXml)
        {
            if (string.IsNullOrEmpty(tokenXml))
            {
                throw new ArgumentException("The ticket needs a security token.", "tokenXml");
            }
            TokenXml = tokenXml;
        }

        /// <summary>
        /// The security token XML the ticket was made from.
        /// </summary>
        public string TokenXml { get; private set; }
    }
}
