/*
 * Describes one parameter of a connection definition: its name, a type defaulting to "string",
 * optional named integer values, a default, and whether it is a password or main.
 */
using System.Collections.Generic;

namespace Ixrevo.Server.Connections;

/// <summary>A parameter of a connection definition.</summary>
public sealed class ConnectionParameterInfo
{
    public string Name { get; set; } = "";
    public string Type { get; set; } = "string";
    public Dictionary<string, int>? EnumValues { get; set; }
    public string? DefaultValue { get; set; }
    public bool IsPassword { get; set; }
    public bool IsMain { get; set; }
    public string? Description { get; set; }
}
