/*
 * Exception for a connection alias the server cannot resolve; it keeps the alias in Alias and asks
 * the user to add it under Connections.
 */
namespace Ixrevo.Designer.Server;

/// <summary>
/// Raised when a connection alias is not one this server knows how to open, so that the
/// answer names the alias the user can go and add.
/// </summary>
public sealed class UnknownConnectionException(string alias)
    : Exception($"The connection {alias} is not defined on this server: add it in Connections.")
{
    public string Alias { get; } = alias;
}
