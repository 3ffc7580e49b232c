/*
 * Stand-in for the report engine's document (Ixrevo.Reporting: Report, DataInfo, DatabaseInfo,
 * Param, SubReport, ExternalReport), with only the members the designer server and the report
 * server call. A report is a plain document: connections, datasets (alias, connection alias, SQL),
 * parameters and subreports (each listing the rows of one dataset). Datasets run their SQL through
 * the ADO.NET provider their connection names; the printouts in PrintOut.cs write those rows.
 */
using System.Data;
using System.Data.Common;
using Ixrevo.Drawing;
using Ixrevo.Reporting.Design.Json;
using Newtonsoft.Json;

namespace Ixrevo.Reporting;

public enum DriverType { DotNet, HttpAgent }

public enum StreamVersion { Version1 }

/// Both vocabularies the callers use: the p-names are the same types as the plain names.
public enum ParamType
{
    String, Integer, Float, Currency, Date, Time, DateTime, Boolean, List, Multiple, TextArea, Memo,
    FixedList, Lookup, SelectionList, Instruction, FreeTextList, FreeTextInteger, FreeTextImageFile,
    pBoolean = Boolean, pInteger = Integer, pFloat = Float, pCurrency = Currency, pDate = Date, pTime = Time, pDateTime = DateTime
}

public class ReportException : Exception
{
    public ReportException(string message, SubReport item = null, string propertyName = null) : base(message)
        => (Item, PropertyName) = (item, propertyName);
    public SubReport Item { get; }
    public string PropertyName { get; }
}

public class ReportNamedException : Exception
{
    public ReportNamedException(string message, string itemName, string propertyName) : base(message)
        => (ItemName, PropertyName) = (itemName, propertyName);
    public string ItemName { get; }
    public string PropertyName { get; }
}

/// A list found by alias, ignoring case.
public class AliasList<T> : List<T> where T : class
{
    private readonly Func<T, string> _alias;
    public AliasList(Func<T, string> alias) => _alias = alias;
    public int IndexOf(string alias) => FindIndex(x => string.Equals(_alias(x), alias, StringComparison.OrdinalIgnoreCase));
    public T this[string alias] => IndexOf(alias) is var i and >= 0 ? this[i] : null;
}

/// The change history the designer keeps inside a report, pruned when it is saved.
public sealed class UndoCue
{
    public List<DateTime> Operations { get; set; } = new();
    public void RemoveOperationsOlderThan(DateTime limit) => Operations.RemoveAll(t => t < limit);
}

public class Report
{
    public Report() => MetaFile = new MetaFile(this);

    public int Language { get; set; }
    public bool PDFCompressed { get; set; } = true;
    public int PDFConformance { get; set; }
    public AliasList<DatabaseInfo> DatabaseInfo { get; set; } = new(d => d.Alias);
    public AliasList<DataInfo> DataInfo { get; set; } = new(d => d.Alias);
    public AliasList<Param> Params { get; set; } = new(p => p.Alias);
    public List<SubReport> SubReports { get; set; } = new();
    public UndoCue UndoCue { get; set; } = new();
    /// Indexes of the subreports a run prints; empty prints them all.
    public List<int> ExecuteSubReportIndexes { get; set; } = new();
    [JsonIgnore] public bool AsyncExecution { get; set; }
    [JsonIgnore] public MetaFile MetaFile { get; }

    /// Reads a report document: the native XML, or its JSON form.
    public void LoadFromStream(Stream stream, bool checkVersion)
    {
        var text = new StreamReader(stream).ReadToEnd();
        var format = text.TrimStart().StartsWith('<') ? ReportDocumentFormat.NativeXml : ReportDocumentFormat.Json;
        var loaded = new ReportBatchJsonAdapter().DeserializeReport(text, format);
        foreach (var p in typeof(Report).GetProperties().Where(p => p.CanWrite))
            p.SetValue(this, p.GetValue(loaded));
    }

    public void SaveToStream(Stream stream)
    {
        var bytes = System.Text.Encoding.UTF8.GetBytes(new ReportBatchJsonAdapter().SerializeReport(this, ReportDocumentFormat.NativeXml));
        stream.Write(bytes);
    }

