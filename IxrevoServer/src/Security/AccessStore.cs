using System.Collections.Concurrent;
using System.Security;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;
using Ixrevo.Server.Configuration;

namespace Ixrevo.Server.Security;

// The server's persisted "mode": users (this catalog decides) or trusted.
//
// An unreadable access.json is copied aside and the server goes back to set-up mode.

public sealed class AccessStore
{
    /// <summary>
    /// SetMode accepts only these two exact lowercase strings, so "Users" is rejected.
    /// </summary>
    public const string ModeUsers = "users";
    public const string ModeTrusted = "trusted";
    /// <summary>
    /// Implicit group: KnownGroups drops it from user group lists and keeps it only in alias
    /// permission lists.
    /// </summary>
    public const string AllGroup = "TODOS";

    /// <summary>
    /// Case-insensitive reading lets a hand-edited file with "users" instead of "Users" still load.
    /// </summary>
    private static readonly JsonSerializerOptions JsonOptions = new() { WriteIndented = true, PropertyNameCaseInsensitive = true };
    /// <summary>
    /// One leading letter or digit, then up to 63 letters, digits, dots, underscores, @, hyphens or
    /// spaces, so 1 to 64 characters: "ana.lopez" passes, "_admin" fails.
    /// </summary>
    private static readonly Regex ValidName = new(@"^[\p{L}\p{N}][\p{L}\p{N}._@\- ]{0,63}$", RegexOptions.Compiled);
    /// <summary>
    /// Hash of a random value made once per process; CheckPassword verifies against it when the
    /// name is unknown, so every login attempt runs one Verify.
    /// </summary>
    private static readonly string DummyHash = PasswordHasher.Hash(Guid.NewGuid().ToString("N"));

    private readonly string _file;
    private readonly ILogger<AccessStore> _logger;
    /// <summary>
    /// Null until the first Load. After that this instance never rereads the file, so outside edits
    /// to access.json are not seen.
    /// </summary>
    private AccessConfig? _cached;
    private readonly object _gate = new();

    public AccessStore(ServerPaths paths, ILogger<AccessStore> logger)
    {
        _file = paths.AccessFile;
        _logger = logger;
    }

    // -------------------------------------------------------------- Mode ----

    public string StoredMode { get { lock (_gate) return Load().Mode; } }

    public void SetMode(string mode)
    {
        // Validated before taking the lock, so a bad mode touches neither cache nor file.
        if (mode != ModeUsers && mode != ModeTrusted)
            throw new ArgumentException("The access mode is 'users' or 'trusted'.");
        lock (_gate) { var c = Load(); c.Mode = mode; Save(c); }
    }

    // ------------------------------------------------------------- Users ----

    public IReadOnlyList<AccessUser> Users()
    {
        // Clones so a caller editing the result cannot change the cached catalog.
        lock (_gate) return Load().Users.Select(Clone).ToList();
    }

    public AccessUser? FindUser(string? name)
    {
        if (string.IsNullOrWhiteSpace(name)) return null;
        // Both names are trimmed and compared ignoring case, so " Ana " finds "ana".
        lock (_gate) { var u = Load().Users.FirstOrDefault(u => Same(u.Name, name)); return u is null ? null : Clone(u); }
    }

    /// <summary>
    /// Disabled users count too.
    /// </summary>
    public bool HasUsers { get { lock (_gate) return Load().Users.Count > 0; } }

