/*
 * Registers the whole designer AI surface in one call. It adds the options type, a memory cache
 * and the named cloud-api client, plus the schema and catalog services and the probe, all as
 * singletons. The bridge and login relay are registered by their own Register methods, and the
 * controllers of the AI bridge's assembly are added. The singletons here live for the host's
 * lifetime, together with whatever they capture at construction.
 */
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using Ixrevo.Designer.Server.Ai;

namespace Ixrevo.Designer.Server.Ai
{
    /// <summary>
    /// Wiring of the designer AI services for the server host. The host only calls this.
    /// </summary>
    public static class AiServiceCollectionExtensions
    {
        /// <summary>
        /// Registers the designer AI surface: the cloud API clients, the schema and
        /// catalog services, the cloud bridge, the login relay and the AI controllers.
        /// </summary>
        public static IServiceCollection AddIxrevoDesignerAi(this IServiceCollection services)
        {
            services.AddOptions<IxrevoAiOptions>();
            services.AddMemoryCache();

            // All outbound AI calls go through IHttpClientFactory (pooled, DNS-aware)
            // instead of a static HttpClient, which pins the original DNS answer and
            // goes stale when the api host changes IPs.
            services.AddHttpClient(CloudApi.HttpClientName)
                .ConfigurePrimaryHttpMessageHandler(CertificateHandler);

            services.AddSingleton<HubSchemaService>();
            // Resolves to the same HubSchemaService instance rather than a second one, so both
            // service types share its state.
            services.AddSingleton<IAgentSchemaSource>(sp => sp.GetRequiredService<HubSchemaService>());

            // Agent catalogs are read through the cloud API's api/agent/* endpoints
            // (IxrevoAi:ApiUrl).
            services.AddSingleton<IAgentCatalog, AgentCatalogClient>();

            services.AddSingleton<CloudProbe>();

            // Bridges the designer's AI calls to the cloud.
            CloudBridge.Register(services);

            CloudLoginRelay.Register(services);

            // Serves the controllers of the assembly that holds the AI bridge controller.
            services.AddControllers().AddApplicationPart(typeof(AiBridgeController).Assembly);

            return services;
        }

        /// <summary>
        /// The primary handler of the cloud API client; the cloud API's certificate is
        /// checked by the platform's own validation unless AcceptAnyCertificate is set.
        /// </summary>
        private static HttpMessageHandler CertificateHandler(IServiceProvider services)
        {
            var handler = new HttpClientHandler();
            if (services.GetRequiredService<IOptions<IxrevoAiOptions>>().Value.AcceptAnyCertificate)
                handler.ServerCertificateCustomValidationCallback = HttpClientHandler.DangerousAcceptAnyServerCertificateValidator;
            return handler;
        }
    }
}
