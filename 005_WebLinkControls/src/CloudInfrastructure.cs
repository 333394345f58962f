using Obnevio.Catalyst.ServiceDiscoveryClient.LfcDns;
using Obnevio.RepositoryAccess;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Security;
using System.Web.Script.Serialization;
using WebLinkCommon;

namespace WebLinkControls
{
    /// <summary>
    /// Provides methods to retrieve information about various cloud services from the cloud metadata service.
    /// </summary>
    public class CloudInfrastructure
    {
        /// <summary>
        /// Retrieves the <see cref="ObnevioInfo"/> for a particular repository from the cloud metadata service.
        /// </summary>
        /// <param name="repository">The repository name to be queried.</param>
        /// <returns>The <see cref="ObnevioInfo"/> for the repository as specified by the repository parameter.</returns>
        public ObnevioInfo GetRepositoryInfo(string repository)
        {
            // The loop ends only when a query returns a non-null result or the third failure is
            // rethrown; a RepositoryNotFoundException is not caught here, so it escapes on the
            // first try without retrying.
            CloudInfo data = null;
            int tries = 0;
            Stopwatch sw = Stopwatch.StartNew();
            while (data == null)
            {
                try
                {
                    data = QueryMetadataService(repository);
                }
                // NOTE: In our case we don't want to log expected exceptions, like when user have an error in the url, because that is expected exception
                // we want to log this only in unexpected exceptions
                catch (Exception ex) when (!(ex is RepositoryNotFoundException))
                {
                    WLConfigUtility.Logger.WriteLogEntry($"GetRepositoryInfo caught: {ex.Message}", WLConfigUtility.WLLogLevel.ERROR);
                    // Three attempts in all: after the first failure it sleeps 400 ms, after the
                    // second 800 ms, and the third failure is rethrown to the caller.
                    if (++tries == 3) throw;
                    // exponential backoff with max delay
                    Thread.Sleep((1 << tries) * 200);
                }
            }
            sw.Stop();
            // Anything over 200 ms is logged at ERROR level, including slow calls that succeeded
            // first time, in which case the failure count is 0.
            if (sw.ElapsedMilliseconds > 200)
            {
                var warningMessage = $"Querying for metadata info took {sw.ElapsedMilliseconds} ms and failed {tries} times";
                WLConfigUtility.Logger.WriteLogEntry(warningMessage, WLConfigUtility.WLLogLevel.ERROR);
            }
            // Guid is set to the all-zero value and SSL is off for every cloud repository; the
            // user name and password are left unset.
            return new ObnevioInfo
            {
                RepositoryName = repository,
                ServerName = data.Lfs.Hostname,
                Guid = Guid.Empty.ToString(),
                UseSSL = false,
                CustomerID = data.CustomerId,
                AcsSharedSecret = data.SharedSecret,
                IsAuditLogSource = true
            };
        }

