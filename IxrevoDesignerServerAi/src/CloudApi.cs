/*
 * Holds the shared names that tie the cloud clients together. These are the named client that
 * AgentCatalogClient takes from the factory, the header names that it and CloudBridge send, and
 * the TLS options of the bridge's socket handler.
 */
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;

namespace Ixrevo.Designer.Server.Ai
{
    /// <summary>
    /// The named HTTP client of the cloud API and the headers that authenticate
    /// an installation (WebInstallId) and an Agent connection (ApiKey).
    /// </summary>
    public static class CloudApi
    {
        /// <summary>The named <c>IHttpClientFactory</c> client, pointed at IxrevoAi:ApiUrl.</summary>
        public const string HttpClientName = "cloud-api";
        public const string InstallIdHeader = "X-Ixrevo-WebInstallId";
        public const string ApiKeyHeader = "X-Ixrevo-ApiKey";
        /// <summary>
        /// The editor's own AI token header, which CloudBridge reads when no credential service
        /// supplies a token.
        /// </summary>
        public const string AiTokenHeader = "X-Ixrevo-AI-Token";

        /// <summary>TLS options of the cloud clients; certificates are checked by the platform's own validation
        /// unless AcceptAnyCertificate is set.</summary>
        internal static SslClientAuthenticationOptions SslOptions(IServiceProvider services)
        {
            var options = new SslClientAuthenticationOptions();
            if (services.GetRequiredService<IOptions<IxrevoAiOptions>>().Value.AcceptAnyCertificate)
                options.RemoteCertificateValidationCallback = (_, _, _, _) => true;
            return options;
        }
    }
}
