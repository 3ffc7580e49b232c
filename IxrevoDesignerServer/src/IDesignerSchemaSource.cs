/*
 * Looks up the SQL schema of a connection alias asynchronously, taking a refresh flag and
 * cancellation.
 */
namespace Ixrevo.Designer.Server;

/// <summary>
/// Where the designer looks up tables and columns for the query editor, by connection alias.
/// </summary>
public interface IDesignerSchemaSource
{
    Task<SqlSchemaService.SqlSchema> GetAsync(string alias, bool refresh, CancellationToken ct);
}
