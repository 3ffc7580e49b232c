/*
 * Works out which result columns report datasets produce. It does this in one of two ways: by
 * opening a report's datasets and keeping each column list in an in-memory cache, or by probing
 * one stand-alone read-only statement whose columns are never cached. GetAll looks entries up with
 * the same key as Peek and opens only the missing ones, after binding connections and applying
 * parameter defaults, and it always disconnects the report afterwards. Probe adds its own dataset
 * and parameters to the report and builds the statement text and bound parameters as the report
 * would run them. It then reads only the schema and rolls back on the way out. The cache key holds
 * a hash of the connection's current settings, so editing a connection stops older lists from
 * being served.
 */
using System.Data;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.Extensions.Caching.Memory;
using Microsoft.Extensions.Logging;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Las columnas del resultado de cada sentencia de un informe, guardadas en caché por
/// sentencia y por conexión.
/// </summary>
public sealed class DatasetColumnsCache
{
    /// <summary>
    /// Las columnas de una sentencia, en el orden del resultado, con el tipo de .NET.
    /// </summary>
    public sealed record Column(string Name, string Type);

    /// <summary>
    /// Un parámetro ligado a una sentencia que se prueba. <c>DbType</c> es el
    /// <see cref="System.Data.DbType"/> con el que se compara, si se conoce.
    /// </summary>
    public sealed record ProbeParameter(string Name, object? Value, int? DbType);

    /// <summary>
    /// Cuánto dura en la caché la lista de columnas de una sentencia.
    /// </summary>
    private static readonly TimeSpan CacheFor = TimeSpan.FromMinutes(15);

    private readonly ReportDocumentService _documents;
    private readonly IDesignerConnections _connections;
    private readonly IMemoryCache _cache;
    private readonly ILogger<DatasetColumnsCache> _logger;

    public DatasetColumnsCache(ReportDocumentService documents, IDesignerConnections connections,
        IMemoryCache cache, ILogger<DatasetColumnsCache> logger)
    {
        _documents = documents;
        _connections = connections;
        _cache = cache;
        _logger = logger;
    }

    /// <summary>
    /// Las columnas de una sentencia, si alguien ya las calculó.
    /// NUNCA abre la sentencia.
    /// </summary>
    public IReadOnlyList<Column>? Peek(DataInfo dinfo)
        => _cache.TryGetValue(Key(dinfo), out IReadOnlyList<Column>? columns) ? columns : null;

    /// <summary>
    /// Las columnas de todas las sentencias de un informe. Las que no están en la caché (o
    /// todas, con <paramref name="refresh"/>) se abren y su resultado se guarda en la caché.
    /// </summary>
    /// <remarks>
    /// Las que no se pueden abrir se quedan sin entrada, y su error se añade a
    /// <paramref name="errors"/>.
    /// </remarks>
    public Dictionary<string, IReadOnlyList<Column>> GetAll(Report report, bool refresh, List<string> errors)
    {
        // Results are keyed by dataset alias ignoring case, just as Key upper-cases the alias.
        var columns = new Dictionary<string, IReadOnlyList<Column>>(StringComparer.OrdinalIgnoreCase);
        var toOpen = new List<DataInfo>();
        foreach (DataInfo dinfo in report.DataInfo)
        {
            // With refresh set, every dataset is reopened and its cache entry overwritten;
            // otherwise a hit never touches the database.
            IReadOnlyList<Column>? cached = refresh ? null : Peek(dinfo);
            if (cached != null)
                columns[dinfo.Alias] = cached;
            else
                toOpen.Add(dinfo);
        }
        // When every dataset was cached, no connection is bound or opened at all.
        if (toOpen.Count == 0)
            return columns;

        try
        {
            _documents.BindConnections(report);

            // Defaults are best effort: a failure is only logged, and the datasets still open with
            // whatever parameter values they already hold.
            try { ReportParameters.ApplyDefaults(report); }
            catch (Exception ex) { _logger.LogInformation("Parameter defaults for the columns failed: {Message}", ex.Message); }

            foreach (DataInfo dinfo in toOpen)
            {
                try
                {
                    // Parameter values are refreshed for each dataset, found by its position in
                    // DataInfo, before it connects.
                    report.UpdateParamsBeforeOpen(report.DataInfo.IndexOf(dinfo.Alias), true);
                    dinfo.Connect();
                    var result = ReportConnections.Columns(dinfo).Select(c => new Column(c.Item1, c.Item2)).ToList();
                    // Only a successful open is cached; a failing dataset gets no entry, so the
                    // next call tries it again.
                    _cache.Set(Key(dinfo), (IReadOnlyList<Column>)result, CacheFor);
                    columns[dinfo.Alias] = result;
                }
                catch (Exception ex)
                {
                    _logger.LogInformation("Dataset {Alias} could not be opened: {Message}", dinfo.Alias, ex.Message);
                    // The caller receives "ALIAS: message", for example "SALES: timeout", and the
                    // loop goes on with the next dataset.
                    errors.Add(dinfo.Alias + ": " + ex.Message);
                }
            }
        }
        finally
        {
            // Runs even when BindConnections throws, so no connection of the report is left open.
            ReportConnections.DisconnectAll(report);
        }
        return columns;
    }

