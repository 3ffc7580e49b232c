/*
 * Persists the server's folder aliases in server.json and serves them to the report folder tree
 * through IReportFolders. ServerConfigStore reads the file once under a lock, gives an empty alias
 * map the INFORMES default and writes it back, and caches the result; Save writes the file and
 * replaces the cache, and FolderOf turns an alias into a real folder.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Ixrevo.Server.Configuration;

/// server.json in the data folder: the folder aliases of the server. Absent keys keep
/// their defaults.
public sealed class ServerConfig
{
    /// Folder aliases of the folder tree: alias name to folder, relative paths resolved
    /// against the reports folder of the data folder. When none is configured,
    /// "INFORMES" points at the reports folder itself.
    [JsonPropertyName("aliases")]
    public Dictionary<string, string> Aliases { get; set; } =
        new(StringComparer.OrdinalIgnoreCase);
}

public sealed class ServerConfigStore(ServerPaths paths,
    Microsoft.Extensions.Logging.ILogger<ServerConfigStore> logger)
    : Ixrevo.Designer.Server.IReportFolders
{
    private readonly ServerPaths _paths = paths;
    private readonly Microsoft.Extensions.Logging.ILogger<ServerConfigStore> _logger = logger;

    /// <summary>
    /// Once set, Load returns this without reading server.json again; only Save replaces it.
    /// </summary>
    private ServerConfig? _cached;
    private readonly object _gate = new();

    public ServerConfig Load()
    {
        lock (_gate)
        {
            if (_cached is not null)
            {
                return _cached;
            }
            ServerConfig config;
            if (File.Exists(_paths.ServerConfigFile))
            {
                try
                {
                    config = JsonSerializer.Deserialize<ServerConfig>(
                        File.ReadAllText(_paths.ServerConfigFile), JsonOptions) ?? new ServerConfig();
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "server.json could not be read; starting with the default alias");
                    config = new ServerConfig();
                    // Keep the unreadable file on disk: the default is used in memory only.
                    config.Aliases["INFORMES"] = ".";
                }
            }
            else
            {
                config = new ServerConfig();
            }
            // Deserializing gives a case-sensitive dictionary; alias names ignore case.
            config.Aliases = new Dictionary<string, string>(config.Aliases, StringComparer.OrdinalIgnoreCase);
            if (config.Aliases.Count == 0)
            {
                config.Aliases["INFORMES"] = ".";
                // Save takes the same lock while Load holds it; C# locks are reentrant for the
                // owning thread, so this does not deadlock.
                Save(config);
            }
            _cached = config;
            return config;
        }
    }

    public void Save(ServerConfig config)
    {
        lock (_gate)
        {
            File.WriteAllText(_paths.ServerConfigFile, JsonSerializer.Serialize(config, JsonOptions));
            _cached = config;
        }
    }

    public IEnumerable<string> Aliases() => Load().Aliases.Keys;

    /// Folder of an alias: relative paths resolved against the reports folder, created
    /// when missing. Null when the alias is not configured.
    public string? FolderOf(string alias)
    {
        var config = Load();
        if (!config.Aliases.TryGetValue(alias, out var configured))
        {
            return null;
        }
        // With the default "." the alias resolves to the reports folder itself; "Ventas" gives the
        // Ventas folder inside it, while a rooted path is used unchanged.
        var resolved = Path.IsPathRooted(configured)
            ? configured
            : Path.GetFullPath(Path.Combine(_paths.ReportsPath, configured));
        Directory.CreateDirectory(resolved);
        return resolved;
    }

    /// <summary>
    /// Case-insensitive names also accept an "Aliases" key; indentation keeps the saved file
    /// readable by hand.
    /// </summary>
    private static readonly JsonSerializerOptions JsonOptions = new()
    {
        WriteIndented = true,
        PropertyNameCaseInsensitive = true
    };
}
