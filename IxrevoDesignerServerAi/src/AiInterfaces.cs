/*
 * Contracts the gateway relies on for a user's proxy token, this installation's id, the hub's
 * account verdict and a record of each bridge call. HubSchemaService uses IAiInstallation for its
 * install-id header, while the credential, status and audit contracts each take the current
 * HttpContext.
 */
using Microsoft.AspNetCore.Http;

namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// Where the gateway gets a user's proxy token from. Tests swap in something
/// that answers without a live web session.
/// </summary>
public interface IAiCredentials
{
    ValueTask<AiCredentials> GetAsync(HttpContext context, CancellationToken ct);
}

/// <summary>
/// The token plus what must accompany it on every call.
/// </summary>
public sealed class AiCredentials
{
    public string? Token { get; init; }

    public string InstallId { get; init; } = "";

    /// <summary>
    /// Defaults to an empty dictionary, so when it is not set callers can enumerate it without a
    /// null check.
    /// </summary>
    public IReadOnlyDictionary<string, string> Headers { get; init; } =
        new Dictionary<string, string>();
}

/// <summary>
/// The identity of this installation, sent along with every hub call.
/// </summary>
public interface IAiInstallation
{
    /// <summary>
    /// HubSchemaService sends this as the X-Ixrevo-WebInstallId header on every schema request.
    /// </summary>
    string InstallId { get; }
}

/// <summary>
/// The hub's verdict on the upstream account.
///
/// The object answered is forwarded exactly as the server sent it: its
/// fields are the server's and move when the server's do.
/// </summary>
public interface IAiAccountStatus
{
    /// <summary>
    /// Typed as object so the hub's payload passes through without a fixed shape; a null result is
    /// allowed.
    /// </summary>
    Task<object?> GetAsync(HttpContext context, CancellationToken ct);
}

/// <summary>
/// Where a bridge call's outcome is recorded.
/// </summary>
public interface IAiBridgeAudit
{
    void Write(HttpContext context, AiBridgeCall call);
}

/// <summary>One bridge call, for <see cref="IAiBridgeAudit"/>.</summary>
public sealed class AiBridgeCall
{
    /// <summary>The token went out with the body.</summary>
    public bool PaidByAccount { get; init; }

    /// <summary>The route that was asked, e.g. <c>rest/catalog/table</c>.</summary>
    public string Route { get; init; } = "";

    public int Status { get; init; }

    public long Bytes { get; init; }

    public long Ms { get; init; }

    /// <summary>
    /// Empty by default rather than null.
    /// </summary>
    public string Error { get; init; } = "";
}
