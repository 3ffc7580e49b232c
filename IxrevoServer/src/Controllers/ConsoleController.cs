/*
 * Serves the administrator console over api/console. It edits the alias-to-folder map, installs
 * sample data, manages API keys, reads and exports daily audit logs, and reports diagnostics.
 * Nearly every action runs through Guard, which first requires an administrator and then turns
 * ForbiddenException into 403 and ArgumentException into 400, so the stores can reject bad input
 * by throwing. Config edits load the whole config object, change it and save it back. Diagnostics
 * is the only async action: it checks for an administrator itself before awaiting the cloud probe,
 * then builds its response inside Guard.
 */
using System.Data.Common;
using System.Diagnostics;
using System.Reflection;
using System.Text;
using Microsoft.AspNetCore.Mvc;
using Ixrevo.Server.Audit;
using Ixrevo.Server.Configuration;
using Ixrevo.Server.Connections;
using Ixrevo.Server.Identity;
using static Ixrevo.Server.Engine.DirectProviders;
using Ixrevo.Server.Options;
using Ixrevo.Designer.Server;
using Ixrevo.Designer.Server.Ai;
using Ixrevo.Server.Security;

namespace Ixrevo.Server.Controllers;

/// <summary>The management-console API: alias folders, API keys, audit-log queries, and system
/// diagnostics. Every action requires an administrator, see <see cref="ReportAuthorization.RequireAdmin"/>.</summary>
[ApiController]
[Route("api/console")]
public sealed class ConsoleController : ControllerBase
{
    private readonly ServerConfigStore _config;
    private readonly ServerPaths _paths;
    private readonly ApiKeysStore _keys;
    private readonly AuditLog _audit;
    private readonly ConnectionsStore _connections;
    private readonly CloudProbe _cloud;
    private readonly ServerOptions _options;
    private readonly ReportAuthorization _authorization;
    private readonly AccessService _access;
    private readonly AccessStore _accessStore;

    /// <summary>
    /// All collaborators come from dependency injection; the options wrapper is unwrapped once
    /// here, so _options holds the value read at construction.
    /// </summary>
    public ConsoleController(ServerConfigStore config, ServerPaths paths, ApiKeysStore keys, AuditLog audit,
        ConnectionsStore connections, CloudProbe cloud, Microsoft.Extensions.Options.IOptions<ServerOptions> options,
        ReportAuthorization authorization, AccessService access, AccessStore accessStore)
    { _access = access; _accessStore = accessStore; _config = config; _paths = paths; _keys = keys; _audit = audit; _connections = connections; _cloud = cloud; _options = options.Value; _authorization = authorization; }

    // --- aliases: alias -> data folder ----------------------------------------------------------

    [HttpGet("aliases")]
    public IActionResult Aliases() => Guard(() =>
    {
        var config = _config.Load();
        // Each row pairs the stored folder with the path FolderOf resolves for that alias, so the
        // console can show both.
        return Ok(config.Aliases.Select(a => new { alias = a.Key, folder = a.Value, path = _config.FolderOf(a.Key) }));
    });

    [HttpPut("aliases/{alias}")]
    public IActionResult SaveAlias(string alias, [FromBody] AliasRequest request) => Guard(() =>
    {
        // The alias is trimmed and upper-cased before validation, so " sales_2 " is stored as
        // SALES_2.
        alias = alias.Trim().ToUpperInvariant();
        // Empty names and any character other than a letter, digit or underscore are rejected;
        // char.IsLetterOrDigit also accepts non-ASCII letters.
        if (alias.Length == 0 || alias.Any(c => !char.IsLetterOrDigit(c) && c != '_'))
        {
            return BadRequest(new { error = "An alias is letters, digits and underscores." });
        }
        // A blank or missing folder defaults to the lower-cased alias, so SALES_2 maps to
        // "sales_2"; a given folder is only trimmed.
        var folder = string.IsNullOrWhiteSpace(request.Folder) ? alias.ToLowerInvariant() : request.Folder.Trim();
        var config = _config.Load();
        // The indexer adds a new alias or overwrites the folder of an existing one, so this PUT is
        // an upsert.
        config.Aliases[alias] = folder;
        _config.Save(config);
        return Ok(new { alias, folder, path = _config.FolderOf(alias) });
    });

    /// <summary>Removes an alias from the map – the data folder itself is left untouched. The last
    /// alias cannot be removed.</summary>
    [HttpDelete("aliases/{alias}")]
    public IActionResult DeleteAlias(string alias) => Guard(() =>
    {
        var config = _config.Load();
        // The count is checked before the lookup, so the map never becomes empty; with one alias
        // left, even an unknown name gets 400 rather than 404.
        if (config.Aliases.Count <= 1)
        {
            return BadRequest(new { error = "The last alias cannot be removed." });
        }
        if (!config.Aliases.Remove(alias))
        {
            return NotFound(new { error = "Unknown alias." });
        }
        _config.Save(config);
        // Access entries for the alias are cleared only after the config save succeeds; the data
        // folder itself is not touched.
        _accessStore.RemoveAlias(alias);
        return NoContent();
    });

