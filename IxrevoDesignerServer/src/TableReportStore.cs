/*
 * Keeps report templates as rows of a report table, with an optional groups table whose rows
 * (code, name, parent code) form the folder tree. Each public method resolves the alias through
 * LibraryOf, splits the '/'-separated path into folder names and a report name with Parse, opens a
 * fresh connection and runs parameterized SQL through Command and Execute. Reports are keyed by
 * name alone: the folders of a path only choose the group a new or moved row gets, and GroupOf
 * creates missing groups. Save, Delete and Rename hold a process-wide lock per alias and report
 * name, and Save and Rename do all their reads and writes in one transaction committed at the end.
 */
using System.Data;
using System.Data.Common;
using System.Text.RegularExpressions;

namespace Ixrevo.Designer.Server;

/// <summary>
/// A report library kept in a relational database. Each operation opens its own connection
/// and disposes it when done.
///
/// A report row without a template still lists (size 0); opening it reports that it has to
/// be designed first. Folders missing from the groups table are created on save.
/// </summary>
public sealed class TableReportStore : IReportStore
{
    /// <summary>
    /// Parse appends this to a path that lacks it and strips it again to get the row's REPORT_NAME.
    /// </summary>
    private const string Extension = ".rep";

    /// <summary>Table names must be plain identifiers.</summary>
    private static readonly Regex Identifier = new(@"^[A-Za-z_][A-Za-z0-9_.]*$", RegexOptions.Compiled);

    /// <summary>One lock per alias and report name across the process.</summary>
    private static readonly Dictionary<string, object> Locks = new(StringComparer.Ordinal);

    /// <summary>
    /// Supplies the alias list and the ReportLibrary of an alias; the store keeps nothing else
    /// between calls.
    /// </summary>
    private readonly IReportLibraries _libraries;

    public TableReportStore(IReportLibraries libraries)
    {
        _libraries = libraries;
    }

    public IReadOnlyList<string> ListAliases()
    {
        // Sorts by ordinal order ignoring case, so aliases 'b', 'A' and 'c' list as A, b, c.
        return _libraries.Aliases().OrderBy(a => a, StringComparer.OrdinalIgnoreCase).ToList();
    }

    public ReportFolderNode GetTree(string alias)
    {
        ReportLibrary library = LibraryOf(alias);
        using DbConnection connection = Open(library);
        // ReadGroups has already dropped code 0 and parent -1 rows and pointed unknown parents at
        // 0.
        Dictionary<int, Group> groups = ReadGroups(connection, null, library);
        var root = new ReportFolderNode { Name = "", Path = "" };
        // Memoizes each group's node, so a group reached both as someone's parent and on its own
        // is added to the tree only once.
        var nodes = new Dictionary<int, ReportFolderNode>();

        // Returns the folder node of a group code, building its ancestors first by recursing on
        // Parent; visiting holds the codes on the chain being walked.
        ReportFolderNode NodeOf(int code, HashSet<int> visiting)
        {
            // Example of a cycle: if group 5 has parent 6 and 6 has parent 5, NodeOf(5) reaches 5
            // again through 6 and gets the root, so 6 lists at the root and 5 under it.
            if (code == 0 || !groups.TryGetValue(code, out Group? group) || !visiting.Add(code))
                // Nothing, the root or a reference cycle in the table: list it at the root.
                return root;
            if (nodes.TryGetValue(code, out ReportFolderNode? existing))
                return existing;
            // The parent is built first so the child's Path can extend it, e.g. group 'Sales'
            // under 'Finance' gets path 'Finance/Sales'.
            ReportFolderNode parent = NodeOf(group.Parent, visiting);
            var node = new ReportFolderNode
            {
                Name = group.Name,
                Path = Combine(parent.Path, group.Name),
            };
            parent.Folders.Add(node);
            nodes[code] = node;
            return node;
        }

        // Ascending codes make the placement of cycle members the same on every call, and each
        // start gets a fresh visiting set so chains don't interfere.
        foreach (int code in groups.Keys.OrderBy(c => c))
            NodeOf(code, []);

        // Null when the provider isn't recognized; the query then selects only two columns and
        // every report lists with size 0.
        string? sizeExpression = SizeExpression(connection);
        using DbCommand command = Command(connection, null,
            $"SELECT REPORT_NAME, REPORT_GROUP{(sizeExpression == null ? "" : ", " + sizeExpression)} FROM {library.ReportTable}");
        using DbDataReader reader = command.ExecuteReader();
        while (reader.Read())
        {
            // A NULL name reads as DBNull, whose ToString is empty, so such rows are skipped by
            // the next check.
            string name = reader.GetValue(0)?.ToString() ?? "";
            if (name.Length == 0)
                continue;
            // A report whose group is NULL, 0 or absent from the groups table lists at the root.
            ReportFolderNode folder = NodeOf(Int(reader.GetValue(1)), []);
            // Size is the stored template's byte length; a NULL template gives 0, which is how
            // rows without a template still list.
            folder.Reports.Add(new ReportEntry
            {
                Name = name,
                Path = Combine(folder.Path, name + Extension),
                Size = sizeExpression == null || reader.IsDBNull(2) ? 0 : Convert.ToInt64(reader.GetValue(2)),
            });
        }
        // Sorting runs once after the whole tree is built, folders and reports separately by name.
        Sort(root);
        return root;
    }

