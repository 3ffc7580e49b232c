/*
 * Stand-in for the report engine's schema files (Ixrevo.Reporting: LocalSchemaStore and the
 * LocalSchema* classes, DatabaseCatalogReader, DatabaseReadTracker, DatabaseReadProgress), with
 * the members the designer server and the report server call. A schema file is the JSON catalog
 * of one connection alias (tables, columns, foreign keys, subschemas), kept as ALIAS.json in the
 * dbxschemas folder beside the connections file and read from a live connection: SQLite through
 * its pragmas, other providers through information_schema and the column schema of their readers.
 */
using System.Data;
using System.Data.Common;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Ixrevo.Reporting;

public class LocalAllowedValue
{
    public string Value { get; set; } = "";
    public string Label { get; set; } = "";
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalSchemaColumn
{
    public string Name { get; set; } = "";
    /// The coarse type (Integer, Numeric, Boolean, TimeStamp, Date, TextLong, String).
    public string DataType { get; set; } = "";
    /// The type the database declares.
    public string DetectedType { get; set; } = "";
    public bool IsPrimaryKey { get; set; }
    public string Context { get; set; } = "";
    public List<LocalAllowedValue> AllowedValues { get; set; }
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalSchemaForeignKey
{
    public string ConstraintName { get; set; } = "";
    public string TargetTable { get; set; } = "";
    public List<string> SourceColumns { get; set; } = new();
    public List<string> TargetColumns { get; set; } = new();
    public string RelationshipContext { get; set; } = "";
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalSchemaTable
{
    public string Name { get; set; } = "";
    public string Context { get; set; } = "";
    /// False while the table is only named in the catalog and its columns were not read.
    public bool ColumnsRead { get; set; } = true;
    public List<LocalSchemaColumn> Columns { get; set; } = new();
    public List<LocalSchemaForeignKey> ForeignKeys { get; set; } = new();
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalRelationRef
{
    public string SourceTable { get; set; } = "";
    public List<string> SourceColumns { get; set; } = new();
    public string TargetTable { get; set; } = "";
    public List<string> TargetColumns { get; set; } = new();
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalSubschema
{
    public string Name { get; set; } = "";
    public string Description { get; set; } = "";
    public List<string> Tables { get; set; } = new();
    /// Per table, the columns the subschema shows (all when the table has no entry).
    public Dictionary<string, List<string>> Columns { get; set; }
    public List<LocalRelationRef> ExcludedRelations { get; set; }
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }
}

public class LocalSchemaImportAllResult
{
    public LocalSchemaFile File { get; set; }
    public List<string> Imported { get; set; } = new();
    public List<string> Skipped { get; set; } = new();
}

public class LocalSchemaFile
{
    public string Alias { get; set; } = "";
    public string Dialect { get; set; } = "Default";
    public string GeneratedUtc { get; set; } = "";
    public List<LocalSchemaTable> Tables { get; set; } = new();
    public List<LocalSubschema> Schemas { get; set; } = new();
    public List<LocalRelationRef> ExcludedRelations { get; set; }
    [JsonExtensionData] public Dictionary<string, JsonElement> Extra { get; set; }

    private LocalSchemaTable Table(string name) => Tables.FirstOrDefault(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));

    /// The tables the imported subschemas name that neither file has read columns of.
    public List<string> UnreadTablesOf(LocalSchemaFile imported)
        => imported.Schemas.SelectMany(s => s.Tables ?? new()).Distinct(StringComparer.OrdinalIgnoreCase)
            .Where(n => Table(n) is not { ColumnsRead: true } && imported.Table(n) is not { ColumnsRead: true }).ToList();

    /// Adds the imported subschemas (a same-named one is replaced only with replace) and the
    /// tables they bring that this file lacks.
    public LocalSchemaImportAllResult ImportAll(LocalSchemaFile imported, bool replace)
    {
        var result = new LocalSchemaImportAllResult { File = this };
        foreach (var schema in imported.Schemas)
        {
            int index = Schemas.FindIndex(s => string.Equals(s.Name, schema.Name, StringComparison.OrdinalIgnoreCase));
            if (index >= 0 && !replace) { result.Skipped.Add(schema.Name); continue; }
            if (index >= 0) Schemas[index] = schema; else Schemas.Add(schema);
            foreach (var name in schema.Tables ?? new())
                if (Table(name) == null)
                    Tables.Add(imported.Table(name) ?? new LocalSchemaTable { Name = name, ColumnsRead = false });
            result.Imported.Add(schema.Name);
        }
        return result;
    }
}

public static class LocalSchemaStore
{
    private static readonly JsonSerializerOptions Json = new(JsonSerializerDefaults.Web) { WriteIndented = true };

    public static string FolderFor(string configFile) => Path.Combine(Path.GetDirectoryName(Path.GetFullPath(configFile)) ?? "", "dbxschemas");

    public static string PathFor(string folder, string alias) => Path.Combine(folder, (alias ?? "").Trim().ToUpperInvariant() + ".json");

    /// The file, or null when there is none.
    public static LocalSchemaFile Load(string path)
        => File.Exists(path) ? JsonSerializer.Deserialize<LocalSchemaFile>(File.ReadAllText(path), Json) : null;

    public static void Save(LocalSchemaFile file, string path)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(path)!);
        File.WriteAllText(path + ".tmp", JsonSerializer.Serialize(file, Json));
        File.Move(path + ".tmp", path, true);
    }

    public static bool IsRead(LocalSchemaTable table) => table.ColumnsRead && table.Columns is { Count: > 0 };

    /// The tables a new reading of a large catalog reads again: those the previous file had read.
    public static IEnumerable<string> TablesToRead(LocalSchemaFile previous)
        => previous?.Tables.Where(IsRead).Select(t => t.Name) ?? Enumerable.Empty<string>();

    public static List<string> UnreadTables(LocalSchemaFile file, IEnumerable<string> tables)
        => (tables ?? Enumerable.Empty<string>()).Where(n => !string.IsNullOrWhiteSpace(n)).Select(n => n.Trim())
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .Where(n => file.Tables.FirstOrDefault(t => string.Equals(t.Name, n, StringComparison.OrdinalIgnoreCase)) is { } t && !IsRead(t))
            .ToList();

    /// Puts the read tables' columns and keys into the file's tables of the same name; returns the
    /// names that got columns.
    public static List<string> MergeColumns(LocalSchemaFile file, IEnumerable<LocalSchemaTable> read)
    {
        var merged = new List<string>();
        foreach (var table in read)
        {
            var target = file.Tables.FirstOrDefault(t => string.Equals(t.Name, table.Name, StringComparison.OrdinalIgnoreCase));
            if (target == null || table.Columns.Count == 0) continue;
            target.Columns = table.Columns;
            target.ForeignKeys = table.ForeignKeys;
            target.ColumnsRead = true;
            merged.Add(target.Name);
        }
        return merged;
    }

    public static void ReadColumns(LocalSchemaFile file, DbConnection connection, IEnumerable<string> tables)
        => ReadColumnsAsync(file, connection, tables, null, CancellationToken.None).GetAwaiter().GetResult();

    public static async Task ReadColumnsAsync(LocalSchemaFile file, DbConnection connection, IEnumerable<string> tables,
        IProgress<DatabaseReadProgress> progress, CancellationToken ct)
        => MergeColumns(file, await DatabaseCatalogReader.ReadTableDetailsAsync(connection, tables, progress, ct));

    public static LocalSchemaFile Generate(DbConnection connection, string alias) => Generate(connection, alias, null, 0);

    public static LocalSchemaFile Generate(DbConnection connection, string alias, LocalSchemaFile previous, int largeCatalogThreshold)
        => GenerateAsync(connection, alias, previous, largeCatalogThreshold, null, CancellationToken.None).GetAwaiter().GetResult();

    /// Reads the catalog; past the threshold only the tables the previous file had read get their
    /// columns. The contexts and subschemas of the previous file are kept.
    public static async Task<LocalSchemaFile> GenerateAsync(DbConnection connection, string alias, LocalSchemaFile previous,
        int largeCatalogThreshold, IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        var tracker = new DatabaseReadTracker(progress);
        if (connection.State != ConnectionState.Open)
            await tracker.OpenAsync(connection, ct);
        var names = await DatabaseCatalogReader.TableNamesAsync(connection, tracker, ct);
        var reuse = largeCatalogThreshold > 0 && names.Count > largeCatalogThreshold
            ? new HashSet<string>(TablesToRead(previous), StringComparer.OrdinalIgnoreCase) : null;
        var tables = new List<LocalSchemaTable>();
        foreach (var name in names)
            tables.Add(reuse == null || reuse.Contains(name)
                ? await DatabaseCatalogReader.ReadTableAsync(connection, name, tracker, ct)
                : new LocalSchemaTable { Name = name, ColumnsRead = false });
        tracker.Finish();
        var fresh = new LocalSchemaFile
        {
            Alias = (alias ?? "").Trim().ToUpperInvariant(),
            Dialect = DatabaseCatalogReader.Dialect(connection),
            GeneratedUtc = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'"),
            Tables = tables,
        };
        return Merge(previous, fresh);
    }

    /// The fresh catalog with what people wrote in the previous one: contexts, allowed values,
    /// subschemas and excluded relations; tables the fresh one did not read keep their old columns.
    public static LocalSchemaFile Merge(LocalSchemaFile previous, LocalSchemaFile fresh)
    {
        if (previous == null)
            return fresh;
        foreach (var table in fresh.Tables)
        {
            var old = previous.Tables.FirstOrDefault(t => string.Equals(t.Name, table.Name, StringComparison.OrdinalIgnoreCase));
            if (old == null) continue;
            table.Context = old.Context;
            table.Extra = old.Extra;
            if (!table.ColumnsRead && IsRead(old))
                (table.Columns, table.ForeignKeys, table.ColumnsRead) = (old.Columns, old.ForeignKeys, true);
            foreach (var column in table.Columns)
                if (old.Columns.FirstOrDefault(c => string.Equals(c.Name, column.Name, StringComparison.OrdinalIgnoreCase)) is { } oc)
                    (column.Context, column.AllowedValues, column.Extra) = (oc.Context, oc.AllowedValues, oc.Extra);
        }
        fresh.Schemas = previous.Schemas;
        fresh.ExcludedRelations = previous.ExcludedRelations;
        fresh.Extra = previous.Extra;
        return fresh;
    }

    /// The type the cloud gets for a column: the coarse type, else the one the declared type suggests.
    public static string CloudColumnType(string dataType, string detectedType)
        => string.IsNullOrWhiteSpace(dataType) ? DatabaseCatalogReader.LooseType(detectedType ?? "") : dataType;
}

public static class DatabaseCatalogReader
{
    public static string Dialect(DbConnection connection)
    {
        var type = connection.GetType().Name;
        foreach (var (part, dialect) in new[] { ("Sqlite", "SQLite"), ("Npgsql", "PostgreSQL"), ("MySql", "MySQL"), ("SqlConnection", "SQLServer"), ("Fb", "Firebird") })
            if (type.Contains(part, StringComparison.OrdinalIgnoreCase))
                return dialect;
        return "Default";
    }

