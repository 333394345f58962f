using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using static WebLinkCommon.AppMetrics;
using WLConfigUtility;

namespace WebLinkControls
{
    // The AppMetricsHandler returns an Http response with the app metrics information returned as plaintext in prometheus format.
    // Sample Metrics: 
    //  Gauge:
    //      webpublisher_gauge_return_value 14.234
    //  Counter:
    //      http_request_total 10
    //  Summary:
    //      http_requests_duration_milliseconds_sum 3456
    //      http_requests_duration_milliseconds_count 345
    //  Histogram: 
    //      http_requests_duration_milliseconds_bucket{le="0.5"} 0.05
    internal class AppMetricsHandler : HttpTaskAsyncHandler
    {
        /// <summary>
        /// Safe to reuse because the handler keeps no per-request state in fields.
        /// </summary>
        public override bool IsReusable => true;

        public override async Task ProcessRequestAsync(HttpContext context)
        {
            try
            {
                // Throws on bad credentials after setting status 401; the catch below only logs,
                // so the response goes out with 401 and an empty body.
                ValidateRequest(context);

                // Get .NET SDK Formatted Metrics
                var metricsPayload = new MemoryStream();
                await WebLinkAppMetrics.GetFormattedPrometheusString(metricsPayload);

                // Set Response
                var result = Encoding.UTF8.GetString(metricsPayload.ToArray());
                context.Response.ContentType = "text/plain";
                context.Response.Write(result);
            }
            catch (Exception ex)
            {
                // Errors are logged rather than rethrown, so a failed metrics export returns an
                // empty response with status 200.
                Logger.WriteLogEntry(ex, WLConfigUtility.WLLogLevel.ERROR);
            }
        }

        /// <summary>
        /// Expects "Basic " followed by Base64 of "user:password"; a missing header, bad Base64 or
        /// a missing colon throws and ends up as 401 too.
        /// </summary>
        private void ValidateRequest(HttpContext context)
        {
            try
            {
                string authHeader = context.Request.Headers["Authorization"];

                // Decode the authorization header.
                authHeader = authHeader.Substring("Basic ".Length).Trim();
                string userNameAndPassword = Encoding.UTF8.GetString(
                    Convert.FromBase64String(authHeader));

                int separatorIndex = userNameAndPassword.IndexOf(':');

                string username = userNameAndPassword.Substring(0, separatorIndex);
                // Only the first colon splits, so the password itself may contain colons.
                string password = userNameAndPassword.Substring(separatorIndex + 1);

                if (!CheckPassword(username, password))
                {
                    throw new HttpException(401, "Wrong Prometheus token.");
                }
            }
            catch
            {
                // If anything goes wrong when validating the request we simply return an "Unauthorized" code.
                context.Response.StatusCode = 401;
                throw;
            }
        }

        private static bool CheckPassword(string username, string password)
        {
            // The user name must be exactly "Common"; comparison is ordinal and case-sensitive.
            return username == "Common" && password == WebStorageConfigurationData.PrometheusToken;
        }
    }
}