    public AccessUser CreateUser(string name, string? displayName, string password, bool admin,
        IEnumerable<string>? groups, string createdBy, bool enforcePolicy = true, bool disabled = false,
        bool logAccess = false, bool forceChange = false, bool encodedPassword = false, bool requireRepair = false)
    {
        // A null name becomes empty and then fails ValidName.
        name = (name ?? "").Trim();
        if (!ValidName.IsMatch(name))
            throw new ArgumentException("A user name has letters, digits and . _ @ - (up to 64).");
        if (enforcePolicy)
        {
            // Problem returns null when the password is acceptable, otherwise the message to show.
            var policyProblem = PasswordHasher.Problem(password);
            if (policyProblem != null) throw new ArgumentException(policyProblem);
        }

        lock (_gate)
        {
            var config = Load();
            // Checked inside the lock, so two concurrent creates of one name cannot both succeed.
            if (config.Users.Any(u => Same(u.Name, name)))
                throw new ArgumentException("The user " + name + " already exists.");
            var user = new AccessUser
            {
                Name = name,
                DisplayName = (displayName ?? "").Trim(),
                PasswordHash = PasswordHasher.Hash(password),
                MustChangePassword = forceChange || requireRepair,
                Admin = admin,
                Groups = KnownGroups(config, groups),
                Disabled = disabled,
                Stamp = NewStamp(),
                CreatedUtc = DateTime.UtcNow,
                CreatedBy = createdBy,
            };
            config.Users.Add(user);
            Save(config);
            if (logAccess) _logger.LogInformation("User {User} created by {CreatedBy}", user.Name, createdBy);
            return Clone(user);
        }
    }

    // Updates the facts of a user: name, administration, groups and state. The password has its
    // own operation.
    public AccessUser UpdateUser(string name, string? displayName, bool? admin,
        IEnumerable<string>? groups, bool? disabled)
    {
        // A null argument leaves that field as it is.
        lock (_gate)
        {
            var config = Load();
            var user = config.Users.FirstOrDefault(u => Same(u.Name, name))
                ?? throw new KeyNotFoundException("Unknown user " + name + ".");
            // Only an active admin being demoted or disabled counts. With two active admins,
            // disabling one passes (2 > 1), but then demoting the other is refused (1).
            var losingAdmin = (admin == false && user.Admin && !user.Disabled) || (disabled == true && user.Admin && !user.Disabled);
            if (losingAdmin && ActiveAdmins(config) <= 1)
                throw new ArgumentException("The server needs at least one active administrator.");
            if (displayName != null) user.DisplayName = displayName.Trim();
            if (groups != null) user.Groups = KnownGroups(config, groups);
            // A new Stamp is issued only when the value really changes, so sending admin=true for
            // an admin keeps its Stamp.
            if (admin.HasValue && admin.Value != user.Admin)
            {
                user.Admin = admin.Value;
                user.Stamp = NewStamp();
            }
            if (disabled.HasValue && disabled.Value != user.Disabled)
            {
                user.Disabled = disabled.Value;
                user.Stamp = NewStamp();
            }
            // Saved even when nothing changed.
            Save(config);
            return Clone(user);
        }
    }

    public AccessUser SetPassword(string name, string password, bool enforcePolicy = true, bool keepSessions = false)
    {
        if (enforcePolicy)
        {
            var policyProblem = PasswordHasher.Problem(password);
            if (policyProblem != null) throw new ArgumentException(policyProblem);
        }
        lock (_gate)
        {
            var config = Load();
            var user = config.Users.FirstOrDefault(u => Same(u.Name, name))
                ?? throw new KeyNotFoundException("Unknown user " + name + ".");
            user.PasswordHash = PasswordHasher.Hash(password);
            // Any new password clears the forced change, and without keepSessions a new Stamp is
            // issued.
            user.MustChangePassword = false;
            if (!keepSessions) user.Stamp = NewStamp(); // a new credential: old sessions no longer count
            Save(config);
            return Clone(user);
        }
    }

    public void DeleteUser(string name)
    {
        lock (_gate)
        {
            var config = Load();
            var user = config.Users.FirstOrDefault(u => Same(u.Name, name))
                ?? throw new KeyNotFoundException("Unknown user " + name + ".");
            // Non-admins and disabled admins can always be deleted. Only the last active admin is
            // refused.
            if (user.Admin && !user.Disabled && ActiveAdmins(config) <= 1)
                throw new ArgumentException("The server needs at least one active administrator.");
            config.Users.Remove(user);
            Save(config);
        }
    }

