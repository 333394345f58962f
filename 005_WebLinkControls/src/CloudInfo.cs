/*
 * Serializable property bags whose nesting mirrors the JSON that CloudInfrastructure deserializes
 * with JavaScriptSerializer, carrying one repository's LFS host, audit database and customer
 * details.
 */
using System;

namespace WebLinkControls
{
    [Serializable]
    public class CloudInfo
    {
        public AuditTrailInfo AuditTrail { get; set; }
        public string CustomerId { get; set; }
        /// <summary>
        /// GetRepositoryInfo reads Hostname from this, so the reply must include it.
        /// </summary>
        public LfsInfo Lfs { get; set; }
        public string Ready { get; set; }
        public string Disabled { get; set; }
        public string SharedSecret { get; set; }
    }

    [Serializable]
    public class LfsInfo
    {
        public string Hostname { get; set; }
    }

    [Serializable]
    public class DatabaseInfo
    {
        public string Hostname { get; set; }
        public string Name { get; set; }
    }

    [Serializable]
    public class AuditTrailInfo
    {
        public DatabaseInfo Database { get; set; }
    }
}
