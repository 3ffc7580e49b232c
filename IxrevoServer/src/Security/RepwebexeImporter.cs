/*
 * Parses the .ini text into named sections of key/value lines, then imports in a fixed order:
 * groups first, then users, then alias permissions. The order matters because the user and alias
 * passes keep only group names that the group pass accepted, compared without regard to case.
 * Nothing stops the import on a bad entry: each skip, or each ArgumentException from the store, is
 * recorded as a Note in the returned Result. Users that already exist are left untouched, and
 * aliases unknown to the server are not created.
 */
namespace Ixrevo.Server.Security;

/// <summary>
/// Reads the classic users, groups and alias permissions from a repweb.exe
/// .ini file into the server accounts.
///
/// A user without a password gets a random one and is marked for repair:
/// their first login asks for the work credentials.
/// </summary>
public static class RepwebexeImporter
{
    /// <summary>What was imported and what was skipped, with the reasons.</summary>
    public sealed class Result
    {
        public List<string> Users { get; } = [];
        public List<string> Groups { get; } = [];
        public List<string> Aliases { get; } = [];
        public List<Note> Notes { get; } = [];
    }

    /// <summary>
    /// Code is a fixed word such as "UserExists" or "AliasMissing"; Detail carries the store's
    /// exception message when there is one.
    /// </summary>
    public sealed record Note(string Code, string Name, string? Detail = null);

    public static Result Import(string ini, AccessStore store,
        IEnumerable<string> serverAliases, string importedBy)
    {
        var sections = Parse(ini);
        var result = new Result();
        // Case-insensitive, so an alias written "sales" in the .ini matches a server alias
        // "SALES".
        var reportAliases = new HashSet<string>(serverAliases, StringComparer.OrdinalIgnoreCase);

        // --- Groups: classic group names are kept (uppercased) ---
        var groups = new List<string>();
        foreach (var (name, value) in Section(sections, "GROUPS"))
        {
            // Not created as a real group; it is written back later as the run rule of any alias
            // whose allow-list names no imported group.
            if (string.Equals(name, "TODOS", StringComparison.OrdinalIgnoreCase))
                continue; // ALL is virtual here too
            try
            {
                // The local list keeps the name as SaveGroup returns it, for matching users and
                // aliases, while the report gets the .ini name uppercased.
                groups.Add(store.SaveGroup(name, value).Name);
                result.Groups.Add(name.ToUpperInvariant());
            }
            catch (ArgumentException e)
            {
                result.Notes.Add(new("GroupInvalid", name, e.Message));
            }
        }

        // --- Users: each with its [USERGROUPS<name>] section ---
        foreach (var (name, encodedPassword) in Section(sections, "USERS"))
        {
            if (string.Equals(name, "ADMIN", StringComparison.OrdinalIgnoreCase))
            {
                result.Notes.Add(new("AdminSkipped", name));
                continue;
            }
            // Re-importing never overwrites an account: its password, groups and flags stay as
            // they are.
            if (store.FindUser(name) is not null)
            {
                result.Notes.Add(new("UserExists", name));
                continue;
            }
            // Only the keys of [USERGROUPS<name>] count; values are ignored. With imported groups
            // SALES and STOCK and a section listing SALES= and OLD=, the user gets [SALES]; if
            // nothing survives the filter, the user gets every imported group.
            var userGroups = Section(sections, "USERGROUPS" + name)
                .Select(kv => kv.Key).Where(g => groups.Contains(g, StringComparer.OrdinalIgnoreCase)).ToList();
            if (userGroups.Count == 0)
                userGroups = [..groups];

            // No password: the server assigns a random one nobody knows and
            // marks the user for repair, so the real work password is asked
            // at first login.
            var noPassword = string.IsNullOrEmpty(encodedPassword);

            try
            {
                // The random password is 16 bytes written as 32 hex characters; requireRepair is
                // set only when the .ini had no password for this user.
                store.CreateUser(
                    name: name,
                    displayName: null,
                    password: noPassword
                        ? Convert.ToHexString(System.Security.Cryptography.RandomNumberGenerator.GetBytes(16))
                        : encodedPassword,
                    admin: false,
                    groups: userGroups,
                    createdBy: importedBy,
                    encodedPassword: false,
                    requireRepair: noPassword);
                result.Users.Add(name);
                if (noPassword)
                    result.Notes.Add(new("UserNoPassword", name));
            }
            catch (ArgumentException e)
            {
                result.Notes.Add(new("UserInvalid", name, e.Message));
            }
        }

        // --- Aliases: each with its [GROUPALLOW<alias>] section ---
        foreach (var (alias, __) in Section(sections, "ALIASES"))
        {
            // Only aliases the server already serves get permissions; the rest are reported as
            // AliasMissing.
            if (!reportAliases.Contains(alias))
            {
                result.Notes.Add(new("AliasMissing", alias));
                continue;
            }
            // Filtered like the user groups: keys only, kept only if they were imported as groups.
            var allowed = Section(sections, "GROUPALLOW" + alias)
                .Select(kv => kv.Key).Where(g => groups.Contains(g, StringComparer.OrdinalIgnoreCase)).ToList();
            // The allow-list is imported as run; design keeps what the
            // server already has for this alias (everyone, TODOS, when it has no record).
            var existingDesign = store.Permission(alias).Design;
            store.SetPermission(alias,
                run: allowed.Count > 0 ? [.. allowed] : ["TODOS"],
                design: existingDesign);
            result.Aliases.Add(alias);
        }

        return result;
    }

    private static IEnumerable<KeyValuePair<string, string>> Section(
        Dictionary<string, List<KeyValuePair<string, string>>> sections, string name)
    {
        // A missing section reads as empty, so the import loops need no existence checks.
        return sections.TryGetValue(name, out var entries) ? entries : Enumerable.Empty<KeyValuePair<string, string>>();
    }

    private static Dictionary<string, List<KeyValuePair<string, string>>> Parse(string ini)
    {
        // Section names ignore case, and a repeated header appends to the list of the first one,
        // so [Users] and [USERS] merge.
        var sections = new Dictionary<string, List<KeyValuePair<string, string>>>(StringComparer.OrdinalIgnoreCase);
        List<KeyValuePair<string, string>>? current = null;
        // A null text parses as empty. Lines are split on LF after CRLF is folded; Trim removes
        // any leftover CR.
        foreach (var raw in (ini ?? "").Replace("\r\n", "\n").Split('\n'))
        {
            var line = raw.Trim();
            // Lines starting with ';' or '#' are comments.
            if (line.Length == 0 || line.StartsWith(';') || line.StartsWith('#'))
                continue;
            if (line.StartsWith('[') && line.EndsWith(']'))
            {
                var name = line[1..^1].Trim();
                if (!sections.TryGetValue(name, out current))
                    sections[name] = current = [];
                continue;
            }
            // Key lines before the first section header are dropped.
            if (current is null) continue;
            var i = line.IndexOf('=');
            // Only the key is trimmed. A line with no '=' becomes a key with an empty value, and
            // the value is everything after the first '=': "SALES = x" gives key "SALES" and value
            // " x".
            var key = (i < 0 ? line : line[..i]).Trim();
            if (key.Length == 0) continue;
            // Duplicate keys are all kept, in file order.
            current.Add(new(key, i < 0 ? "" : line[(i + 1)..]));
        }
        return sections;
    }
}
