/*
 * Settings read through IOptions by HubSchemaService, which builds the hub's base address from
 * ApiUrl.
 */
namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// Configuration for the IxrevoAI gateway.
///
/// ApiUrl is where the hub lives.
///
/// AcceptAnyCertificate is a dev-only switch. Leave it off outside
/// development.
/// </summary>
public sealed class IxrevoAiOptions
{
    /// <summary>
    /// Trailing slashes are trimmed before use, so a value with or without one works.
    /// </summary>
    public string ApiUrl { get; set; } = "https://aiapi.example";

    public bool AcceptAnyCertificate { get; set; }

    // How long to wait for the hub to answer the headers of each call.
    public int HeadersTimeoutSeconds { get; set; } = 60;

    // How long a call may stay idle.
    public int IdleTimeoutSeconds { get; set; } = 360;
}