    /// Points every dataset, parameter and subreport back at this report.
    public void UpdateReferences()
    {
        foreach (var d in DataInfo) d.Report = this;
        foreach (var p in Params) p.Report = this;
        foreach (var s in SubReports) s.Report = this;
    }

    /// Drivers the host can't run directly become plain ADO.NET connections.
    public void ConvertToDotNet()
    {
        foreach (var db in DatabaseInfo.Where(db => db.Driver != DriverType.HttpAgent))
            db.Driver = DriverType.DotNet;
    }

    public void AddReportItemsToEvaluator(Evaluator evaluator)
    {
        foreach (var p in Params)
            evaluator.Variables[p.Alias] = p.Value;
    }

    /// A parameter without a value takes the value it was saved with.
    public void UpdateInitialValues()
    {
        foreach (var p in Params.Where(p => p.Value.IsNull))
            p.Value = p.LastValue;
    }

    /// Hands the dataset at the index the values of the parameters linked to it.
    public void UpdateParamsBeforeOpen(int index, bool isSql)
    {
        if (index < 0 || index >= DataInfo.Count)
            return;
        var info = DataInfo[index];
        info.Parameters = Params.Where(p => p.Datasets.IndexOf(info.Alias) >= 0).Select(p => (p.Alias, p.Search, p.ParamType, p.LastValue)).ToList();
    }

    /// The alias of the first visible parameter whose value is missing, or "".
    public string CheckParameters()
        => Params.FirstOrDefault(p => p.UserVisible && !p.AllowNulls
            && (p.ParamType == ParamType.SelectionList ? p.Selected.Count == 0 : p.Value.IsNull))?.Alias ?? "";

    public void GenerateNewName(DataInfo info) => info.Name = NewName("DATAINFO", DataInfo.Select(d => d.Name));
    public void GenerateNewName(Param param) => param.Name = NewName("PARAM", Params.Select(p => p.Name));

    private static string NewName(string prefix, IEnumerable<string> taken)
    {
        var used = new HashSet<string>(taken.Where(n => n != null), StringComparer.OrdinalIgnoreCase);
        int i = 1;
        while (used.Contains(prefix + i)) i++;
        return prefix + i;
    }

    /// Runs the datasets of the subreports to print (the chosen ones, else all; without subreports
    /// every dataset) and returns their titles and rows.
    internal List<(string Title, DataTable Rows)> Run()
    {
        var result = new List<(string, DataTable)>();
        var subreports = SubReports.Count == 0
            ? DataInfo.Select(d => new SubReport { Name = d.Alias, Alias = d.Alias }).ToList()
            : SubReports.Where((s, i) => ExecuteSubReportIndexes.Count == 0 || ExecuteSubReportIndexes.Contains(i)).ToList();
        foreach (var sub in subreports)
        {
            var info = DataInfo[sub.Alias ?? ""] ?? throw new ReportException("The subreport has no dataset " + sub.Alias, sub, "Alias");
            UpdateParamsBeforeOpen(DataInfo.IndexOf(info.Alias), true);
            info.Connect();
            result.Add((sub.Name ?? info.Alias, info.Data));
        }
        return result;
    }
}

public class SubReport
{
    public string Name { get; set; }
    /// The dataset whose rows the subreport lists.
    public string Alias { get; set; }
    [JsonIgnore] public Report Report { get; set; }
}

public static class ExternalReport
{
    /// Writes the subreport with the dataset, connection and parameters it uses as a report of its own.
    public static void ExportSubReport(SubReport subReport, Stream stream, StreamVersion version)
    {
        var owner = new Report();
        owner.SubReports.Add(subReport);
        if (subReport.Report?.DataInfo[subReport.Alias ?? ""] is { } data)
        {
            owner.DataInfo.Add(data);
            owner.DatabaseInfo.AddRange(subReport.Report.DatabaseInfo.Where(d => string.Equals(d.Alias, data.DatabaseAlias, StringComparison.OrdinalIgnoreCase)));
            owner.Params.AddRange(subReport.Report.Params.Where(p => p.Datasets.IndexOf(data.Alias) >= 0));
        }
        stream.Write(System.Text.Encoding.UTF8.GetBytes(new ReportBatchJsonAdapter().SerializeReport(owner, ReportDocumentFormat.NativeXml)));
    }

