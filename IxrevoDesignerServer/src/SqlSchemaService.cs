using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Linq;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Caching.Memory;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Stateless apart from the injected services and the shared memory cache, so concurrent calls for
/// the same alias can each read and write the same schema file.
/// </summary>
public sealed class SqlSchemaService
{
    private readonly IDesignerConnections _connections;
    /// <summary>
    /// Null when the server has no agent schema listing; FromHubAsync then returns an error schema,
    /// AgentSchemasAsync returns an empty list and GenerateFileAsync keeps the previous file's
    /// dialect.
    /// </summary>
    private readonly IAgentSchemaSource _agentSchemas;
    /// <summary>
    /// Required by both KeepsFile and IsAgent for an agent connection to be file-backed; without
    /// it, agent connections always go to FromHubAsync.
    /// </summary>
    private readonly IAgentCatalog _agentCatalog;
    /// <summary>
    /// When set, GetAsync asks it first, and any non-null answer bypasses the file, Hub and catalog
    /// sources entirely.
    /// </summary>
    private readonly IDesignerSchemaSource _hostSchemas;
    /// <summary>
    /// Used only by FromCatalog, and only for definitions whose Open is set; without it such
    /// connections are created from their provider factory like any other.
    /// </summary>
    private readonly HostOpenedConnections _hostOpened;
    private readonly IMemoryCache _cache;
    private readonly ILogger<SqlSchemaService> _logger;

    /// <summary>
    /// Lifetime of a successful live catalog read in the memory cache; failed reads are never
    /// stored, and a refresh skips the lookup but the new read replaces the entry.
    /// </summary>
    private static readonly TimeSpan CacheFor = TimeSpan.FromMinutes(5);

    /// <summary>
    /// The last four dependencies are optional: each null switches off the path that needs it, as
    /// the null checks in GetAsync, FromHubAsync, FromCatalog, IsAgent and AgentSchemasAsync show.
    /// </summary>
    public SqlSchemaService(IDesignerConnections connections,
        IMemoryCache cache, ILogger<SqlSchemaService> logger,
        IAgentSchemaSource agentSchemas = null, IDesignerSchemaSource hostSchemas = null,
        HostOpenedConnections hostOpened = null, IAgentCatalog agentCatalog = null)
    {
        _connections = connections;
        _agentSchemas = agentSchemas;
        _agentCatalog = agentCatalog;
        _hostSchemas = hostSchemas;
        _hostOpened = hostOpened;
        _cache = cache;
        _logger = logger;
    }

    /// <summary>The table count above which a catalog counts as large; it is handed to the
    /// generation of the schema file.</summary>
    public int LargeCatalogThreshold { get; init; } = 5000;

    /// <summary>
    /// One column as the designer sees it: DataType holds a coarse designer type (Integer, Numeric,
    /// Boolean, TimeStamp, Date, TextLong or String from the mappings below), while DetectedType
    /// holds the provider's declared type name or the CLR type name.
    /// </summary>
    public sealed class SchemaColumn
    {
        public string Name { get; set; } = "";

        public string DataType { get; set; } = "String";

        public string Context { get; set; } = "";

        public bool IsPrimaryKey { get; set; }

        public List<AllowedValue> AllowedValues { get; set; }

        public string DetectedType { get; set; } = "";
    }

    public sealed class AllowedValue
    {
        public string Value { get; set; } = "";
        public string Label { get; set; } = "";
    }

    /// <summary>
    /// SourceColumns and TargetColumns are parallel lists: entry i of one pairs with entry i of the
    /// other, as every builder in this class appends them together row by row.
    /// </summary>
    public sealed class SchemaForeignKey
    {
        public string ConstraintName { get; set; } = "";

        public string TargetTable { get; set; } = "";

        public List<string> SourceColumns { get; set; } = new();

        public List<string> TargetColumns { get; set; } = new();

        public string RelationshipContext { get; set; } = "";
    }

    public sealed class SchemaTable
    {
        public string Name { get; set; } = "";

        public string Context { get; set; } = "";

        public List<SchemaColumn> Columns { get; set; } = new();

        public List<SchemaForeignKey> ForeignKeys { get; set; } = new();
    }

    /// <summary>
    /// The result of GetAsync; Error and tables can both be set, as when FromFileAsync returns a
    /// stale file together with the read error.
    /// </summary>
    public sealed class SqlSchema
    {
        public string Alias { get; set; } = "";

        /// <summary>direct / agent / unknown.</summary>
        public string Kind { get; set; } = "unknown";

        public long? HubDatabaseId { get; set; }

        public long? HubSchemaId { get; set; }

        public string Dialect { get; set; } = "Default";

        /// <summary>Every table of the schema with its columns and foreign keys.</summary>
        public List<SchemaTable> SchemaTables { get; set; } = new();

        /// <summary>The named subschemas saved in the schema file.</summary>
        public List<NamedSubschema> Schemas { get; set; } = new();

        /// <summary>When set, the schema could not be read.</summary>
        public string Error { get; set; }

        public List<Ixrevo.Reporting.LocalRelationRef> ExcludedRelations { get; set; }

        /// <summary>Where this schema was read from: host / file / hub / catalog.</summary>
        public string Source { get; set; } = "";
    }

    /// <summary>
    /// A named subset of tables; SaveSubschemasAsync reads the columns of the tables it names
    /// before storing it.
    /// </summary>
    public sealed class NamedSubschema
    {
        public string Name { get; set; } = "";

        public string Description { get; set; } = "";

        public List<string> Tables { get; set; } = new();

        public Dictionary<string, List<string>> Columns { get; set; }

        public List<Ixrevo.Reporting.LocalRelationRef> ExcludedRelations { get; set; }
    }

    public async Task<SqlSchema> GetAsync(string alias, bool refresh, CancellationToken ct)
    {
        // A null alias becomes empty and blanks are trimmed, so the connection lookup and the
        // cache key below see the same name.
        alias = (alias ?? "").Trim();
        var connection = _connections.Find(alias);
        if (connection == null)
        {
            // An unknown alias is reported through Error, not thrown, so callers always get a
            // schema object.
            return new SqlSchema { Alias = alias, Error = "Database alias not found: " + alias };
        }

        // A schema forwarded by the hosting designer goes first; when it delivers none, the
        // local sources are read.
        if (_hostSchemas != null)
        {
            var forwarded = await _hostSchemas.GetAsync(alias, refresh, ct);
            if (forwarded != null)
            {
                return WithSource(forwarded, "host");
            }
        }

        if (connection.Kind == DesignerConnectionKind.Agent)
        {
            // A schema file kept in the local folder goes first, otherwise the Hub's schema.
            var local = FileOf(alias);
            // LoadFile turns an unreadable file into null, so a broken file sends the request to
            // the Hub instead of failing; FromFileAsync loads the file again itself.
            if (local.HasValue && LoadFile(local.Value.Folder, alias) != null)
            {
                // AsAgent marks the file-built schema as agent and copies the Hub database id,
                // whatever Kind the file conversion produced.
                return WithSource(AsAgent(await FromFileAsync(
                    local.Value.Folder, alias, connection, refresh, null, ct), connection), "file");
            }

            // FromHubAsync is reached when the agent connection has no usable folder or file; a
            // missing Hub id, listing service or key comes back as Error.
            return WithSource(await FromHubAsync(alias, connection, ct), "hub");
        }

        // Only a direct connection of the standalone server is kept in a file; a host-opened one is read from its catalog.
        string localFolder = connection.Open == null ? SqlSchemaFiles.FolderFor(_connections) : null;
        // A null folder here (a host-opened connection, or FolderFor giving none) leads to the
        // live, cached catalog read below.
        if (localFolder != null)
        {
            return WithSource(await FromFileAsync(localFolder, alias, connection, refresh, null, ct), "file");
        }

        // The key joins the upper-cased alias with a 16-hex-digit fingerprint of provider and
        // connection string, e.g. alias "sales" gives "sqlschema_SALES|" plus the digits, so
        // editing a definition misses the old entry and the connection string is not kept in the
        // key.
        string cacheKey = "sqlschema_" + alias.ToUpperInvariant() + "|"
            + Fingerprint(connection.ProviderFactory + "|" + connection.ConnectionString);

        // A cached null counts as a miss; with refresh the cache is not consulted but is
        // overwritten by a successful read.
        if (!refresh && _cache.TryGetValue(cacheKey, out SqlSchema cached) && cached != null)
        {
            return cached;
        }

        // FromCatalog makes blocking ADO.NET calls, so it runs on the thread pool; the token only
        // prevents the task from starting and does not stop a read already under way.
        var schema = WithSource(await Task.Run(() => FromCatalog(alias, connection), ct), "catalog");
        // Only error-free schemas are cached, so a failed read is retried on the next call instead
        // of being served for five minutes.
        if (schema.Error == null)
        {
            _cache.Set(cacheKey, schema, CacheFor);
        }

        return schema;
    }