        /// <summary>
        /// Returns whatever the JSON deserializes to; a body that deserializes to null is thrown as
        /// a failure, which GetRepositoryInfo counts and retries.
        /// </summary>
        private static CloudInfo QueryMetadataService(string repository)
        {
            string username = "WebLink";
            string password = WLConfigUtility.WebStorageConfigurationData.CatalystServicePassword;
            // NOTE - Since we do not support HTTPS/SSL connections for internal calls in this iteration, the above Catalyst.ServiceDiscoveryClient should 
            // have a value (read from the cloud_environment environment variable) that is like ONEBOX. For the same reason, these are statements like = "http://" + repoData.LfsHost ...
            // If and when we support internal SSL traffic, the above should have a different value and we should account for this here
            var credential = Convert.ToBase64String(ASCIIEncoding.ASCII.GetBytes(username + ":" + password));
            // Fallback host, used when the DNS lookup below throws; that failure is logged but
            // does not stop the query.
            var metadataHost = "metadata-service.service.consul";
            try
            {
                LfcDnsAddress lfcDns = new LfcDnsAddress();
                metadataHost = lfcDns.MetadataService();
            }
            catch (Exception e)
            {
                WLConfigUtility.Logger.WriteLogEntry(e, WLConfigUtility.WLLogLevel.ERROR);
            }

            string url = "http://" + metadataHost + ":7410/api/v1/catalyst/repositories/" + repository;
            WLConfigUtility.Logger.WriteLogEntry("Querying metadata service for repo info (URL: " + url + ")", WLConfigUtility.WLLogLevel.INFO);

            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Headers.Add("Authorization", "Basic " + credential);
            request.ContentType = "text/json";
            request.Method = "GET";
            // The timeout covers getting the response, so a hung service surfaces as a
            // WebException that the caller retries.
            request.Timeout = 2000; // 2 second timeout, so that if there is some problem waiting for a response, the app won't hang

            try
            {
                var response = (HttpWebResponse)request.GetResponse();
                WLConfigUtility.Logger.WriteLogEntry("Got response, status code " + response.StatusCode, WLConfigUtility.WLLogLevel.DEBUG);
                // GetResponse normally throws a WebException for error statuses, so this check
                // only catches other non-OK success codes such as 204.
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    string message = "Querying metadata service at URL " + url + " returned status code " + response.StatusCode;
                    throw new MetadataServiceExeption(message);
                }
                using (var reader = new StreamReader(response.GetResponseStream()))
                {
                    string data = reader.ReadToEnd();
                    if (string.IsNullOrEmpty(data))
                    {
                        string message = "Querying metadata service at URL " + url + " returned an empty response";
                        throw new MetadataServiceExeption(message);
                    }
                    var js = new JavaScriptSerializer();
                    var cloudInfo = js.Deserialize<CloudInfo>(data);
                    if (cloudInfo == null)
                    {
                        string message = "Querying metadata service at URL " + url + " returned a null result";
                        throw new MetadataServiceExeption(message);
                    }
                    return cloudInfo;
                }
            }
            catch (Exception e)
            {
                // A 404 is detected from the exception text, not the status code; it becomes
                // RepositoryNotFoundException so the caller skips both the error log and the
                // retry.
                if (e.Message.Contains("404"))
                {
                    WLConfigUtility.Logger.WriteLogEntry("Caught WebException. Error querying metadata service at URL " + url + " with message: " + e.Message, WLConfigUtility.WLLogLevel.INFO);
                    throw new RepositoryNotFoundException(e.Message, e);
                }
                else
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Generates a <see cref="CloudTicketRequestSettings"/> object from information retrieved from the cloud metadata service.
        /// </summary>
        /// <param name="lfInfo">The <see cref="ObnevioInfo"/> object used to create the <see cref="CloudTicketRequestSettings"/> object.</param>
        /// <param name="acsApplicationKey">The key used to sign authentication requests to the Application Credential Service.</param>
        /// <returns></returns>
        public static CloudTicketRequestSettings GenerateCloudTicketRequestSettings(ObnevioInfo lfInfo, string acsApplicationKey)
        {
            // The trustee name and client IP are both empty, so the user name is "!;" plus the key
            // and the password hash depends on the key alone.
            string trusteeName = string.Empty;
            string username = string.Format("!{0};{1}", trusteeName, acsApplicationKey);
            string password;
            string client_ip = string.Empty; // Currently, we are not using this to tighten our wildcard scoping (*)

            using (SHA256 hashAlgorithm = SHA256.Create())
            {
                // The password is the Base64 SHA-256 of the UTF-8 concatenation of trustee name,
                // client IP and key, in that order; changing the order changes the hash.
                password = Convert.ToBase64String(hashAlgorithm.ComputeHash(Encoding.UTF8.GetBytes(trusteeName + client_ip + acsApplicationKey)));
            }

            LfcDnsAddress lfcDns = new LfcDnsAddress();
            var settings = new CloudTicketRequestSettings
            {
                AccountId = lfInfo.CustomerID,
                CustomEndpoint = new Uri(lfcDns.CloudTicketEndpoint()),
                UserName = username,
                Password = password
            };
            return settings;
        }

        /// <summary>
        /// Returns null for a null request; with a forwarded-for header, the last comma-separated
        /// entry is taken, untrimmed, since it was added by the nearest proxy.
        /// </summary>
        static string GetClientIp(HttpRequest request)
        {
            if (request == null)
            {
                return null;
            }

            string ipAddress = request.ServerVariables["HTTP_X_FORWARDED_FOR"];

            if (string.IsNullOrWhiteSpace(ipAddress))
            {
                ipAddress = request.ServerVariables["REMOTE_ADDR"];
            }
            else
            {
                ipAddress = ipAddress.Split(',').Last();
            }
            return ipAddress;
        }

        // Methods to return proper DNS addresses for cloud services

        public static string GetAcsDnsAddress()
        {
            LfcDnsAddress lfcDns = new LfcDnsAddress();
            return lfcDns.Acs();
        }

        public static string GetLfRepositoryApplicationServerDnsAddress(string repoName)
        {
            LfcDnsAddress lfcDns = new LfcDnsAddress();
            return lfcDns.LfRepositoryApplicationServer(repoName);
        }
    }
}