    /// <summary>Installs the bundled sample data: reports, database, connection and schema.</summary>
    [HttpPost("samples")]
    public IActionResult InstallSamples() => Guard(() =>
    {
        var result = _paths.InstallSamples();
        return Ok(new { reports = result.Reports, database = result.Database, connection = result.Connection, schema = result.Schema });
    });

    // --- API keys -------------------------------------------------------------------------------

    [HttpGet("keys")]
    public IActionResult Keys() => Guard(() => Ok(_keys.List().Select(View)));

    [HttpPost("keys")]
    public IActionResult CreateKey([FromBody] KeyRequest request) => Guard(() =>
    {
        // A missing name becomes an empty string, and the creator is the current user's name, or
        // empty when there is no user. The response carries the key returned by Create next to the
        // record view.
        var (record, key) = _keys.Create(request.Name ?? "", request.Aliases, HttpContext.GetServerUser()?.Name ?? "");
        return Ok(new { key, record = View(record) });
    });

    [HttpPost("keys/{id}/rotate")]
    public IActionResult RotateKey(string id) => Guard(() =>
    {
        // Rotate returns a nullable pair; null means the id is unknown and gives 404, otherwise
        // the new key and the updated record are returned.
        var rotated = _keys.Rotate(id, HttpContext.GetServerUser()?.Name ?? "");
        return rotated is null ? NotFound(new { error = "Unknown key." }) : Ok(new { key = rotated.Value.Key, record = View(rotated.Value.Record) });
    });

    /// <summary>
    /// The request's nullable fields go to Update as given. On success the record is looked up
    /// again through List, so the response shows the stored state.
    /// </summary>
    [HttpPut("keys/{id}")]
    public IActionResult UpdateKey(string id, [FromBody] KeyRequest request) => Guard(() =>
        _keys.Update(id, request.Name, request.Aliases, request.Disabled)
            ? Ok(View(_keys.List().First(k => k.Id == id)))
            : NotFound(new { error = "Unknown key." }));

    [HttpDelete("keys/{id}")]
    public IActionResult DeleteKey(string id) => Guard(() =>
        _keys.Delete(id) ? NoContent() : NotFound(new { error = "Unknown key." }));

    // --- audit log ------------------------------------------------------------------------------

    [HttpGet("audit/days")]
    public IActionResult AuditDays() => Guard(() => Ok(_audit.Days()));

    [HttpGet("audit")]
    public IActionResult Audit([FromQuery] string? day, [FromQuery] string? filter, [FromQuery] int max = 200) => Guard(() =>
    {
        // Without a day, the first entry from Days() is used, or today's UTC date as yyyyMMdd when
        // there are no logs.
        day ??= _audit.Days().FirstOrDefault() ?? DateTime.UtcNow.ToString("yyyyMMdd");
        // max is clamped to 1..5000, so max=0 reads 1 entry and max=9999 reads 5000.
        return Ok(new { day, entries = _audit.Read(day, filter, Math.Clamp(max, 1, 5000)) });
    });

