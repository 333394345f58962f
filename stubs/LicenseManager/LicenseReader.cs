// Stand-in for the licence manager: no licence can be read through it, every request is refused with an error code.
using System;

namespace LicenseManager
{
    /// <summary>
    /// The licence manager's refusal: the product's licence could not be read or is not valid.
    /// </summary>
    public class LicenseManagerException : Exception
    {
        /// <summary>
        /// Licence manager error code: the licence service of this machine is not available.
        /// </summary>
        public const int LicenseServiceUnavailable = 1001;

        public int ErrorCode { get; private set; }

        public LicenseManagerException(int errorCode, string message)
            : base(message)
        {
            ErrorCode = errorCode;
        }
    }

    /// <summary>
    /// Reads the licence of a product. This stand-in has no licence service behind it, so every
    /// read is refused; no key, file, setting or date passes it.
    /// </summary>
    public static class LicenseReader
    {
        /// <summary>
        /// Reads the licence of the product; always throws LicenseManagerException.
        /// </summary>
        /// <param name="productName">Name of the product whose licence is read</param>
        public static LicenseData Read(string productName)
        {
            throw new LicenseManagerException(LicenseManagerException.LicenseServiceUnavailable,
                "The licence of " + productName + " could not be read: no licence service is available on this machine.");
        }
    }

    /// <summary>
    /// The licence terms a licence manager hands back. This stand-in never makes one.
    /// </summary>
    public sealed class LicenseData
    {
        private LicenseData()
        {
        }

        public string Version { get; private set; }
        public string RegisteredCompany { get; private set; }
        public int ProductId { get; private set; }
        public bool IsDemo { get; private set; }
        public bool IsCloud { get; private set; }
        public int AllowedRepositoryCount { get; private set; }
        public int SecurityLimit { get; private set; }
        public DateTime? ExpirationDate { get; private set; }
        public string[] AllowedServerSerials { get; private set; }
        public string[] LicensedLanguages { get; private set; }
        public string LFDSRealm { get; private set; }
        public byte[] TokenSigningKey { get; private set; }
    }
}
