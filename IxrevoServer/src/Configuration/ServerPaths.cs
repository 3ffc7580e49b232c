/*
 * Lays out one server instance on disk and installs the bundled samples into it. The data folder
 * comes from the options, resolved against the content root, and every other path derives from it.
 * EnsureLayout runs the one-time seed when no dbxconnections.ini exists and then patches an old
 * SAMPLES schema; InstallSamples repeats the reports, database and schema install and appends the
 * SAMPLES connection section when it is missing. Reports and schema files already present are not
 * replaced (the schema may be patched), while a newer bundled Sample DB replaces the installed
 * one. The server-id file gives the instance its AI installation id.
 */
using Ixrevo.Server.Options;

using Ixrevo.Reporting;

namespace Ixrevo.Server.Configuration;

/// On-disk layout of one server instance (the data folder of the options). The reports
/// folder is the server administrator's; what one instance ships and upgrades in place
/// is only the samples.
public sealed class ServerPaths : Ixrevo.Designer.Server.Ai.IAiInstallation
{
    /// One server instance (one data folder) = one AI installation. The id derives from
    /// the server id: generated on first use and persisted in the data folder.
    public string AiInstallId
    {
        get
        {
            var uuid = GetOrCreateServerId();
            // For an id "rpsrv-3f2a…" the prefix is dropped and the result is
            // "repman-server-3f2a…"; an id without the prefix is appended whole.
            return "repman-server-" + (uuid.StartsWith("rpsrv-", StringComparison.Ordinal) ? uuid["rpsrv-".Length..] : uuid);
        }
    }

    /// <summary>
    /// The explicit interface member returns the same value as AiInstallId, so both rest on the
    /// same persisted server id.
    /// </summary>
    string Ixrevo.Designer.Server.Ai.IAiInstallation.InstallId => AiInstallId;

    public ServerPaths(
        Microsoft.Extensions.Options.IOptions<ServerOptions> options,
        Microsoft.Extensions.Hosting.IHostEnvironment environment)
    {
        // A relative DataPath of "data" with content root "/app" gives "/app/data"; it is resolved
        // once here, so DataPath stays fixed for the life of this instance.
        DataPath = Resolve(options.Value.DataPath, environment.ContentRootPath);
    }

    /// Relative data folders are resolved against the content root (the folder of the
    /// executable): the server then keeps the same data whatever the working directory
    /// it is started from.
    public static string Resolve(string configured, string contentRoot) =>
        Path.IsPathRooted(configured) ? configured : Path.GetFullPath(Path.Combine(contentRoot, configured));

    public string DataPath { get; }

    /// The reports folder of the data folder; relative folder aliases resolve against it.
    public string ReportsPath => Path.Combine(DataPath, "informes");

    public string FontsPath => Path.Combine(DataPath, "fuentes");

    /// The dbxconnections.ini the designers also read: one section per alias, with its
    /// DriverName (the database UID, or "ODBC") and connection properties.
    public string ConnectionsFile => Path.Combine(DataPath, "dbxconnections.ini");

    /// Server settings (ServerConfigStore): the folder aliases.
    public string ServerConfigFile => Path.Combine(DataPath, "server.json");

    /// The static API keys file (owned by the apikeys package).
    public string ApiKeysFile => Path.Combine(DataPath, "apikeys.json");

    /// User accounts and server authorization. Separate from ApiKeysFile so static API
    /// keys and user accounts stay independent.
    public string AccessFile => Path.Combine(DataPath, "access.json");

    /// The API key catalog folder of any data path (the apikeys package owns the layout).
    public static string KeysPathOf(string dataPath) => Path.Combine(dataPath, "keys");

    /// This server's own persistent identity ("rpsrv-" and a GUID). Created on first
    /// use, owned by this server.
    public string ServerIdFile => Path.Combine(DataPath, "server-id");

    /// The samples the server ships, beside the executable; they reach the data folder
    /// on the first start (existing files are left alone).
    public static string SamplesPath => Path.Combine(AppContext.BaseDirectory, "samples");

    /// The shipped sample reports, Sample DB and SAMPLES schema.
    public static string SampleReportsSource => Path.Combine(SamplesPath, "ejemplos");

    /// The local "Sample DB" the sample connection talks to, in the ejemplos folder of
    /// the data folder. A newer bundled samples/ejemplos/samples.db replaces it.
    public string SampleDatabaseFile => Path.Combine(DataPath, "ejemplos", "samples.db");

