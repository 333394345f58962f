using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using System.Web.Configuration;

namespace WLConfigUtility
{
    /// <summary>
    /// Entry point to the configuration: the configuration of an account (the local one unless in
    /// cloud mode), the name of the current virtual directory, and the application-wide settings.
    /// </summary>
    public abstract class WLConfigHelper : IConfigurationData
    {
        public const string ADMIN_GROUP_NAME = "WebLink Administrators";
        public const string DefaultVirtualDirectoryName = "WebLink";
        public const string ProductName = "WebLink";

        private static readonly object s_lock = new object();
        private static readonly Dictionary<string, ConfigurationData> s_accountConfigurations =
            new Dictionary<string, ConfigurationData>(StringComparer.OrdinalIgnoreCase);

        /// <summary>appSettings CloudMode: configurations per account.</summary>
        public static bool CloudMode
        {
            get { return GetBooleanValue(ConfigurationManager.AppSettings["CloudMode"], false); }
        }

        /// <summary>Custom files are kept per account in cloud mode.</summary>
        public static bool UseWebStorage
        {
            get { return CloudMode; }
        }

        public static string WalkMeUrl
        {
            get { return ConfigurationManager.AppSettings["WalkMeUrl"] ?? string.Empty; }
        }

        public static string SegmentAPIKey
        {
            get { return ConfigurationManager.AppSettings["SegmentAPIKey"] ?? string.Empty; }
        }

        public static bool EnableActivityTracking
        {
            get { return GetBooleanValue(ConfigurationManager.AppSettings["EnableActivityTracking"], false); }
        }

        /// <summary>The session timeout of the application in minutes (system.web/sessionState).</summary>
        public static int TimeoutDuration
        {
            get
            {
                try
                {
                    SessionStateSection section = WebConfigurationManager.GetSection("system.web/sessionState") as SessionStateSection;
                    if (section != null)
                    {
                        return (int)section.Timeout.TotalMinutes;
                    }
                }
                catch (Exception ex)
                {
                    Logger.WriteLogEntry(ex, WLLogLevel.Debug);
                }
                return 20;
            }
        }

        public static bool GetBooleanValue(string value, bool defaultValue)
        {
            bool result;
            if (!string.IsNullOrEmpty(value) && bool.TryParse(value.Trim(), out result))
            {
                return result;
            }
            return defaultValue;
        }

        /// <summary>The configuration of the install folder.</summary>
        public static WLConfig GetLocalConfiguration()
        {
            return ConfigurationData.LocalConfiguration;
        }

        /// <summary>
        /// The configuration of an account: in cloud mode the account's own file, else the local
        /// configuration.
        /// </summary>
        public static WLConfig GetConfiguration(string accountId)
        {
            if (!CloudMode || string.IsNullOrEmpty(accountId))
            {
                return GetLocalConfiguration();
            }
            lock (s_lock)
            {
                ConfigurationData config;
                if (!s_accountConfigurations.TryGetValue(accountId, out config))
                {
                    config = new ConfigurationData(ConfigurationData.GetAccountConfigurationPath(accountId));
                    s_accountConfigurations[accountId] = config;
                }
                return config;
            }
        }

        /// <summary>The virtual directory of the current request: its application path without slashes.</summary>
        public static string GetVirtualDirectoryName()
        {
            HttpContext context = HttpContext.Current;
            string appPath = null;
            try
            {
                appPath = context != null ? context.Request.ApplicationPath : HttpRuntime.AppDomainAppVirtualPath;
            }
            catch (HttpException)
            {
                appPath = HttpRuntime.AppDomainAppVirtualPath;
            }
            if (string.IsNullOrEmpty(appPath))
            {
                return DefaultVirtualDirectoryName;
            }
            string name = appPath.Trim('/');
            return name.Length == 0 ? DefaultVirtualDirectoryName : name;
        }
    }
}