    /// <summary>
    /// Las columnas que da una sentencia suelta, que no está en el informe, con los
    /// parámetros de muestra ligados.
    ///
    /// NUNCA va a la caché.
    /// </summary>
    /// <remarks>
    /// Solo se aceptan lecturas. Las columnas se leen con CommandBehavior.SchemaOnly y, con
    /// una conexión de SqlExecuter, dentro de una transacción que se deshace al terminar.
    /// </remarks>
    public IReadOnlyList<Column> Probe(Report report, string databaseAlias, string sql,
        IEnumerable<ProbeParameter> parameters)
    {
        // A non-null answer is the reason the statement is not a plain read; nothing in the report
        // is changed before this check.
        string? reason = AiSqlGuard.WhyNotARead(sql);
        if (reason != null)
            throw new InvalidOperationException(reason);

        // Checked before the report is changed, so an unknown connection alias leaves the report
        // as it was.
        int connectionIndex = report.DatabaseInfo.IndexOf(databaseAlias);
        if (connectionIndex < 0)
            throw new ArgumentException($"The report has no connection {databaseAlias}");

        // Una entrada propia en DataInfo, con un alias que no choque con los del informe.
        string alias = "COPILOT_PROBE";
        // Tries COPILOT_PROBE, then COPILOT_PROBE1, COPILOT_PROBE2 and so on, until the alias is
        // free in the report.
        for (int i = 1; report.DataInfo.IndexOf(alias) >= 0; i++)
            alias = $"COPILOT_PROBE{i}";
        var dinfo = new DataInfo
        {
            Report = report,
            Alias = alias,
            DatabaseAlias = databaseAlias,
            SQL = sql,
        };
        // The entry goes into the report's own list, and the code here never removes it, so the
        // report still holds it after the call.
        report.GenerateNewName(dinfo);
        ((List<DataInfo>)report.DataInfo).Add(dinfo);

        DatabaseInfo? db = null;
        IDbTransaction? transaction = null;
        try
        {
            _documents.BindConnections(report);

            try { ReportParameters.ApplyDefaults(report); }
            catch (Exception ex) { _logger.LogInformation("Parameter defaults for the copilot's SQL failed: {Message}", ex.Message); }

            // Linking happens after the defaults are applied, so parameters created here keep the
            // request's sample value.
            foreach (ProbeParameter p in parameters)
                LinkParameter(report, alias, p);
            // Refreshes the parameters of the probe entry; SqlAsTheReportRunsIt and
            // AddBoundParameters then read their Value and LastValue.
            report.UpdateParamsBeforeOpen(report.DataInfo.IndexOf(alias), true);
            db = report.DatabaseInfo[connectionIndex];
            // Thrown after binding, so the finally block still disconnects the report.
            if (db.Driver == DriverType.HttpAgent)
                throw new InvalidOperationException("The SQL of an Agent connection is checked by the cloud.");

            IDbCommand command;
            if (db.SqlExecuter != null)
            {
                // La misma conexión que llevará después la consulta entera; se deshace en
                // el finally.
                command = db.SqlExecuter.CreateCommand();
                // When the command carries no connection, the transaction stays null and there is
                // nothing to roll back.
                transaction = command.Connection?.BeginTransaction();
                command.Transaction = transaction;
            }
            else
            {
                // Without an executer the connection is opened here and reuses any transaction it
                // already has; DisConnectRollingBack in the finally block closes it.
                db.Connect();
                command = db.Connection!.CreateCommand();
                command.Transaction = db.CurrentTransaction;
            }
            using (command)
            {
                // The timeout is in seconds.
                command.CommandTimeout = 60;
                // Text-substituted parameters go into the statement and the rest are bound, so the
                // schema matches what the report itself would get.
                command.CommandText = SqlAsTheReportRunsIt(report, alias, sql);
                AddBoundParameters(command, report, alias);

                using IDataReader reader = command.ExecuteReader(CommandBehavior.SchemaOnly);
                // SchemaOnly fetches column metadata without rows; the schema table has one row
                // per result column.
                DataTable? schema = reader.GetSchemaTable();
                var columns = new List<Column>();
                if (schema != null)
                {
                    foreach (DataRow row in schema.Rows)
                    {
                        string name = Convert.ToString(row["ColumnName"]) ?? "";
                        // A provider whose schema has no DataType column, or a non-Type value in
                        // it, gets string.
                        Type type = schema.Columns.Contains("DataType") && row["DataType"] is Type t
                            ? t : typeof(string);
                        // Columns without a name are left out.
                        if (name.Length > 0)
                            columns.Add(new Column(name, type.ToString()));
                    }
                }
                // Returning disposes the reader and the command before the finally block rolls
                // back.
                return columns;
            }
        }
        finally
        {
            // Deshacer, para que la prueba no deje nada en la base de datos.
            try
            {
                // A failed rollback is only logged, so it hides neither the result nor the
                // exception already in flight.
                transaction?.Rollback();
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Rolling back the copilot's SQL on {Alias} failed", databaseAlias);
            }
            transaction?.Dispose();
            // Failures are logged in the same way, so DisconnectAll below still runs.
            try { db?.DisConnectRollingBack(); }
            catch (Exception ex) { _logger.LogWarning(ex, "Rolling back the copilot's SQL on {Alias} failed", databaseAlias); }
            ReportConnections.DisconnectAll(report);
        }
    }