    /// The SAMPLES local schema file: copied from the bundle only when missing, since a
    /// designer's own is the exact live catalog.
    public string SampleSchemaFile => Path.Combine(DataPath, "dbxschemas", "SAMPLES.json");

    /// Creates the data folders and, the first time the server runs, copies the bundled
    /// sample connections and reports (a local database with the same two tables both
    /// designers create).
    public void EnsureLayout()
    {
        // CreateDirectory leaves existing folders as they are, so these calls run on every start.
        Directory.CreateDirectory(DataPath);
        Directory.CreateDirectory(ReportsPath);
        Directory.CreateDirectory(FontsPath);
        // The connections file is the first-start marker: only when it is missing are the reports,
        // database, schema and connections seeded, and once it is written a later start skips the
        // seed even if the samples were deleted.
        if (!File.Exists(ConnectionsFile))
        {
            // The one-time seed: reports, connection and database go together, under
            // the same safety rules as the Install samples control (nothing existing
            // is overwritten).
            CopySampleReports();
            InstallSampleReportFiles();
            var shippedConnections = Path.Combine(SamplesPath, "dbxconnections.ini");
            // The new file is the intro comment block followed by the shipped ini as is, or the
            // intro alone when the bundle has none.
            File.WriteAllText(ConnectionsFile, ConnectionsIntro + (File.Exists(shippedConnections) ? File.ReadAllText(shippedConnections) : ""));
        }

        // ALWAYS: an existing SAMPLES schema file from an older build (Fishes without
        // GRAPHIC) is patched in place, so every designer sees the new column too.
        UpgradeSampleSchema();
    }

    /// SAMPLES schema of a Sample DB an older build left behind (bundled Fishes had no
    /// GRAPHIC): the table is FISHES, so the table and the Fishes subschema get the column in place.
    /// Returns true when the file was updated.
    public bool UpgradeSampleSchema()
    {
        try
        {
            // No schema file means nothing to patch.
            if (!File.Exists(SampleSchemaFile))
            {
                return false;
            }
            var file = LocalSchemaStore.Load(SampleSchemaFile);
            // Only a Fishes schema whose description equals the old text exactly is touched; the
            // patch also swaps in the new description, so later runs stop here.
            if (file?.Schemas.FirstOrDefault(s => string.Equals(s.Name, "Fishes", StringComparison.OrdinalIgnoreCase))
                is not { Description: OldFishesDescription } fishes
                || fishes.Columns is null)
            {
                return false;
            }
            // The column lists are keyed by table name, and the FISHES key is found
            // case-insensitively before its list is checked.
            var tableColumns = fishes.Columns.Keys.FirstOrDefault(
                k => string.Equals(k, "FISHES", StringComparison.OrdinalIgnoreCase));
            if (tableColumns is null || fishes.Columns[tableColumns] is not { } columns)
            {
                return false;
            }
            // A list that already has GRAPHIC, in any case, is left as it is and reports no
            // update.
            if (columns.Any(c => string.Equals(c, "GRAPHIC", StringComparison.OrdinalIgnoreCase)))
            {
                return false;
            }
            columns.Add("GRAPHIC");
            // The FISHES table gets the column too, or cleaning the subschema would drop the pick.
            if (file.Tables.FirstOrDefault(t => string.Equals(t.Name, tableColumns, StringComparison.OrdinalIgnoreCase)) is { } table
                && !table.Columns.Any(c => string.Equals(c.Name, "GRAPHIC", StringComparison.OrdinalIgnoreCase)))
            {
                table.Columns.Add(new LocalSchemaColumn { Name = "GRAPHIC", DataType = "TextLong", DetectedType = "BLOB" });
            }
            fishes.Description = FishesDescription;
            LocalSchemaStore.Save(file, SampleSchemaFile);
            return true;
        }
        catch (Exception)
        {
            // A damaged or locked schema file is a missing description, never a failed startup.
            return false;
        }
    }