    /// Adds the source's subreports, and the connections, datasets and parameters the target lacks.
    public static void ImportReport(Report target, Report source)
    {
        target.DatabaseInfo.AddRange(source.DatabaseInfo.Where(d => target.DatabaseInfo.IndexOf(d.Alias) < 0));
        target.DataInfo.AddRange(source.DataInfo.Where(d => target.DataInfo.IndexOf(d.Alias) < 0));
        target.Params.AddRange(source.Params.Where(p => target.Params.IndexOf(p.Alias) < 0));
        target.SubReports.AddRange(source.SubReports);
        target.UpdateReferences();
    }
}

/// A dataset's rows with a read position.
public class ReportDataTable : DataTable
{
    public int Position { get; set; }
    public bool Eof => Position >= Rows.Count;
    public DataRow CurrentRow => Eof ? null : Rows[Position];
    public bool Next() => ++Position < Rows.Count;
}

public class DataInfo
{
    public string Name { get; set; }
    public string Alias { get; set; }
    public string DatabaseAlias { get; set; }
    public string SQL { get; set; }
    public string DataSource { get; set; }
    public string MyBaseFilename { get; set; }
    [JsonIgnore] public Report Report { get; set; }
    [JsonIgnore] public string SQLOverride { get; set; }
    [JsonIgnore] public ReportDataTable Data { get; } = new();
    [JsonIgnore] public IDataReader DataReader { get; set; }
    [JsonIgnore] internal List<(string Alias, string Search, ParamType Type, Variant Value)> Parameters { get; set; } = new();

    /// Runs the dataset's SQL on its connection and keeps the rows in Data.
    public void Connect()
    {
        var db = Report?.DatabaseInfo[DatabaseAlias ?? ""] ?? throw new ReportNamedException("The connection " + DatabaseAlias + " does not exist", Alias, "DatabaseAlias");
        db.Connect();
        var sql = SQLOverride ?? SQL ?? "";
        IDbCommand command = db.SqlExecuter?.CreateCommand() ?? db.Connection.CreateCommand();
        command.Transaction ??= db.CurrentTransaction;
        foreach (var p in Parameters)
        {
            if (p.Type is ParamType.TextArea or ParamType.Memo or ParamType.List or ParamType.Multiple)
            {
                if (!string.IsNullOrEmpty(p.Search))
                    sql = sql.Replace(p.Search, p.Value.ToString());
                continue;
            }
            var param = command.CreateParameter();
            param.ParameterName = p.Alias;
            param.DbType = ParameterDbType.For(command, p.Value.GetDbType(), p.Value.AsObject());
            param.Value = p.Value.AsObject() ?? DBNull.Value;
            command.Parameters.Add(param);
        }
        command.CommandText = sql;
        Data.Clear();
        Data.Columns.Clear();
        Data.Position = 0;
        if (db.SqlExecuter != null)
            Data.Merge(db.SqlExecuter.Open(command));
        else
            using (var reader = command.ExecuteReader())
                Data.Load(reader);
    }

    public void DisConnect()
    {
        DataReader?.Dispose();
        DataReader = null;
    }
}

public class DatabaseInfo
{
    /// Provider factories registered by the host, found before DbProviderFactories.
    public static SortedList<string, DbProviderFactory> CustomProviderFactories { get; } = new(StringComparer.OrdinalIgnoreCase);

    public string Alias { get; set; }
    public DriverType Driver { get; set; }
    /// Read the provider and connection string from the configuration file's section [Alias].
    public bool LoadParams { get; set; }
    public string ProviderFactory { get; set; }
    public string ConnectionString { get; set; }
    public long HttpAgentHubDatabaseId { get; set; }
    public string HttpAgentApiKey { get; set; }
    public string HttpAgentInstallId { get; set; }
    [JsonIgnore] public string ConfigFile { get; set; }
    [JsonIgnore] public IDbCommandExecuter SqlExecuter { get; set; }
    [JsonIgnore] public DbConnection Connection { get; private set; }
    [JsonIgnore] public DbTransaction CurrentTransaction { get; private set; }