    /// <summary>
    /// La sentencia tal como se ejecutará: los parámetros que se sustituyen en el texto
    /// llevan ya su valor.
    /// </summary>
    private static string SqlAsTheReportRunsIt(Report report, string datasetAlias, string sql)
    {
        foreach (Param p in report.Params)
        {
            // Only parameters linked to this dataset that have a non-empty Search are substituted,
            // and Replace changes every occurrence.
            if (p.Datasets.IndexOf(datasetAlias) < 0 || string.IsNullOrEmpty(p.Search))
                continue;
            // Example: Search "#WHERE#" with Value "A=1" turns "SELECT * FROM T #WHERE#" into
            // "SELECT * FROM T A=1"; List and Multiple use LastValue instead.
            sql = p.ParamType switch
            {
                ParamType.TextArea or ParamType.Memo =>
                    sql.Replace(p.Search, p.Value.ToString()),
                ParamType.List or ParamType.Multiple =>
                    sql.Replace(p.Search, p.LastValue.ToString()),
                _ => sql,
            };
        }
        return sql;
    }

    /// <summary>
    /// Los parámetros de la sentencia que se ligan, como <see cref="IDataParameter"/>, con
    /// su último valor.
    /// </summary>
    private static void AddBoundParameters(IDbCommand command, Report report, string datasetAlias)
    {
        foreach (Param p in report.Params)
        {
            if (p.Datasets.IndexOf(datasetAlias) < 0)
                continue;
            switch (p.ParamType)
            {
                // Van metidos en la sentencia.
                case ParamType.TextArea:
                case ParamType.Memo:
                case ParamType.List:
                case ParamType.Multiple:
                    break;
                default:
                {
                    IDbDataParameter param = command.CreateParameter();
                    // Bound under the parameter's alias, exactly as stored.
                    param.ParameterName = p.Alias;
                    param.Direction = ParameterDirection.Input;
                    // The value comes from LastValue, while the DbType is derived from the type of
                    // Value; a null value is sent as DBNull.Value.
                    object? value = p.LastValue.AsObject();
                    param.DbType = ParameterDbType.For(command, p.Value.GetDbType(), value);
                    param.Value = value ?? DBNull.Value;
                    command.Parameters.Add(param);
                    break;
                }
            }
        }
    }