    /// The shipped reports (new files only), the Sample DB (when newer), the SAMPLES
    /// schema (when missing) and the sample connection (when missing) into the data folder.
    public SamplesInstallResult InstallSamples()
    {
        var (reports, database, schema) = InstallSampleReportFiles();
        var connection = false;
        // A missing connections file reads as empty text, so the SAMPLES section becomes the whole
        // new file.
        var ini = File.Exists(ConnectionsFile) ? File.ReadAllText(ConnectionsFile) : "";
        if (!HasSection(ini, SampleConnectionAlias))
        {
            var section = SampleConnectionSection();
            if (section.Length > 0)
            {
                // An empty file gets no separator, a file ending in a newline gets one blank line,
                // and any other gets a line break plus a blank line, so the appended section is
                // set off from earlier text.
                var separator = ini.Length == 0 ? "" : ini.EndsWith('\n') ? "\n" : "\n\n";
                File.WriteAllText(ConnectionsFile, ini + separator + section + "\n");
                connection = true;
            }
        }
        return new SamplesInstallResult(reports, database, connection, schema);
    }

    // The reports, the Sample DB and the SAMPLES schema, without the connection: what
    // EnsureLayout seeds on the first start and InstallSamples installs again.
    private (int Reports, bool Database, bool Schema) InstallSampleReportFiles()
    {
        var samples = SampleReportsSource;
        // Without the bundled ejemplos folder nothing is installed and every result is zero or
        // false.
        if (!Directory.Exists(samples))
        {
            return (0, false, false);
        }
        var copied = 0;
        var target = Path.Combine(ReportsPath, SampleReportsFolder);
        // Only .rep files at the top of the bundled folder are taken; they all land in the
        // Ejemplos subfolder of the reports folder, created on the first copy.
        foreach (var source in Directory.EnumerateFiles(samples, "*.rep"))
        {
            var destination = Path.Combine(target, Path.GetFileName(source));
            // New files only: a report the user edited is theirs, not the server's.
            if (!File.Exists(destination))
            {
                Directory.CreateDirectory(target);
                File.Copy(source, destination);
                copied++;
            }
        }

        var database = false;
        var bundledDatabase = Path.Combine(samples, "samples.db");
        if (File.Exists(bundledDatabase))
        {
            // The bundled base (it has the GRAPHIC column) replaces a missing or older
            // one, so samples the designer's Install samples control updates stay in
            // sync. Replaced WITHOUT deleting the old file first: the designers hold
            // dormant connections that reopen the database lazily, and a deleted file
            // would make them create a fresh EMPTY one (while the live engine connections
            // kept pointing at the old file). The bundled copy goes to a temporary file
            // that then replaces the old one.
            var replace = !File.Exists(SampleDatabaseFile)
                || File.GetLastWriteTimeUtc(bundledDatabase) > File.GetLastWriteTimeUtc(SampleDatabaseFile);
            // The comparison uses last write times in UTC, so a bundled file written later than
            // the installed one wins even when the content is the same.
            if (replace)
            {
                database = ReplaceSampleDatabase(bundledDatabase);
            }
        }

        var schema = false;
        var bundledSchema = Path.Combine(samples, "dbxschemas", "SAMPLES.json");
        if (File.Exists(bundledSchema) && !File.Exists(SampleSchemaFile))
        {
            // ONLY when the designers have not stored their own SAMPLES schema: theirs
            // is the exact live database catalog (engine alias capitals like "SVLFDET"),
            // and overwriting it with the bundled lowercase names made an already
            // installed designer refuse the sample report: "There is no table 'svlfdet'".
            Directory.CreateDirectory(Path.GetDirectoryName(SampleSchemaFile)!);
            File.Copy(bundledSchema, SampleSchemaFile);
            schema = true;
        }
        else
        {
            // An existing file is NEVER replaced (a designer's is the exact live
            // catalog), but an OLD bundled one (Fishes without GRAPHIC) is patched in
            // place: the Sample DB table has the column now and every designer must see it.
            UpgradeSampleSchema();
        }
        // Each value reports only this call's work: copied counts new reports, and database and
        // schema are true only when a file was written.
        return (copied, database, schema);
    }

