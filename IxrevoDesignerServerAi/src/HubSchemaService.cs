/*
 * Fetches the hub's schema list for an API key, or for no key, parses the JSON into HubDatabase
 * objects and caches each answer per key. GetAsync and ListAsync both go through GetAllAsync,
 * which reuses a cached Answer while it is young enough and otherwise calls AskAsync. Filtering
 * down to example schemas happens after the cache, so the shared keyless entry holds whatever the
 * hub sent. Failures become an empty Answer marked Failed rather than an exception, except when
 * the caller's own token cancels.
 */
using System.Text.Json;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// The real schema source: asks the hub for the schemas reachable with a
/// key and keeps the answer for a while.
///
/// A schema with no tables is still kept — its empty table list is its own
/// honest answer, and dropping it would turn "this schema has no tables"
/// into "no such schema".
/// </summary>
public sealed class HubSchemaService : IAgentSchemaSource
{
    /// <summary>
    /// Successful answers stay in the cache this long, and GetAsync accepts them up to this age.
    /// </summary>
    private static readonly TimeSpan CacheFor = TimeSpan.FromMinutes(5);
    /// <summary>
    /// ListAsync accepts a cached answer only while it is this young, so a list refreshes sooner
    /// than a single lookup: an entry stored 2 minutes ago still serves GetAsync but makes
    /// ListAsync ask the hub again.
    /// </summary>
    private static readonly TimeSpan ListFor = TimeSpan.FromMinutes(1);
    /// <summary>
    /// A failed answer is trusted for this long, whichever caller asks.
    /// </summary>
    private static readonly TimeSpan FailedFor = TimeSpan.FromSeconds(30);

    private readonly IHttpClientFactory _httpClientFactory;
    private readonly IAiInstallation _installation;
    private readonly IMemoryCache _cache;
    private readonly IxrevoAiOptions _options;
    private readonly ILogger<HubSchemaService> _logger;
    private readonly TimeProvider _time;

    public HubSchemaService(
        IHttpClientFactory httpClientFactory,
        IAiInstallation installation,
        IMemoryCache cache,
        IOptions<IxrevoAiOptions> options,
        ILogger<HubSchemaService> logger,
        TimeProvider? time = null)
    {
        _httpClientFactory = httpClientFactory;
        _installation = installation;
        _cache = cache;
        _options = options.Value;
        _logger = logger;
        // Without a TimeProvider the system clock is used; it dates each answer and measures its
        // age in GetAllAsync.
        _time = time ?? TimeProvider.System;
    }

    public async Task<HubDatabase?> GetAsync(long hubDatabaseId, string? apiKey, CancellationToken ct)
    {
        // Null, empty and whitespace keys all count as keyless and share the one examples cache
        // entry.
        var keyless = string.IsNullOrWhiteSpace(apiKey);
        var all = await GetAllAsync(keyless ? null : apiKey, CacheFor, ct);
        // If the hub lists the same id twice, the later entry wins.
        var one = all.LastOrDefault(d => d.HubDatabaseId == hubDatabaseId);

        // Keyless, the only schemas that exist are the examples, so a
        // non-example is not "another door in": it is not in the map at all.
        // One answer for both, exactly as for anything that was never minted.
        return one is not null && (!keyless || one.IsExample) ? one : null;
    }

    public async Task<IReadOnlyList<HubDatabase>> ListAsync(string? apiKey, CancellationToken ct)
    {
        var keyless = string.IsNullOrWhiteSpace(apiKey);
        var all = await GetAllAsync(keyless ? null : apiKey, ListFor, ct);
        // With a key the hub's whole list is returned; without one, only entries marked isExample
        // survive.
        return keyless ? all.Where(d => d.IsExample).ToList() : all;
    }

    // A key answers for its own schemas only, and the hub knows which ones
    // those are; the gateway must not carry an opinion about examples vs
    // paid schemas. So this asks and keeps what it is told.
    public async Task<bool> IsExampleAsync(long hubDatabaseId, CancellationToken ct) =>
        await GetAsync(hubDatabaseId, null, ct) is not null;

    private async Task<List<HubDatabase>> GetAllAsync(string? apiKey, TimeSpan maxAge, CancellationToken ct)
    {
        // Each distinct key string gets its own entry, and every keyless caller shares the one
        // under the examples name.
        var key = "hubschema_" + (apiKey ?? "(examples)");
        // Age is measured from Answer.At against 30 seconds for failures or the caller's maxAge,
        // because the cache's own expiry for successes is always the longer CacheFor and cannot
        // serve ListAsync's shorter limit.
        if (_cache.TryGetValue(key, out Answer? cached) && cached is not null &&
            _time.GetUtcNow() - cached.At <= (cached.Failed ? FailedFor : maxAge))
            return cached.Schemas;

        // On a miss or a stale entry the hub is asked, and the new answer overwrites the old one.
        var answer = await AskAsync(apiKey, ct);

        // Even a failure is remembered, briefly, or an empty hub list would
        // be re-asked on every keystroke of a table name.
        _cache.Set(key, answer, answer.Failed ? FailedFor : CacheFor);
        return answer.Schemas;
    }