    private static bool IsSqlite(DbConnection connection) => Dialect(connection) == "SQLite";

    private static List<List<object>> Query(DbConnection connection, string sql, params (string, object)[] parameters)
    {
        using var command = connection.CreateCommand();
        command.CommandText = sql;
        foreach (var (name, value) in parameters)
        {
            var p = command.CreateParameter();
            p.ParameterName = name;
            p.Value = value;
            command.Parameters.Add(p);
        }
        using var reader = command.ExecuteReader();
        var rows = new List<List<object>>();
        while (reader.Read())
            rows.Add(Enumerable.Range(0, reader.FieldCount).Select(i => reader.IsDBNull(i) ? null : reader.GetValue(i)).ToList());
        return rows;
    }

    internal static Task<List<string>> TableNamesAsync(DbConnection connection, DatabaseReadTracker tracker, CancellationToken ct)
    {
        ct.ThrowIfCancellationRequested();
        tracker.Executing();
        var rows = IsSqlite(connection)
            ? Query(connection, "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%'")
            : Query(connection, "SELECT table_name FROM information_schema.tables WHERE table_schema NOT IN ('information_schema','pg_catalog','mysql','performance_schema','sys')");
        var names = rows.Select(r => Convert.ToString(r[0])).Distinct(StringComparer.OrdinalIgnoreCase)
            .OrderBy(n => n, StringComparer.OrdinalIgnoreCase).ToList();
        tracker.Fetched(names.Count);
        return Task.FromResult(names);
    }

