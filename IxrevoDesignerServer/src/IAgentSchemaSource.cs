/*
 * These are the data shapes exchanged with the agent and the hub. AgentCatalogColumn is one column
 * as the agent reports it and is converted by AgentCatalogReader.ToColumn. A HubDatabase nests its
 * tables, and each table nests its columns and foreign keys. All properties are init-only, with
 * empty strings and lists as defaults, so readers need not check them for null.
 */
namespace Ixrevo.Designer.Server;
public sealed class AgentCatalogColumn
{
	public string Name { get; init; } = "";
	public string DetectedNetType { get; init; } = "";
	public string DeclaredDbType { get; init; } = "";
	public bool IsPrimaryKey { get; init; }
	/// <summary>
	/// AgentCatalogReader sorts columns by this value before converting them.
	/// </summary>
	public int OrdinalPosition { get; init; }
}
public sealed class HubColumn
{
	public string Name { get; init; } = "";
	public string DataType { get; init; } = "";
	public bool IsPrimaryKey { get; init; }
	public string Context { get; init; } = "";
}
public sealed class HubForeignKey
{
	public string ConstraintName { get; init; } = "";
	public string TargetTable { get; init; } = "";
	public List<string> SourceColumns { get; init; } = new();
	public List<string> TargetColumns { get; init; } = new();
	public string RelationshipContext { get; init; } = "";
}
public sealed class HubTable
{
	public string Name { get; init; } = "";
	public string Context { get; init; } = "";
	public List<HubColumn> Columns { get; init; } = new();
	public List<HubForeignKey> ForeignKeys { get; init; } = new();
}
public sealed class HubDatabase
{
	public long HubDatabaseId { get; init; }
	public long? HubSchemaId { get; init; }
	public string Name { get; init; } = "";
	public string DisplayName { get; init; } = "";
	public string Dialect { get; init; } = "";
	public bool IsExample { get; init; }
	public bool? IsOnline { get; init; }
	public string? AgentName { get; init; }
	public List<HubTable> Tables { get; init; } = new();
}
public interface IAgentSchemaSource
{
	Task<HubDatabase> GetAsync(long hubDatabaseId, string apiKey, CancellationToken ct);

	/// <summary>
	/// A default body returns an empty list, so a source that can fetch single databases need not
	/// implement listing.
	/// </summary>
	Task<IReadOnlyList<HubDatabase>> ListAsync(string apiKey, CancellationToken ct)
		=> Task.FromResult<IReadOnlyList<HubDatabase>>(Array.Empty<HubDatabase>());
}
