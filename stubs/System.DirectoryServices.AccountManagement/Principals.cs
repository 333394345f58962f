// Plain stand-in for System.DirectoryServices.AccountManagement, which Mono lacks: there is no Windows account store, so no group is found.
using System.Security.Principal;

namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType
    {
        Machine = 0,
        Domain = 1,
        ApplicationDirectory = 2
    }

    public enum IdentityType
    {
        SamAccountName = 0,
        Name = 1,
        UserPrincipalName = 2,
        DistinguishedName = 3,
        Sid = 4,
        Guid = 5
    }

    /// <summary>
    /// The account store searched: the machine's or a domain's Windows accounts.
    /// </summary>
    public class PrincipalContext : IDisposable
    {
        public PrincipalContext(ContextType contextType)
        {
            ContextType = contextType;
        }

        public ContextType ContextType { get; private set; }

        public void Dispose()
        {
        }
    }

    public abstract class Principal : IDisposable
    {
        public SecurityIdentifier Sid { get; protected set; }
        public string SamAccountName { get; protected set; }

        public void Dispose()
        {
        }
    }

    public class GroupPrincipal : Principal
    {
        /// <summary>
        /// The group with that identity in the store, or null when there is none; a machine
        /// without Windows accounts has none.
        /// </summary>
        public static GroupPrincipal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue)
        {
            if (context == null)
            {
                throw new ArgumentNullException("context");
            }
            return null;
        }
    }
}
