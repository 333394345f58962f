/*
 * Wraps a usage-recording client and a feature-enforcement client and routes their log events to
 * the application logger. The constructor subscribes LogDebug and LogCritical to static events,
 * and Init then hands those events to both clients. Init must therefore run before RecordUsage or
 * IsFeatureAllowed, which pass straight through to the clients created there.
 */
using System;
using System.Configuration;
using System.Web;
using UesApplicationClient;
using WLConfigUtility;

namespace WebLinkControls
{
    public class UesHelper
    {
        private UsageClient m_usageClient;
        private ApplicationEnforcementClient m_enforcementClient;
        private static string s_uesEndpoint;
        public static event EventHandler<UesDataType.LogEventArgs> OnLogDebug;
        public static event EventHandler<UesDataType.LogEventArgs> OnLogCritical;

        public UesHelper()
        {
            // The events are static, so these subscriptions belong to the type, and every new
            // instance adds another one.
            OnLogDebug += LogDebug;
            OnLogCritical += LogCritical;
        }

        public void Init()
        {
            m_usageClient = new UsageClient(OnLogDebug, OnLogCritical);
            m_enforcementClient = new ApplicationEnforcementClient(OnLogDebug, OnLogCritical);
           
            int messageSendSeconds;
            // SetMessageSendSeconds is called only when UesMessageSendSeconds is present and
            // parses as an integer.
            if (!string.IsNullOrEmpty(ConfigurationManager.AppSettings["UesMessageSendSeconds"]) && int.TryParse(ConfigurationManager.AppSettings["UesMessageSendSeconds"], out messageSendSeconds))
                m_usageClient.SetMessageSendSeconds(messageSendSeconds);
        }

        public void RecordUsage(string accountId, string featureName, DateTime reportTime, int count = 1, bool overwrite = false)
        {
            m_usageClient.RecordUsage(accountId, featureName, reportTime, count, overwrite);
        }

        public bool IsFeatureAllowed(string accountId, string featureName)
        {
            return m_enforcementClient.IsFeatureAllowed(accountId, featureName);
        }

        public static string UesEndpoint
        {
            get
            {
                // The endpoint is cached after the first non-empty read; while the setting is
                // missing or empty, it is read again on every access.
                if (string.IsNullOrEmpty(s_uesEndpoint))
                {
                    s_uesEndpoint = ConfigurationManager.AppSettings["UesEndpoint"];
                }
                return s_uesEndpoint;
            }
        }

        public static void LogDebug(object sender, UesDataType.LogEventArgs eventArgs)
        {
            // Exception and message are checked separately, so an event carrying both produces two
            // DEBUG entries.
            if (eventArgs.Exception != null)
            {
                Logger.WriteLogEntry(eventArgs.Exception, WLLogLevel.DEBUG);
            }

            if (!string.IsNullOrEmpty(eventArgs.Message))
            {
                Logger.WriteLogEntry(eventArgs.Message, WLLogLevel.DEBUG);
            }
        }

        public static void LogCritical(object sender, UesDataType.LogEventArgs eventArgs)
        {
            // Same handling as LogDebug, but both entries are written at CRITICAL level.
            if (eventArgs.Exception != null)
            {
                Logger.WriteLogEntry(eventArgs.Exception, WLLogLevel.CRITICAL);
            }

            if (!string.IsNullOrEmpty(eventArgs.Message))
            {
                Logger.WriteLogEntry(eventArgs.Message, WLLogLevel.CRITICAL);
            }
        }
    }
}
