// Stand-in for the cloud service-discovery client's LfcDnsAddress: the services are looked up on the host named by the LfcDnsHost app setting (this machine by default).
using System;
using System.Configuration;

namespace Obnevio.Catalyst.ServiceDiscoveryClient.LfcDns
{
    /// <summary>
    /// Finds the addresses of the cloud services. A self-hosted site has no service registry, so
    /// every service is on one host: the LfcDnsHost app setting, else this machine.
    /// </summary>
    public class LfcDnsAddress
    {
        private readonly string m_host;

        public LfcDnsAddress()
        {
            m_host = ConfigurationManager.AppSettings["LfcDnsHost"];
            if (string.IsNullOrEmpty(m_host))
            {
                m_host = "localhost";
            }
        }

        /// <summary>
        /// Host of the cloud metadata service.
        /// </summary>
        public string MetadataService()
        {
            return m_host;
        }

        /// <summary>
        /// Host of the application credential service.
        /// </summary>
        public string Acs()
        {
            return m_host;
        }

        /// <summary>
        /// Host of the repository application server that holds the named repository.
        /// </summary>
        public string LfRepositoryApplicationServer(string repositoryName)
        {
            if (string.IsNullOrEmpty(repositoryName))
            {
                throw new ArgumentException("A repository name is needed.", "repositoryName");
            }
            return m_host;
        }

        /// <summary>
        /// Absolute URL of the cloud ticket service.
        /// </summary>
        public string CloudTicketEndpoint()
        {
            return new UriBuilder(Uri.UriSchemeHttp, m_host).Uri.ToString();
        }
    }
}
