/*
 * Registers a provider factory under a fixed name in DatabaseInfo.CustomProviderFactories whose
 * connections hold an alias and fail only when opened. ConnectionStringFor builds a string that
 * Open turns back into the alias carried by UnknownConnectionException; creating commands or
 * transactions throws InvalidOperationException, while Close and ChangeDatabase do nothing.
 */
using Ixrevo.Reporting;
using System.Data;
using System.Data.Common;
using System.Diagnostics.CodeAnalysis;

namespace Ixrevo.Designer.Server;

/// <summary>
/// A provider factory whose connections never open: opening one throws an
/// <see cref="UnknownConnectionException"/> naming the alias the connection never resolved.
/// </summary>
internal sealed class UnknownConnectionFactory : DbProviderFactory
{
    public const string Name = "Ixrevo.Designer.UnknownConnection";

    /// <summary>A connection string that names the alias the connection never resolved.</summary>
    public static string ConnectionStringFor(string alias) => "Alias=" + alias;

    public static void Register()
    {
        // The shared dictionary is locked and checked first, so repeated Register calls add the
        // factory once.
        lock (DatabaseInfo.CustomProviderFactories)
        {
            if (DatabaseInfo.CustomProviderFactories.IndexOfKey(Name) < 0)
                DatabaseInfo.CustomProviderFactories.Add(Name, Instance);
        }
    }

    private static readonly UnknownConnectionFactory Instance = new();

    public override DbConnection CreateConnection() => new UnknownConnection();

    private sealed class UnknownConnection : DbConnection
    {
        [AllowNull]
        public override string ConnectionString { get; set; } = "";

        public override string Database => "";

        public override string DataSource => "";

        public override string ServerVersion => "";

        /// <summary>
        /// Always reports Closed, so a caller that opens closed connections reaches Open and its
        /// exception.
        /// </summary>
        public override ConnectionState State => ConnectionState.Closed;

        public override void Open()
        {
            // 'Alias=Sales' yields 'Sales'; any other connection string is reported whole.
            throw new UnknownConnectionException(ConnectionString.StartsWith("Alias=", StringComparison.Ordinal)
                ? ConnectionString["Alias=".Length..]
                : ConnectionString);
        }

        public override void Close()
        {
        }

        public override void ChangeDatabase(string databaseName)
        {
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) =>
            throw new InvalidOperationException("Not open.");

        protected override DbCommand CreateDbCommand() => throw new InvalidOperationException("Not open.");
    }
}
