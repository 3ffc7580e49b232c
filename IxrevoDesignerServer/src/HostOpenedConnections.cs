/*
 * Lets the engine run queries on database connections supplied by the host, and makes sure they
 * are closed. HostOpenedConnections invokes a connection's Open delegate, opens the result if
 * needed and records it. Being request-scoped, it is disposed at the end of the request and
 * disposes every recorded connection. HostConnectionExecutor runs commands on one such connection
 * and loads the reader into a DataTable.
 */
using System.Data;
using System.Data.Common;
using Ixrevo.Drawing;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Runs commands on a connection opened by the host, loading their results into a DataTable.
/// </summary>
internal sealed class HostConnectionExecutor : IDbCommandExecuter
{
    private readonly DbConnection _connection;
    public HostConnectionExecutor(DbConnection connection) => _connection = connection;
    public IDbCommand CreateCommand() => _connection.CreateCommand();
    public DataTable Open(IDbCommand command)
    {
        var result = new DataTable();
        using IDataReader reader = (IDataReader)command.ExecuteReader();
        result.Load(reader);
        return result;
    }
}

/// <summary>
/// Every connection the host opens for a report is tracked here;
/// it is request-scoped, so disposing it closes them instead of leaving the
/// connections open.
/// </summary>
public sealed class HostOpenedConnections : IAsyncDisposable
{
    private readonly List<DbConnection> _opened = new();

    public DbConnection Open(DesignerConnection connection)
    {
        // A missing delegate and a null result both throw, naming the connection alias.
        DbConnection? opened = connection.Open?.Invoke();
        if (opened == null)
            throw new InvalidOperationException("The connection " + connection.Alias + " gave no connection.");
        var db = (DbConnection)opened;
        // A connection that is already open is used as it is, and every returned connection is
        // recorded, whether this call opened it or not.
        if (db.State != ConnectionState.Open)
        {
            try
            {
                db.Open();
            }
            catch
            {
                db.Dispose();
                throw;
            }
        }
        // The lock keeps concurrent Open calls and disposal from racing on the list.
        lock (_opened)
        {
            _opened.Add(db);
        }
        return db;
    }

    public async ValueTask DisposeAsync()
    {
        DbConnection[] conns;
        // The list is copied and cleared under the lock, then disposed outside it, since awaiting
        // inside a lock is not allowed. Clearing also makes a second disposal do nothing.
        lock (_opened)
        {
            conns = _opened.ToArray();
            _opened.Clear();
        }
        foreach (DbConnection connection in conns)
        {
            // Each connection is disposed in its own try, so one failure does not stop the rest
            // from being closed.
            try
            {
                await connection.DisposeAsync();
            }
            catch
            {
                // closing a connection that was already dropped is not an error
            }
        }
    }
}