    // The login check: a constant hash verification even for unknown or disabled names.
    public AccessUser? CheckPassword(string name, string password)
    {
        lock (_gate)
        {
            var config = Load();
            var user = config.Users.FirstOrDefault(u => Same(u.Name, name));
            // Verify runs whether or not the user exists, with DummyHash standing in for a missing
            // hash. A null password is checked as "".
            var valid = PasswordHasher.Verify(password ?? "", user?.PasswordHash ?? DummyHash);
            // Disabled is tested only after Verify, so a disabled account costs the same as a
            // valid one.
            if (user is null || !valid || user.Disabled) return null;
            // Each successful login rewrites the file to record LastLoginUtc.
            user.LastLoginUtc = DateTime.UtcNow;
            Save(config);
            return Clone(user);
        }
    }

    // ------------------------------------------------------------ Groups ----

    // TODOS first, then the real groups.
    public IReadOnlyList<AccessGroup> Groups()
    {
        lock (_gate)
        {
            var list = new List<AccessGroup>
            {
                new() { Name = AllGroup, Description = "" },
            };
            list.AddRange(Load().Groups.Select(g => new AccessGroup { Name = g.Name, Description = g.Description }));
            return list;
        }
    }

    public AccessGroup SaveGroup(string name, string? description)
    {
        // Group names are stored upper case: " sales " becomes "SALES" before validation.
        name = (name ?? "").Trim().ToUpperInvariant();
        if (!ValidName.IsMatch(name))
            throw new ArgumentException("A group name has letters, digits and . _ @ - (up to 64).");
        if (Same(name, AllGroup)) throw new ArgumentException("TODOS is the group of every user; it cannot be changed.");
        lock (_gate)
        {
            var config = Load();
            // An existing group keeps its name and only gets the new description, so this creates
            // or updates.
            var group = config.Groups.FirstOrDefault(g => Same(g.Name, name));
            if (group is null)
            {
                group = new AccessGroup { Name = name };
                config.Groups.Add(group);
            }
            group.Description = (description ?? "").Trim();
            Save(config);
            return new AccessGroup { Name = group.Name, Description = group.Description };
        }
    }

    public void DeleteGroup(string name)
    {
        if (Same(name, AllGroup)) throw new ArgumentException("TODOS is the group of every user; it cannot be deleted.");
        lock (_gate)
        {
            var config = Load();
            // RemoveAll returning 0 means no such group.
            if (config.Groups.RemoveAll(g => Same(g.Name, name)) == 0)
                throw new KeyNotFoundException("Unknown group " + name + ".");
            foreach (var user in config.Users) user.Groups.RemoveAll(g => Same(g, name));
            foreach (var permission in config.Aliases.Values)
            {
                permission.Run.RemoveAll(g => Same(g, name));
                permission.Design.RemoveAll(g => Same(g, name));
            }
            Save(config);
        }
    }

    // -------------------------------------------------- Alias permissions ----

    // The permission of an alias; an alias with no record lets everyone (TODOS) run and design.
    // The returned lists are copies.
    public AliasPermission Permission(string alias)
    {
        lock (_gate)
        {
            // Aliases ignores case because Load rebuilds it with OrdinalIgnoreCase.
            if (Load().Aliases.TryGetValue(alias, out var permission))
                return new AliasPermission
                {
                    Run = permission.Run.ToList(),
                    Design = permission.Design.ToList(),
                };
            return new AliasPermission { Run = [AllGroup], Design = [AllGroup] };
        }
    }

    // Whether an alias has a record of its own.
    public bool IsConfigured(string alias) { lock (_gate) return Load().Aliases.ContainsKey(alias); }

    // Both lists may name TODOS.
    public void SetPermission(string alias, IEnumerable<string>? run, IEnumerable<string>? design)
    {
        lock (_gate)
        {
            var config = Load();
            config.Aliases[alias] = new AliasPermission
            {
                Run = KnownGroups(config, run, allowAll: true),
                Design = KnownGroups(config, design, allowAll: true),
            };
            Save(config);
        }
    }

    public void RemoveAlias(string alias)
    {
        lock (_gate)
        {
            var config = Load();
            // An unknown alias is a no-op with no write.
            if (config.Aliases.Remove(alias)) Save(config);
        }
    }

