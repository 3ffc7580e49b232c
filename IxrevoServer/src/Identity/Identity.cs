/*
 * Defines the caller of a request (ServerUser), kept in HttpContext.Items under one fixed key, and
 * the rules that decide what that caller may do. LocalIdentityProvider builds the caller: a
 * full-rights anonymous guest in trust mode, otherwise an account named by the session cookie,
 * accepted only while it exists, is enabled and still carries the stamp stored in the cookie.
 * ReportAuthorization answers run and design per alias by intersecting the caller's groups with
 * the alias permission lists; API keys are held to their own alias list and never design.
 * RequestDesignerAuthorization asks the same rules on behalf of the Designer panel, using the
 * current request's caller.
 */
using System.Security.Claims;
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Ixrevo.Designer.Server;
using Ixrevo.Server.Options;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Identity;

/// <summary>The caller of a request, whatever the identity source.</summary>
public sealed class ServerUser
{
    public string Name { get; init; } = "";
    public string DisplayName { get; init; } = "";

    /// <summary>True for the trust mode's guest.</summary>
    public bool Anonymous { get; init; }

    public bool IsAdmin { get; init; }

    /// <summary>Groups the caller belongs to.</summary>
    public IReadOnlyList<string> Groups { get; init; } = [];

    /// <summary>Who may design reports on this server (Designer panel).</summary>
    public bool IsDesigner { get; init; }

    /// <summary>Short name of the API key that is speaking, if any.</summary>
    public string? ApiKeyName { get; init; }

    /// <summary>Aliases the API key is allowed; ["*"] = any.</summary>
    public IReadOnlyList<string> AllowedAliases { get; init; } = ["*"];

    /// <summary>
    /// Any non-empty key name marks an API-key caller, and AuthKind checks this before Anonymous.
    /// </summary>
    public bool IsApiKey => !string.IsNullOrEmpty(ApiKeyName);

    /// <summary>"session", "anonymous" or "apikey:&lt;short&gt;".</summary>
    public string AuthKind => IsApiKey ? "apikey:" + ApiKeyName : Anonymous ? "anonymous" : "session";
}

public static class HttpContextUserExtensions
{
    public const string UserItem = "ServerUser";

    /// <summary>
    /// Null when no caller was stored for this request or the item holds another type.
    /// </summary>
    public static ServerUser? GetServerUser(this HttpContext context) =>
        context.Items[UserItem] as ServerUser;

    /// <summary>
    /// For code that runs only after the middleware has stored a caller; a missing caller throws
    /// instead of returning null.
    /// </summary>
    public static ServerUser RequireServerUser(this HttpContext context) =>
        context.GetServerUser() ?? throw new InvalidOperationException("No authenticated user on this request");
}

/// <summary>
/// Identity from the server's own accounts: the session cookie names a
/// user; a guest in trust mode.
/// </summary>
public sealed class LocalIdentityProvider : IIdentityProvider
{
    /// <summary>Session claim checked against the user every request: a
    /// reset, a block or a deletion invalidates the open sessions.</summary>
    public const string StampClaim = "rpsrv_stamp";

    private readonly AccessService _access;
    private readonly AccessStore _store;
    private readonly ReportAuthorization _authorization;
    private readonly IReportStore _reports;

    public LocalIdentityProvider(AccessService access, AccessStore store,
        ReportAuthorization authorization, IReportStore reports)
    {
        _access = access;
        _store = store;
        _authorization = authorization;
        _reports = reports;
    }

    public Task<ServerUser?> AuthenticateAsync(HttpContext context, CancellationToken ct)
    {
        // Trust mode checks no cookie: every request gets the same guest with admin and designer
        // rights.
        if (_access.IsTrusted)
            return Task.FromResult<ServerUser?>(new ServerUser
            {
                Name = "anonymous",
                DisplayName = "anonymous",
                Anonymous = true,
                IsAdmin = true,
                IsDesigner = true,
            });
        // Any mode other than "users" yields no caller here, and the request is refused as not
        // logged in.
        if (_access.Mode != "users")
            return Task.FromResult<ServerUser?>(null);

        var principal = context.User;
        if (principal.Identity?.IsAuthenticated != true)
            return Task.FromResult<ServerUser?>(null);
        var stored = _store.FindUser(principal.Identity.Name!);
        // The cookie's stamp claim must equal the account's current stamp, so changing the stamp
        // ends every open session of that user.
        if (stored is null || stored.Disabled
            || stored.Stamp != principal.FindFirst(StampClaim)?.Value)
            return Task.FromResult<ServerUser?>(null);
        return Task.FromResult<ServerUser?>(ToServerUser(stored));
    }