    // Replaces the Sample DB with the bundled one, without deleting the file a designer's
    // dormant connection might reopen.
    private bool ReplaceSampleDatabase(string sourceDatabase)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(SampleDatabaseFile)!);
        // The copy first goes to a ".tmp" file beside the database, so the installed file is
        // replaced by a complete copy in one move.
        var temp = SampleDatabaseFile + ".tmp";
        try
        {
            // The server's own pooled connections to the old file are released first.
            Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools();
            File.Copy(sourceDatabase, temp, overwrite: true);
            File.Move(temp, SampleDatabaseFile, overwrite: true);
            return true;
        }
        catch (Exception ex) when (ex is IOException or UnauthorizedAccessException)
        {
            // On an I/O or access failure the leftover temporary file is removed and false tells
            // the caller the database was not replaced; any other exception type propagates.
            try { File.Delete(temp); } catch { }
            return false;
        }
    }

    /// The [samples] section of the published ini, its own comment block included.
    private static string SampleConnectionSection()
    {
        var shipped = Path.Combine(SamplesPath, "dbxconnections.ini");
        if (!File.Exists(shipped))
        {
            return "";
        }
        var lines = File.ReadAllLines(shipped);
        var heading = Array.FindIndex(lines, l => l.Trim().Equals("[SAMPLES]", StringComparison.OrdinalIgnoreCase));
        if (heading < 0)
        {
            return "";
        }
        var start = heading;
        // Comment lines directly above the case-insensitive heading belong to the section, and the
        // forward walk stops at the next heading or comment line. With ";a", ";b", "[SAMPLES]",
        // "DriverName=x", "", "; other" the slice is the first five lines, and TrimEnd drops the
        // empty last one.
        while (start > 0 && lines[start - 1].TrimStart().StartsWith(';'))
        {
            start--;
        }
        var end = heading + 1;
        while (end < lines.Length && !lines[end].TrimStart().StartsWith('[') && !lines[end].TrimStart().StartsWith(';'))
        {
            end++;
        }
        return string.Join("\n", lines[start..end]).TrimEnd();
    }

    /// <summary>
    /// Lines are trimmed, so a "\r" from Windows line endings or surrounding spaces does not hide
    /// an existing heading, and the match ignores case.
    /// </summary>
    private static bool HasSection(string ini, string alias) =>
        ini.Split('\n').Any(l => l.Trim().Equals("[" + alias + "]", StringComparison.OrdinalIgnoreCase));

    /// The subfolder of the reports folder the sample reports are installed in.
    public const string SampleReportsFolder = "Ejemplos";

    /// The sample connection alias in dbxconnections.ini, defined by the shipped samples folder.
    public const string SampleConnectionAlias = "SAMPLES";

    // The exact SAMPLES Fishes description an old shipped samples.db stored (no GRAPHIC
    // in the column list): the schema patch replaces it with the new one.
    internal const string OldFishesDescription = "The classic fishes sample, without the pictures.";
    internal const string FishesDescription = "The classic fishes sample; GRAPHIC is the picture of each fish, printed by the report.";

    // The header of a newly created dbxconnections.ini.
    private const string ConnectionsIntro =
        "; Ixrevo connections: one section per alias, the same format the Delphi and C# designers read.\n;\n; [VENTAS]\n; DriverName=Ixrevo AI Agent\n; HubDatabaseId=42\n; ApiKey=rpak_...\n\n";

    private void CopySampleReports()
    {
        // Unlike the ejemplos install, this copies the whole bundled informes tree, every file
        // type and subfolder, keeping relative paths under the reports folder and skipping files
        // already there.
        var samples = Path.Combine(SamplesPath, "informes");
        if (!Directory.Exists(samples))
        {
            return;
        }
        foreach (var source in Directory.EnumerateFiles(samples, "*", SearchOption.AllDirectories))
        {
            var destination = Path.Combine(ReportsPath, Path.GetRelativePath(samples, source));
            if (!File.Exists(destination))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(destination)!);
                File.Copy(source, destination);
            }
        }
    }

    /// Creates server-id on first call; the existing one is returned afterwards.
    public string GetOrCreateServerId()
    {
        // A server-id file that is empty or only whitespace is treated as missing and rewritten
        // with a new id.
        if (File.Exists(ServerIdFile))
        {
            var existing = File.ReadAllText(ServerIdFile).Trim();
            if (existing.Length > 0)
            {
                return existing;
            }
        }
        // The "N" format writes the GUID as 32 hex digits without hyphens, after the "rpsrv-"
        // prefix that AiInstallId strips again.
        var created = "rpsrv-" + Guid.NewGuid().ToString("N");
        File.WriteAllText(ServerIdFile, created);
        return created;
    }

    /// What InstallSamples did: reports copied, Sample DB replaced, sample connection
    /// added, SAMPLES schema copied.
    public sealed record SamplesInstallResult(int Reports, bool Database, bool Connection, bool Schema = false);
}