    [HttpGet("audit/csv")]
    public IActionResult AuditCsv([FromQuery] string? day, [FromQuery] string? filter) => Guard(() =>
    {
        day ??= _audit.Days().FirstOrDefault() ?? DateTime.UtcNow.ToString("yyyyMMdd");
        // The export reads up to 100000 entries, far more than the JSON view allows.
        var csv = _audit.ToCsv(_audit.Read(day, filter, 100000));
        // The UTF-8 preamble (byte order mark) is prepended to the CSV bytes; the file name
        // carries the day.
        return File(Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes(csv)).ToArray(),
            "text/csv; charset=utf-8", $"audit-{day}.csv");
    });

    /// <summary>Downloads the raw daily audit log (one JSON entry per line).</summary>
    [HttpGet("audit/jsonl")]
    public IActionResult AuditJsonl([FromQuery] string? day) => Guard(() =>
    {
        day ??= _audit.Days().FirstOrDefault() ?? DateTime.UtcNow.ToString("yyyyMMdd");
        // The day becomes part of a file name, so any invalid file-name character, a backslash or
        // ".." is refused. This gets the same 404 as a missing log, so the caller cannot tell the
        // two cases apart.
        if (day.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || day.Contains('\\') || day.Contains(".."))
            return NotFound(new { error = "No log for that day." });
        var file = Path.Combine(_paths.DataPath, "logs", $"audit-{day}.jsonl");
        if (!System.IO.File.Exists(file))
            return NotFound(new { error = "No log for that day." });
        // PhysicalFile streams the log from disk instead of reading it into memory.
        return PhysicalFile(file, "application/x-ndjson", $"audit-{day}.jsonl");
    });

    // --- diagnostics ----------------------------------------------------------------------------

    private static readonly DateTime StartedUtc = Process.GetCurrentProcess().StartTime.ToUniversalTime();

    /// <summary>System health for the console's Diagnostics tab: build and engine versions, host
    /// (uptime, memory), storage paths and the font folder state, the access mode and user/group
    /// counts, the cloud connection check, whether every direct-access provider factory is registered
    /// in this process, and the configured alias/connection/key counts.</summary>
    [HttpGet("diagnostics")]
    public async Task<IActionResult> Diagnostics()
    {
        // Administrators only, checked before the cloud probe runs.
        try { _authorization.RequireAdmin(HttpContext.GetServerUser()); }
        catch (ForbiddenException e) { return StatusCode(403, new { error = e.Message }); }
        // The probe gets the request's abort token, so a client that disconnects cancels it. Its
        // result is captured here and only used inside Guard, which repeats the admin check.
        var cloud = await _cloud.CheckAsync(HttpContext.RequestAborted);
        return Guard(() =>
        {
            var engine = typeof(Ixrevo.Reporting.Report).Assembly.GetName();
            // Uptime counts from the process start time, not from the controller. For example, 90
            // minutes since start gives 5400 seconds. Memory is the working set in whole megabytes
            // through integer division, so 157286400 bytes gives 150.
            return Ok(new
            {
                server = new
                {
                    version = Assembly.GetExecutingAssembly().GetName().Version?.ToString(),
                    runtime = Environment.Version.ToString(),
                    os = Environment.OSVersion.ToString(),
                    machine = Environment.MachineName,
                    startedUtc = StartedUtc,
                    uptimeSeconds = (long)(DateTime.UtcNow - StartedUtc).TotalSeconds,
                    processMemoryMb = Process.GetCurrentProcess().WorkingSet64 / 1024 / 1024,
                    serverId = _paths.GetOrCreateServerId(),
                },
                engine = new { assembly = engine.Name, version = engine.Version?.ToString() },
                paths = new
                {
                    data = _paths.DataPath,
                    reports = _paths.ReportsPath,
                    fonts = _paths.FontsPath,
                    connections = _paths.ConnectionsFile,
                    config = _paths.ServerConfigFile,
                    apiKeys = _paths.ApiKeysFile,
                    access = _paths.AccessFile,
                },
                fonts = EngineSetup.FontStatus(_paths.FontsPath),
                identity = new { mode = _access.Mode, modeFromEnvironment = _access.EnvironmentMode is not null, users = _accessStore.Users().Count, groups = _accessStore.Groups().Count },
                ai = new { apiUrl = _options.ApiUrl, installId = _paths.AiInstallId, cloudOk = cloud.Ok, cloudMs = cloud.Ms, cloudError = cloud.Error },
                providers = Providers.Select(p => new { p.Name, registered = IsRegistered(p.Name) }),
                aliases = _config.Load().Aliases.Count,
                connections = _connections.List().Count,
                apiKeys = _keys.List().Count,
            });
        });
    }

    /// <summary>Whether a direct-access provider factory is registered in this process; no
    /// database connection is opened.</summary>
    private static bool IsRegistered(string invariantName)
    {
        // GetFactory throws when no factory is registered under the invariant name; every
        // exception is mapped to false, so one provider cannot break the diagnostics response.
        try { DbProviderFactories.GetFactory(invariantName); return true; } catch { return false; }
    }

    /// <summary>
    /// One projection shared by the list, create, rotate and update responses, so all of them
    /// return the same key fields.
    /// </summary>
    private static object View(ApiKeyRecord k) => new
    {
        k.Id, k.Name, k.Key, k.Aliases, k.CreatedUtc, k.CreatedBy, k.LastUsedUtc, k.RotatedUtc, k.RotatedBy, k.Disabled,
    };

    /// <summary>
    /// The admin check runs before the action, so a non-administrator never reaches the store
    /// calls. Exceptions other than the two caught types propagate unchanged.
    /// </summary>
    private IActionResult Guard(Func<IActionResult> action)
    {
        try { _authorization.RequireAdmin(HttpContext.GetServerUser()); return action(); }
        catch (ForbiddenException e) { return StatusCode(403, new { error = e.Message }); }
        catch (ArgumentException e) { return BadRequest(new { error = e.Message }); }
    }

    /// <summary>
    /// Folder may be omitted or blank; SaveAlias then derives it from the alias.
    /// </summary>
    public sealed class AliasRequest { public string? Folder { get; set; } }

    /// <summary>
    /// Shared by create and update; Create reads only Name and Aliases, while Disabled is passed on
    /// only by UpdateKey.
    /// </summary>
    public sealed class KeyRequest
    {
        public string? Name { get; set; }
        public List<string>? Aliases { get; set; }
        public bool? Disabled { get; set; }
    }
}