    /// <summary>
    /// Engancha un parámetro de la petición a la sentencia.
    ///
    /// Uno que ya existe en el informe se usa tal cual y solo se añade el alias a su lista
    /// Datasets. Uno que no está se crea con el tipo de su DbType o, si no lo trae, con el
    /// de su valor.
    /// </summary>
    private static void LinkParameter(Report report, string datasetAlias, ProbeParameter parameter)
    {
        // Example: "@order-id" loses its prefix, becomes "order_id" and then "ORDER_ID"; a name
        // that ends up empty is ignored.
        string name = new string((parameter.Name ?? "").TrimStart('@', ':', '?')
            .Trim().Select(c => char.IsLetterOrDigit(c) ? c : '_').ToArray()).ToUpperInvariant();
        if (name.Length == 0)
            return;

        // A parameter that already exists, matched by alias ignoring case, keeps its own type and
        // value; the request's value is not used for it.
        Param? existing = report.Params.Cast<Param>().FirstOrDefault(
            p => string.Equals(p.Alias, name, StringComparison.OrdinalIgnoreCase));
        if (existing != null)
        {
            if (existing.Datasets.IndexOf(datasetAlias) < 0)
                existing.Datasets.Add(datasetAlias);
            return;
        }

        object? value = PlainValue(parameter.Value);
        // A known DbType decides the type; otherwise the plain value does, so a JSON 5 becomes
        // long 5 and therefore Integer.
        ParamType type = ParamTypeOf(parameter.DbType, value);
        var param = new Param
        {
            Report = report,
            Alias = name,
            ParamType = type,
        };
        report.GenerateNewName(param);
        var variant = ToVariant(value, type);
        // Value and LastValue get the same variant, because text substitution reads Value for some
        // types and the bound path reads LastValue.
        param.Value = variant;
        param.LastValue = variant;
        param.Datasets.Add(datasetAlias);
        report.Params.Add(param);
    }

    /// <summary>
    /// Los valores de la petición sin sus contenedores JSON, con los números como
    /// <c>long</c> o <c>double</c>.
    /// </summary>
    private static object? PlainValue(object? value) => value switch
    {
        JsonElement e => e.ValueKind switch
        {
            JsonValueKind.String => e.GetString(),
            JsonValueKind.Number => e.TryGetInt64(out long l) ? l : e.GetDouble(),
            JsonValueKind.True => true,
            JsonValueKind.False => false,
            _ => null,
        },
        int v => (long)v,
        decimal v => (double)v,
        float v => (double)v,
        _ => value,
    };

    /// <summary>
    /// El valor de la petición al tipo del parámetro. Lo que no tiene el formato de su tipo
    /// se queda como texto.
    /// </summary>
    private static Variant ToVariant(object? value, ParamType type)
    {
        // A null value gives an empty Variant whatever the type.
        if (value == null)
            return new Variant();
        CultureInfo culture = CultureInfo.InvariantCulture;
        try
        {
            // Example: Integer with 2.5 gives 2, since Convert rounds to even; Boolean with "yes"
            // throws FormatException and is kept as the text "yes".
            return type switch
            {
                ParamType.Boolean => (Variant)Convert.ToBoolean(value, culture),
                ParamType.Integer => (Variant)Convert.ToInt64(value, culture),
                ParamType.Float => (Variant)Convert.ToDouble(value, culture),
                ParamType.Currency => (Variant)Convert.ToDecimal(value, culture),
                ParamType.Date or ParamType.Time or ParamType.DateTime =>
                    (Variant)(value is DateTime d ? d
                        : DateTime.Parse(Convert.ToString(value, culture) ?? "", culture)),
                _ => (Variant)(Convert.ToString(value, culture) ?? ""),
            };
        }
        catch (FormatException)
        {
            // Only format errors fall back to text; an OverflowException or InvalidCastException
            // still propagates.
            return (Variant)(Convert.ToString(value, culture) ?? "");
        }
    }

