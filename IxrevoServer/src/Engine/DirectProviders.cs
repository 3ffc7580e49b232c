/*
 * Registers six ADO.NET provider factories with DbProviderFactories under fixed invariant names,
 * and lists the same names with sample connection strings for display. Register must run before
 * any report opens a connection by name, and a static flag makes later calls return at once. The
 * names in Register and in Providers must stay identical, since a name shown to the user is the
 * one later looked up.
 */
using System.Data.Common;
using System.Data.Odbc;
using FirebirdSql.Data.FirebirdClient;
using MySqlConnector;
using Microsoft.Data.SqlClient;
using Microsoft.Data.Sqlite;
using Npgsql;

namespace Ixrevo.Server.Engine;

/// <summary>
/// Registration of the direct ADO.NET providers the server supports.
/// The names match the DataProvider string the database dialog stores, so
/// they are reached through DbProviderFactories with no extra wiring.
/// </summary>
public static class DirectProviders
{
    /// <summary>
    /// Set before the registrations run; any later call of Register returns immediately.
    /// </summary>
    private static bool _registered;

    public static void Register()
    {
        if (_registered) return;
        _registered = true;
        DbProviderFactories.RegisterFactory("FirebirdSql.Data.FirebirdClient", FirebirdClientFactory.Instance);
        DbProviderFactories.RegisterFactory("PostgreSQL", NpgsqlFactory.Instance);
        DbProviderFactories.RegisterFactory("MySQLConnector", MySqlConnectorFactory.Instance);
        DbProviderFactories.RegisterFactory("SQLServer", SqlClientFactory.Instance);
        DbProviderFactories.RegisterFactory("SQLiteCore", SqliteFactory.Instance);
        DbProviderFactories.RegisterFactory("System.Data.Odbc", OdbcFactory.Instance);
    }

    /// <summary>One direct driver and a sample connection string to write it.</summary>
    public sealed record ProviderInfo(string Name, string SampleConnectionString);

    /// <summary>The direct drivers, for the admin UI and the welcome text.</summary>
    public static readonly ProviderInfo[] Providers =
    [
        new("FirebirdSql.Data.FirebirdClient", "DataSource=localhost;Port=3050;Database=/data/base.fdb;User=SYSDBA;Password=masterkey;Charset=UTF8"),
        new("PostgreSQL", "Host=localhost;Port=5432;Database=base;Username=postgres;Password=secret"),
        new("MySQLConnector", "Server=localhost;Port=3306;Database=base;User=root;Password=secret"),
        new("SQLServer", "Server=localhost;Database=base;User Id=sa;Password=secret;TrustServerCertificate=True"),
        new("SQLiteCore", "Data Source=/app/data/base.db"),
        // The route to anything else with an ODBC driver
        new("System.Data.Odbc", "DSN=mi_dsn;Uid=user;Pwd=secret"),
    ];
}
