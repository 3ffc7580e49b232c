using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// The AI through this server. The browser asks here; the answer still comes from Ixrevo
/// Cloud, which is who has the model and who needs proving who you are. Designers only — this
/// is the same authorization the rest of the designer server has, so there is nothing of a
/// second kind to get wrong. The body is passed through untouched; this file knows only about
/// the connection and the token header.
/// </summary>
[ApiController]
[Route("api/ai")]
[DesignerApi]
[ApiExplorerSettings(IgnoreApi = true)]
public sealed class AiBridgeController : ControllerBase
{
    private readonly CloudBridge _bridge;
    private readonly IDesignerAuthorization _caller;

    public AiBridgeController(CloudBridge bridge, IDesignerAuthorization caller)
    {
        _bridge = bridge;
        _caller = caller;
    }

    /// <summary>
    /// The catch-all keeps the slashes of the rest of the path, so api/ai/x/y arrives as route
    /// "x/y".
    /// </summary>
    [HttpGet("{**route}")]
    [HttpPost("{**route}")]
    public Task Forward(string route) => _bridge.HandleAsync(HttpContext, route, _caller);
}

/// <summary>
/// The login one. Public, because signing in IS what gives the token to send — this is the
/// same job the designer server does for the designer's own page, and deliberately kept a
/// different controller from the one above, so that the job that requires an identity and the
/// job that is what creates one can never be confused.
/// </summary>
[ApiController]
[Route("api/ai-login")]
[DesignerApi]
[ApiExplorerSettings(IgnoreApi = true)]
public sealed class AiLoginRelayController : ControllerBase
{
    private readonly CloudLoginRelay _relay;
    private readonly IDesignerAuthorization _caller;

    public AiLoginRelayController(CloudLoginRelay relay, IDesignerAuthorization caller)
    {
        _relay = relay;
        _caller = caller;
    }

    /// <summary>
    /// A request to api/ai-login/api/login/email arrives here with route "api/login/email", which
    /// is the form CloudLoginRelay.Routes lists.
    /// </summary>
    [HttpGet("{**route}")]
    [HttpPost("{**route}")]
    public async Task Forward(string route)
    {
        // The designer server's own /email refuses everybody but designers, on purpose: the
        // AI is whatever helps somebody draw a report, and a report-only account has no
        // business with it. This relay is a way to that same thing, so it says no in the same
        // words — otherwise signing in behind this server would hand an identity the AI
        // refuses and it would not know why.
        if (!_caller.IsDesigner())
        {
            // This check runs before any route check, so a non-designer gets 403 even for a route
            // the relay would answer with 404.
            HttpContext.Response.StatusCode = StatusCodes.Status403Forbidden;
            await HttpContext.Response.WriteAsJsonAsync(new { error = "The AI of the designer is for the users who design reports.", code = "NotDesigner" });
            return;
        }
        // The relay does its own route and method filtering, so a designer can still get its 404
        // for unlisted routes.
        await _relay.HandleAsync(HttpContext, route);
    }
}
