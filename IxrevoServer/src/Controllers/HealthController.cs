/*
 * Public health endpoint: it returns a fixed "ok" status with the server and engine versions, the
 * data path and the report store's alias list, and it performs no administrator check.
 */
using System.Reflection;
using Microsoft.AspNetCore.Mvc;
using Ixrevo.Server.Configuration;
using Ixrevo.Designer.Server;

namespace Ixrevo.Server.Controllers;

[ApiController]
[Route("api/health")]
public sealed class HealthController : ControllerBase
{
    private readonly ServerPaths _paths;
    private readonly IReportStore _store;

    public HealthController(ServerPaths paths, IReportStore store)
    {
        _paths = paths;
        _store = store;
    }

    /// <summary>
    /// Aliases come from IReportStore.ListAliases rather than from the server config file.
    /// </summary>
    [HttpGet]
    public IActionResult Get() => Ok(new
    {
        status = "ok",
        version = Assembly.GetExecutingAssembly().GetName().Version?.ToString(),
        engine = typeof(Ixrevo.Reporting.Report).Assembly.GetName().Version?.ToString(),
        dataPath = _paths.DataPath,
        aliases = _store.ListAliases(),
    });
}
