using Obnevio.RepositoryAccess;
using System.Collections.Concurrent;
using System.Security.Principal;

namespace WebLinkCommon
{
    /// <summary>
    /// Utility class to look up the account name for an identity reference in a concurrent cache.
    /// </summary>
    public class AccountNameCache
    {
        /// <summary>
        /// Repository error code returned when the account could not be found
        /// </summary>
        private const int AccountNotFoundErrorCode = 9048;

        /// <summary>
        /// Repository error code returned when the security identifier could not be found
        /// </summary>
        private const int SecurityIdentifierNotFoundErrorCode = 9012;

        /// <summary>
        /// Static member variable to represent an expiring cache
        /// </summary>
        private static CachedValue<ConcurrentDictionary<SecurityIdentifier, string>> m_cache = new CachedValue<ConcurrentDictionary<SecurityIdentifier, string>>(600000);

        /// <summary>
        /// Lookup the account name for a given identity reference.
        /// 
        /// The first time an account name is looked up, it will do a RepositoryAccess lookup to find the account name. After
        /// the account name is found, it will add it to the cache mapping the security identifier to the account name. 
        /// 
        /// All subsequence queries will simply return the account name from the cache, rather than doing a RepositoryAccess query, 
        /// so long as it is within the cached expiration time.
        /// </summary>
        /// <param name="ident"></param>
        /// <param name="session"></param>
        /// <returns></returns>
        public static string Lookup(IdentityReference ident, Session session)
        {
            // A null identity yields an empty name rather than an exception, so callers can show
            // it directly.
            if (ident == null)
            {
                return "";
            }

            // invokes the SecurityIdentifier Lookup method to resolve the AccountName, if it is not in the cache
            return Lookup((SecurityIdentifier)ident.Translate(typeof(SecurityIdentifier)), session);
        }

        /// <summary>
        /// Lookup the account name for a given security identifier.
        /// 
        /// The first time an account name is looked up, it will do a RepositoryAccess lookup to find the account name. After
        /// the account name is found, it will add it to the cache mapping the security identifier to the account name. 
        /// 
        /// All subsequence queries will simply return the account name from the cache, rather than doing a RepositoryAccess query, 
        /// so long as it is within the cached expiration time.
        /// </summary>
        /// <param name="sid"></param>
        /// <param name="session"></param>
        /// <returns></returns>
        public static string Lookup(SecurityIdentifier sid, Session session)
        {
            if (sid == null)
            {
                return "";
            }

            // The whole dictionary expires together: once the cache timer fires the value reads
            // null and a fresh dictionary is created, which restarts the 600000 ms (ten minute)
            // window.
            ConcurrentDictionary<SecurityIdentifier, string> cache = m_cache.Value;
            if (cache == null)
                m_cache.Value = cache = new ConcurrentDictionary<SecurityIdentifier, string>();

            // GetOrAdd may run the factory more than once under contention, so SidToAccountName
            // can hit the repository twice for the same identifier; only one result is kept.
            return cache.GetOrAdd(sid, (val) => SidToAccountName(sid, session));
        }

        /// <summary>
        /// Attempt to lookup the account name for a given security identifier using RepositoryAccess.
        /// </summary>
        /// <param name="sid"></param>
        /// <param name="session"></param>
        /// <returns></returns>
        private static string SidToAccountName(SecurityIdentifier sid, Session session)
        {
            try
            {
                // Results from this call are cached, including the empty and raw-SID fallbacks
                // below, until the dictionary expires.
                return new AccountReference(sid, session).AccountName;
            }
            catch (ObnevioRepositoryException e)
            {
                // An account that no longer exists maps to an empty name instead of failing the
                // page.
                if (e.ErrorCode == AccountNotFoundErrorCode)
                {
                    return "";
                }
                else if (e.ErrorCode == SecurityIdentifierNotFoundErrorCode)
                {
                    // When the repository cannot resolve the identifier, the SID string itself is
                    // shown as the name.
                    return sid.ToString();
                }
                else
                    throw;
            }
        }

        /// <summary>
        /// Lookup the account name for a given account reference, caching it by the account's security identifier.
        /// </summary>
        /// <param name="account"></param>
        /// <param name="session"></param>
        /// <returns></returns>
        public static string Lookup(AccountReference account, Session session)
        {
            ConcurrentDictionary<SecurityIdentifier, string> cache = m_cache.Value;
            if (cache == null)
                m_cache.Value = cache = new ConcurrentDictionary<SecurityIdentifier, string>();

            // The name comes from the reference the caller already holds, so no repository query
            // is made here; an existing cached name for the same SID wins over it.
            return cache.GetOrAdd(account.ToSecurityIdentifier(), (val) => account.AccountName);
        }
    }
}
