/*
 * Keeps connection aliases in an INI-style file with one section per alias, reparsing the whole
 * file into ConnectionDefinition objects on every call and rewriting it whole on every change.
 * Agent aliases carry a hub id and key, while direct aliases carry a provider and Param.* entries
 * from which the connection string is rebuilt on reading. Save and Delete do their read, change
 * and rewrite under one lock, so two changes made through this instance cannot lose each other's
 * edits. File paths under the data folder are written relative to it and resolved back to full
 * paths on reading, and unknown keys travel through Extra so they survive a rewrite.
 */
using System.Text;
using Ixrevo.Server.Configuration;

namespace Ixrevo.Server.Connections;

/// <summary>
/// One alias as read from the file; Parse sets Kind to "agent" or "direct", and Write writes any
/// Kind other than "agent" as a direct connection.
/// </summary>
public sealed class ConnectionDefinition
{
    public string Alias { get; set; } = "";
    public string Kind { get; set; } = "agent";

    public long? HubDatabaseId { get; set; }
    public string? ApiKey { get; set; }

    public string? ProviderFactory { get; set; }
    /// <summary>
    /// Parameters and Extra compare keys ignoring case, matching how keys are read from the file.
    /// </summary>
    public Dictionary<string, string> Parameters { get; set; } = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// For a direct alias read from the file this is rebuilt from Parameters whenever any exist, so
    /// it reflects them rather than the stored text.
    /// </summary>
    public string? ConnectionString { get; set; }

    /// <summary>Keys this server does not use; kept untouched</summary>
    public Dictionary<string, string> Extra { get; set; } = new(StringComparer.OrdinalIgnoreCase);
}

/// <summary>
/// Persists the aliases this server offers, in the .ini format the designers read,
/// so a connections file can be shared between them.
/// </summary>
public sealed class ConnectionsStore
{
    /// <summary>
    /// These are the DriverName texts for each kind; reading only checks whether DriverName
    /// contains 'Agent'.
    /// </summary>
    public const string AgentDriverName = "Ixrevo AI Agent";
    public const string DirectDriverName = "ADO.NET";

    private readonly ServerPaths _paths;
    /// <summary>
    /// Guards every file access in this instance so a Save or Delete cannot interleave with another
    /// call.
    /// </summary>
    private readonly object _gate = new();

    public ConnectionsStore(ServerPaths paths)
    {
        _paths = paths;
    }

    public IReadOnlyList<ConnectionDefinition> List()
    {
        // Each call reparses the file, so hand edits show up at once; the list is sorted by alias
        // ignoring case.
        lock (_gate) return Parse().Values.OrderBy(c => c.Alias, StringComparer.OrdinalIgnoreCase).ToList();
    }

    public ConnectionDefinition? Get(string alias)
    {
        // Lookup ignores case, so 'sales' finds the section [SALES].
        lock (_gate) return Parse().TryGetValue(alias, out var c) ? c : null;
    }

    public void Save(ConnectionDefinition definition)
    {
        // Aliases go in section headers, which cannot contain these
        if (string.IsNullOrWhiteSpace(definition.Alias) || definition.Alias.Any(ch => "[]=".Contains(ch)))
        {
            throw new ArgumentException("Invalid alias");
        }
        // Aliases are stored trimmed and upper-cased, e.g. ' sales ' becomes 'SALES', and the
        // definition passed in is changed for the caller too.
        definition.Alias = definition.Alias.Trim().ToUpperInvariant();

        lock (_gate)
        {
            var all = Parse();
            if (all.TryGetValue(definition.Alias, out var previous))
            {
                // A form saves the definition it used; a secret that came back empty
                // keeps the value already saved
                if (string.IsNullOrEmpty(definition.ApiKey)) definition.ApiKey = previous.ApiKey;
                // Only password-like parameters are carried over, e.g. an empty Password keeps the
                // stored one, while an empty Host stays empty and is then left out by Write.
                foreach (var (name, old) in previous.Parameters)
                {
                    if (ConnectionParameters.IsPasswordName(name) &&
                        string.IsNullOrEmpty(definition.Parameters.GetValueOrDefault(name)))
                    {
                        definition.Parameters[name] = old;
                    }
                }
                // Extra keys from the stored section are kept, and the incoming definition's
                // values win when both have the same key.
                foreach (var (key, value) in previous.Extra) definition.Extra.TryAdd(key, value);
            }
            // An existing section with the same alias, ignoring case, is replaced; any other alias
            // adds a new section.
            all[definition.Alias] = definition;
            Write(all.Values);
        }
    }

    public void Delete(string alias)
    {
        lock (_gate)
        {
            var all = Parse();
            // The file is rewritten only when the alias existed, so deleting an unknown alias
            // leaves it untouched.
            if (all.Remove(alias)) Write(all.Values);
        }
    }

