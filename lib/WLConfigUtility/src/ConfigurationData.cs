using System;
using System.IO;

namespace WLConfigUtility
{
    /// <summary>
    /// The stored configuration of the install folder (WebLinkConfig.xml) and, in cloud mode, of
    /// each account (Accounts/&lt;account&gt;/WebLinkConfig.xml under the install folder).
    /// </summary>
    public class ConfigurationData : WLConfig
    {
        public const string CONFIG_FILE_NAME = "WebLinkConfig.xml";

        private static readonly object s_lock = new object();
        private static LocalConfiguration s_local;

        /// <summary>Set by the site at start: the configuration may write per-user registry keys.</summary>
        public static bool EnableHKCURegistryKeyWrite { get; set; }

        public ConfigurationData(string filePath)
            : base(filePath)
        {
        }

        /// <summary>The configuration of the install folder, read once and kept.</summary>
        public static LocalConfiguration LocalConfiguration
        {
            get
            {
                lock (s_lock)
                {
                    if (s_local == null)
                    {
                        s_local = new LocalConfiguration(Path.Combine(InstallDir.Path, CONFIG_FILE_NAME));
                    }
                    return s_local;
                }
            }
        }

        public static ConfigurationData Instance
        {
            get { return LocalConfiguration; }
        }

        internal static string GetAccountConfigurationPath(string accountId)
        {
            return Path.Combine(Path.Combine(Path.Combine(InstallDir.Path, "Accounts"), accountId), CONFIG_FILE_NAME);
        }
    }

    /// <summary>The configuration kept in the install folder.</summary>
    public class LocalConfiguration : ConfigurationData
    {
        public LocalConfiguration(string filePath)
            : base(filePath)
        {
        }
    }
}
