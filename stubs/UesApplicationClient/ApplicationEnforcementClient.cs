// Stand-in for the usage-reporting client's ApplicationEnforcementClient: a self-hosted site has no account plan, so every feature is allowed.
using System;

namespace UesApplicationClient
{
    /// <summary>
    /// Tells whether an account's plan allows a feature. A self-hosted site is limited by its
    /// licence only, not by a hosted account plan, so the answer is always yes.
    /// </summary>
    public class ApplicationEnforcementClient
    {
        public ApplicationEnforcementClient(EventHandler<UesDataType.LogEventArgs> onLogDebug, EventHandler<UesDataType.LogEventArgs> onLogCritical)
        {
        }

        public bool IsFeatureAllowed(string accountId, string featureName)
        {
            return true;
        }
    }
}