    public StoredReport Open(string alias, string path)
    {
        ReportLibrary library = LibraryOf(alias);
        // Only the name selects the row, so 'Old/Sales.rep' opens the same report as 'Sales.rep'.
        var (_, name, relative) = Parse(library, path);
        using DbConnection connection = Open(library);
        (bool exists, byte[]? content) = ReadContent(connection, null, library, name);
        if (!exists)
            throw new ReportNotFoundException(relative);
        // An empty byte array counts like NULL: the row exists but has no template to open.
        if (content == null || content.Length == 0)
            throw NotDesigned(name, relative);
        // The tag is computed from the bytes just read and is what Save expects back to overwrite
        // them.
        return new StoredReport { Alias = alias, Path = relative, Content = content, ETag = StoredReport.ETagOf(content) };
    }

    public StoredReport Save(string alias, string path, byte[] content, string? expectedETag)
    {
        ReportLibrary library = LibraryOf(alias);
        var (folders, name, relative) = Parse(library, path);

        // The lock spans read, tag check and write, so two saves of the same report in this
        // process can't both pass the check against the same stored content. A path with folders
        // also holds the alias's groups gate until commit, so new group codes don't collide.
        lock (LockFor(alias, name))
        lock (folders.Length > 0 ? LockFor(alias, "/") : new object())
        {
            using DbConnection connection = Open(library);
            using DbTransaction transaction = connection.BeginTransaction();
            (bool exists, byte[]? current) = ReadContent(connection, transaction, library, name);
            // A zero-length template is treated as no template, the same as NULL.
            var hasTemplate = current is { Length: > 0 };

            if (expectedETag == null)
            {
                // Without a tag only a new report or a row without a template may be written.
                if (hasTemplate)
                    throw new ReportStoreConflictException(relative);

                // An existing row keeps its group; only a new row gets the group of the path's
                // folders, which GroupOf creates if needed.
                if (exists)
                    Update(connection, transaction, library, name, content);
                else
                    Insert(connection, transaction, library, name, GroupOf(connection, transaction, library, folders), content);
            }
            else
            {
                // A tagged save must overwrite an existing template; a missing row or one without
                // a template is reported as not found.
                if (!hasTemplate)
                    throw new ReportNotFoundException(relative);
                // Optimistic concurrency: the stored template must still have the expected tag.
                if (!string.Equals(StoredReport.ETagOf(current!), expectedETag, StringComparison.Ordinal))
                    throw new ReportStoreConflictException(relative);
                Update(connection, transaction, library, name, content);
            }

            // Any exception before this leaves the transaction uncommitted, and disposing it rolls
            // back the writes.
            transaction.Commit();
            // The returned tag is computed from the content just written, ready for the next
            // tagged save.
            return new StoredReport { Alias = alias, Path = relative, Content = content, ETag = StoredReport.ETagOf(content) };
        }
    }