    /// One table's columns (from an empty read of it) and foreign keys.
    internal static async Task<LocalSchemaTable> ReadTableAsync(DbConnection connection, string name, DatabaseReadTracker tracker, CancellationToken ct)
    {
        ct.ThrowIfCancellationRequested();
        var table = new LocalSchemaTable { Name = name };
        using (var command = connection.CreateCommand())
        {
            var quote = Dialect(connection) switch { "MySQL" => ("`", "`"), "SQLServer" => ("[", "]"), _ => ("\"", "\"") };
            command.CommandText = "SELECT * FROM " + quote.Item1 + name + quote.Item2 + " WHERE 1=0";
            using var reader = await tracker.ExecuteReaderAsync(command, CommandBehavior.KeyInfo, ct);
            var schema = reader.GetSchemaTable();
            foreach (DataRow row in schema?.Rows.Cast<DataRow>() ?? Enumerable.Empty<DataRow>())
            {
                var type = row["DataType"] as Type;
                var declared = schema.Columns.Contains("DataTypeName") ? Convert.ToString(row["DataTypeName"]) ?? "" : "";
                table.Columns.Add(new LocalSchemaColumn
                {
                    Name = Convert.ToString(row["ColumnName"]) ?? "",
                    DataType = declared.Length > 0 ? LooseType(declared) : type != null ? CloudType(type) : "String",
                    DetectedType = declared.Length > 0 ? declared : type?.FullName ?? "",
                    IsPrimaryKey = schema.Columns.Contains("IsKey") && row["IsKey"] is true,
                });
            }
        }
        tracker.Fetched(table.Columns.Count);
        table.ForeignKeys = ForeignKeys(connection, name);
        return table;
    }

