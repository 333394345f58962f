namespace WebLinkControls
{
    using System;

    /// <summary>
    /// This exception is thrown when a repository is not found.
    /// </summary>
    public class RepositoryNotFoundException : Exception
    {
        /// <summary>
        /// Constructor accepts error message and inner exception.
        /// </summary>
        /// <param name="message">Error message.</param>
        /// <param name="innerException">Inner exception.</param>
        public RepositoryNotFoundException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
