using Obnevio.RepositoryAccess;

namespace WebLinkCommon
{
    /// <summary>
    /// Tests on the errors the repository reports.
    /// </summary>
    public static class LFError
    {
        /// <summary>
        /// True when the error means the repository session is no longer connected, so the
        /// caller has to sign in again.
        /// </summary>
        public static bool IsDisconnected(ObnevioRepositoryException ex)
        {
            return ex != null && ex.IsDisconnected();
        }
    }

    /// <summary>
    /// Repository error numbers for a refused password change.
    /// </summary>
    public enum Error
    {
        USER_NOT_AUTHORIZED_TO_PERFORM_ACTION = 9074,
        PASSWORD_TOO_SIMPLE = 9027,
        PASSWORD_PREVIOUSLY_USED = 9113,
        PASSWORD_CONTAINS_USERNAME = 9157,
        PASSWORD_TOO_SHORT = 9158
    }

    /// <summary>
    /// Error numbers after which a page sends the user back to the login page.
    /// </summary>
    public static class ErrorCodes
    {
        /// <summary>
        /// The repository session is gone (timed out or ended): the repository's "not connected" error.
        /// </summary>
        public const int SessionTimeout = 790;

        /// <summary>
        /// The credentials kept for the session could not be decrypted.
        /// </summary>
        public const int DataProtectionAPIError = 9801;
    }
}
