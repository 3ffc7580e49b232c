/*
 * Hands the aliases in ConnectionsStore to the designer server through IDesignerConnections,
 * rereading the store on every Find or List. Agent aliases become agent connections carrying this
 * install's id, and every other alias becomes a direct connection with its provider and rebuilt
 * connection string.
 */
using Ixrevo.Designer.Server;
using Ixrevo.Server.Configuration;
using Ixrevo.Server.Options;

namespace Ixrevo.Server.Connections;

/// <summary>Offers the aliases of the connections file to the designer server</summary>
public sealed class IniDesignerConnections : IDesignerConnections
{
    private readonly ConnectionsStore _store;
    private readonly ServerPaths _paths;
    private readonly ServerOptions _options;

    public IniDesignerConnections(ConnectionsStore store, ServerPaths paths, Microsoft.Extensions.Options.IOptions<ServerOptions> options)
    {
        _store = store;
        _paths = paths;
        _options = options.Value;
    }

    public DesignerConnection? Find(string alias) =>
        _store.Get(alias ?? "") is { } definition ? ToDesigner(definition) : null;

    public IReadOnlyList<DesignerConnection> List() => _store.List().Select(ToDesigner).ToList();

    private DesignerConnection ToDesigner(ConnectionDefinition definition) =>
        definition.Kind == "agent"
            ? new DesignerConnection
            {
                Alias = definition.Alias,
                Kind = DesignerConnectionKind.Agent,
                HubDatabaseId = definition.HubDatabaseId,
                ApiKey = definition.ApiKey,
                InstallId = _paths.AiInstallId
            }
            : new DesignerConnection
            {
                Alias = definition.Alias,
                Kind = DesignerConnectionKind.Direct,
                ProviderFactory = definition.ProviderFactory,
                ConnectionString = definition.ConnectionString
            };

    /// <summary>
    /// Designers get the same connections file that ConnectionsStore reads and writes.
    /// </summary>
    public string? EngineConfigFile => _paths.ConnectionsFile;

    public bool AllowReportConnections => _options.AllowReportConnections;
}