    /// <summary>
    /// A DbType in the listed groups decides the type; any other DbType, such as String, falls back
    /// to the value's CLR type, and anything unmatched becomes String.
    /// </summary>
    private static ParamType ParamTypeOf(int? dbType, object? value)
    {
        if (dbType is { } d)
        {
            switch ((DbType)d)
            {
                case DbType.Boolean:
                    return ParamType.Boolean;
                case DbType.Byte:
                case DbType.Int16:
                case DbType.Int32:
                case DbType.Int64:
                case DbType.SByte:
                case DbType.UInt16:
                case DbType.UInt32:
                case DbType.UInt64:
                    return ParamType.Integer;
                case DbType.Currency:
                case DbType.Decimal:
                case DbType.VarNumeric:
                    return ParamType.Currency;
                case DbType.Double:
                case DbType.Single:
                    return ParamType.Float;
                case DbType.Date:
                    return ParamType.Date;
                case DbType.Time:
                    return ParamType.Time;
                case DbType.DateTime:
                case DbType.DateTime2:
                case DbType.DateTimeOffset:
                    return ParamType.DateTime;
            }
        }
        return value switch
        {
            bool => ParamType.Boolean,
            long => ParamType.Integer,
            double => ParamType.Float,
            DateTime => ParamType.DateTime,
            _ => ParamType.String,
        };
    }

    /// <summary>
    /// Unas columnas como un DataTable: una columna por campo, con su tipo de .NET, y una
    /// fila vacía.
    /// </summary>
    public static DataTable ToTable(string alias, IReadOnlyList<Column> columns)
    {
        var table = new DataTable(alias);
        foreach (Column column in columns)
        {
            // A repeated column name keeps only its first occurrence.
            if (!table.Columns.Contains(column.Name))
            {
                // Type.GetType resolves names such as System.Int32; a name it cannot resolve gives
                // a string column.
                Type type = Type.GetType(column.Type) ?? typeof(string);
                table.Columns.Add(column.Name, type);
            }
        }
        table.Rows.Add(table.NewRow());
        return table;
    }

    /// <summary>
    /// Joins the upper-cased alias and connection alias, the connection fingerprint, DataSource,
    /// MyBaseFilename and the SQL's hash and length; for example, alias sales on main starts
    /// "dscols|SALES|MAIN|".
    /// </summary>
    private string Key(DataInfo dinfo)
    {
        // Line endings and surrounding spaces are normalised, so an edit that changes only those
        // keeps the same entry.
        string sql = (dinfo.SQL ?? "").Replace("\r\n", "\n").Trim();
        // string.GetHashCode is randomized per process, which fits a memory cache that lives only
        // as long as the process; the length goes into the key alongside it.
        return "dscols|" + (dinfo.Alias ?? "").ToUpperInvariant()
            + "|" + (dinfo.DatabaseAlias ?? "").ToUpperInvariant()
            + "|" + ConnectionFingerprint(dinfo.DatabaseAlias)
            + "|" + dinfo.DataSource + "|" + dinfo.MyBaseFilename
            + "|" + sql.GetHashCode() + "|" + sql.Length;
    }

    /// <summary>
    /// Con qué se abre la conexión: la entrada actual y no solo su alias, para que al
    /// cambiarla no se sirvan las columnas leídas antes.
    /// </summary>
    private string ConnectionFingerprint(string? alias)
    {
        // An alias the connections don't know yields the fixed text "unknown", so all such
        // datasets share that part of the key.
        DesignerConnection? connection = _connections.Find(alias ?? "");
        if (connection == null)
            return "unknown";
        string raw = $"{connection.Kind}|{connection.ProviderFactory}|{connection.ConnectionString}"
            + $"|{connection.HubDatabaseId}|{connection.ApiKey}|{connection.InstallId}";
        // SHA-256 gives 64 hex characters and only the first 16 are kept, so the connection string
        // and key don't appear in the cache key as plain text.
        return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(raw)))[..16];
    }
}