    public ServerUser ToServerUser(AccessUser user)
    {
        // The draft carries only name, admin flag and groups, which is all CanDesign reads, so
        // IsDesigner can be computed before the final object exists.
        var groups = AccessStore.EffectiveGroups(user);
        var draft = new ServerUser { Name = user.Name, IsAdmin = user.Admin, Groups = groups };
        return new ServerUser
        {
            Name = user.Name,
            DisplayName = string.IsNullOrWhiteSpace(user.DisplayName) ? user.Name : user.DisplayName,
            IsAdmin = user.Admin,
            Groups = groups,
            IsDesigner = user.Admin || _authorization.DesignsAny(draft, _reports.ListAliases()),
        };
    }

    /// <summary>The cookie principal for a session.</summary>
    public static ClaimsPrincipal Principal(AccessUser user, string scheme)
    {
        // The stamp is copied into the cookie at login so AuthenticateAsync can compare it with
        // the account on each request.
        var identity = new ClaimsIdentity(
        [
            new Claim(ClaimTypes.Name, user.Name),
            new Claim(StampClaim, user.Stamp),
        ], scheme);
        return new ClaimsPrincipal(identity);
    }
}

/// <summary>May this caller run or change the reports of this alias?</summary>
public sealed class ReportAuthorization
{
    private readonly AccessStore _access;

    public ReportAuthorization(AccessStore access) => _access = access;

    /// <summary>By alias: the intersection of the groups with the run rule.</summary>
    public bool CanRun(ServerUser? user, string alias)
    {
        // No caller never runs anything.
        if (user is null) return false;
        // An API key is limited to its own alias list.
        if (user.IsApiKey)
            return user.AllowedAliases.Any(a =>
                a == "*" || string.Equals(a, alias, StringComparison.OrdinalIgnoreCase));
        if (user.Anonymous || user.IsAdmin) return true;
        var permission = _access.Permission(alias);
        return Intersects(user.Groups, permission.Run) || Intersects(user.Groups, permission.Design);
    }

    public bool CanDesign(ServerUser? user, string alias)
    {
        // An API key cannot design, even with "*" in its alias list.
        if (user is null || user.IsApiKey) return false;
        if (user.Anonymous || user.IsAdmin) return true;
        return Intersects(user.Groups, _access.Permission(alias).Design);
    }

    /// <summary>May this caller design anything at all (the Designer panel)?</summary>
    public bool DesignsAny(ServerUser? user, IEnumerable<string> aliases) =>
        aliases.Any(a => CanDesign(user, a));

    /// <summary>
    /// Unlike CanDesign, this reads the IsDesigner flag precomputed when the caller was built, with
    /// no per-alias check.
    /// </summary>
    public bool IsDesigner(ServerUser? user) =>
        user is not null && !user.IsApiKey && (user.Anonymous || user.IsAdmin || user.IsDesigner);

    public void RequireRun(ServerUser? user, string alias)
    {
        // API keys get a message naming the key's limit instead of the user's.
        if (!CanRun(user, alias))
            throw new ForbiddenException(user?.IsApiKey == true
                ? $"This API key cannot use alias {alias}."
                : $"You cannot run the reports of alias {alias}.");
    }

    public void RequireDesign(ServerUser? user, string alias)
    {
        if (!CanDesign(user, alias))
            throw new ForbiddenException($"You cannot change the reports of alias {alias}.");
    }

    public void RequireDesigner(ServerUser? user)
    {
        if (!IsDesigner(user))
            throw new ForbiddenException("Only the users who design reports can do this.");
    }

    public void RequireAdmin(ServerUser? user)
    {
        // Only the trust-mode guest or an admin account pass; an API key never does.
        if (user is null || user.IsApiKey || (!user.Anonymous && !user.IsAdmin))
            throw new ForbiddenException("Only an administrator of this server can do this.");
    }

    /// <summary>
    /// Case-insensitive; an empty allowed list never matches.
    /// </summary>
    private static bool Intersects(IReadOnlyList<string> groups, List<string> allowed) =>
        allowed.Any(a => groups.Contains(a, StringComparer.OrdinalIgnoreCase));
}

/// <summary>
/// The Designer panel asks "may the caller design this alias?".
/// It answers from the identity of the current request; asking without a
/// caller gets the restrictive answer.
/// </summary>
public sealed class RequestDesignerAuthorization : IDesignerAuthorization
{
    private readonly ReportAuthorization _rules;
    private readonly IHttpContextAccessor _http;

    public RequestDesignerAuthorization(ReportAuthorization rules, IHttpContextAccessor http)
    {
        _rules = rules;
        _http = http;
    }

    /// <summary>
    /// Outside a request there is no HttpContext, so the user is null and every check answers
    /// false.
    /// </summary>
    private ServerUser? User => _http.HttpContext?.GetServerUser();

    /// <summary>The Run button: same rule as the API, for the Designer panel.</summary>
    public bool CanRun(string alias) => _rules.CanRun(User, alias);

    public bool CanDesign(string alias) => _rules.CanDesign(User, alias);

    public bool IsDesigner() => _rules.IsDesigner(User);

    /// <summary>The caller's name, or "" without a caller.</summary>
    public string CallerName => User?.Name ?? "";
}
