/*
 * Converts report documents between XML bytes, JSON and live Report objects, and prepares a report
 * for a server run by rebinding its database connections to what the host has registered. Every
 * load path calls UpdateReferences before handing the report out. The execution service calls
 * BindConnections after it applies client parameter values. BindConnections ends by applying the
 * host's fixed values, so those win over client values for the same alias.
 */
using System.Text;
using Ixrevo.Reporting;
using Ixrevo.Reporting.Design.Json;

namespace Ixrevo.Designer.Server;

/// <summary>Loads, serializes and binds report documents on the server.</summary>
public sealed class ReportDocumentService
{
    private readonly IDesignerConnections _connections;
    private readonly HostOpenedConnections? _hostOpened;
    private readonly IDesignerHostParameters? _hostParameters;
    private readonly ReportBatchJsonAdapter _adapter = new();

    // Stand-in configuration path used when the host supplies no engine
    // configuration file.
    private static readonly string NoConfigFile =
        Path.Combine(AppContext.BaseDirectory, "ixrevo-designer-host-has-no-dbxconnections.ini");

    /// <summary>
    /// Runs once per process before the type is first used, so UnknownConnectionFactory is
    /// registered before any report can be bound.
    /// </summary>
    static ReportDocumentService()
    {
        UnknownConnectionFactory.Register();
    }

    public ReportDocumentService(
        IDesignerConnections connections,
        HostOpenedConnections? hostOpened = null,
        IDesignerHostParameters? hostParameters = null)
    {
        _connections = connections;
        _hostOpened = hostOpened;
        _hostParameters = hostParameters;
    }

    public Report FromXml(byte[] xml)
    {
        var report = new Report();
        using var stream = new MemoryStream(xml, writable: false);
        report.LoadFromStream(stream, true);
        // References between the loaded report objects are resolved before the report is returned;
        // FromJson does the same after deserializing.
        report.UpdateReferences();
        return report;
    }

    public byte[] ToXml(Report report)
    {
        var xml = _adapter.SerializeReport(report, ReportDocumentFormat.NativeXml);
        // GetBytes writes no byte order mark, unlike the CSV output of the execution service.
        return Encoding.UTF8.GetBytes(xml);
    }

    public string ToJson(Report report) =>
        _adapter.SerializeReport(report, ReportDocumentFormat.Json);

    public Report FromJson(string json)
    {
        var report = _adapter.DeserializeReport(json, ReportDocumentFormat.Json);
        report.UpdateReferences();
        return report;
    }

    /// <summary>
    /// Converts the report's connections to .NET, points each at the engine's
    /// configuration file and binds it to the host's registered connection of
    /// the same alias. When report connections are not allowed, unregistered
    /// aliases are bound to an inert provider. Then applies the host's fixed
    /// parameter values.
    /// </summary>
    public void BindConnections(Report report)
    {
        report.ConvertToDotNet();
        // Every database connection gets the host's engine configuration file, or the fixed
        // NoConfigFile path when the host names none.
        var config = _connections.EngineConfigFile ?? NoConfigFile;
        foreach (var info in report.DatabaseInfo)
        {
            info.ConfigFile = config;
            // A null alias is looked up as the empty string. An alias the host has not registered
            // keeps the report's own driver and connection settings unless report connections are
            // disallowed.
            var registered = _connections.Find(info.Alias ?? "");
            if (registered?.Kind == DesignerConnectionKind.Direct)
            {
                // A connection the host itself provides: its own provider and
                // connection string, executed through the host when it opens it.
                info.Driver = DriverType.DotNet;
                info.LoadParams = false;
                info.ProviderFactory = registered.ProviderFactory ?? "";
                info.ConnectionString = registered.ConnectionString ?? "";
                // Without an Open delegate, the report connects by itself with the host's provider
                // and connection string. With one, queries go through the connection the host
                // opens, which needs HostOpenedConnections from the constructor. If that is
                // missing, the exception stops binding with earlier connections already rebound
                // and no host parameters applied.
                if (registered.Open is null)
                {
                    continue;
                }
                info.SqlExecuter = _hostOpened is null
                    ? throw new InvalidOperationException(
                        "A connection the host opens needs the designer's services (AddIxrevoDesigner).")
                    : new HostConnectionExecutor(_hostOpened.Open(registered));
            }
            else if (registered?.Kind == DesignerConnectionKind.Agent)
            {
                // A database reached through an agent hub.
                info.Driver = DriverType.HttpAgent;
                // Each agent setting overwrites the report's value only when present. A hub id
                // that is null, zero or below, or an empty key or install id, keeps what the
                // report had.
                if (registered.HubDatabaseId is > 0)
                {
                    info.HttpAgentHubDatabaseId = registered.HubDatabaseId.Value;
                }
                if (!string.IsNullOrEmpty(registered.ApiKey))
                {
                    info.HttpAgentApiKey = registered.ApiKey;
                }
                if (!string.IsNullOrEmpty(registered.InstallId))
                {
                    info.HttpAgentInstallId = registered.InstallId;
                }
            }
            else if (!_connections.AllowReportConnections)
            {
                // Report connections are not allowed: bind to an inert provider.
                info.Driver = DriverType.DotNet;
                info.LoadParams = false;
                // The report's own provider and connection string are replaced, so its stored
                // connection details are never used in this case.
                info.ProviderFactory = "Ixrevo.Designer.UnknownConnection";
                info.ConnectionString = UnknownConnectionFactory.ConnectionStringFor(info.Alias ?? "");
            }
        }
        ApplyHostParameters(report);
    }

    /// <summary>
    /// The host's fixed (unprompted) parameter values, matched by alias
    /// (case-insensitive).
    /// </summary>
    private void ApplyHostParameters(Report report)
    {
        if (_hostParameters is null)
        {
            return;
        }
        foreach (var (alias, value) in _hostParameters.Values)
        {
            // Only the first parameter with a matching alias receives the value; host values that
            // name no parameter are skipped.
            var param = report.Params.Cast<Param>()
                .FirstOrDefault(p => string.Equals(p.Alias, alias, StringComparison.OrdinalIgnoreCase));
            if (param is null)
            {
                continue;
            }
            // The value is assigned as a variant of its own type, and the
            // last value follows it.
            param.Value = Variant.VariantFromObject(value);
            // LastValue is set as well, which ApplyParameters in the execution service does not
            // do.
            param.LastValue = param.Value;
        }
    }
}