    public void Connect()
    {
        if (SqlExecuter != null || Connection != null)
            return;
        if (Driver == DriverType.HttpAgent)
            throw new ReportNamedException("The connection " + Alias + " runs its queries through the agent hub, which this engine does not reach", Alias, "Driver");
        string provider = ProviderFactory, connectionString = ConnectionString;
        if (LoadParams && File.Exists(ConfigFile))
        {
            var section = ReadSection(ConfigFile, Alias);
            provider = section.GetValueOrDefault("ProviderFactory", provider);
            connectionString = section.GetValueOrDefault("ConnectionString", connectionString);
        }
        var factory = CustomProviderFactories.TryGetValue(provider ?? "", out var custom) ? custom : DbProviderFactories.GetFactory(provider ?? "");
        var connection = factory.CreateConnection();
        connection.ConnectionString = connectionString;
        connection.Open();
        Connection = connection;
        // Reads run inside a transaction that DisConnect commits and DisConnectRollingBack undoes.
        CurrentTransaction = connection.BeginTransaction();
    }

    private static Dictionary<string, string> ReadSection(string file, string section)
    {
        var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        bool inside = false;
        foreach (var line in File.ReadLines(file).Select(l => l.Trim()))
        {
            if (line.StartsWith('[') && line.EndsWith(']'))
                inside = string.Equals(line[1..^1].Trim(), section, StringComparison.OrdinalIgnoreCase);
            else if (inside && line.IndexOf('=') is var eq and > 0)
                values[line[..eq].Trim()] = line[(eq + 1)..].Trim();
        }
        return values;
    }

    public void DisConnect()
    {
        CurrentTransaction?.Commit();
        Close();
    }

    public void DisConnectRollingBack()
    {
        CurrentTransaction?.Rollback();
        Close();
    }

    private void Close()
    {
        CurrentTransaction = null;
        Connection?.Dispose();
        Connection = null;
    }
}

public class Param
{
    public string Name { get; set; }
    public string Alias { get; set; }
    public string Description { get; set; }
    public string Hint { get; set; }
    public string ErrorMessage { get; set; }
    public ParamType ParamType { get; set; }
    public bool UserVisible { get; set; } = true;
    public bool IsReadOnly { get; set; }
    public bool AllowNulls { get; set; } = true;
    public Variant Value { get; set; }
    public Variant LastValue { get; set; }
    /// Text the value replaces in the SQL (for the types that are put into the statement).
    public string Search { get; set; }
    public List<string> Datasets { get; set; } = new();
    /// Shown texts and values of the options, paired by position.
    public List<string> Items { get; set; } = new();
    public List<string> Values { get; set; } = new();
    public List<string> Selected { get; set; } = new();
    /// Dataset whose first column gives the option values and second column (if any) their texts.
    public string LookupDataset { get; set; }
    public string SearchDataset { get; set; }
    [JsonIgnore] public Report Report { get; set; }

    /// The value a query receives: the chosen option's value, or the selected values joined.
    [JsonIgnore]
    public Variant ListValue => ParamType switch
    {
        ParamType.SelectionList => string.Join(",", Selected),
        ParamType.FixedList or ParamType.Lookup when Value.IsInteger() && (int)Value >= 0 && (int)Value < Values.Count => Values[(int)Value],
        _ => Value
    };

    public void SelectAllValues()
    {
        Selected.Clear();
        Selected.AddRange(Values);
    }

    public void UpdateLookupValues()
    {
        var info = Report?.DataInfo[LookupDataset ?? ""] ?? throw new ReportNamedException("The lookup dataset " + LookupDataset + " does not exist", Alias, "LookupDataset");
        Report.UpdateParamsBeforeOpen(Report.DataInfo.IndexOf(info.Alias), true);
        info.Connect();
        Items.Clear();
        Values.Clear();
        foreach (DataRow row in info.Data.Rows)
        {
            Values.Add(Convert.ToString(row[0], System.Globalization.CultureInfo.InvariantCulture));
            Items.Add(Convert.ToString(row[info.Data.Columns.Count > 1 ? 1 : 0], System.Globalization.CultureInfo.InvariantCulture));
        }
    }
}
