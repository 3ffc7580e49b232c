/*
 * Serves the browser's session endpoints: a pre-sign-in configuration read, the signed-in
 * account's rights, cookie sign-in, sign-out and a change of one's own password. Login checks in a
 * fixed order: setup state, then access mode, then the throttle lock, then the password. A
 * persistent cookie is issued only after all of these pass. The throttle is told of every failure
 * and success for the trimmed user name. ChangePassword verifies the current password before
 * storing the new one, then re-issues the cookie from the changed account so the caller stays
 * signed in.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using Ixrevo.Designer.Server;
using Ixrevo.Server.Configuration;
using Ixrevo.Server.Identity;
using Ixrevo.Server.Options;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Controllers;

/// <summary>Login, logout, password change and session state.</summary>
[ApiController]
[Route("api/session")]
public sealed class SessionController : ControllerBase
{
    private readonly ServerOptions _options;
    private readonly ServerPaths _paths;
    private readonly AccessService _access;
    private readonly AccessStore _store;
    private readonly LocalIdentityProvider _identity;
    private readonly ReportAuthorization _authorization;
    private readonly IReportStore _reports;
    /// <summary>
    /// Keyed by the trimmed user name; Login asks it before checking a password and reports each
    /// outcome back to it.
    /// </summary>
    private readonly LoginThrottle _throttle;
    private readonly ILogger<SessionController> _logger;

    public SessionController(
        IOptions<ServerOptions> options,
        ServerPaths paths,
        AccessService access,
        AccessStore store,
        LocalIdentityProvider identity,
        ReportAuthorization authorization,
        IReportStore reports,
        LoginThrottle throttle,
        ILogger<SessionController> logger)
    {
        _throttle = throttle;
        _options = options.Value;
        _paths = paths;
        _access = access;
        _store = store;
        _identity = identity;
        _authorization = authorization;
        _reports = reports;
        _logger = logger;
    }

    /// <summary>What the browser needs before signing in: the access mode,
    /// whether setup is pending, the API and assistant login URLs, and the
    /// server and assistant ids.</summary>
    [HttpGet("config")]
    public IActionResult Config() => Ok(new
    {
        mode = _access.Mode,
        setupRequired = _access.SetupRequired,
        trustedNetwork = _access.IsTrusted,
        apiUrl = _options.ApiUrl,
        aiLoginUrl = "/api/ai-login",
        serverId = _paths.GetOrCreateServerId(),
        aiInstallId = _paths.AiInstallId,
    });

    /// <summary>The signed-in account, with what it can do and run.</summary>
    [HttpGet("me")]
    public IActionResult Me()
    {
        var user = HttpContext.RequireServerUser();
        // Aliases are filtered to those the user can run, each flagged with whether it may also be
        // designed; isDesigner is also true for administrators and anonymous users.
        return Ok(new
        {
            name = user.Name,
            displayName = user.DisplayName,
            admin = user.IsAdmin,
            anonymous = user.Anonymous,
            isDesigner = user.IsDesigner || user.IsAdmin || user.Anonymous,
            groups = user.Groups,
            mode = _access.Mode,
            aliases = _reports.ListAliases()
                .Where(a => _authorization.CanRun(user, a))
                .Select(a => new { alias = a, design = _authorization.CanDesign(user, a) }),
        });
    }

    [HttpPost("login")]
    public async Task<IActionResult> Login([FromBody] LoginRequest request)
    {
        // Checked first, so no credential is examined until setup is finished.
        if (_access.SetupRequired)
        {
            return StatusCode(503, new
            {
                error = "The server is not set up yet.",
                code = "SetupRequired",
            });
        }

        // Only the "users" mode has accounts to sign in to; every other mode answers 400 NoLogin.
        if (_access.Mode != "users")
        {
            return BadRequest(new
            {
                error = "This server has no login: it is on a trusted network.",
                code = "NoLogin",
            });
        }

        // A null name becomes empty and outer spaces are dropped, so " ann " and "ann" share one
        // throttle entry and one password check.
        var name = (request.UserName ?? "").Trim();
        // A locked name gets 429 before the password is checked, so attempts during the lock are
        // not evaluated at all.
        if (_throttle.IsLocked(name))
        {
            return StatusCode(429, new
            {
                error = "Too many failed attempts: wait a minute.",
                code = "TooManyAttempts",
            });
        }

        var user = _store.CheckPassword(name, request.Password ?? "");
        if (user == null)
        {
            // The failure is counted against the typed name whether or not such an account exists,
            // and the reply does not say which part was wrong.
            _throttle.Failed(name);
            _logger.LogWarning("Failed login for {User} from {Ip}", name, HttpContext.Connection.RemoteIpAddress);
            return Unauthorized(new
            {
                error = "Wrong user or password.",
                code = "WrongCredentials",
            });
        }
        // Reported only after a matching password, which is the one place the throttle learns of a
        // success.
        _throttle.Succeeded(name);

        // The principal is built from the stored account that CheckPassword returned, not from the
        // request.
        await HttpContext.SignInAsync(
            CookieAuthenticationDefaults.AuthenticationScheme,
            LocalIdentityProvider.Principal(user, CookieAuthenticationDefaults.AuthenticationScheme),
            new AuthenticationProperties { IsPersistent = true });

        _logger.LogInformation("{User} logged in from {Ip}", user.Name, HttpContext.Connection.RemoteIpAddress);
        return Ok(new { name = user.Name, admin = user.Admin });
    }

    [HttpPost("logout")]
    public async Task<IActionResult> Logout()
    {
        await HttpContext.SignOutAsync(CookieAuthenticationDefaults.AuthenticationScheme);
        return NoContent();
    }

    /// <summary>Changes the signed-in account's own password and keeps the
    /// session going.</summary>
    [HttpPost("password")]
    public async Task<IActionResult> ChangePassword([FromBody] PasswordRequest request)
    {
        var user = HttpContext.RequireServerUser();
        // Anonymous and API-key callers have no stored password, so they get 400 NoLogin.
        if (user.Anonymous || user.IsApiKey)
        {
            return BadRequest(new { error = "There is no password to change here.", code = "NoLogin" });
        }

        // Re-verifies the current password, so a live cookie alone is not enough to change it.
        if (_store.CheckPassword(user.Name, request.Current ?? "") == null)
        {
            return BadRequest(new { error = "The current password is not right.", code = "WrongCredentials" });
        }

        try
        {
            // The account returned by SetPassword is used for the new principal, so the cookie
            // reflects the stored state after the change.
            var changed = _store.SetPassword(user.Name, request.NewPassword ?? "", keepSessions: true);
            await HttpContext.SignInAsync(
                CookieAuthenticationDefaults.AuthenticationScheme,
                LocalIdentityProvider.Principal(changed, CookieAuthenticationDefaults.AuthenticationScheme),
                new AuthenticationProperties { IsPersistent = true });
            return NoContent();
        }
        catch (ArgumentException changedPassword)
        {
            // An ArgumentException from SetPassword is treated as a rejected new password, and its
            // message is shown to the user.
            return BadRequest(new { error = changedPassword.Message, code = "WeakPassword" });
        }
    }

    /// <summary>
    /// Both fields may be null; Login treats a null as an empty string.
    /// </summary>
    public sealed class LoginRequest
    {
        public string? UserName { get; set; }
        public string? Password { get; set; }
    }

    public sealed class PasswordRequest
    {
        public string? Current { get; set; }
        public string? NewPassword { get; set; }
    }
}
