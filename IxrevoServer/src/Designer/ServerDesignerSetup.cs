/*
 * Extension methods register the embedded designer's services in the server's container.
 * AddServerDesigner adds storage, folders, connections and per-request authorization before
 * calling AddIxrevoDesigner, and AddServerDesignerAi does the same for the AI bridge. Both copy
 * values from ServerOptions in options configure delegates, so the values are read when the
 * options are first resolved.
 */
using Microsoft.Extensions.Options;
using Ixrevo.Designer.Server;
using Ixrevo.Designer.Server.Ai;
using Ixrevo.Server.Audit;
using Ixrevo.Server.Configuration;
using Ixrevo.Server.Connections;
using Ixrevo.Server.Identity;
using Ixrevo.Server.Options;

namespace Ixrevo.Server.Designer;

// Wires the embedded Designer to the server: report store, folders,
// designer connections and authorization.
public static class ServerDesignerSetup
{
    public static IServiceCollection AddServerDesigner(this IServiceCollection services)
    {
        services.AddHttpContextAccessor();
        services.AddOptions<FolderReportStoreOptions>()
            .Configure<IOptions<ServerOptions>>((store, server) =>
        {
            store.VersionsToKeep = server.Value.VersionsToKeep;
        });
        // Forwards to the ServerConfigStore registration instead of building a second object; if
        // ServerConfigStore is not registered, resolving IReportFolders throws.
        services.AddSingleton<IReportFolders>(sp => sp.GetRequiredService<ServerConfigStore>());
        services.AddSingleton<IReportStore, FolderReportStore>();
        services.AddSingleton<IDesignerConnections, IniDesignerConnections>();

        // Scoped, so each request scope gets its own authorization instance.
        services.AddScoped<IDesignerAuthorization, RequestDesignerAuthorization>();

        services.AddIxrevoDesigner();
        return services;
    }

    // The report editor's AI bridge, configured from the server options.
    public static IServiceCollection AddServerDesignerAi(this IServiceCollection services)
    {
        services.AddOptions<IxrevoAiOptions>()
            .Configure<IOptions<ServerOptions>>((ai, server) =>
            {
                ai.ApiUrl = server.Value.ApiUrl;
                ai.AcceptAnyCertificate = server.Value.AcceptAnyCertificate;
                ai.HeadersTimeoutSeconds = server.Value.AiHeadersTimeoutSeconds;
                ai.IdleTimeoutSeconds = server.Value.AiIdleTimeoutSeconds;
            });
        // Forwards to the ServerPaths registration, which must exist or resolving IAiInstallation
        // throws.
        services.AddSingleton<IAiInstallation>(sp => sp.GetRequiredService<ServerPaths>());
        services.AddSingleton<IAiBridgeAudit, AiBridgeAudit>();
        services.AddIxrevoDesignerAi();
        return services;
    }
}