    // ----------------------------------------------------------- Helpers ----

    // The groups of an identity: every user belongs to TODOS, administrators included.
    public static IReadOnlyList<string> EffectiveGroups(AccessUser user) =>
        new[] { AllGroup }.Concat(user.Groups).Distinct(StringComparer.OrdinalIgnoreCase).ToList();

    private static int ActiveAdmins(AccessConfig config) => config.Users.Count(u => u.Admin && !u.Disabled);

    /// <summary>
    /// Trims both sides and ignores case; two nulls count as equal.
    /// </summary>
    private static bool Same(string? a, string? b) => string.Equals(a?.Trim(), b?.Trim(), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// 12 random bytes give 24 upper-case hex characters.
    /// </summary>
    private static string NewStamp() => Convert.ToHexString(RandomNumberGenerator.GetBytes(12));

    // A stored binding only keeps groups that exist (TODOS only where allowed); the case comes
    // from the catalog.
    private static List<string> KnownGroups(AccessConfig config, IEnumerable<string>? names, bool allowAll = false)
    {
        var list = new List<string>();
        foreach (var raw in names ?? [])
        {
            var name = (raw ?? "").Trim();
            if (name.Length == 0) continue;
            if (Same(name, AllGroup))
            {
                if (allowAll && !list.Contains(AllGroup)) list.Add(AllGroup);
                continue;
            }
            // Throws before the caller changes or saves anything, since the list is local.
            var group = config.Groups.FirstOrDefault(g => Same(g.Name, name))
                ?? throw new ArgumentException("Unknown group " + name + ".");
            if (!list.Contains(group.Name, StringComparer.OrdinalIgnoreCase)) list.Add(group.Name);
        }
        return list;
    }

    private AccessConfig Load()
    {
        if (_cached != null) return _cached;
        try
        {
            // With no file the config is empty and Mode is null, which is set-up mode; a file
            // holding JSON null gives the same.
            _cached = File.Exists(_file)
                ? JsonSerializer.Deserialize<AccessConfig>(File.ReadAllText(_file), JsonOptions) ?? new AccessConfig()
                : new AccessConfig();
            // Rebuilt with OrdinalIgnoreCase because the deserializer's dictionary compares
            // exactly. Keys differing only in case ("Sales", "sales") make this constructor throw,
            // and the file is then treated as damaged.
            _cached.Aliases = new Dictionary<string, AliasPermission>(_cached.Aliases, StringComparer.OrdinalIgnoreCase);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "access.json could not be read; the server goes back to set-up mode");
            // The copy gets a UTC second-stamp suffix. Any copy failure is ignored, including a
            // second failure within the same second, since overwrite is false.
            try { File.Copy(_file, _file + ".damaged-" + DateTime.UtcNow.ToString("yyyyMMddHHmmss"), overwrite: false); } catch { }
            // The next Save overwrites access.json, leaving the damaged copy as the only record of
            // the old content.
            _cached = new AccessConfig();
        }
        return _cached;
    }

    private void Save(AccessConfig config)
    {
        // The JSON is written in full to the temp file before the move replaces access.json, so a
        // failed write leaves the old file in place.
        var tmp = _file + ".tmp";
        File.WriteAllText(tmp, JsonSerializer.Serialize(config, JsonOptions));
        File.Move(tmp, _file, overwrite: true);
        // The cache is updated only after the move succeeds.
        _cached = config;
    }

    /// <summary>
    /// Groups is copied into a new list so the clone shares no mutable state with the cache.
    /// </summary>
    private static AccessUser Clone(AccessUser u) => new()
    {
        Name = u.Name,
        DisplayName = u.DisplayName,
        PasswordHash = u.PasswordHash,
        Admin = u.Admin,
        Groups = u.Groups.ToList(),
        Disabled = u.Disabled,
        Stamp = u.Stamp,
        MustChangePassword = u.MustChangePassword,
        CreatedUtc = u.CreatedUtc,
        CreatedBy = u.CreatedBy,
        LastLoginUtc = u.LastLoginUtc,
    };
}