    /// <summary>
    /// Keeps a Source the schema already carries, so a forwarded or file-built schema that names
    /// its own origin is not relabelled by the caller.
    /// </summary>
    private static SqlSchema WithSource(SqlSchema schema, string source)
    {
        if (string.IsNullOrEmpty(schema.Source))
        {
            schema.Source = source;
        }

        return schema;
    }

    /// <summary>
    /// Mutates and returns the same instance, so callers can wrap the await expression directly.
    /// </summary>
    private static SqlSchema AsAgent(SqlSchema schema, DesignerConnection connection)
    {
        schema.Kind = "agent";
        schema.HubDatabaseId = connection.HubDatabaseId;
        return schema;
    }

    /// <summary>
    /// A stored file that cannot be read counts as no file.
    /// </summary>
    private LocalSchemaFile LoadFile(string folder, string alias)
    {
        try
        {
            return SqlSchemaFiles.Load(folder, alias);
        }
        catch (Exception ex)
        {
            // The failure is logged and swallowed, so GetAsync treats the alias as having no file
            // and falls through to the Hub listing.
            _logger.LogWarning(ex, "The schema file of {Alias} could not be read", alias);
            return null;
        }
    }

    /// <summary>Whether the connection's schema is kept in a local folder: direct connections
    /// of a standalone server, and agent ones with a Hub database.</summary>
    private bool KeepsFile(DesignerConnection connection)
        => connection != null && ((connection.Kind == DesignerConnectionKind.Direct && connection.Open == null)
            || (connection.Kind == DesignerConnectionKind.Agent && connection.HubDatabaseId is > 0 && _agentCatalog != null));

    /// <summary>
    /// Overwrites the named subschemas kept in the schema file; every other part of the file is kept
    /// as it is. Null when the connection's schema is not kept in a local file.
    /// </summary>
    public async Task<SqlSchema> SaveSubschemasAsync(string alias, IEnumerable<NamedSubschema> schemas,
        CancellationToken ct)
    {
        // Same trimming as GetAsync, so the file name and lookup match what reads used.
        alias = (alias ?? "").Trim();
        var connection = _connections.Find(alias);
        // A null folder (unknown alias, host-opened connection, agent without a positive Hub id or
        // catalog, or FolderFor giving none) means nothing is kept locally and the method returns
        // null.
        string folder = KeepsFile(connection) ? SqlSchemaFiles.FolderFor(_connections) : null;
        if (folder == null)
        {
            return null;
        }

        // Unlike LoadFile, an exception from Load propagates here, so an unreadable file stops the
        // save.
        var file = SqlSchemaFiles.Load(folder, alias);
        if (file == null)
        {
            // No file on disk yet: the server reads the schema once and keeps it in the folder.
            var fresh = await FromFileAsync(folder, alias, connection, true, null, ct);
            if (fresh.Error != null)
            {
                // Without a file there is nothing to store subschemas in, so the read error
                // becomes an exception.
                throw new InvalidOperationException(fresh.Error);
            }
            // FromFileAsync only logs a failed write, so a second null Load is where a write
            // failure surfaces.
            file = SqlSchemaFiles.Load(folder, alias)
                ?? throw new InvalidOperationException("The schema file could not be written");
        }

        // The tables the edited subschemas name without read columns are read before the save.
        var edited = schemas.ToList();
        // schemas is materialised first because it is enumerated twice, here and in Clean; a
        // subschema with null Tables counts as naming none, and read failures inside
        // ReadUnreadAsync are only logged, so the save goes on with those tables unread.
        await ReadUnreadAsync(alias, connection, file, edited.SelectMany(s => s.Tables ?? new List<string>()), ct);

        // Only Schemas is replaced; Clean receives the whole file alongside the edited list, and
        // every other part of the file is written back as loaded.
        file.Schemas = SqlSchemaFiles.Clean(file, edited);
        SqlSchemaFiles.Save(folder, file);
        // The returned schema is built from the same file object that was just saved.
        return SqlSchemaFiles.ToSchema(file, alias);
    }

    /// <summary>The folder that keeps a connection's schema file, with its definition; null when the
    /// schema is not kept in a local folder.</summary>
    private (string Folder, DesignerConnection Definition)? FileOf(string alias)
    {
        // Returns the definition with the folder so callers do not look the alias up a second
        // time, and they get exactly the definition KeepsFile accepted.
        var connection = _connections.Find(alias);
        string folder = KeepsFile(connection) ? SqlSchemaFiles.FolderFor(_connections) : null;
        return folder == null ? null : (folder, connection);
    }

    /// <summary>The connection's kept catalog file — its tables with the columns read so far —
    /// reading the catalog and writing the file when it does not exist yet; no file (null) when the
    /// schema is not kept in a local folder.</summary>
    public Task<LocalSchemaFile> GetFileAsync(string alias, bool refresh, CancellationToken ct)
        => GetFileAsync(alias, refresh, null, ct);

    /// <summary>
    /// The kept file, reporting the progress of the read where the schema has to be generated.
    /// </summary>
    public async Task<LocalSchemaFile> GetFileAsync(string alias, bool refresh,
        IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        // Trimmed as in GetAsync, so the file name matches the one the other paths use.
        alias = (alias ?? "").Trim();
        var found = FileOf(alias);
        if (found == null)
        {
            return null;
        }

        // With refresh the stored file is not loaded here; FromFileAsync loads it itself and
        // passes it as the previous file to the merge.
        var existing = refresh ? null : SqlSchemaFiles.Load(found.Value.Folder, alias);
        if (existing != null)
        {
            return existing;
        }

        // no file yet or a full refresh: the server reads the schema (of an agent or directly of the
        // database) and writes the file
        var schema = await FromFileAsync(found.Value.Folder, alias, found.Value.Definition, true, progress, ct);
        // Success is judged by whether a file can now be loaded; on a refresh whose read fails,
        // the previous file still loads and is returned, and the read error is dropped.
        var file = SqlSchemaFiles.Load(found.Value.Folder, alias);
        if (file == null)
        {
            // The error text comes from the failed read when there is one, otherwise this message
            // covers a write that did not happen.
            throw new InvalidOperationException(schema.Error ?? "The schema file could not be written");
        }

        return file;
    }

    /// <summary>The named tables' columns, read and merged into the kept file; null when the schema
    /// is not kept in a folder.</summary>
    public Task<List<LocalSchemaTable>> ReadColumnsAsync(string alias, IEnumerable<string> tables, CancellationToken ct)
        => ReadColumnsAsync(alias, tables, null, ct);