    public void Delete(string alias, string path)
    {
        ReportLibrary library = LibraryOf(alias);
        var (_, name, relative) = Parse(library, path);
        // The row is deleted by name, whatever folders the path named.
        lock (LockFor(alias, name))
        {
            using DbConnection connection = Open(library);
            using DbCommand command = Command(connection, null,
                $"DELETE FROM {library.ReportTable} WHERE REPORT_NAME = @name",
                ("@name", name, DbType.String));
            // No affected row means no report of that name exists.
            if (command.ExecuteNonQuery() == 0)
                throw new ReportNotFoundException(relative);
        }
    }

    public void Rename(string alias, string path, string newPath)
    {
        ReportLibrary library = LibraryOf(alias);
        var (oldFolders, oldName, relative) = Parse(library, path);
        // Both paths are parsed before the connection opens, so an invalid new path fails without
        // touching the database.
        var (newFolders, newName, newRelative) = Parse(library, newPath);
        // Both names are locked in ordinal order, then the groups gate when folders may be created.
        lock (LockFor(alias, string.CompareOrdinal(oldName, newName) <= 0 ? oldName : newName))
        lock (LockFor(alias, string.CompareOrdinal(oldName, newName) <= 0 ? newName : oldName))
        lock (newFolders.Length > 0 ? LockFor(alias, "/") : new object())
        {
            using DbConnection connection = Open(library);
            using DbTransaction transaction = connection.BeginTransaction();
            (bool exists, _) = ReadContent(connection, transaction, library, oldName);
            if (!exists)
                throw new ReportNotFoundException(relative);
            // The name is changed only when it differs; an existing report under the new name
            // aborts the rename before any update.
            if (!string.Equals(oldName, newName, StringComparison.Ordinal))
            {
                if (ReadContent(connection, transaction, library, newName).exists)
                    throw new ReportStoreConflictException(newRelative);
                Execute(connection, transaction, $"UPDATE {library.ReportTable} SET REPORT_NAME = @newName WHERE REPORT_NAME = @name",
                    ("@newName", newName, DbType.String), ("@name", oldName, DbType.String));
            }
            // Folders are compared ignoring case, as GroupOf matches them, so moving 'A/x.rep' to
            // 'a/x.rep' keeps the group; the update selects by newName because the row may already
            // carry it.
            if (!string.Equals(string.Join("/", oldFolders), string.Join("/", newFolders), StringComparison.OrdinalIgnoreCase))
                Execute(connection, transaction, $"UPDATE {library.ReportTable} SET REPORT_GROUP = @group WHERE REPORT_NAME = @name",
                    ("@group", GroupOf(connection, transaction, library, newFolders), DbType.Int32), ("@name", newName, DbType.String));
            // Both updates land together or, on an exception, neither does.
            transaction.Commit();
        }
    }

    private ReportLibrary LibraryOf(string alias)
    {
        // A null or blank alias is rejected before the library lookup.
        if (string.IsNullOrWhiteSpace(alias))
            throw new UnknownAliasException(alias ?? "");
        ReportLibrary library = _libraries.LibraryOf(alias) ?? throw new UnknownAliasException(alias);
        // Table names go into the SQL text rather than into parameters, so they must match
        // Identifier; an empty GroupsTable means the library has no folders.
        if (!Identifier.IsMatch(library.ReportTable)
            || (library.GroupsTable.Length > 0 && !Identifier.IsMatch(library.GroupsTable)))
            throw new InvalidOperationException($"The library of alias {alias} names a table that is not a plain identifier.");
        return library;
    }