    private async Task<Answer> AskAsync(string? apiKey, CancellationToken ct)
    {
        // Taken before the request, so the answer's age includes the time the call took.
        var at = _time.GetUtcNow();
        var schemas = new List<HubDatabase>();

        try
        {
            var client = _httpClientFactory.CreateClient("cloud-api");
            client.BaseAddress = new Uri(_options.ApiUrl.TrimEnd('/') + "/");

            using var request = new HttpRequestMessage(HttpMethod.Get, "api/agent/databases");
            // The installation id goes with every request; the key header goes only when a key was
            // given.
            request.Headers.TryAddWithoutValidation("X-Ixrevo-WebInstallId", _installation.InstallId);
            if (apiKey is not null)
                request.Headers.TryAddWithoutValidation("X-Ixrevo-ApiKey", apiKey);

            using var response = await client.SendAsync(request, ct);
            // A non-success status is logged with its numeric code and cached as a failure, not
            // thrown.
            if (!response.IsSuccessStatusCode)
            {
                _logger.LogInformation("Hub schema list answered {Status}", (int)response.StatusCode);
                return new Answer(schemas, at, Failed: true);
            }

            using var doc = JsonDocument.Parse(await response.Content.ReadAsStringAsync(ct));
            var root = doc.RootElement;
            // The hub may send either a bare array or an object whose databases property holds it;
            // anything else is a failed answer.
            if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("databases", out var wrapped))
                root = wrapped;
            if (root.ValueKind != JsonValueKind.Array)
                return new Answer(schemas, at, Failed: true);

            foreach (var db in root.EnumerateArray())
            {
                // Entries without an integer hubDatabaseId are skipped, since lookups match on it.
                if (!db.TryGetProperty("hubDatabaseId", out var id) || !id.TryGetInt64(out var hubDatabaseId))
                    continue;

                var tables = new List<HubTable>();
                if (db.TryGetProperty("schemaTables", out var list) && list.ValueKind == JsonValueKind.Array)
                {
                    foreach (var table in list.EnumerateArray())
                    {
                        // Missing or non-string fields read as empty strings through Str.
                        var hubTable = new HubTable { Name = Str(table, "name"), Context = Str(table, "context") };
                        if (table.TryGetProperty("columns", out var cols) && cols.ValueKind == JsonValueKind.Array)
                        {
                            foreach (var col in cols.EnumerateArray())
                            {
                                hubTable.Columns.Add(new HubColumn
                                {
                                    Name = Str(col, "name"),
                                    DataType = Str(col, "dataType"),
                                    Context = Str(col, "context"),
                                    IsPrimaryKey = Bool(col, "isPrimaryKey"),
                                });
                            }
                        }

                        if (table.TryGetProperty("foreignKeys", out var fks) && fks.ValueKind == JsonValueKind.Array)
                        {
                            foreach (var fk in fks.EnumerateArray())
                            {
                                hubTable.ForeignKeys.Add(new HubForeignKey
                                {
                                    ConstraintName = Str(fk, "constraintName"),
                                    TargetTable = Str(fk, "targetTable"),
                                    SourceColumns = Strings(fk, "sourceColumns"),
                                    TargetColumns = Strings(fk, "targetColumns"),
                                    RelationshipContext = Str(fk, "relationshipContext"),
                                });
                            }
                        }

                        // A table whose name is missing or empty is dropped together with its
                        // columns and foreign keys.
                        if (hubTable.Name.Length > 0)
                            tables.Add(hubTable);
                    }
                }

                // DisplayName falls back to name when empty, AgentName becomes null when empty,
                // and HubSchemaId is null unless the hub sent a 64-bit integer.
                schemas.Add(new HubDatabase
                {
                    HubDatabaseId = hubDatabaseId,
                    HubSchemaId = db.TryGetProperty("hubSchemaId", out var sid) && sid.TryGetInt64(out var sv) ? sv : null,
                    Name = Str(db, "name"),
                    DisplayName = Str(db, "displayName") is { Length: > 0 } d ? d : Str(db, "name"),
                    Dialect = Str(db, "dialect"),
                    IsExample = Bool(db, "isExample"),
                    IsOnline = NullableBool(db, "isOnline"),
                    AgentName = Str(db, "agentName") is { Length: > 0 } agent ? agent : null,
                    Tables = tables,
                });
            }

            // An empty list is kept: a key with no schemas is a true answer,
            // and the examples can be disabled by whoever runs the hub.
            return new Answer(schemas, at, Failed: false);
        }
        catch (Exception ex) when (ex is not OperationCanceledException || !ct.IsCancellationRequested)
        {
            // The catch filter lets cancellation of the caller's token propagate, while other
            // cancellations, such as an HttpClient timeout, are logged here and cached as a
            // failure.
            _logger.LogWarning("Hub schema list failed: {Message}", ex.Message);
            return new Answer(schemas, at, Failed: true);
        }
    }

    /// <summary>
    /// Absent, null or non-string properties give an empty string rather than null.
    /// </summary>
    private static string Str(JsonElement e, string name) =>
        e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() ?? "" : "";

    /// <summary>
    /// Only a JSON true counts; a string "true" or a missing property gives false.
    /// </summary>
    private static bool Bool(JsonElement e, string name) =>
        e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.True;

    /// <summary>
    /// Keeps three states: true, false, or null when the property is absent or not a boolean, such
    /// as a JSON null.
    /// </summary>
    private static bool? NullableBool(JsonElement e, string name) =>
        e.TryGetProperty(name, out var v) ? v.ValueKind == JsonValueKind.True ? true
        : v.ValueKind == JsonValueKind.False ? false : null : null;

    /// <summary>
    /// Non-string items are skipped, and a missing or non-array property gives an empty list.
    /// </summary>
    private static List<string> Strings(JsonElement e, string name)
    {
        var list = new List<string>();
        if (e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.Array)
            foreach (var item in v.EnumerateArray())
                if (item.ValueKind == JsonValueKind.String)
                    list.Add(item.GetString() ?? "");
        return list;
    }

    /// <summary>
    /// At is when the hub was asked, and Failed selects the 30-second lifetime; Schemas is empty
    /// after a bad status or a malformed body.
    /// </summary>
    private sealed record Answer(List<HubDatabase> Schemas, DateTimeOffset At, bool Failed);
}