    /// <summary>
    /// Reads the named tables' columns of the agent or the database and returns copies of them; the
    /// columns are also merged into the kept file.
    /// </summary>
    public async Task<List<LocalSchemaTable>> ReadColumnsAsync(string alias, IEnumerable<string> tables,
        IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        alias = (alias ?? "").Trim();
        var found = FileOf(alias);
        if (found == null)
        {
            return null;
        }

        // Blank names are dropped and the rest trimmed and deduplicated case-insensitively,
        // keeping the first spelling: [" Orders", "orders", ""] becomes ["Orders"].
        var names = (tables ?? Enumerable.Empty<string>()).Where(n => !string.IsNullOrWhiteSpace(n))
            .Select(n => n.Trim()).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        // An empty request returns an empty list, not null, and neither generates nor touches any
        // file.
        if (names.Count == 0)
        {
            return new List<LocalSchemaTable>();
        }

        // The file is loaded or generated first, so the read columns have somewhere to be merged;
        // a generation reports through the same progress.
        var file = await GetFileAsync(alias, false, progress, ct) ?? throw new InvalidOperationException("No schema file");
        // The whole read runs on the thread pool: agent definitions go through the agent catalog
        // with their Hub id and API key (IsAgent has already required a positive id), others
        // through a new provider connection that is disposed when the lambda ends.
        var read = await Task.Run(async () =>
        {
            if (IsAgent(found.Value.Definition))
            {
                return await AgentCatalogReader.ReadTableDetailsAsync(_agentCatalog, found.Value.Definition.HubDatabaseId!.Value,
                    found.Value.Definition.ApiKey, names, progress, ct);
            }

            using var connection = NewConnection(found.Value.Definition);
            return await DatabaseCatalogReader.ReadTableDetailsAsync(connection, names, progress, ct);
        }, ct);
        // A cancellation that arrives after the read still stops the merge and the save.
        ct.ThrowIfCancellationRequested();

        // a copy back: the caller merges it with the client's own columns

        var copies = read.Select(Copy).ToList();

        // the file is written back only when the read added columns to it
        if (LocalSchemaStore.MergeColumns(file, read).Count > 0)
        {
            SqlSchemaFiles.Save(found.Value.Folder, file);
        }

        return copies;
    }

    /// <summary>Imports whole subschemas from another catalog file into the given one; the tables the
    /// imported subschemas add without read columns are read first. Null when the schema is not kept
    /// in a folder.</summary>
    public async Task<LocalSchemaImportAllResult> ImportAllAsync(string alias, LocalSchemaFile current,
        LocalSchemaFile imported, bool replace, IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        // Same trimming and folder test as the other file paths; current and imported are taken
        // from the caller, not loaded here.
        alias = (alias ?? "").Trim();
        var found = FileOf(alias);
        if (found == null)
        {
            return null;
        }

        // The columns go into current: its tables brought by the imported subschemas that have no
        // read columns yet.
        var unread = current.UnreadTablesOf(imported);
        if (unread.Count > 0)
        {
            // Unlike ReadUnreadAsync, a read failure here propagates, so the import stops before
            // ImportAll and current keeps whatever columns were read before the failure.
            await Task.Run(async () =>
            {
                if (IsAgent(found.Value.Definition))
                {
                    await AgentCatalogReader.ReadColumnsAsync(current, _agentCatalog, found.Value.Definition.HubDatabaseId!.Value,
                        found.Value.Definition.ApiKey, unread, progress, ct);
                    return;
                }

                using var connection = NewConnection(found.Value.Definition);
                // The direct read uses the async store reader with progress, on a connection
                // disposed when the lambda ends.
                await LocalSchemaStore.ReadColumnsAsync(current, connection, unread, progress, ct);
            }, ct);
            ct.ThrowIfCancellationRequested();
        }

        // This method calls no Save; the merged result goes back to the caller, and the file on
        // disk changes only through a later save.
        return current.ImportAll(imported, replace);
    }

    /// <summary>Saves an edited file: the client's edits are applied to the stored file and the
    /// result is written; null when the schema is not kept in a folder.</summary>
    public async Task<LocalSchemaFile> SaveFileAsync(string alias, LocalSchemaFile edited, CancellationToken ct)
    {
        alias = (alias ?? "").Trim();
        var found = FileOf(alias);
        if (found == null)
        {
            return null;
        }

        // The stored file is loaded or, when missing, generated; the client's edits are applied to
        // it, not written as sent.
        var onDisk = await GetFileAsync(alias, false, ct) ?? throw new InvalidOperationException("No schema file");

        // The tables the edited subschemas name and the edited tables with read columns are read into
        // the file on disk when it has no columns of them yet.
        var held = (edited.Schemas ?? new List<LocalSubschema>()).SelectMany(s => s.Tables ?? new List<string>())
            .Concat((edited.Tables ?? new List<LocalSchemaTable>())
                .Where(t => t != null && LocalSchemaStore.IsRead(t)).Select(t => t.Name));
        // Names may repeat or already be read; ReadUnreadAsync filters them, and its read failures
        // are only logged, so the edits are still applied and saved while the source is offline.
        await ReadUnreadAsync(alias, found.Value.Definition, onDisk, held, ct);
        // ApplyEdits takes the disk file, now holding any newly read columns, together with the
        // client's file; its result is both written and returned.
        var file = SqlSchemaFiles.ApplyEdits(onDisk, edited);
        SqlSchemaFiles.Save(found.Value.Folder, file);
        return file;
    }

    /// <summary>The names among <paramref name="tables"/> the file has no read columns of, read in one
    /// reading and merged into the file.</summary>
    private async Task ReadUnreadAsync(string alias, DesignerConnection definition, LocalSchemaFile file,
        IEnumerable<string> tables, CancellationToken ct)
    {
        // UnreadTables picks, from the given names, those the file has no read columns of; an
        // empty pick opens no connection at all.
        var unread = LocalSchemaStore.UnreadTables(file, tables);
        if (unread.Count == 0)
        {
            return;
        }

        // When the columns cannot be read — the agent is offline, the database is down — the
        // unread tables stay as they are.
        try
        {
            // Agent reads go through the async catalog reader without progress; direct reads call
            // the synchronous LocalSchemaStore.ReadColumns on a new connection; both run on the
            // thread pool and write straight into file.
            await Task.Run(async () =>
            {
                if (IsAgent(definition))
                {
                    await AgentCatalogReader.ReadColumnsAsync(file, _agentCatalog, definition.HubDatabaseId!.Value,
                        definition.ApiKey, unread, null, ct);
                    return;
                }

                using var connection = NewConnection(definition);
                LocalSchemaStore.ReadColumns(file, connection, unread);
            }, ct);
        }
        catch (Exception ex) when (ex is not OperationCanceledException)
        {
            // Cancellation passes through so a cancelled save stops; any other failure is logged
            // with the joined table list, e.g. "Orders, Lines", and the method returns normally.
            _logger.LogWarning(ex, "The columns of {Tables} of {Alias} could not be read",
                string.Join(", ", unread), alias);
        }
    }

    /// <summary>
    /// The same agent test as in KeepsFile, so any agent definition that FileOf gave a folder for
    /// passes it and is read through the agent catalog rather than a provider connection.
    /// </summary>
    private bool IsAgent(DesignerConnection definition)
        => definition.Kind == DesignerConnectionKind.Agent && definition.HubDatabaseId is > 0 && _agentCatalog != null;

    /// <summary>A new, not yet opened connection of a direct definition.</summary>
    private static System.Data.Common.DbConnection NewConnection(DesignerConnection definition)
    {
        // GetFactory throws for a provider name that is not registered; the empty-string fallback
        // only avoids a null argument. The connection is returned closed and each caller disposes
        // it.
        var factory = System.Data.Common.DbProviderFactories.GetFactory(definition.ProviderFactory ?? "");
        var connection = factory.CreateConnection()
            ?? throw new InvalidOperationException("it gives no connection");
        connection.ConnectionString = definition.ConnectionString ?? "";
        return connection;
    }