    private static List<LocalSchemaForeignKey> ForeignKeys(DbConnection connection, string table)
    {
        List<List<object>> rows;
        try
        {
            // (constraint, target table, source column, target column), in key order
            rows = IsSqlite(connection)
                ? Query(connection, "SELECT id, \"table\", \"from\", \"to\" FROM pragma_foreign_key_list(@t) ORDER BY id, seq", ("@t", table))
                : Query(connection, "SELECT k.constraint_name, t.table_name, k.column_name, t.column_name FROM information_schema.referential_constraints r "
                    + "JOIN information_schema.key_column_usage k ON k.constraint_name = r.constraint_name AND k.constraint_schema = r.constraint_schema "
                    + "JOIN information_schema.key_column_usage t ON t.constraint_name = r.unique_constraint_name AND t.constraint_schema = r.unique_constraint_schema "
                    + "AND t.ordinal_position = k.ordinal_position WHERE k.table_name = @t ORDER BY k.constraint_name, k.ordinal_position", ("@t", table));
        }
        catch (DbException)
        {
            return new List<LocalSchemaForeignKey>();
        }
        return rows.GroupBy(r => Convert.ToString(r[0])).Select(g => new LocalSchemaForeignKey
        {
            ConstraintName = IsSqlite(connection) ? "" : g.Key,
            TargetTable = Convert.ToString(g.First()[1]),
            SourceColumns = g.Select(r => Convert.ToString(r[2])).ToList(),
            TargetColumns = g.Select(r => Convert.ToString(r[3])).ToList(),
        }).ToList();
    }

