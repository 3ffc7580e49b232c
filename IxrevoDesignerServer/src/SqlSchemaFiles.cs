/*
 * Wraps LocalSchemaStore so the designer server can find, load, save, generate and merge one
 * schema file per connection alias, and adds its own cleaning of what the schema editor sends
 * back. ApplyEdits takes the file read from disk and the editor's posted file. It copies contexts,
 * allowed values and foreign keys onto tables that already exist on disk, then rebuilds
 * sub-schemas through Clean and excluded relations through Relations. Tables and columns are
 * matched by name ignoring case, and the disk spelling is what gets written back. ToSchema turns a
 * file into the editor's model, and FromJson reads a posted file.
 */
using System.Data.Common;
using System.Text.Json;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server
{
    /// <summary>
    /// The SQL schema support as local files in the engine-config folder
    /// (Ixrevo.Reporting.LocalSchemaStore), one file per connection alias.
    /// </summary>
    public static class SqlSchemaFiles
    {
        /// <summary>The engine-config folder, or null when no engine config
        /// file is known.</summary>
        public static string? FolderFor(IDesignerConnections connections)
        {
            // A blank engine config path gives a null folder, so callers must check for null
            // before building paths from it.
            var path = connections.EngineConfigFile;
            return string.IsNullOrWhiteSpace(path)
                ? null
                : LocalSchemaStore.FolderFor(path);
        }

        public static string PathFor(string folder, string alias) => LocalSchemaStore.PathFor(folder, alias);

        /// <summary>Load the alias' file.</summary>
        public static LocalSchemaFile Load(string folder, string alias) => LocalSchemaStore.Load(PathFor(folder, alias));

        /// <summary>
        /// The target path comes from the file's own Alias, so the Alias property decides which
        /// alias file gets overwritten.
        /// </summary>
        public static void Save(string folder, LocalSchemaFile file) => LocalSchemaStore.Save(file, PathFor(folder, file.Alias));

        /// <summary>Generate from the live connection.</summary>
        public static LocalSchemaFile Generate(DbConnection connection, string alias) =>
            LocalSchemaStore.Generate(connection, alias);

        /// <summary>Generate from the live connection, with the previous file
        /// and the large-catalog threshold.</summary>
        public static LocalSchemaFile Generate(DbConnection connection, string alias, LocalSchemaFile previous, int largeCatalogThreshold) =>
            LocalSchemaStore.Generate(connection, alias, previous, largeCatalogThreshold);

        /// <summary>Generate from the live connection asynchronously, reporting
        /// progress and honouring cancellation.</summary>
        public static Task<LocalSchemaFile> GenerateAsync(DbConnection connection, string alias, LocalSchemaFile previous, int largeCatalogThreshold,
            IProgress<DatabaseReadProgress> progress, CancellationToken ct) =>
            LocalSchemaStore.GenerateAsync(connection, alias, previous, largeCatalogThreshold, progress, ct);

        /// <summary>Merge generated over kept.</summary>
        public static LocalSchemaFile Merge(LocalSchemaFile previous, LocalSchemaFile fresh) =>
            LocalSchemaStore.Merge(previous, fresh);

        /// <summary>Clean the schemas against the file's tables: only known
        /// tables and, when given, only known columns survive, duplicate names
        /// are skipped; each entry keeps the existing schema's extra values.</summary>
        public static List<LocalSubschema> Clean(LocalSchemaFile file, IEnumerable<SqlSchemaService.NamedSubschema> schemas)
        {
            // Grouping before ToDictionary lets repeated table names (ignoring case) through
            // without a duplicate-key exception, and the first table wins. For example, "Orders"
            // and then "ORDERS" leave one key that maps to the "Orders" table.
            var byName = file.Tables.GroupBy(t => t.Name, StringComparer.OrdinalIgnoreCase).ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
            var used = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            var clean = new List<LocalSubschema>();
            foreach (var s in schemas)
            {
                // Names are trimmed, and an empty name or a repeat (ignoring case) is skipped, so
                // the first occurrence wins. For example, " Sales " and then "sales" keep only
                // "Sales".
                var name = (s.Name ?? "").Trim();
                if (name.Length == 0 || !used.Add(name))
                    continue;
                // The sub-schema already in the file supplies fallback excluded relations and
                // column picks when the incoming entry leaves them null, and it always supplies
                // Extra.
                var existing = file.Schemas.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
                // Table names are kept only if the file has them, rewritten to the file's spelling
                // and deduplicated. For example, ["orders","ORDERS","ghost"] becomes ["Orders"].
                var subschema = new LocalSubschema
                {
                    Name = name, Description = (s.Description ?? "").Trim(),
                    Tables = (s.Tables ?? new List<string>()).Where(byName.ContainsKey).Select(t => byName[t].Name)
                        .Distinct(StringComparer.OrdinalIgnoreCase).ToList(),
                    ExcludedRelations = Relations(s.ExcludedRelations ?? existing?.ExcludedRelations),
                    Extra = existing?.Extra,
                };
                // Incoming column picks take priority, then the existing sub-schema's picks, then
                // none.
                foreach (var (tableName, columnNames) in s.Columns ?? existing?.Columns ?? new Dictionary<string, List<string>>())
                {
                    // Column picks count only for tables that survived into this sub-schema.
                    // subschema.Tables already holds the file's spelling, so the case-sensitive
                    // Contains matches t.Name.
                    if (byName.TryGetValue(tableName, out var t) && subschema.Tables.Contains(t.Name))
                    {
                        // Each picked name maps to the table's own column spelling. Unknown names
                        // become null, and OfType drops them.
                        var kept = (columnNames ?? new List<string>()).Select(n => t.Columns.FirstOrDefault(c => string.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase))?.Name)
                            .OfType<string>().Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                        // A table whose picks all vanished gets no entry, and Columns stays null
                        // when no table has any.
                        if (kept.Count > 0)
                            (subschema.Columns ??= new())[t.Name] = kept;
                    }
                }
                // A sub-schema is kept even when its table list ends up empty, and entries keep
                // their input order.
                clean.Add(subschema);
            }
            return clean;
        }

        /// <summary>Excluded relations, trimmed; entries without source or
        /// target table drop. Null when none remain.</summary>
        private static List<LocalRelationRef>? Relations(List<LocalRelationRef>? list)
        {
            // Null entries and entries missing a source or target table are dropped. Null column
            // names become empty strings rather than being removed, and column names are not
            // checked against any table.
            var relations = (list ?? new List<LocalRelationRef>())
                .Where(r => r != null && !string.IsNullOrWhiteSpace(r.SourceTable) && !string.IsNullOrWhiteSpace(r.TargetTable))
                .Select(r => new LocalRelationRef
                {
                    SourceTable = r.SourceTable.Trim(),
                    SourceColumns = (r.SourceColumns ?? new()).Select(c => (c ?? "").Trim()).ToList(),
                    TargetTable = r.TargetTable.Trim(),
                    TargetColumns = (r.TargetColumns ?? new()).Select(c => (c ?? "").Trim()).ToList(),
                    Extra = r.Extra,
                })
                .ToList();
            // Null instead of an empty list, so a file with no excluded relations has the property
            // null.
            return relations.Count > 0 ? relations : null;
        }

        /// <summary>
        /// Web defaults give camelCase names and case-insensitive property matching. The options
        /// are reused across calls.
        /// </summary>
        private static readonly JsonSerializerOptions WebJson = new(JsonSerializerDefaults.Web);

        /// <summary>
        /// A JSON literal null yields an empty file rather than null, while malformed JSON throws
        /// JsonException.
        /// </summary>
        public static LocalSchemaFile FromJson(string json) =>
            JsonSerializer.Deserialize<LocalSchemaFile>(json, WebJson) ?? new LocalSchemaFile();

        /// <summary>True when every given column exists (by name, ignoring
        /// case) on the table.</summary>
        internal static bool MatchingKeyPair(LocalSchemaTable table, List<string> columns) =>
            columns != null && columns.All(c => table.Columns.Any(x => string.Equals(x.Name, c, StringComparison.OrdinalIgnoreCase)));

        /// <summary>
        /// Expects MatchingKeyPair to have passed first. Otherwise First throws when the column is
        /// not found.
        /// </summary>
        internal static string KeyColumn(LocalSchemaTable table, string column) =>
            table.Columns.First(x => string.Equals(x.Name, column, StringComparison.OrdinalIgnoreCase)).Name;

        /// <summary>Merge the editor's content into the on-disk file: table
        /// context and extra values, and for read tables the column context,
        /// allowed values (trimmed, deduplicated by value) and extra values
        /// plus the foreign keys whose columns exist on both sides
        /// (duplicates merged); then the cleaned editor schemas, the excluded
        /// relations and the file's extra values.</summary>
        public static LocalSchemaFile ApplyEdits(LocalSchemaFile onDisk, LocalSchemaFile edited)
        {
            // Editor tables without a name are ignored, and for repeated names (ignoring case) the
            // first wins.
            var byName = (edited.Tables ?? new List<LocalSchemaTable>()).Where(t => !string.IsNullOrWhiteSpace(t.Name))
                .GroupBy(t => t.Name, StringComparer.OrdinalIgnoreCase).Select(g => g.First()).ToDictionary(t => t.Name, StringComparer.OrdinalIgnoreCase);
            // Resolves foreign-key targets to disk tables and their spelling. Disk table names are
            // assumed unique ignoring case, since ToDictionary throws on a repeat.
            var diskByName = onDisk.Tables.ToDictionary(t => t.Name, StringComparer.OrdinalIgnoreCase);
            // Only disk tables are walked. Editor tables that are not on disk are ignored, and
            // disk tables the editor omits keep all their content.
            foreach (var table in onDisk.Tables)
            {
                if (!byName.TryGetValue(table.Name, out var et)) continue;
                // A null context from the editor clears the disk context to an empty string.
                table.Context = (et.Context ?? "").Trim();
                table.Extra = et.Extra ?? table.Extra;
                // When the edited table is not read, the disk table keeps its columns and foreign
                // keys untouched, and only the table context and Extra change.
                if (!LocalSchemaStore.IsRead(et)) continue;
                // For read tables the foreign keys below are rebuilt entirely from the editor's
                // list, so a key the editor leaves out is removed.
                foreach (var column in table.Columns)
                {
                    // Disk columns the editor does not send are unchanged, and editor columns that
                    // are not on disk are ignored.
                    if (et.Columns?.FirstOrDefault(c => string.Equals(c.Name, column.Name, StringComparison.OrdinalIgnoreCase)) is { } ec)
                    {
                        column.Context = (ec.Context ?? "").Trim();
                        // Blank values drop, values group by trimmed text (case-sensitive), and
                        // each group takes its first label and Extra. An empty result becomes
                        // null. For example, [" A ","A","b"," "] gives "A" and "b".
                        column.AllowedValues = (ec.AllowedValues ?? new List<LocalAllowedValue>()).Where(v => !string.IsNullOrWhiteSpace(v.Value))
                            .GroupBy(v => v.Value.Trim())
                            .Select(g => new LocalAllowedValue { Value = g.Key, Label = (g.First().Label ?? "").Trim(), Extra = g.First().Extra })
                            .ToList() is { Count: > 0 } values ? values : null;
                        column.Extra = ec.Extra ?? column.Extra;
                    }
                }
                // foreign keys with the same target and columns merge: a named
                // one wins, an empty relationship context is filled from the others
                table.ForeignKeys = (et.ForeignKeys ?? new List<LocalSchemaForeignKey>())
                    .Where(fk => MatchingKeyPair(table, fk.SourceColumns)
                        && diskByName.TryGetValue(fk.TargetTable ?? "", out var disk) && MatchingKeyPair(disk, fk.TargetColumns)
                        && (fk.SourceColumns?.Count ?? 0) == (fk.TargetColumns?.Count ?? 0) && (fk.SourceColumns?.Count ?? 0) > 0)
                    .Select(fk => new LocalSchemaForeignKey
                    {
                        ConstraintName = (fk.ConstraintName ?? "").Trim(),
                        TargetTable = diskByName[fk.TargetTable].Name,
                        SourceColumns = fk.SourceColumns.Select(c => KeyColumn(table, c)).ToList(),
                        TargetColumns = fk.TargetColumns.Select(c => KeyColumn(diskByName[fk.TargetTable], c)).ToList(),
                        RelationshipContext = (fk.RelationshipContext ?? "").Trim(),
                        Extra = fk.Extra,
                    })
                    .GroupBy(fk => (fk.TargetTable.ToUpperInvariant(), string.Join(",", fk.SourceColumns).ToUpperInvariant(), string.Join(",", fk.TargetColumns).ToUpperInvariant()))
                    .Select(g =>
                    {
                        // Foreign keys survive only if their target is a disk table, both column
                        // lists exist on their tables, and the lists have the same non-zero
                        // length. A null target looks up "" and fails. The group key joins the
                        // column lists in order, so (a,b) and (b,a) stay separate.
                        // OrderByDescending on a bool puts named keys first, and among those the
                        // editor's order is kept.
                        var first = g.OrderByDescending(fk => fk.ConstraintName.Length > 0).First();
                        // An unnamed or named winner with no relationship context takes the first
                        // non-empty context from its group.
                        if (first.RelationshipContext.Length == 0)
                            first.RelationshipContext = g.Select(fk => fk.RelationshipContext).FirstOrDefault(c => c.Length > 0) ?? "";
                        return first;
                    })
                    .ToList();
            }
            // Null tables, columns and relations are turned into empty collections here, so
            // Clean's fallback to the old sub-schema does not apply. An empty column map clears
            // old picks rather than keeping them, while Extra still comes from the old sub-schema.
            onDisk.Schemas = Clean(onDisk, (edited.Schemas ?? new List<LocalSubschema>())
                .Select(s => new SqlSchemaService.NamedSubschema { Name = s.Name, Description = s.Description, Tables = s.Tables ?? new(), Columns = s.Columns ?? new(), ExcludedRelations = s.ExcludedRelations ?? new() }));
            // Excluded relations are replaced outright, and null or empty input leaves the
            // property null.
            onDisk.ExcludedRelations = Relations(edited.ExcludedRelations);
            onDisk.Extra = edited.Extra ?? onDisk.Extra;
            // The disk instance is changed in place and returned, not copied.
            return onDisk;
        }

        /// <summary>Project the file into the editor's SqlSchema model.</summary>
        public static SqlSchemaService.SqlSchema ToSchema(LocalSchemaFile file, string alias) => new()
        {
            Alias = alias,
            Kind = "direct",
            Dialect = file.Dialect,
            SchemaTables = file.Tables.Select(t => new SqlSchemaService.SchemaTable
            {
                Name = t.Name,
                Context = t.Context,
                Columns = t.Columns.Select(c => new SqlSchemaService.SchemaColumn
                {
                    Name = c.Name,
                    DataType = LocalSchemaStore.CloudColumnType(c.DataType, c.DetectedType),
                    Context = c.Context,
                    IsPrimaryKey = c.IsPrimaryKey,
                    DetectedType = c.DetectedType,
                    AllowedValues = c.AllowedValues?.Select(v => new SqlSchemaService.AllowedValue { Value = v.Value, Label = v.Label }).ToList(),
                }).ToList(),
                ForeignKeys = t.ForeignKeys.Select(fk => new SqlSchemaService.SchemaForeignKey
                {
                    ConstraintName = fk.ConstraintName,
                    TargetTable = fk.TargetTable,
                    SourceColumns = fk.SourceColumns,
                    TargetColumns = fk.TargetColumns,
                    RelationshipContext = fk.RelationshipContext,
                }).ToList(),
            }).ToList(),
            Schemas = file.Schemas.Select(s => new SqlSchemaService.NamedSubschema
            { Name = s.Name, Description = s.Description, Tables = s.Tables, Columns = s.Columns, ExcludedRelations = s.ExcludedRelations }).ToList(),
            ExcludedRelations = file.ExcludedRelations,
        };
    }
}