    /// <summary>
    /// A deep copy: new column and foreign key objects and new column-name lists, so nothing
    /// mutable is shared with the source table.
    /// </summary>
    private static LocalSchemaTable Copy(LocalSchemaTable t) => new()
    {
        Name = t.Name,
        Context = t.Context,
        Columns = t.Columns.Select(c => new LocalSchemaColumn
        {
            Name = c.Name, DataType = c.DataType, Context = c.Context, IsPrimaryKey = c.IsPrimaryKey, DetectedType = c.DetectedType
        }).ToList(),
        ForeignKeys = t.ForeignKeys.Select(fk => new LocalSchemaForeignKey
        {
            ConstraintName = fk.ConstraintName, TargetTable = fk.TargetTable,
            SourceColumns = new List<string>(fk.SourceColumns), TargetColumns = new List<string>(fk.TargetColumns),
            RelationshipContext = fk.RelationshipContext
        }).ToList()
    };

    /// <summary>The first rows of a table of the kept schema: its column names and the values as
    /// invariant text; null when the schema is not kept in a folder.</summary>
    public Task<(List<string>, List<List<string>>)?> PreviewAsync(string alias, string table, int maxRows,
        CancellationToken ct)
        => PreviewAsync(alias, table, maxRows, null, ct);

    public async Task<(List<string>, List<List<string>>)?> PreviewAsync(string alias, string table, int maxRows,
        IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        // Same trimming and folder test as the other file paths; a non-kept schema gives null
        // rather than an error.
        alias = (alias ?? "").Trim();
        var found = FileOf(alias);
        if (found == null)
        {
            return null;
        }

        var definition = found.Value.Definition;
        // The kept file is loaded or generated first, because the table name must be checked
        // against it before any query is built.
        var file = await GetFileAsync(alias, false, progress, ct);
        // The table must be in the kept file, matched case-insensitively after trimming; the
        // file's own spelling (known.Name) is what gets queried, so only catalogued names reach
        // the SQL text.
        var known = file?.Tables.FirstOrDefault(t =>
                string.Equals(t.Name, (table ?? "").Trim(), StringComparison.OrdinalIgnoreCase))
            ?? throw new InvalidOperationException("The table " + table + " is not in the schema of " + alias);

        // For an agent the query runs remotely; the tracker is stepped by hand through connecting,
        // executing, the fetched row count and finish so the client sees the same stages as a
        // direct read.
        if (IsAgent(definition))
        {
            var tracker = new DatabaseReadTracker(progress);
            tracker.Connecting();
            tracker.Executing();
            var preview = await _agentCatalog.PreviewAsync(definition.HubDatabaseId!.Value, definition.ApiKey,
                known.Name, maxRows, ct);
            ct.ThrowIfCancellationRequested();
            tracker.Fetched(preview.Item2.Count);
            tracker.Finish();
            return preview;
        }

        // The direct read runs on the thread pool with its own factory, rather than NewConnection,
        // because the factory's command builder is needed for quoting.
        return await Task.Run(async () =>
        {
            var tracker = new DatabaseReadTracker(progress);
            try
            {
                var factory = DbProviderFactories.GetFactory(definition.ProviderFactory ?? "");
                using var connection = factory.CreateConnection()
                    ?? throw new InvalidOperationException("it gives no connection");
                connection.ConnectionString = definition.ConnectionString ?? "";
                // Opening through the tracker reports the connecting stage and honours the token.
                await tracker.OpenAsync(connection, ct);

                // CreateCommandBuilder may give null; each part is then used unquoted, as is any
                // part the builder refuses with NotSupportedException.
                var builder = factory.CreateCommandBuilder();
                using var command = connection.CreateCommand();
                // A dotted name is split and each part quoted separately, e.g. sales.Orders
                // becomes "sales"."Orders" with a builder that quotes in double quotes, so the
                // schema prefix stays a separate identifier.
                command.CommandText = "SELECT * FROM " + string.Join(".", known.Name.Split('.').Select(part =>
                {
                    try
                    {
                        return builder?.QuoteIdentifier(part) ?? part;
                    }
                    catch (NotSupportedException)
                    {
                        return part;
                    }
                }));

                using var reader = await tracker.ExecuteReaderAsync(command, CommandBehavior.Default, ct);
                // Column names are taken from the reader before any row, so a table with no rows,
                // or a maxRows of zero or less, still returns its columns.
                var columns = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToList();
                var rows = new List<List<string>>();
                // The loop stops at maxRows rows or at the end of the data, whichever comes first.
                while (rows.Count < maxRows && await tracker.ReadAsync(reader, ct))
                {
                    // DBNull becomes null and every other value invariant-culture text, so 1234.5
                    // is "1234.5" whatever the server's locale.
                    rows.Add(Enumerable.Range(0, reader.FieldCount)
                        .Select(i => reader.IsDBNull(i)
                            ? null
                            : Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture))
                        .ToList());
                }

                // the rest of the rows is not needed
                try { command.Cancel(); } catch { }
                // Finish is reached only when the rows were read without an exception.
                tracker.Finish();
                return (columns, rows);
            }
            catch (Exception ex) when (ct.IsCancellationRequested && ex is not OperationCanceledException)
            {
                // Once the token is set, any provider exception (often the one raised by the abort
                // itself) is rethrown as a cancellation with the original as inner exception, so
                // callers handle a single kind of failure.
                throw new OperationCanceledException(ex.Message, ex, ct);
            }
        }, ct);
    }

    /// <summary>
    /// The schemas of the agent databases the given test allows, one per Hub database and schema,
    /// each under the first alias that points at it.
    /// </summary>
    public async Task<List<AgentSchema>> AgentSchemasAsync(Func<string, bool> mayUse, CancellationToken ct)
    {
        // Returns an empty list, never null, when there is no listing service or no permitted
        // agent connection.
        var result = new List<AgentSchema>();
        if (_agentSchemas == null)
        {
            return result;
        }

        // Only the connections the caller may use are asked of the agent, through each one's own key.
        var connections = _connections.List()
            .Where(c => c.Kind == DesignerConnectionKind.Agent
                && c.HubDatabaseId is > 0 && mayUse(c.Alias))
            .ToList();
        if (connections.Count == 0)
        {
            return result;
        }

        // One listing per distinct key.
        var keys = connections.Select(Key).Distinct(StringComparer.Ordinal).ToList();
        // Listings run in parallel, one per distinct key, and the empty key is passed as null;
        // three aliases sharing one key plus one alias without a key make two calls.
        var listed = await Task.WhenAll(keys.Select(k => _agentSchemas.ListAsync(k.Length == 0 ? null : k, ct)));
        // Zip pairs each key with its listing by position, which holds because WhenAll returns
        // results in the order of its tasks.
        var byKey = keys.Zip(listed).ToDictionary(p => p.First, p => p.Second, StringComparer.Ordinal);

        // Every alias that points at an agent database lists it, each database and schema once.
        var emitted = new HashSet<(long, long?)>();
        // Connections are walked in List order, so the first alias pointing at a database is the
        // one the entry carries.
        foreach (var connection in connections)
        {
            foreach (var d in byKey[Key(connection)])
            {
                // A listed database is skipped when its Hub id is not this alias's id, or when its
                // (database, schema) pair was already emitted; aliases A and B both on database 7
                // give one entry, under A.
                if (d.HubDatabaseId != connection.HubDatabaseId || !emitted.Add((d.HubDatabaseId, d.HubSchemaId)))
                {
                    continue;
                }

                // An empty dialect from the listing becomes "Default", and every listed table is
                // converted through ToSchemaTable.
                result.Add(new AgentSchema
                {
                    Alias = connection.Alias,
                    HubDatabaseId = d.HubDatabaseId,
                    HubSchemaId = d.HubSchemaId,
                    Name = d.Name,
                    DisplayName = d.DisplayName,
                    Dialect = string.IsNullOrEmpty(d.Dialect) ? "Default" : d.Dialect,
                    IsExample = d.IsExample,
                    IsOnline = d.IsOnline,
                    AgentName = d.AgentName,
                    SchemaTables = d.Tables.Select(ToSchemaTable).ToList()
                });
            }
        }

        return result;
    }

    /// <summary>
    /// Blank and null keys collapse to "" and others are trimmed, so " K" and "K" share one listing
    /// and connections without a key share another.
    /// </summary>
    internal static string Key(DesignerConnection c) => string.IsNullOrWhiteSpace(c.ApiKey) ? "" : c.ApiKey.Trim();

    /// <summary>
    /// One entry per Hub database and schema pair, under the first permitted alias that points at
    /// it.
    /// </summary>
    public sealed class AgentSchema
    {
        public string Alias { get; set; } = "";

        public long HubDatabaseId { get; set; }

        public long? HubSchemaId { get; set; }

        public string Name { get; set; } = "";

        public string DisplayName { get; set; } = "";

        public string Dialect { get; set; } = "Default";

        public bool IsExample { get; set; }

        public bool? IsOnline { get; set; }

        public string AgentName { get; set; }

        public List<SchemaTable> SchemaTables { get; set; } = new();
    }

    private SqlSchema FromCatalog(string alias, DesignerConnection connection)
    {
        // Kind is always "direct" here, including for host-opened connections.
        var schema = new SqlSchema { Alias = alias, Kind = "direct" };

        // A connection opened by the host is read on that connection; otherwise a new one is
        // created from the provider.
        DbProviderFactory factory;
        DbConnection dbConnection;
        DbConnection ownedConnection = null;
        try
        {
            // The host-opened path needs both Open and the host service; with Open set but no
            // service, a new connection is created from ProviderFactory instead.
            if (connection.Open != null && _hostOpened != null)
            {
                dbConnection = _hostOpened.Open(connection);
                // GetFactory(DbConnection) can give null for a connection type it does not know,
                // and that case is turned into an exception for the catch below.
                factory = DbProviderFactories.GetFactory(dbConnection)
                    ?? throw new InvalidOperationException("its provider is unknown");
            }
            else
            {
                factory = DbProviderFactories.GetFactory(connection.ProviderFactory ?? "");
                ownedConnection = factory.CreateConnection()
                    ?? throw new InvalidOperationException("it gives no connection");
                ownedConnection.ConnectionString = connection.ConnectionString ?? "";
                dbConnection = ownedConnection;
            }
        }
        catch (Exception ex)
        {
            // A provider failure returns early with Error set and no tables, before any connection
            // is opened.
            schema.Error = "Provider " + connection.ProviderFactory + ": " + ex.Message;
            return schema;
        }

        // Only a connection owned by this method is closed: the one opened in the host is reused.
        using var owned = ownedConnection;
        try
        {
            // A host-opened connection may already be open; a new one is opened here and closed
            // when owned is disposed.
            if (dbConnection.State != ConnectionState.Open)
            {
                dbConnection.Open();
            }

            schema.Dialect = DialectOf(connection.ProviderFactory ?? "", dbConnection);
            // SQLite is recognised only by the provider name "SQLiteCore", compared
            // case-insensitively.
            bool isSqlite = string.Equals(connection.ProviderFactory, "SQLiteCore", StringComparison.OrdinalIgnoreCase);
            var tableNames = isSqlite ? SqliteTableNames(dbConnection) : CatalogTableNames(dbConnection);

            // Foreign keys and primary keys in two catalog queries for the whole database.
            Dictionary<string, List<SchemaForeignKey>> ibsForeignKeys = null;
            HashSet<string> ibsPrimaryKeys = null;
            // These three providers get primary and foreign keys from INFORMATION_SCHEMA in two
            // whole-database queries; others rely on KeyInfo for primary keys and per-table reads
            // for foreign keys.
            bool informationSchema = connection.ProviderFactory is "PostgreSQL" or "MySQLConnector" or "SQLServer";
            if (informationSchema)
            {
                // A failed foreign key query leaves an empty dictionary rather than null, so these
                // providers never fall back to the per-table readers.
                try { ibsForeignKeys = InformationSchemaForeignKeys(dbConnection); } catch (Exception ex) { _logger.LogDebug("Foreign keys not read: {Message}", ex.Message); ibsForeignKeys = new(); }
                // A failed primary key query leaves the set null, so the IsPrimaryKey values from
                // the column read are kept unchanged.
                try { ibsPrimaryKeys = InformationSchemaPrimaryKeys(dbConnection); } catch (Exception ex) { _logger.LogDebug("Primary keys not read: {Message}", ex.Message); }
            }

            foreach (var (tableName, tableSchema) in tableNames)
            {
                var table = new SchemaTable { Name = tableName };
                if (!TryColumnsFromReader(dbConnection, factory, tableName, table, !informationSchema))
                {
                    ColumnsFromCatalog(dbConnection, isSqlite, tableName, tableSchema, table);
                }

                if (ibsPrimaryKeys != null)
                {
                    foreach (var c in table.Columns)
                    {
                        // Every column's flag is overwritten by a case-insensitive lookup of
                        // "table.column", e.g. "Orders.Id".
                        c.IsPrimaryKey = ibsPrimaryKeys.Contains(tableName + "." + c.Name);
                    }
                }

                // A per-table key failure is logged at debug level and the table is still added
                // without its keys.
                try
                {
                    if (ibsForeignKeys != null)
                    {
                        if (ibsForeignKeys.TryGetValue(tableName, out var fks))
                        {
                            table.ForeignKeys.AddRange(fks);
                        }
                    }
                    else if (isSqlite)
                    {
                        SqliteForeignKeys(dbConnection, tableName, table);
                    }
                    else
                    {
                        // Reads nothing for providers other than the Firebird client, so other
                        // providers get tables without foreign keys.
                        FirebirdForeignKeys(dbConnection, connection.ProviderFactory ?? "", tableName, table);
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogDebug("Foreign keys of {Table} not read: {Message}", tableName, ex.Message);
                }

                schema.SchemaTables.Add(table);
            }
        }
        catch (Exception ex)
        {
            // Any other failure, such as opening or listing tables, sets Error; tables added
            // before the failure stay in the schema, and GetAsync will not cache it.
            schema.Error = alias + ": " + ex.Message;
        }

        return schema;
    }

    /// <summary>
    /// Maps the CLR type reported by the reader to a designer type after unwrapping nullables: int?
    /// gives Integer, DateOnly gives Date, and Guid, byte[], TimeSpan or null give String.
    /// </summary>
    private static string CloudDataType(Type type)
    {
        if (type == null)
        {
            return "String";
        }

        type = Nullable.GetUnderlyingType(type) ?? type;
        if (type == typeof(int) || type == typeof(long) || type == typeof(short) || type == typeof(byte)
            || type == typeof(sbyte) || type == typeof(uint) || type == typeof(ulong) || type == typeof(ushort))
        {
            return "Integer";
        }

        if (type == typeof(decimal) || type == typeof(double) || type == typeof(float))
        {
            return "Numeric";
        }

        if (type == typeof(bool))
        {
            return "Boolean";
        }

        if (type == typeof(DateTime) || type == typeof(DateTimeOffset))
        {
            return "TimeStamp";
        }

        return type == typeof(DateOnly) ? "Date" : "String";
    }

    /// <summary>
    /// Non-Firebird providers map straight to a dialect name; only the Firebird client goes on to
    /// inspect the server version.
    /// </summary>
    private static string DialectOf(string providerFactory, DbConnection connection)
    {
        switch (providerFactory)
        {
            case "FirebirdSql.Data.FirebirdClient":
                break;
            case "PostgreSQL":
                return "PostgreSQL";
            case "MySQLConnector":
                return "MySQL";
            case "SQLServer":
                return "SQLServer";
            case "SQLiteCore":
                return "SQLite";
            default:
                return "Default";
        }

        string version = "";
        try
        {
            // ServerVersion can throw on some providers or states; the failure is swallowed and
            // the version stays empty.
            version = connection.ServerVersion ?? "";
        }
        catch
        {
        }

        // the major version follows "-V" in Firebird's server version
        int at = version.IndexOf("-V", StringComparison.OrdinalIgnoreCase);
        // The character after "-V" picks the dialect: a version text containing "-V3.0" gives '3'
        // and so Firebird2; text without "-V", or ending right after it, defaults to '5' and
        // Firebird5.
        char major = at >= 0 && at + 2 < version.Length ? version[at + 2] : '5';
        return major switch
        {
            '1' => "Firebird1",
            '2' or '3' => "Firebird2",
            '4' => "Firebird4",
            _ => "Firebird5"
        };
    }

    /// <summary>
    /// Tables from the provider's GetSchema("Tables") collection, with the schema kept so
    /// ColumnsFromCatalog can restrict its lookup.
    /// </summary>
    private static List<(string Name, string Schema)> CatalogTableNames(DbConnection connection)
    {
        var result = new List<(string Name, string Schema)>();
        var tables = connection.GetSchema("Tables");
        // Falls back to the collection's first column when the provider names it differently.
        string nameColumn = tables.Columns.Contains("TABLE_NAME") ? "TABLE_NAME" : tables.Columns[0].ColumnName;
        foreach (DataRow row in tables.Rows)
        {
            string type = tables.Columns.Contains("TABLE_TYPE") ? row["TABLE_TYPE"]?.ToString() ?? "" : "";
            // Types containing SYSTEM, such as "SYSTEM TABLE", are dropped; providers without a
            // TABLE_TYPE column keep every row.
            if (type.Contains("SYSTEM", StringComparison.OrdinalIgnoreCase))
            {
                continue;
            }

            string tableSchema = tables.Columns.Contains("TABLE_SCHEMA") ? row["TABLE_SCHEMA"]?.ToString() ?? "" : "";
            // Built-in catalog schemas of PostgreSQL, MySQL and SQL Server are skipped by name,
            // case-insensitively.
            if (tableSchema.Equals("information_schema", StringComparison.OrdinalIgnoreCase)
                || tableSchema.Equals("pg_catalog", StringComparison.OrdinalIgnoreCase)
                || tableSchema.Equals("sys", StringComparison.OrdinalIgnoreCase))
            {
                continue;
            }

            string name = row[nameColumn]?.ToString() ?? "";
            if (name.Length > 0)
            {
                result.Add((name, tableSchema));
            }
        }

        // Sorted case-insensitively by name only, so tables of different schemas interleave
        // alphabetically.
        result.Sort((x, y) => string.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase));
        return result;
    }

    private static List<(string Name, string Schema)> SqliteTableNames(DbConnection connection)
    {
        var result = new List<(string Name, string Schema)>();
        using var command = connection.CreateCommand();
        // Views are listed too, and names beginning with sqlite_ are left out; the schema part is
        // always empty for SQLite.
        command.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%' ORDER BY name";
        using var reader = command.ExecuteReader();
        while (reader.Read())
        {
            result.Add((reader.GetString(0), ""));
        }

        return result;
    }

    /// <summary>The table's columns from the schema of an empty query; false when none could be read.</summary>
    private static bool TryColumnsFromReader(DbConnection connection, DbProviderFactory factory, string tableName,
        SchemaTable table, bool keyInfo)
    {
        try
        {
            using var command = connection.CreateCommand();
            // SchemaOnly returns column metadata without fetching rows, so even large tables are
            // cheap to describe.
            command.CommandText = "SELECT * FROM " + Quote(factory, tableName);
            // Fifteen seconds per table, so one slow table does not hold up the whole catalog for
            // long.
            command.CommandTimeout = 15;
            using var reader = command.ExecuteReader(keyInfo
                ? CommandBehavior.SchemaOnly | CommandBehavior.KeyInfo
                : CommandBehavior.SchemaOnly);
            var columns = reader.GetSchemaTable();
            if (columns == null || columns.Rows.Count == 0)
            {
                return false;
            }

            int ordinal = 0;
            foreach (DataRow row in columns.Rows)
            {
                // Columns of the schema table are probed before use, because providers differ in
                // which ones they return.
                var type = columns.Columns.Contains("DataType") ? row["DataType"] as Type : null;
                var column = new SchemaColumn
                {
                    Name = row.Table.Columns.Contains("ColumnName") ? row["ColumnName"]?.ToString() ?? "" : "",
                    DataType = CloudDataType(type),
                    IsPrimaryKey = columns.Columns.Contains("IsKey") && row["IsKey"] is bool isKey && isKey,
                    DetectedType = type?.FullName ?? ""
                };
                try
                {
                    // The provider's declared type name, e.g. "varchar", replaces the CLR name in
                    // DetectedType when the provider gives one.
                    string declared = reader.GetDataTypeName(ordinal);
                    if (!string.IsNullOrEmpty(declared))
                    {
                        column.DetectedType = declared;
                    }
                }
                catch
                {
                }

                if (column.Name.Length > 0)
                {
                    table.Columns.Add(column);
                }

                // ordinal counts every schema row, including skipped nameless ones, so it stays
                // aligned with the reader's field positions.
                ordinal++;
            }

            return table.Columns.Count > 0;
        }
        catch
        {
            // Partial columns are cleared so ColumnsFromCatalog starts from an empty table.
            table.Columns.Clear();
            return false;
        }
    }

    private static void ColumnsFromCatalog(DbConnection connection, bool isSqlite, string tableName, string tableSchema,
        SchemaTable table)
    {
        if (isSqlite)
        {
            using var command = connection.CreateCommand();
            // table_info gives the name at index 1, the declared type at 2 and the key
            // position at 5, which is 0 for non-key columns; double quotes in the name are
            // doubled.
            command.CommandText = "PRAGMA table_info(\"" + tableName.Replace("\"", "\"\"") + "\")";
            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                string declared = reader.IsDBNull(2) ? "" : reader.GetString(2);
                table.Columns.Add(new SchemaColumn
                {
                    Name = reader.GetString(1),
                    DetectedType = declared,
                    DataType = LooseType(declared),
                    IsPrimaryKey = !reader.IsDBNull(5) && reader.GetInt64(5) > 0
                });
            }

            return;
        }

        // Restrictions are catalog, schema and table; an empty schema becomes null so no
        // schema filter is applied.
        var columns = connection.GetSchema("Columns",
            new string[] { null, string.IsNullOrEmpty(tableSchema) ? null : tableSchema, tableName });
        string nameColumn = columns.Columns.Contains("COLUMN_NAME") ? "COLUMN_NAME" : columns.Columns[0].ColumnName;
        // Without DATA_TYPE every column gets an empty declared type and so the String
        // designer type.
        string typeColumn = columns.Columns.Contains("DATA_TYPE") ? "DATA_TYPE" : null;
        foreach (DataRow row in columns.Rows)
        {
            string declared = typeColumn != null ? row[typeColumn]?.ToString() ?? "" : "";
            table.Columns.Add(new SchemaColumn
            {
                Name = row[nameColumn]?.ToString() ?? "",
                DetectedType = declared,
                DataType = LooseType(declared)
            });
        }
    }

    /// <summary>The data type a declared column type most likely holds.</summary>
    private static string LooseType(string declared)
    {
        // The first matching test wins, so order matters: "DATETIME2" gives TimeStamp because it
        // is tested before DATE, "BIGINT" gives Integer, "NUMERIC(10,2)" Numeric, "BIT" Boolean,
        // "TEXT" TextLong and "VARCHAR(50)" String.
        string upper = declared.ToUpperInvariant();
        if (upper.Contains("INT") || upper.Contains("SERIAL") || upper.Contains("BIG")
            || (upper.Contains("SMALL") && !upper.Contains("DATETIME") && !upper.Contains("MONEY")))
        {
            return "Integer";
        }

        if (upper.Contains("BOOL") || upper.Contains("BIT"))
        {
            return "Boolean";
        }

        if (upper.Contains("TIMESTAMP") || upper.Contains("DATETIME"))
        {
            return "TimeStamp";
        }

        if (upper.Contains("DATE"))
        {
            return "Date";
        }

        if (upper.Contains("DEC") || upper.Contains("NUM") || upper.Contains("FLOAT") || upper.Contains("DOUBLE")
            || upper.Contains("REAL") || upper.Contains("MONEY"))
        {
            return "Numeric";
        }

        if (upper.Contains("TEXT") || upper.Contains("BLOB") || upper.Contains("CLOB"))
        {
            return "TextLong";
        }

        return "String";
    }

    private static void FirebirdForeignKeys(DbConnection connection, string providerFactory, string tableName,
        SchemaTable table)
    {
        if (providerFactory != "FirebirdSql.Data.FirebirdClient")
        {
            return;
        }

        // Restrictions are catalog, schema and table; rows of every constraint on the table come
        // back together.
        var rows = connection.GetSchema("ForeignKeyColumns", new string[] { null, null, tableName }).Rows.Cast<DataRow>();
        // One key per constraint name; the column order comes from ORDINAL_POSITION, so composite
        // keys pair up correctly.
        foreach (var constraint in rows.GroupBy(r => r["CONSTRAINT_NAME"]?.ToString() ?? ""))
        {
            var ordered = constraint.OrderBy(r => Convert.ToInt32(r["ORDINAL_POSITION"])).ToList();
            table.ForeignKeys.Add(new SchemaForeignKey
            {
                ConstraintName = constraint.Key,
                TargetTable = ordered[0]["REFERENCED_TABLE_NAME"]?.ToString()?.Trim() ?? "",
                SourceColumns = ordered.Select(r => r["COLUMN_NAME"]?.ToString()?.Trim() ?? "").ToList(),
                TargetColumns = ordered.Select(r => r["REFERENCED_COLUMN_NAME"]?.ToString()?.Trim() ?? "").ToList()
            });
        }
    }

    /// <summary>The primary key columns of the database as "table.column".</summary>
    private static HashSet<string> InformationSchemaPrimaryKeys(DbConnection connection)
    {
        var result = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        using var command = connection.CreateCommand();
        // The join matches constraint name, schema and table, so a same-named constraint on
        // another table does not add its columns.
        command.CommandText = "SELECT kcu.TABLE_NAME, kcu.COLUMN_NAME\r\n"
            + "FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc\r\n"
            + "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.CONSTRAINT_NAME = tc.CONSTRAINT_NAME AND kcu.CONSTRAINT_SCHEMA = tc.CONSTRAINT_SCHEMA AND kcu.TABLE_NAME = tc.TABLE_NAME\r\n"
            + "WHERE tc.CONSTRAINT_TYPE = 'PRIMARY KEY'";
        command.CommandTimeout = 20;
        using var reader = command.ExecuteReader();
        while (reader.Read())
        {
            // Entries look like "Orders.Id" and the set is case-insensitive, matching the lookup
            // in FromCatalog.
            result.Add(reader[0]?.ToString() + "." + reader[1]?.ToString());
        }

        return result;
    }

    /// <summary>The foreign keys of the database by the table that holds them.</summary>
    private static Dictionary<string, List<SchemaForeignKey>> InformationSchemaForeignKeys(DbConnection connection)
    {
        var result = new Dictionary<string, List<SchemaForeignKey>>(StringComparer.OrdinalIgnoreCase);
        using var command = connection.CreateCommand();
        // Each referential constraint is joined to its own columns (kcu) and to the referenced
        // unique key's columns (kcu2) at the same ordinal position, so column i pairs with
        // referenced column i; the ORDER BY keeps each key's rows together.
        command.CommandText = "SELECT rc.CONSTRAINT_NAME AS CN, kcu.TABLE_NAME AS FK_TABLE, kcu.COLUMN_NAME AS FK_COLUMN, kcu.ORDINAL_POSITION AS POS, kcu2.TABLE_NAME AS PK_TABLE, kcu2.COLUMN_NAME AS PK_COLUMN\r\n"
            + "FROM INFORMATION_SCHEMA.REFERENTIAL_CONSTRAINTS rc\r\n"
            + "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu ON kcu.CONSTRAINT_NAME = rc.CONSTRAINT_NAME AND kcu.CONSTRAINT_SCHEMA = rc.CONSTRAINT_SCHEMA\r\n"
            + "JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE kcu2 ON kcu2.CONSTRAINT_NAME = rc.UNIQUE_CONSTRAINT_NAME AND kcu2.CONSTRAINT_SCHEMA = rc.UNIQUE_CONSTRAINT_SCHEMA AND kcu2.ORDINAL_POSITION = kcu.ORDINAL_POSITION\r\n"
            + "ORDER BY kcu.TABLE_NAME, rc.CONSTRAINT_NAME, kcu.ORDINAL_POSITION";
        command.CommandTimeout = 20;
        using var reader = command.ExecuteReader();
        SchemaForeignKey current = null;
        string currentTable = "";
        while (reader.Read())
        {
            string fkTable = reader["FK_TABLE"]?.ToString() ?? "";
            string name = reader["CN"]?.ToString() ?? "";
            // A new key starts whenever the constraint name or the owning table changes, which
            // relies on the query's ordering; two rows of FK_Lines_Orders on Lines give one key
            // with two column pairs.
            if (current == null || current.ConstraintName != name || currentTable != fkTable)
            {
                current = new SchemaForeignKey { ConstraintName = name, TargetTable = reader["PK_TABLE"]?.ToString() ?? "" };
                currentTable = fkTable;
                if (!result.TryGetValue(fkTable, out var keys))
                {
                    result[fkTable] = keys = new List<SchemaForeignKey>();
                }

                keys.Add(current);
            }

            current.SourceColumns.Add(reader["FK_COLUMN"]?.ToString() ?? "");
            current.TargetColumns.Add(reader["PK_COLUMN"]?.ToString() ?? "");
        }

        return result;
    }

    private static void SqliteForeignKeys(DbConnection connection, string tableName, SchemaTable table)
    {
        using var command = connection.CreateCommand();
        // foreign_key_list gives the key id at index 0, the referenced table at 2 and the from and
        // to columns at 3 and 4; rows sharing an id form one composite key.
        command.CommandText = "PRAGMA foreign_key_list(\"" + tableName.Replace("\"", "\"\"") + "\")";
        using var reader = command.ExecuteReader();
        var byId = new Dictionary<long, SchemaForeignKey>();
        while (reader.Read())
        {
            long id = reader.GetInt64(0);
            if (!byId.TryGetValue(id, out var foreignKey))
            {
                // SQLite keys have no name here, so one is built from table and id, e.g.
                // "FK_Lines_0".
                foreignKey = new SchemaForeignKey { ConstraintName = "FK_" + tableName + "_" + id, TargetTable = reader.GetString(2) };
                byId[id] = foreignKey;
                table.ForeignKeys.Add(foreignKey);
            }

            foreignKey.SourceColumns.Add(reader.IsDBNull(3) ? "" : reader.GetString(3));
            // A null target column, which SQLite gives when the referenced primary key is implied,
            // is stored as an empty string.
            foreignKey.TargetColumns.Add(reader.IsDBNull(4) ? "" : reader.GetString(4));
        }
    }

    /// <summary>The name quoted by the provider's command builder, or in double quotes without one.</summary>
    private static string Quote(DbProviderFactory factory, string name)
    {
        try
        {
            // The builder is disposed after quoting; a null builder or a quoting failure falls
            // back to double quotes.
            using var builder = factory.CreateCommandBuilder();
            if (builder != null)
            {
                return builder.QuoteIdentifier(name);
            }
        }
        catch
        {
        }

        // Embedded double quotes are doubled, so my"table becomes "my""table".
        return "\"" + name.Replace("\"", "\"\"") + "\"";
    }

    /// <summary>
    /// Only the first 8 bytes of the SHA-256 are kept, giving 16 upper-case hex digits.
    /// </summary>
    private static string Fingerprint(string text)
        => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(text)), 0, 8);

    private static SchemaTable ToSchemaTable(HubTable t)
    {
        // Converts one table of a Hub listing into the designer's shape; an empty Hub data type
        // becomes "String".
        var table = new SchemaTable { Name = t.Name, Context = t.Context };
        foreach (var c in t.Columns)
        {
            table.Columns.Add(new SchemaColumn
            {
                Name = c.Name,
                DataType = string.IsNullOrEmpty(c.DataType) ? "String" : c.DataType,
                Context = c.Context,
                IsPrimaryKey = c.IsPrimaryKey
            });
        }
        foreach (var fk in t.ForeignKeys)
        {
            table.ForeignKeys.Add(new SchemaForeignKey
            {
                ConstraintName = fk.ConstraintName,
                TargetTable = fk.TargetTable,
                SourceColumns = fk.SourceColumns,
                TargetColumns = fk.TargetColumns,
                RelationshipContext = fk.RelationshipContext
            });
        }

        return table;
    }

    private async Task<SqlSchema> FromFileAsync(string folder, string alias, DesignerConnection connection,
        bool refresh, IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        LocalSchemaFile file = null;
        // An unreadable file counts as none, so it is regenerated and overwritten below.
        try { file = SqlSchemaFiles.Load(folder, alias); }
        catch (Exception ex)
        {
            // Unreadable file: it will be generated again and overwritten.

            _logger.LogWarning(ex, "The schema file of {Alias} could not be read; it is generated again", alias);
        }

        // Without refresh, an existing file is returned as it is and no source is contacted.
        if (file != null && !refresh)
        {
            return SqlSchemaFiles.ToSchema(file, alias);
        }

        // No file yet (or a full refresh): the server reads the schema — of an agent or directly of
        // the database. When the read fails, an existing file goes back to the client with the error.
        var (generated, error) = await Task.Run(() => GenerateFileAsync(
            alias, connection, file, LargeCatalogThreshold, progress, ct), ct);
        if (generated == null)
        {
            if (file == null)
            {
                // With no file and a failed read, an empty schema carries the error and the kind
                // judged by IsAgent.
                return new SqlSchema { Alias = alias, Kind = IsAgent(connection) ? "agent" : "direct", Error = error };
            }

            // With a file and a failed read, the previous contents go back together with the
            // error.
            var stale = SqlSchemaFiles.ToSchema(file, alias);
            stale.Error = error;
            return stale;
        }

        // A cancellation that arrives after a successful read stops before the merge and the
        // write.
        ct.ThrowIfCancellationRequested();

        // The fresh read is merged with the previous file and written once.
        var merged = SqlSchemaFiles.Merge(file, generated);
        try { SqlSchemaFiles.Save(folder, merged); }
        catch (Exception ex)
        {
            // The read itself already succeeded: the designer gets the schema.

            _logger.LogWarning(ex, "The schema file of {Alias} could not be written", alias);
        }

        // Returned even when the write failed, since the merged file already holds the fresh read.
        return SqlSchemaFiles.ToSchema(merged, alias);
    }

    /// <summary>
    /// The fresh catalog of a connection and no error on a read, or null and the error that
    /// goes back to the client when the read fails.
    /// </summary>
    private async Task<(LocalSchemaFile, string)> GenerateFileAsync(string alias, DesignerConnection connection,
        LocalSchemaFile previous, int largeCatalogThreshold, IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        try
        {
            if (IsAgent(connection))
            {
                long hubDatabaseId = connection.HubDatabaseId!.Value;
                // The previous file's dialect is the fallback when the Hub gives none or cannot be
                // asked.
                string dialect = previous?.Dialect;
                try
                {
                    // The Hub's schema names the database's dialect; when it has one the catalog is read in it.
                    if (_agentSchemas != null
                        && (await _agentSchemas.GetAsync(hubDatabaseId, connection.ApiKey, ct))?.Dialect is { Length: > 0 } known)
                    {
                        dialect = known;
                    }
                }
                catch (Exception ex) when (ex is not OperationCanceledException)
                {
                    // Cancellation passes through; other failures only leave the fallback dialect
                    // in place.
                    _logger.LogWarning(ex, "The dialect of Hub database {Id} could not be read", hubDatabaseId);
                }

                // "Default" is used when neither the Hub nor the previous file names a dialect.
                var schema = await AgentCatalogReader.GenerateAsync(_agentCatalog, hubDatabaseId, connection.ApiKey,
                    alias, dialect ?? "Default", previous, largeCatalogThreshold, progress, ct);
                return (schema, null);
            }

            using (var dbConnection = NewConnection(connection))
            {
                // Direct reads write into a new provider connection disposed after generation.
                var schema = await SqlSchemaFiles.GenerateAsync(dbConnection, alias, previous, largeCatalogThreshold, progress, ct);
                return (schema, null);
            }
        }
        catch (Exception ex) when (ex is not OperationCanceledException)
        {
            // The error reads "alias: message"; cancellation propagates rather than becoming an
            // error.
            return (null, alias + ": " + ex.Message);
        }
    }

    /// <summary>The schema of an agent connection as the Hub lists it.</summary>
    private async Task<SqlSchema> FromHubAsync(string alias, DesignerConnection connection, CancellationToken ct)
    {
        var schema = new SqlSchema { Alias = alias, Kind = "agent", HubDatabaseId = connection.HubDatabaseId };
        // is not > 0 catches both a missing id and a zero or negative one.
        if (connection.HubDatabaseId is not > 0)
        {
            schema.Error = "The Agent connection has no HubDatabaseId";
            return schema;
        }

        if (_agentSchemas == null)
        {
            schema.Error = "This server cannot read the schema of Agent connections (it has no Ixrevo AI)";
            return schema;
        }

        // A null answer means the key does not list this database, or there is no key at all.
        var database = await _agentSchemas.GetAsync(connection.HubDatabaseId.Value, connection.ApiKey, ct);
        if (database == null)
        {
            // The message depends on whether the connection has an API key, so the user knows
            // which setting to change.
            schema.Error = !string.IsNullOrWhiteSpace(connection.ApiKey)
                ? "The Agent key of " + alias + " does not list Hub database " + connection.HubDatabaseId
                : "The Agent connection " + alias + " has no API key: add it in Connections";
            return schema;
        }

        schema.HubSchemaId = database.HubSchemaId;
        // An empty Hub dialect becomes "Default", as in AgentSchemasAsync.
        schema.Dialect = string.IsNullOrEmpty(database.Dialect) ? "Default" : database.Dialect;
        schema.SchemaTables.AddRange(database.Tables.Select(ToSchemaTable));
        return schema;
    }
}