    /// <summary>Splits '/'-separated segments into the folders above the report and the report.</summary>
    private static (string[] Folders, string Name, string Relative) Parse(ReportLibrary library, string? path)
    {
        // Backslashes become slashes and outer spaces and slashes go, so ' \Finance\Sales '
        // becomes 'Finance/Sales'.
        string relative = (path ?? "").Replace('\\', '/').Trim().Trim('/');
        if (relative.Length == 0)
            throw new ArgumentException("A report path is required.");
        // Then 'Finance/Sales' becomes 'Finance/Sales.rep'; a path already ending in '.REP' keeps
        // that case.
        if (!relative.EndsWith(Extension, StringComparison.OrdinalIgnoreCase))
            relative += Extension;
        var segments = relative.Split('/').Select(p => p.Trim()).ToArray();
        // Empty segments from '//', and '.' or '..', are rejected.
        if (segments.Any(p => p.Length == 0 || p == "." || p == ".."))
            throw new ArgumentException("Invalid report path.");

        // The name drops the last four characters, so 'Sales.rep' gives 'Sales' and a bare '.rep'
        // gives an empty name.
        string name = segments[^1][..^Extension.Length];
        if (name.Length == 0)
            throw new ArgumentException("A report name is required.");
        // MaxNameLength bounds the name without its extension.
        if (name.Length > library.MaxNameLength)
            throw new ArgumentException($"A report name in this library has at most {library.MaxNameLength} characters.");

        string[] folders = segments[..^1];
        if (folders.Length > 0 && library.GroupsTable.Length == 0)
            throw new ArgumentException("This library has no folders.");
        // The rebuilt path from trimmed segments is what callers get back and what errors name.
        return (folders, name, string.Join("/", segments));
    }

    /// <summary>
    /// On the root's empty path the result is just the name, without a leading slash.
    /// </summary>
    private static string Combine(string relative, string name) => relative.Length == 0 ? name : relative + "/" + name;

    private static ReportNotFoundException NotDesigned(string name, string relative) =>
        new(relative, $"'{name}' is in the library but has no template yet: design it and save it first.");

    /// <summary>
    /// One groups-table row; Parent 0 places the group at the root.
    /// </summary>
    private sealed record Group(int Code, string Name, int Parent);

    private static void Sort(ReportFolderNode node)
    {
        node.Folders.Sort((a, b) => StringComparer.OrdinalIgnoreCase.Compare(a.Name, b.Name));
        node.Reports.Sort((a, b) => StringComparer.OrdinalIgnoreCase.Compare(a.Name, b.Name));
        foreach (ReportFolderNode folder in node.Folders)
            Sort(folder);
    }

    private static Dictionary<int, Group> ReadGroups(DbConnection connection, DbTransaction? transaction, ReportLibrary library)
    {
        var groups = new Dictionary<int, Group>();
        // Without a groups table every report lists at the root.
        if (library.GroupsTable.Length == 0)
            return groups;
        using DbCommand command = Command(connection, transaction,
            $"SELECT GROUP_CODE, GROUP_NAME, PARENT_GROUP FROM {library.GroupsTable}");
        using DbDataReader reader = command.ExecuteReader();
        var all = new List<Group>();
        while (reader.Read())
        {
            int code = Int(reader.GetValue(0));
            // A slash would split the folder path, so it becomes an underscore; a blank name
            // becomes 'group ' plus the code, e.g. 'group 7'.
            string name = (reader.GetValue(1)?.ToString() ?? "").Replace('/', '_').Trim();
            all.Add(new Group(code, name.Length > 0 ? name : "group " + code, Int(reader.GetValue(2))));
        }
        // Code 0 is the root itself, and rows with parent -1 are left out; a later row with a
        // repeated code replaces the earlier one.
        foreach (Group group in all.Where(g => g.Code != 0 && g.Parent != -1))
            groups[group.Code] = group;
        // A parent the table doesn't know is the root rather than an orphaned subtree.
        foreach (Group group in groups.Values.ToList())
            if (group.Parent != 0 && !groups.ContainsKey(group.Parent))
                groups[group.Code] = group with { Parent = 0 };
        return groups;
    }