    /// <summary>
    /// Reads the file line by line, gathering each section's key=value pairs in raw and converting
    /// them when the next header or the end of the file is reached.
    /// </summary>
    private Dictionary<string, ConnectionDefinition> Parse()
    {
        var result = new Dictionary<string, ConnectionDefinition>(StringComparer.OrdinalIgnoreCase);
        if (!File.Exists(_paths.ConnectionsFile)) return result;

        ConnectionDefinition? current = null;
        var raw = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        void Flush()
        {
            // Lines before the first header have no current alias, so there is nothing to store.
            if (current == null) return;
            // A DriverName mentioning 'Agent' marks an agent alias; anything else is a direct connection
            var driver = raw.GetValueOrDefault("DriverName") ?? "";
            var isAgent = driver.Contains("Agent", StringComparison.OrdinalIgnoreCase);
            current.Kind = isAgent ? "agent" : "direct";
            // A missing or non-numeric id gives null.
            current.HubDatabaseId = long.TryParse(raw.GetValueOrDefault("HubDatabaseId"), out var id) ? id : null;
            current.ApiKey = raw.GetValueOrDefault("ApiKey");
            current.ProviderFactory = raw.GetValueOrDefault("ProviderFactory");
            current.ConnectionString = raw.GetValueOrDefault("ConnectionString");
            foreach (var (key, value) in raw)
            {
                // Keys already mapped above are skipped; Param.X becomes parameter X, e.g.
                // Param.Port=5432 gives Parameters["Port"], and every other key goes to Extra.
                switch (key.ToLowerInvariant())
                {
                    case "drivername":
                    case "hubdatabaseid":
                    case "apikey":
                    case "providerfactory":
                    case "connectionstring":
                        break;
                    default:
                        if (key.StartsWith("Param.", StringComparison.OrdinalIgnoreCase))
                            current.Parameters[key[6..]] = value;
                        else
                            current.Extra[key] = value;
                        break;
                }
            }

            // A direct alias without Param.* entries has its parameters split out of the stored
            // ConnectionString; a string the provider cannot parse leaves them empty.
            if (current.Kind == "direct" && current.Parameters.Count == 0 && !string.IsNullOrEmpty(current.ConnectionString)
                && !string.IsNullOrEmpty(current.ProviderFactory))
            {
                try { current.Parameters = ConnectionParameters.Parse(current.ProviderFactory, current.ConnectionString); }
                catch { }
            }

            // A relative path is resolved against this server's data folder
            foreach (var key in current.Parameters.Keys.ToList())
            {
                // This runs for every parameter of every kind; FromPortablePath changes only
                // values that resolve under the data folder.
                current.Parameters[key] = FromPortablePath(current.ProviderFactory, key, current.Parameters[key]);
            }

            // A direct connection's connection string is rebuilt from its parameters
            if (current.Kind == "direct" && current.Parameters.Count > 0 && !string.IsNullOrEmpty(current.ProviderFactory))
            {
                // Rebuilding from the resolved parameters puts full file paths into the connection
                // string; if the build throws, the stored text is kept.
                try { current.ConnectionString = ConnectionParameters.Build(current.ProviderFactory, current.Parameters); }
                catch { }
            }

            // A later section with the same alias, ignoring case, replaces an earlier one.
            result[current.Alias] = current;
        }

        foreach (var line in File.ReadAllLines(_paths.ConnectionsFile))
        {
            var trimmed = line.Trim();
            // Blank lines and lines starting with ';' or '#' are comments.
            if (trimmed.Length == 0 || trimmed.StartsWith(';') || trimmed.StartsWith('#')) continue;
            if (trimmed.StartsWith('[') && trimmed.EndsWith(']'))
            {
                Flush();
                // A new header first stores the previous section; the alias is the trimmed text
                // between the brackets.
                current = new ConnectionDefinition { Alias = trimmed[1..^1].Trim() };
                raw = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            }
            else
            {
                var eq = trimmed.IndexOf('=');
                // Lines without '=', with '=' first, or before any header are skipped; the value
                // keeps any further '=', e.g. ConnectionString=Host=a;Port=1.
                if (eq <= 0 || current == null) continue;
                raw[trimmed[..eq].Trim()] = trimmed[(eq + 1)..].Trim();
            }
        }
        // Stores the last section, which no following header closes.
        Flush();
        return result;
    }

