/*
 * Data shapes for access control. AccessConfig gathers the whole state: the access mode, the user
 * list, the group list and the per-alias permissions. Each AccessUser records its password hash,
 * admin flag, group names, disabled flag and creation and login times. Each AliasPermission holds
 * separate Run and Design lists.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Ixrevo.Server.Security;

/// <summary>
/// Who gets in and how: the access mode, the users, the groups and the
/// permissions of each alias.
/// </summary>
public sealed class AccessUser
{
    public string Name { get; set; } = "";
    public string DisplayName { get; set; } = "";
    public string PasswordHash { get; set; } = "";
    public bool Admin { get; set; }
    public List<string> Groups { get; set; } = new();
    public bool Disabled { get; set; }
    public string Stamp { get; set; } = "";
    /// <summary>Set for an account whose password is to be replaced at its first login.</summary>
    public bool MustChangePassword { get; set; }
    public DateTime CreatedUtc { get; set; }
    public DateTime? LastLoginUtc { get; set; }
    public string CreatedBy { get; set; } = "";
}

public sealed class AccessGroup
{
    public string Name { get; set; } = "";
    public string Description { get; set; } = "";
}

public sealed class AliasPermission
{
    public List<string> Run { get; set; } = new();
    public List<string> Design { get; set; } = new();
}

public sealed class AccessConfig
{
    public string? Mode { get; set; }                      // null until setup is finished
    public List<AccessUser> Users { get; set; } = new();
    public List<AccessGroup> Groups { get; set; } = new();
    /// <summary>
    /// Alias keys ignore case, so "Sales" and "sales" name the same entry.
    /// </summary>
    public Dictionary<string, AliasPermission> Aliases { get; set; } = new(StringComparer.OrdinalIgnoreCase);
}