    /// <summary>The code of the folder path, creating the missing groups on the way. An empty
    /// path is the root's code 0.</summary>
    private static int GroupOf(DbConnection connection, DbTransaction? transaction, ReportLibrary library, string[] folders)
    {
        if (folders.Length == 0)
            return 0;
        // Groups are read inside the caller's transaction, so a group inserted earlier in the same
        // Save or Rename is visible.
        Dictionary<int, Group> groups = ReadGroups(connection, transaction, library);
        int parent = 0;
        foreach (string folder in folders)
        {
            // Names match ignoring case; among same-named siblings the lowest code wins.
            Group? existing = groups.Values
                .Where(g => g.Parent == parent && string.Equals(g.Name, folder, StringComparison.OrdinalIgnoreCase))
                .OrderBy(g => g.Code)
                .FirstOrDefault();
            if (existing != null)
            {
                parent = existing.Code;
                continue;
            }
            // A new group takes MAX(GROUP_CODE) + 1.
            using DbCommand maxCommand = Command(connection, transaction, $"SELECT MAX(GROUP_CODE) FROM {library.GroupsTable}");
            // An empty table returns NULL, read as 0, so the first group gets code 1.
            int code = Int(maxCommand.ExecuteScalar()) + 1;
            Execute(connection, transaction, $"INSERT INTO {library.GroupsTable} (GROUP_CODE, GROUP_NAME, PARENT_GROUP) VALUES (@code, @name, @parent)",
                ("@code", code, DbType.Int32), ("@name", folder, DbType.String), ("@parent", parent, DbType.Int32));
            // Keeps the local map in step with the insert.
            groups[code] = new Group(code, folder, parent);
            parent = code;
        }
        // The code of the deepest folder: for 'A/B' with A existing as 3 and B missing, B is
        // inserted under 3 and its new code returned.
        return parent;
    }

    private static (bool exists, byte[]? content) ReadContent(DbConnection connection, DbTransaction? transaction,
        ReportLibrary library, string name)
    {
        using DbCommand command = Command(connection, transaction,
            $"SELECT REPORT FROM {library.ReportTable} WHERE REPORT_NAME = @name", ("@name", name, DbType.String));
        using DbDataReader reader = command.ExecuteReader();
        if (!reader.Read())
            return (false, null);
        object value = reader.GetValue(0);
        // A BLOB column comes back as byte[]; a text column is taken as UTF-8; DBNull or any other
        // type gives null content while exists stays true.
        byte[]? content = value switch
        {
            byte[] bytes => bytes,
            string text => System.Text.Encoding.UTF8.GetBytes(text),
            _ => null,
        };
        return (true, content);
    }

    private static void Update(DbConnection connection, DbTransaction? transaction, ReportLibrary library, string name, byte[] content)
    {
        Execute(connection, transaction, $"UPDATE {library.ReportTable} SET REPORT = @report WHERE REPORT_NAME = @name",
            ("@report", content, DbType.Binary), ("@name", name, DbType.String));
    }

    private static void Insert(DbConnection connection, DbTransaction? transaction, ReportLibrary library,
        string name, int group, byte[] content)
    {
        Execute(connection, transaction, $"INSERT INTO {library.ReportTable} (REPORT_NAME, REPORT, REPORT_GROUP) VALUES (@name, @report, @group)",
            ("@name", name, DbType.String), ("@report", content, DbType.Binary), ("@group", group, DbType.Int32));
    }

    /// <summary>The ADO.NET providers have no portable BLOB length: the connection's type name
    /// decides.</summary>
    private static string? SizeExpression(DbConnection connection)
    {
        // Providers are told apart by a substring of the connection's full type name.
        string type = connection.GetType().FullName ?? "";
        if (type.Contains("Npgsql") || type.Contains("Sqlite") || type.Contains("MySql"))
            return "LENGTH(REPORT)";
        if (type.Contains("SqlClient"))
            return "DATALENGTH(REPORT)";
        if (type.Contains("Firebird"))
            return "OCTET_LENGTH(REPORT)";
        return null;
    }

