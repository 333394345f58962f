using System;
using System.Collections.Generic;
using System.Linq;
using LicenseManager;
using WLConfigUtility;

namespace WebLinkCommon
{
    /// <summary>
    /// The product licence, read once through the licence manager and kept until ClearLicense.
    /// A licence that cannot be read throws LicenseException with the licence manager's error code.
    /// </summary>
    public static class License
    {
        private const string PRODUCT_NAME = "WebLink";

        private static readonly object s_lock = new object();
        private static LicenseInfo s_licenseInfo = null;

        public static LicenseInfo LicenseInfo
        {
            get
            {
                lock (s_lock)
                {
                    if (s_licenseInfo == null)
                    {
                        s_licenseInfo = ReadLicense();
                    }
                    return s_licenseInfo;
                }
            }
        }

        /// <summary>
        /// Drops the licence read before, so the next LicenseInfo reads it again.
        /// </summary>
        public static void ClearLicense()
        {
            lock (s_lock)
            {
                s_licenseInfo = null;
            }
        }

        private static LicenseInfo ReadLicense()
        {
            LicenseData data;
            try
            {
                data = LicenseReader.Read(PRODUCT_NAME);
            }
            catch (LicenseManagerException ex)
            {
                Logger.WriteLogEntry("The licence could not be read (error " + ex.ErrorCode + "): " + ex.Message, WLLogLevel.Critical);
                throw new LicenseException(ex.ErrorCode, ex.Message, ex);
            }
            return new LicenseInfo(data);
        }
    }

    /// <summary>
    /// The terms of the product licence.
    /// </summary>
    public class LicenseInfo
    {
        internal LicenseInfo(LicenseData data)
        {
            Version = data.Version;
            RegisteredCompany = data.RegisteredCompany;
            ProductId = data.ProductId;
            IsDemo = data.IsDemo;
            IsCloud = data.IsCloud;
            AllowedRepositoryCount = data.AllowedRepositoryCount;
            SecurityLimit = data.SecurityLimit;
            ExpirationDate = data.ExpirationDate;
            AllowedServerSerials = (data.AllowedServerSerials ?? new string[0]).ToList();
            LicensedLanguages = (data.LicensedLanguages ?? new string[0]).ToList();
            LFDSRealm = data.LFDSRealm;
            TokenSigningKey = data.TokenSigningKey;
        }

        public string Version { get; private set; }
        public string RegisteredCompany { get; private set; }
        public int ProductId { get; private set; }
        public bool IsDemo { get; private set; }
        public bool IsCloud { get; private set; }
        public int AllowedRepositoryCount { get; private set; }
        public int SecurityLimit { get; private set; }
        public DateTime? ExpirationDate { get; private set; }
        public List<string> AllowedServerSerials { get; private set; }
        public List<string> LicensedLanguages { get; private set; }
        public string LFDSRealm { get; private set; }
        public byte[] TokenSigningKey { get; private set; }
    }

    /// <summary>
    /// The licence could not be read or is not valid; ErrorCode is the licence manager's code.
    /// </summary>
    public class LicenseException : Exception
    {
        public int ErrorCode { get; private set; }

        public LicenseException(int errorCode, string message, Exception inner)
            : base(message, inner)
        {
            ErrorCode = errorCode;
        }
    }
}
