/*
 * Describes the connections this server can open and the interface through which a host supplies
 * them. DatasetColumnsCache looks connections up by alias through Find. It hashes Kind,
 * ProviderFactory, ConnectionString, HubDatabaseId, ApiKey and InstallId into its cache key, so
 * changing any of them makes earlier column lists unreachable.
 */
using System.Data.Common;

namespace Ixrevo.Designer.Server;

/// <summary>
/// One connection this server knows how to open, by its alias. A design document names the
/// connection by its alias; this resolves the alias when the report is opened.
/// </summary>
public sealed class DesignerConnection
{
    /// <summary>
    /// The name a design document uses; DatasetColumnsCache upper-cases it in its keys but passes
    /// it to Find unchanged.
    /// </summary>
    public string Alias { get; init; } = "";
    public DesignerConnectionKind Kind { get; init; }

    /// <summary>The name of the ADO.NET provider factory for the connection.</summary>
    public string? ProviderFactory { get; init; }

    /// <summary>The connection string this server runs the provider factory against.</summary>
    public string? ConnectionString { get; init; }

    /// <summary>The hub's own id for the database.</summary>
    public long? HubDatabaseId { get; init; }

    /// <summary>The API key of the connection.</summary>
    public string? ApiKey { get; init; }

    /// <summary>The installation id of the connection.</summary>
    public string? InstallId { get; init; }

    /// <summary>
    /// Opens the connection.
    /// </summary>
    public Func<DbConnection>? Open { get; init; }
}

/// <summary>
/// Where a host reads the connections it can open.
/// </summary>
public interface IDesignerConnections
{
    /// <summary>
    /// The connection with this alias, or null.
    /// </summary>
    DesignerConnection? Find(string alias);

    /// <summary>The engine's configuration file; null on a host with no such file.</summary>
    string? EngineConfigFile { get; }

    /// <summary>
    /// Whether this host may run statements named by the request itself over the report's
    /// connections.
    /// </summary>
    bool AllowReportConnections { get; }

    /// <summary>Every connection this server is willing to open. Empty by default.</summary>
    IReadOnlyList<DesignerConnection> List() => [];
}