    private static DbConnection Open(ReportLibrary library)
    {
        DbConnection connection = library.CreateConnection();
        try
        {
            // A library may hand back a connection already open; only one that isn't is opened.
            if (connection.State != System.Data.ConnectionState.Open)
                connection.Open();
            return connection;
        }
        catch
        {
            // A failed open disposes the connection here, because the caller never receives it to
            // dispose.
            connection.Dispose();
            throw;
        }
    }

    private static DbCommand Command(DbConnection connection, DbTransaction? transaction, string sql,
        params (string Name, object Value, DbType Type)[] parameters)
    {
        DbCommand command = connection.CreateCommand();
        command.CommandText = sql;
        // Set even when null, so the same helper serves reads outside a transaction and writes
        // inside one.
        command.Transaction = transaction;
        foreach ((string name, object value, DbType type) in parameters)
        {
            DbParameter parameter = command.CreateParameter();
            parameter.ParameterName = name;
            parameter.DbType = type;
            parameter.Value = value;
            command.Parameters.Add(parameter);
        }
        return command;
    }

    private static void Execute(DbConnection connection, DbTransaction? transaction, string sql,
        params (string Name, object Value, DbType Type)[] parameters)
    {
        using DbCommand command = Command(connection, transaction, sql, parameters);
        command.ExecuteNonQuery();
    }

    /// <summary>
    /// NULL and DBNull read as 0, which is also the root's group code.
    /// </summary>
    private static int Int(object? value) => value == null || value is DBNull ? 0 : Convert.ToInt32(value);

    private static object LockFor(string alias, string name)
    {
        // The alias is upper-cased so differently cased aliases share one lock; the report name
        // stays case-sensitive.
        string key = alias.ToUpperInvariant() + "|" + name;
        // The dictionary itself is locked so concurrent first requests for a key get the same gate
        // object.
        lock (Locks)
        {
            if (!Locks.TryGetValue(key, out object? gate))
                Locks[key] = gate = new object();
            return gate;
        }
    }

}

/// <summary>The operations of a report read request.</summary>
public enum ReadReportOperation
{
    ReadReport,
    ReadFunctions,
    ReadColumns,
    ReadFunctionsColumns,
    Evaluate,
    ReadAllTableColumns,
    ReadDataset,
    ExportSubReport,
    ExportReport,
    Import,
    ImportEmpty,
    Duplicate,
    ImportName,
    CheckSyntax,
}

/// <summary>The host's authorization decisions.</summary>
public interface IDesignerAuthorization
{
    bool CanRun(string alias);
    bool CanDesign(string alias);
    bool IsDesigner();

    /// <summary>The name of the caller.</summary>
    string CallerName { get; }
}

/// <summary>How a designer connection is reached.</summary>
public enum DesignerConnectionKind { Direct, Agent }
/// <summary>
/// Reads a remote database's catalog by hub database id and API key: tables, a table's columns and
/// foreign keys, and a preview of at most maxRows rows as labels plus string rows.
/// </summary>
public interface IAgentCatalog
{
    Task<List<string>> ReadTablesAsync(long hubDatabaseId, string apiKey, CancellationToken ct);
    Task<List<AgentCatalogColumn>> ReadColumnsAsync(long hubDatabaseId, string apiKey, string table, CancellationToken ct);
    Task<List<Ixrevo.Reporting.LocalSchemaForeignKey>> ReadForeignKeysAsync(long hubDatabaseId, string apiKey, string table, CancellationToken ct);
    Task<(List<string> Labels, List<List<string>> Rows)> PreviewAsync(long hubDatabaseId, string apiKey, string table, int maxRows, CancellationToken ct);
}
