using Microsoft.AspNetCore.Http;

namespace Ixrevo.Server.Identity;

/// <summary>Tells who is calling: the request's user, or null when nobody is logged in.</summary>
public interface IIdentityProvider
{
    Task<ServerUser?> AuthenticateAsync(HttpContext context, CancellationToken ct);
}
