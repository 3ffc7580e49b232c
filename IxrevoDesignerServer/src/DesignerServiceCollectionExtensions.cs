/*
 * Registers everything the designer needs in a host's service collection: its options, an MVC
 * convention that moves designer routes, the memory cache, request-scoped engine services and the
 * controllers of the designer assembly. The host must still register an IReportStore.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Options;
using Ixrevo.Reporting;
using Ixrevo.Designer.Server.Controllers;

namespace Ixrevo.Designer.Server;

public static class DesignerServiceCollectionExtensions
{
    /// <summary>
    /// service registration to host the report designer inside an existing application.
    /// Register the report store (any <see cref="IReportStore"/> implementation) as well, eg
    /// services.AddScoped&lt;IReportStore, ReportStore&gt;();
    /// </summary>
    public static IServiceCollection AddIxrevoDesigner(this IServiceCollection services,
        Action<DesignerOptions>? configure = null)
    {
        OptionsBuilder<DesignerOptions> options = services.AddOptions<DesignerOptions>();
        if (configure != null)
            options.Configure(configure);

        // move designer controllers to a custom base
        services.AddOptions<MvcOptions>()
            .Configure<IOptions<DesignerOptions>>((mvc, designer) =>
            {
                // ApiBase is read when MvcOptions is first built, once every DesignerOptions
                // configure delegate has run. The type check keeps a single convention even if
                // AddIxrevoDesigner is called twice.
                if (!mvc.Conventions.OfType<DesignerRouteConvention>().Any())
                    mvc.Conventions.Add(new DesignerRouteConvention(designer.Value.ApiBase));
            });

        services.AddMemoryCache();
        // connections the host opens during a request, closed when it ends
        services.AddScoped<HostOpenedConnections>();
        // Registered as scoped, so each request gets its own instances, and the request's
        // HostOpenedConnections is disposed when the request ends, closing what it opened.
        services.AddScoped<ReportDocumentService>();
        services.AddScoped<ReportExecutionService>();
        services.AddScoped<DatasetColumnsCache>();
        services.AddScoped<SqlSchemaService>();
        services.AddScoped<DesignerService>();
        // AI: builds, from the open report, the context for its assistant
        services.AddScoped<AiContextBuilder>();
        // Adding DesignerController's assembly as an application part lets MVC discover the
        // designer controllers even when the host's own assembly does not contain them.
        services.AddControllers()
            .AddApplicationPart(typeof(DesignerController).Assembly);
        return services;
    }
}
