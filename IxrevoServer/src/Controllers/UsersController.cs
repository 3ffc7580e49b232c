/*
 * Backs the administration console. Every action runs through Guard, which requires an
 * administrator before running the action and maps the known exception types to 403, 404 or 400.
 * Accounts and groups are read and written through AccessStore. Report permissions are kept per
 * alias taken from IReportStore's list. The import hands pasted ini text to RepwebexeImporter.
 * Rules that protect the caller compare the target name with the caller's name, trimmed and
 * ignoring case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNetCore.Mvc;
using Ixrevo.Designer.Server;
using Ixrevo.Server.Identity;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Controllers;

/// <summary>
/// Administration of the server: accounts, groups, report access, and the
/// import from an old installation. Everything here needs an administrator.
/// </summary>
[ApiController]
[Route("api/console")]
public sealed class UsersController : ControllerBase
{
    private readonly AccessStore _store;
    private readonly AccessService _access;
    private readonly ReportAuthorization _authorization;
    private readonly IReportStore _reports;

    public UsersController(AccessStore store, AccessService access, ReportAuthorization authorization, IReportStore reports)
    {
        _store = store;
        _access = access;
        _authorization = authorization;
        _reports = reports;
    }

    [HttpGet("users")]
    public IActionResult Users() => Guard(() => Ok(new
    {
        mode = _access.Mode,
        users = _store.Users().Select(View),
    }));

    [HttpPost("users")]
    public IActionResult CreateUser([FromBody] UserRequest request) => Guard(() =>
    {
        // A missing name or password becomes empty and Admin defaults to false. The caller's name
        // and forceChange: true are passed along for the new account.
        var user = _store.CreateUser(
            request.Name ?? "",
            request.DisplayName,
            request.Password ?? "",
            request.Admin ?? false,
            request.Groups,
            Caller(),
            forceChange: true);
        return Ok(View(user));
    });

    [HttpPut("users/{name}")]
    public IActionResult UpdateUser(string name, [FromBody] UserRequest request) => Guard(() =>
    {
        // Stops administrators from demoting or disabling themselves. Only an explicit false or
        // true triggers the check; null leaves these fields out of it.
        if (Same(name, Caller()) && (request.Admin == false || request.Disabled == true))
        {
            throw new ArgumentException("You cannot take away your own access; ask another administrator.");
        }
        // An administrator's own password goes through the session endpoint, which requires the
        // current one.
        if (Same(name, Caller()) && !string.IsNullOrEmpty(request.Password))
        {
            throw new ArgumentException("Change your own password from your account menu.");
        }
        // A null or empty password leaves it unchanged. When a password is given, it is stored
        // before the other fields are updated.
        if (!string.IsNullOrEmpty(request.Password))
        {
            _store.SetPassword(name, request.Password!, keepSessions: true);
        }
        // Null fields in the request are passed to UpdateUser as null.
        return Ok(View(_store.UpdateUser(name, request.DisplayName, request.Admin, request.Groups, request.Disabled)));
    });

    [HttpDelete("users/{name}")]
    public IActionResult DeleteUser(string name) => Guard(() =>
    {
        // The same trimmed, case-insensitive match stops an administrator from deleting their own
        // account.
        if (Same(name, Caller()))
        {
            throw new ArgumentException("You cannot delete yourself; ask another administrator.");
        }
        _store.DeleteUser(name);
        return NoContent();
    });

    [HttpGet("groups")]
    public IActionResult Groups() => Guard(() =>
    {
        // Users are read once and reused for every group's member count.
        var users = _store.Users();
        return Ok(_store.Groups().Select(g => new
        {
            Name = g.Name,
            Description = g.Description,
            builtIn = g.Name == "TODOS",
            members = g.Name == "TODOS"
                ? users.Count
                : users.Count(u => u.Groups.Contains(g.Name, StringComparer.OrdinalIgnoreCase)),
        }));
    });

    [HttpPut("groups/{name}")]
    public IActionResult SaveGroup(string name, [FromBody] GroupRequest request) => Guard(() =>
    {
        // The reply is whatever SaveGroup returns for the route's name.
        return Ok(_store.SaveGroup(name, request.Description));
    });

    [HttpDelete("groups/{name}")]
    public IActionResult DeleteGroup(string name) => Guard(() =>
    {
        _store.DeleteGroup(name);
        return NoContent();
    });

    [HttpGet("permissions")]
    public IActionResult Permissions() => Guard(() => Ok(
        _reports.ListAliases().Select(alias =>
        {
            // One entry for every alias the report store lists, whether or not permissions were
            // ever saved for it.
            var permission = _store.Permission(alias);
            return new { alias, run = permission.Run, design = permission.Design };
        })));

    [HttpPut("permissions/{alias}")]
    public IActionResult SavePermission(string alias, [FromBody] PermissionRequest request) => Guard(() =>
    {
        // The alias must be one the report store knows, ignoring case; otherwise the answer is 404
        // and the access store is not touched.
        if (!_reports.ListAliases().Contains(alias, StringComparer.OrdinalIgnoreCase))
        {
            return NotFound(new { error = "Unknown alias." });
        }
        _store.SetPermission(alias, request.Run, request.Design);
        // Read back after saving, so the reply shows what the store kept.
        var updated = _store.Permission(alias);
        return Ok(new { alias, run = updated.Run, design = updated.Design });
    });

    [HttpPost("import/repwebexe")]
    public IActionResult ImportRepwebexe([FromBody] ImportRequest request) => Guard(() =>
    {
        // Empty or whitespace-only text becomes a 400 through Guard.
        if (string.IsNullOrWhiteSpace(request.Ini))
        {
            throw new ArgumentException("Paste or choose the ixrevoserver.ini of repwebexe.");
        }
        // The import receives the current alias list and the caller's name along with the ini
        // text.
        var result = RepwebexeImporter.Import(request.Ini!, _store, _reports.ListAliases(), Caller());
        return Ok(new
        {
            users = result.Users,
            groups = result.Groups,
            aliases = result.Aliases,
            notes = result.Notes,
        });
    });

    private static object View(AccessUser u) => new
    {
        Name = u.Name,
        DisplayName = u.DisplayName,
        Admin = u.Admin,
        Groups = u.Groups,
        Disabled = u.Disabled,
        CreatedUtc = u.CreatedUtc,
        CreatedBy = u.CreatedBy,
        LastLoginUtc = u.LastLoginUtc,
    };

    /// <summary>
    /// Empty string when no server user is present.
    /// </summary>
    private string Caller() => HttpContext.GetServerUser()?.Name ?? "";

    /// <summary>
    /// Trims and ignores case, so " Admin" matches "admin".
    /// </summary>
    private static bool Same(string a, string b) =>
        string.Equals(a.Trim(), b.Trim(), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// The admin check sits inside the try, so a ForbiddenException from it becomes 403 just like
    /// one from the action. Other exception types escape.
    /// </summary>
    private IActionResult Guard(Func<IActionResult> action)
    {
        try
        {
            _authorization.RequireAdmin(HttpContext.GetServerUser());
            return action();
        }
        catch (ForbiddenException forbidden)
        {
            return StatusCode(403, new { error = forbidden.Message });
        }
        catch (KeyNotFoundException missing)
        {
            return NotFound(new { error = missing.Message });
        }
        catch (ArgumentException bad)
        {
            return BadRequest(new { error = bad.Message });
        }
    }

    /// <summary>
    /// Nullable fields: null means the field was not sent.
    /// </summary>
    public sealed class UserRequest
    {
        public string? Name { get; set; }
        public string? DisplayName { get; set; }
        public string? Password { get; set; }
        public bool? Admin { get; set; }
        public List<string>? Groups { get; set; }
        public bool? Disabled { get; set; }
    }

    public sealed class GroupRequest
    {
        public string? Description { get; set; }
    }

    /// <summary>
    /// Both lists go to SetPermission as given, nulls included.
    /// </summary>
    public sealed class PermissionRequest
    {
        public List<string>? Run { get; set; }
        public List<string>? Design { get; set; }
    }

    public sealed class ImportRequest
    {
        public string? Ini { get; set; }
    }
}
