/*
 * Middleware that, before any /api/ endpoint runs, either stores a ServerUser in HttpContext.Items
 * or ends the request with a JSON error holding a message and a code. Checks run in order: non-API
 * and public paths pass without identity, then an unfinished setup answers 503, then an API key
 * from the header or query wins over any session, and only without a key is the identity provider
 * asked. Endpoints read the stored caller through GetServerUser.
 */
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Identity;

/// <summary>
/// Authentication on every /api/ call: an API key, or whatever the identity
/// provider answers (a session or the trusted network's guest).
/// </summary>
public sealed class SessionAuthMiddleware
{
    public const string ApiKeyHeader = "X-IxrevoServer-ApiKey";
    public const string ApiKeyQuery = "apikey";

    private readonly RequestDelegate _next;

    public SessionAuthMiddleware(RequestDelegate next) => _next = next;

    public async Task InvokeAsync(HttpContext context, IIdentityProvider identity,
        ApiKeysStore apiKeys, AccessService access)
    {
        var path = context.Request.Path.Value ?? "";
        // Non-API paths and the public endpoints answer before any identity.
        if (!path.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) || PublicPrefixes.Any(p =>
            path.StartsWith(p, StringComparison.OrdinalIgnoreCase)))
        {
            await _next(context);
            return;
        }
        // Checked after the public paths, so /api/setup and login stay reachable while setup is
        // pending.
        if (access.SetupRequired)
        {
            await RefuseAsync(context, StatusCodes.Status503ServiceUnavailable,
                "SetupRequired", "The server is not set up yet: open it in a browser.");
            return;
        }

        // An API key: a script asks for the reports that key allows.
        var apiKey = context.Request.Headers[ApiKeyHeader].FirstOrDefault();
        // The header is preferred; the query string is read only when the header is absent or
        // empty.
        if (string.IsNullOrEmpty(apiKey))
            apiKey = context.Request.Query[ApiKeyQuery].FirstOrDefault();
        if (!string.IsNullOrEmpty(apiKey))
        {
            var record = apiKeys.Authenticate(apiKey);
            // A bad key is refused at once, with no fallback to a session cookie sent alongside
            // it.
            if (record is null)
            {
                await RefuseAsync(context, StatusCodes.Status401Unauthorized,
                    "InvalidApiKey", "Invalid API key.");
                return;
            }
            // A valid key outside its prefixes gets 403: /api/reports/... passes, /api/session/...
            // does not.
            if (!ApiKeyPrefixes.Any(p => path.StartsWith(p, StringComparison.OrdinalIgnoreCase)))
            {
                await RefuseAsync(context, StatusCodes.Status403Forbidden, "ApiKeyScope",
                    "An API key can only list and run reports.");
                return;
            }
            // A key caller has no groups and no admin or designer flag; its rights come only from
            // the key's alias list.
            context.Items[HttpContextUserExtensions.UserItem] = new ServerUser
            {
                Name = "apikey:" + record.Name,
                DisplayName = record.Name,
                ApiKeyName = record.Name,
                AllowedAliases = record.Aliases,
            };
            await _next(context);
            return;
        }

        var user = await identity.AuthenticateAsync(context, context.RequestAborted);
        if (user is null)
        {
            await RefuseAsync(context, StatusCodes.Status401Unauthorized,
                "LoginRequired", "Login required.");
            return;
        }

        context.Items[HttpContextUserExtensions.UserItem] = user;
        await _next(context);
    }

    /// <summary>
    /// The body has the shape {"error": message, "code": code}.
    /// </summary>
    private static async Task RefuseAsync(HttpContext context, int status, string code, string message)
    {
        context.Response.StatusCode = status;
        context.Response.ContentType = "application/json";
        await context.Response.WriteAsJsonAsync(new { error = message, code });
    }

    /// <summary>The endpoints that answer before any identity: the app config,
    /// the login, setup and the health check.</summary>
    private static readonly string[] PublicPrefixes = ["/api/session/config", "/api/session/login", "/api/setup", "/api/health"];

    /// <summary>What an API key can touch: running reports, and nothing else.</summary>
    private static readonly string[] ApiKeyPrefixes = ["/api/reports", "/api/health"];
}
