/*
 * Public health endpoint: it returns a fixed "ok" status with the server and engine versions, and it
 * performs no administrator check, so it shows no data path or alias (the console's diagnostics and
 * the session's filtered alias list do).
 */
using System.Reflection;
using Microsoft.AspNetCore.Mvc;

namespace Ixrevo.Server.Controllers;

[ApiController]
[Route("api/health")]
public sealed class HealthController : ControllerBase
{
    [HttpGet]
    public IActionResult Get() => Ok(new
    {
        status = "ok",
        version = Assembly.GetExecutingAssembly().GetName().Version?.ToString(),
        engine = typeof(Ixrevo.Reporting.Report).Assembly.GetName().Version?.ToString(),
    });
}
