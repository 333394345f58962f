// Stand-in for the security-token service client's AccessDeniedException: raised when a sign-in is refused.
using System;

namespace Obnevio.SecurityTokenService
{
    /// <summary>
    /// A sign-in or token request was refused.
    /// </summary>
    [Serializable]
    public class AccessDeniedException : Exception
    {
        public AccessDeniedException(string message)
            : base(message)
        {
        }
    }
}
