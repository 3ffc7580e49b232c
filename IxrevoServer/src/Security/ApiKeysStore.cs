using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using Ixrevo.Server.Configuration;

namespace Ixrevo.Server.Security;

// API keys: standing credentials for automated clients. A key can be narrowed to some aliases
// ("*" means all) or disabled; at runtime only the hash of the presented secret is checked.

public sealed class ApiKeyRecord
{
    public string Id { get; set; } = "";
    public string Name { get; set; } = "";

    // The raw secret, kept so it can be shown again later; only the Hash is checked at runtime.
    public string Key { get; set; } = "";
    public string Hash { get; set; } = "";
    public List<string> Aliases { get; set; } = ["*"];
    public DateTime CreatedUtc { get; set; }
    public string CreatedBy { get; set; } = "";
    public DateTime? LastUsedUtc { get; set; }

    // When this key's secret was last regenerated, and by whom.
    // Both stay null until the first regeneration.
    public DateTime? RotatedUtc { get; set; }
    public string? RotatedBy { get; set; }
    public bool Disabled { get; set; }

    [System.Text.Json.Serialization.JsonIgnore]
    public bool AllAliases => Aliases.Any(a => a == "*");
    public bool Allows(string alias) => !Disabled && (AllAliases || Aliases.Any(a => string.Equals(a, alias, StringComparison.OrdinalIgnoreCase)));
}

public sealed class ApiKeysStore
{
    private static readonly JsonSerializerOptions JsonOptions = new() { WriteIndented = true, PropertyNameCaseInsensitive = true };

    private readonly string _file;
    private readonly ILogger<ApiKeysStore> _logger;
    private List<ApiKeyRecord>? _cached;
    private readonly object _gate = new();
    private bool _loadFailed;

    public ApiKeysStore(ServerPaths paths, ILogger<ApiKeysStore> logger)
    {
        _file = paths.ApiKeysFile;
        _logger = logger;
    }

    public IReadOnlyList<ApiKeyRecord> List()
    {
        lock (_gate) return Load().Select(Clone).ToList();
    }

    // Creates a key; returns the record and its raw secret (which is also stored).
    public (ApiKeyRecord Record, string Key) Create(string name, IEnumerable<string> aliases, string createdBy)
    {
        if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("A name is required.");
        var key = NewSecret();
        var record = new ApiKeyRecord
        {
            Id = Guid.NewGuid().ToString("N")[..12],
            Name = name.Trim(),
            Key = key,
            Hash = Hash(key),
            Aliases = NormalizeAliases(aliases),
            CreatedUtc = DateTime.UtcNow,
            CreatedBy = createdBy,
        };
        lock (_gate)
        {
            var list = Load();
            list.Add(record);
            Save(list);
        }
        return (Clone(record), key);
    }

    public (ApiKeyRecord Record, string Key)? Rotate(string id, string rotatedBy)
    {
        var key = NewSecret();
        lock (_gate)
        {
            var list = Load();
            var record = list.FirstOrDefault(k => k.Id == id);
            if (record is null) return null;
            record.Key = key;
            record.Hash = Hash(key);
            record.RotatedUtc = DateTime.UtcNow;
            record.RotatedBy = rotatedBy;
            Save(list);
            return (Clone(record), key);
        }
    }

    public bool Update(string id, string? name, IEnumerable<string>? aliases, bool? disabled)
    {
        lock (_gate)
        {
            var list = Load();
            var record = list.FirstOrDefault(k => k.Id == id);
            if (record is null) return false;
            if (!string.IsNullOrWhiteSpace(name)) record.Name = name.Trim();
            if (aliases != null) record.Aliases = NormalizeAliases(aliases);
            if (disabled.HasValue) record.Disabled = disabled.Value;
            Save(list);
            return true;
        }
    }

    public bool Delete(string id)
    {
        lock (_gate)
        {
            var list = Load();
            var done = list.RemoveAll(k => k.Id == id) > 0;
            if (done) Save(list);
            return done;
        }
    }

    // The identity of a presented key — a copy; null for an unknown, disabled or blank key.
    // Refreshes the last-use mark at most once a minute.
    public ApiKeyRecord? Authenticate(string? plainKey)
    {
        if (string.IsNullOrWhiteSpace(plainKey)) return null;
        var hash = Hash(plainKey.Trim());
        lock (_gate)
        {
            var list = Load();
            var record = list.FirstOrDefault(k => CryptographicOperations.FixedTimeEquals(Encoding.ASCII.GetBytes(k.Hash), Encoding.ASCII.GetBytes(hash)));
            if (record is null || record.Disabled) return null;
            if (record.LastUsedUtc == null || DateTime.UtcNow - record.LastUsedUtc.Value > TimeSpan.FromMinutes(1))
            {
                record.LastUsedUtc = DateTime.UtcNow;
                Save(list);
            }
            return Clone(record);
        }
    }

    private List<ApiKeyRecord> Load()
    {
        if (_cached != null) return _cached;
        try
        {
            _cached = File.Exists(_file)
                ? JsonSerializer.Deserialize<List<ApiKeyRecord>>(File.ReadAllText(_file), JsonOptions) ?? []
                : [];
            _loadFailed = false;
        }
        catch (Exception ex)
        {
            // An unreadable file leaves no key reachable rather than bypassing protection.
            _logger.LogError(ex, "apikeys.json could not be read; no keys are active");
            _loadFailed = true;
            return [];
        }
        return _cached;
    }

    private void Save(List<ApiKeyRecord> list)
    {
        if (_loadFailed) throw new InvalidOperationException("apikeys.json could not be read; keys cannot be changed now.");
        var tmp = _file + ".tmp";
        File.WriteAllText(tmp, JsonSerializer.Serialize(list, JsonOptions));
        File.Move(tmp, _file, overwrite: true);
        _cached = list;
    }

    // Normalizes a key's alias patterns: trimmed and upper-cased (pattern matching is
    // case-insensitive). "*" anywhere means "all"; an empty result defaults to all aliases.
    private static List<string> NormalizeAliases(IEnumerable<string> aliases)
    {
        var list = (aliases ?? [])
            .Select(a => a.Trim().ToUpperInvariant())
            .Where(a => a.Length > 0)
            .Distinct()
            .ToList();
        return list.Count == 0 ? ["*"] : list;
    }

    private static string NewSecret() => "rpsk_" + Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant();
    private static string Hash(string plain) => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(plain))).ToLowerInvariant();

    private static ApiKeyRecord Clone(ApiKeyRecord r) => new()
    {
        Id = r.Id,
        Name = r.Name,
        Key = r.Key,
        Hash = r.Hash,
        Aliases = new List<string>(r.Aliases),
        CreatedUtc = r.CreatedUtc,
        CreatedBy = r.CreatedBy,
        LastUsedUtc = r.LastUsedUtc,
        RotatedUtc = r.RotatedUtc,
        RotatedBy = r.RotatedBy,
        Disabled = r.Disabled,
    };
}
