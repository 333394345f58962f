// Stand-in for the identity-service client's LFIdentityService: no identity service is configured, so no token is issued.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Security.Claims;
using Obnevio.SecurityTokenService;

namespace Obnevio.IdentityModel
{
    /// <summary>
    /// Client of an identity service that issues security tokens for a signed-in claims identity.
    /// </summary>
    public class LFIdentityService
    {
        /// <summary>
        /// Whether the alternative (licence manager) service is asked instead of the default one.
        /// </summary>
        public bool UseAltService { get; set; }

        private readonly List<RSA> m_trustedSigningKeys = new List<RSA>();

        /// <summary>
        /// Adds a key whose signature on a token this site trusts.
        /// </summary>
        public void AddTrustedSigningKey(RSA key)
        {
            lock (m_trustedSigningKeys)
            {
                m_trustedSigningKeys.Add(key);
            }
        }

        /// <summary>
        /// Returns the security token XML for the identity, renewed when renew is set. No identity
        /// service is configured for this site, so the request is always refused.
        /// </summary>
        public virtual string GetSecurityTokenString(ClaimsIdentity identity, bool renew)
        {
            if (identity == null)
            {
                throw new ArgumentNullException("identity");
            }
            throw new AccessDeniedException("No identity service is configured to issue a token for " + identity.Name);
        }
    }
}
