// Stand-in for the usage-reporting client's UsageClient: a self-hosted site reports no usage, so a record only goes to the debug log.
using System;

namespace UesApplicationClient
{
    /// <summary>
    /// Records feature usage of an account. Nothing is sent: each record is only told to the
    /// debug log handler.
    /// </summary>
    public class UsageClient
    {
        private readonly EventHandler<UesDataType.LogEventArgs> m_onLogDebug;
        private readonly EventHandler<UesDataType.LogEventArgs> m_onLogCritical;
        private int m_messageSendSeconds = 60;

        public UsageClient(EventHandler<UesDataType.LogEventArgs> onLogDebug, EventHandler<UesDataType.LogEventArgs> onLogCritical)
        {
            m_onLogDebug = onLogDebug;
            m_onLogCritical = onLogCritical;
        }

        /// <summary>
        /// Sets how often queued records would be sent.
        /// </summary>
        public void SetMessageSendSeconds(int seconds)
        {
            if (seconds <= 0)
            {
                m_onLogCritical?.Invoke(this, new UesDataType.LogEventArgs("Usage send interval must be positive: " + seconds, null));
                return;
            }
            m_messageSendSeconds = seconds;
        }

        public void RecordUsage(string accountId, string featureName, DateTime reportTime, int count, bool overwrite)
        {
            m_onLogDebug?.Invoke(this, new UesDataType.LogEventArgs(
                string.Format("Usage not reported (self-hosted): account '{0}', feature '{1}', {2:o}, count {3}{4}",
                    accountId, featureName, reportTime, count, overwrite ? ", overwrite" : ""), null));
        }
    }
}