    /// <summary>
    /// The whole text is written to a temporary file first and then moved over the connections
    /// file, so that file is replaced in one step only after everything is written.
    /// </summary>
    private void Write(IEnumerable<ConnectionDefinition> connections)
    {
        var builder = new StringBuilder();
        builder.AppendLine("; Ixrevo connections: one section per alias, the same format the Delphi and C# designers read.");
        builder.AppendLine("; Managed by Ixrevo Server; edits by hand are kept.");

        foreach (var connection in connections.OrderBy(c => c.Alias, StringComparer.OrdinalIgnoreCase))
        {
            builder.AppendLine();
            builder.AppendLine($"[{connection.Alias}]");
            if (connection.Kind == "agent")
            {
                builder.AppendLine("DriverName=Ixrevo AI Agent");
                // HubDatabaseId is written only when it is positive, and agent sections never get
                // Param.* or ConnectionString lines.
                if (connection.HubDatabaseId is > 0) builder.AppendLine($"HubDatabaseId={connection.HubDatabaseId}");
                if (!string.IsNullOrEmpty(connection.ApiKey)) builder.AppendLine($"ApiKey={connection.ApiKey}");
            }
            else
            {
                builder.AppendLine("DriverName=ADO.NET");
                if (!string.IsNullOrEmpty(connection.ProviderFactory))
                    builder.AppendLine($"ProviderFactory={connection.ProviderFactory}");
                foreach (var (name, value) in connection.Parameters.OrderBy(kv => kv.Key, StringComparer.OrdinalIgnoreCase))
                {
                    // Empty parameters are left out, and file paths under the data folder are
                    // written relative to it.
                    if (!string.IsNullOrEmpty(value)) builder.AppendLine($"Param.{name}={ToPortablePath(value)}");
                }
                if (!string.IsNullOrEmpty(connection.ConnectionString))
                    builder.AppendLine($"ConnectionString={connection.ConnectionString}");
            }
            // Extra keys follow for both kinds, unchanged and in their stored order.
            foreach (var (key, value) in connection.Extra) builder.AppendLine($"{key}={value}");
        }

        var path = _paths.ConnectionsFile + ".tmp";
        // UTF-8 without a byte order mark.
        File.WriteAllText(path, builder.ToString(), new UTF8Encoding(false));
        File.Move(path, _paths.ConnectionsFile, overwrite: true);
    }

    /// <summary>
    /// Resolves relative file names among the parameters against DataPath, as the saved aliases do
    /// </summary>
    public Dictionary<string, string?> Resolve(string provider, IReadOnlyDictionary<string, string?> parameters)
    {
        // Applies the same path resolution that reading the file applies, so parameters that are
        // not saved yet point to the same files as saved ones.
        var result = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase);
        foreach (var (name, value) in parameters)
        {
            result[name] = FromPortablePath(provider, name, value);
        }
        return result;
    }

    /// <summary>A database under DataPath is saved as a portable (relative) path, so it works on any server running this configuration</summary>
    private string? ToPortablePath(string? value)
    {
        // Empty, null and relative values are returned unchanged.
        if (string.IsNullOrEmpty(value) || !Path.IsPathRooted(value)) return value;
        string full, root;
        try
        {
            full = Path.GetFullPath(value);
        }
        catch { return value; }
        // The root ends in exactly one separator, so a folder such as /data2 does not count as
        // inside /data.
        root = Path.GetFullPath(_paths.DataPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
               + Path.DirectorySeparatorChar;
        // Only a database inside DataPath is portable
        if (!full.StartsWith(root, OperatingSystem.IsWindows() ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal))
            return value;
        // E.g. with DataPath /srv/data, /srv/data/db/a.fdb is written as db/a.fdb, always with '/'
        // separators.
        return full[root.Length..].Replace('\\', '/');
    }

    /// <summary>A relative file name that exists under DataPath (or any SQLite data source file name) points into DataPath</summary>
    private string? FromPortablePath(string? provider, string name, string? value)
    {
        // Rooted values, and values containing '=' such as an embedded connection string, are left
        // unchanged.
        if (string.IsNullOrEmpty(value) || Path.IsPathRooted(value) || value.Contains('=')) return value;
        // A SQLite DataSource is resolved even when the file does not exist yet, except names
        // starting with ':' or 'file:'.
        var sqliteDataSource = string.Equals(provider, "SQLiteCore", StringComparison.OrdinalIgnoreCase)
                               && string.Equals(name, "DataSource", StringComparison.OrdinalIgnoreCase)
                               && !value.StartsWith(':') && !value.StartsWith("file:", StringComparison.OrdinalIgnoreCase);
        string candidate;
        try { candidate = Path.GetFullPath(Path.Combine(_paths.DataPath, value)); }
        catch { return value; }
        // Any other relative value becomes a full path only if that file exists, e.g. db/a.fdb
        // turns into /srv/data/db/a.fdb, while 'localhost' stays as written.
        if (!sqliteDataSource && !File.Exists(candidate)) return value;
        return candidate;
    }
}
