/*
 * Runs the first-run wizard, with a status read and a completion call that passes code, mode and
 * administrator details to AccessService.CompleteSetup. When CompleteSetup returns an account, the
 * caller is signed in with a persistent cookie at once. Its exceptions are mapped to HTTP answers.
 */
using System;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.Mvc;
using Ixrevo.Server.Identity;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Controllers;

/// <summary>First-run wizard: with the setup code it picks the access mode
/// and creates the first administrator.</summary>
[ApiController]
[Route("api/setup")]
public sealed class SetupController : ControllerBase
{
    private readonly AccessService _access;

    public SetupController(AccessService access)
    {
        _access = access;
    }

    [HttpGet]
    public IActionResult Status() => Ok(new
    {
        required = _access.SetupRequired,
        mode = _access.Mode,
        modeFromEnvironment = _access.EnvironmentMode != null,
    });

    [HttpPost]
    public async Task<IActionResult> Complete([FromBody] SetupRequest request)
    {
        try
        {
            var admin = _access.CompleteSetup(request.Code, request.Mode, request.AdminUser, request.AdminPassword);
            // When no account comes back, nobody is signed in and the reply carries admin as null.
            if (admin != null)
            {
                await HttpContext.SignInAsync(
                    CookieAuthenticationDefaults.AuthenticationScheme,
                    LocalIdentityProvider.Principal(admin, CookieAuthenticationDefaults.AuthenticationScheme),
                    new AuthenticationProperties { IsPersistent = true });
            }
            return Ok(new { mode = _access.Mode, admin = admin?.Name });
        }
        catch (UnauthorizedAccessException wrongCode)
        {
            // Exceptions map as follows: UnauthorizedAccessException gives 403,
            // InvalidOperationException gives 409 and ArgumentException gives 400. Any other
            // exception type propagates.
            return StatusCode(403, new { error = wrongCode.Message, code = "WrongCode" });
        }
        catch (InvalidOperationException alreadyDone)
        {
            return Conflict(new { error = alreadyDone.Message, code = "AlreadySetUp" });
        }
        catch (ArgumentException bad)
        {
            return BadRequest(new { error = bad.Message, code = "Invalid" });
        }
    }

    /// <summary>
    /// All fields may be null and are passed to CompleteSetup unchanged.
    /// </summary>
    public sealed class SetupRequest
    {
        public string? Code { get; set; }
        public string? Mode { get; set; }
        public string? AdminUser { get; set; }
        public string? AdminPassword { get; set; }
    }
}
