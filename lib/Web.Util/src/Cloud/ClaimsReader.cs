using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;

namespace Web.Util.Cloud
{
    /// <summary>
    /// Reads what a signed-in cloud user may use from the claims of the sign-in token.
    /// </summary>
    public class ClaimsReader
    {
        /// <summary>
        /// The claim that lists the user's roles; each value names a repository and the rights
        /// the user has on it, as "repository:right[,right...]".
        /// </summary>
        public const string RolesClaimType = "http://obnevio.com/identity/claims/catalyst/roles";

        /// <summary>
        /// The right to open a session on a repository.
        /// </summary>
        public const string CreateSessionRight = "CreateSession";

        private readonly ClaimsIdentity m_identity;

        public ClaimsReader(ClaimsIdentity identity)
        {
            m_identity = identity;
        }

        /// <summary>
        /// The repositories on which the user may open a session, each named once.
        /// </summary>
        public IEnumerable<string> GetRepositories()
        {
            List<string> repositories = new List<string>();
            if (m_identity == null)
            {
                return repositories;
            }
            foreach (Claim claim in m_identity.Claims.Where(c => c.Type == RolesClaimType))
            {
                string value = claim.Value ?? "";
                int separator = value.LastIndexOf(':');
                if (separator <= 0)
                {
                    continue;
                }
                string repository = value.Substring(0, separator).Trim();
                IEnumerable<string> rights = value.Substring(separator + 1).Split(',').Select(r => r.Trim());
                if (rights.Contains(CreateSessionRight, StringComparer.OrdinalIgnoreCase) && !repositories.Contains(repository))
                {
                    repositories.Add(repository);
                }
            }
            return repositories;
        }
    }
}