    /// The columns and keys of the named tables that exist in the catalog.
    public static async Task<List<LocalSchemaTable>> ReadTableDetailsAsync(DbConnection connection, IEnumerable<string> tables,
        IProgress<DatabaseReadProgress> progress, CancellationToken ct)
    {
        var tracker = new DatabaseReadTracker(progress);
        if (connection.State != ConnectionState.Open)
            await tracker.OpenAsync(connection, ct);
        var asked = new HashSet<string>(tables ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
        var result = new List<LocalSchemaTable>();
        foreach (var name in (await TableNamesAsync(connection, tracker, ct)).Where(asked.Contains))
            result.Add(await ReadTableAsync(connection, name, tracker, ct));
        tracker.Finish();
        return result;
    }

    /// The coarse type of a .NET type.
    public static string CloudType(Type type)
    {
        type = Nullable.GetUnderlyingType(type) ?? type;
        return Type.GetTypeCode(type) switch
        {
            TypeCode.Byte or TypeCode.SByte or TypeCode.Int16 or TypeCode.Int32 or TypeCode.Int64
                or TypeCode.UInt16 or TypeCode.UInt32 or TypeCode.UInt64 => "Integer",
            TypeCode.Decimal or TypeCode.Double or TypeCode.Single => "Numeric",
            TypeCode.Boolean => "Boolean",
            TypeCode.DateTime => "TimeStamp",
            _ => type == typeof(DateOnly) ? "Date" : type == typeof(DateTimeOffset) ? "TimeStamp" : "String",
        };
    }

    /// The coarse type a declared column type suggests.
    public static string LooseType(string declared)
    {
        var upper = (declared ?? "").ToUpperInvariant();
        return upper switch
        {
            _ when upper.Contains("INT") || upper.Contains("SERIAL") => "Integer",
            _ when upper.Contains("BOOL") || upper.Contains("BIT") => "Boolean",
            _ when upper.Contains("TIMESTAMP") || upper.Contains("DATETIME") => "TimeStamp",
            _ when upper.Contains("DATE") => "Date",
            _ when upper.Contains("DEC") || upper.Contains("NUM") || upper.Contains("FLOAT") || upper.Contains("DOUBLE") || upper.Contains("REAL") || upper.Contains("MONEY") => "Numeric",
            _ when upper.Contains("TEXT") || upper.Contains("BLOB") || upper.Contains("CLOB") => "TextLong",
            _ => "String",
        };
    }
}

/// The stage of a catalog reading and how many rows or names it fetched so far.
public class DatabaseReadProgress
{
    public string Stage { get; set; } = "";
    public int Fetched { get; set; }
    public TimeSpan Elapsed { get; set; }
}

/// Reports the stages of one reading (connecting, executing, fetched n, finished) to a progress.
public class DatabaseReadTracker
{
    private readonly IProgress<DatabaseReadProgress> _progress;
    private readonly System.Diagnostics.Stopwatch _watch = System.Diagnostics.Stopwatch.StartNew();
    private int _fetched;

    public DatabaseReadTracker(IProgress<DatabaseReadProgress> progress) => _progress = progress;

    private void Report(string stage) => _progress?.Report(new DatabaseReadProgress { Stage = stage, Fetched = _fetched, Elapsed = _watch.Elapsed });

    public void Connecting() => Report("connecting");
    public void Executing() => Report("executing");
    public void Fetched(int count) { _fetched += count; Report("fetched"); }
    public void Finish() => Report("finished");

    public async Task OpenAsync(DbConnection connection, CancellationToken ct)
    {
        Connecting();
        await connection.OpenAsync(ct);
    }

    public async Task<DbDataReader> ExecuteReaderAsync(DbCommand command, CommandBehavior behavior, CancellationToken ct)
    {
        Executing();
        return await command.ExecuteReaderAsync(behavior, ct);
    }

    public async Task<bool> ReadAsync(DbDataReader reader, CancellationToken ct)
    {
        if (!await reader.ReadAsync(ct)) return false;
        _fetched++;
        return true;
    }
}
