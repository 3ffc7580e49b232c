/*
 * Sits between the designer endpoints and the report engine. Stored reports are addressed as
 * ALIAS/path, opened and saved through the report store with version tags, and converted to and
 * from XML by the document service. Running, evaluating and previewing all bind the report's
 * connections and parameter defaults first, then hand the connections back in finally blocks.
 * Expression help and syntax checks feed the engine evaluator column lists from the columns cache,
 * so no query runs for them. Evaluation instead opens datasets on demand.
 */
using System.Data;
using System.Threading;
using Microsoft.Extensions.Caching.Memory;
using Ixrevo.Drawing;
using Ixrevo.Drawing.CrossPlatform;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public sealed class DesignerService
{
    // keys of the engine's translated resources
    private const int CategoryExpressions = 208;
    private const int CategoryDataSets = 247;
    private const int CategoryFunctions = 248;
    private const int CategoryVariables = 249;
    private const int CategoryConstants = 250;
    private const int CategoryOperators = 251;
    private const int TransAddition = 453;
    private const int TransSubtraction = 454;
    private const int TransMultiplication = 455;
    private const int TransDivision = 456;
    private const int TransComparison = 457;
    private const int TransLogicalOperator = 458;
    private const int TransIif = 462;
    private const int TransSeparator = 463;

    private readonly IReportStore _store;
    private readonly ReportDocumentService _documents;
    private readonly ReportExecutionService _execution;
    private readonly SqlSchemaService _sqlSchema;
    private readonly DatasetColumnsCache _columns;

    public DesignerService(IReportStore store, ReportDocumentService documents, ReportExecutionService execution,
        SqlSchemaService sqlSchema, DatasetColumnsCache columns)
    {
        _store = store;
        _documents = documents;
        _execution = execution;
        _sqlSchema = sqlSchema;
        _columns = columns;
    }

    /// <summary>Splits "ALIAS/path.rep" into the connection and the stored logical path (relative).</summary>
    public static (string Category, string Path) SplitName(string? reportName)
    {
        // Backslashes become slashes and outer spaces and slashes are dropped. For example, "
        // \SALES\q1\a.rep/" becomes "SALES/q1/a.rep" and splits at the first slash into alias
        // "SALES" and path "q1/a.rep". A name with no slash, such as "SALES", throws.
        string name = (reportName ?? "").Replace('\\', '/').Trim().Trim('/');
        int slash = name.IndexOf('/');
        if (slash <= 0 || slash == name.Length - 1)
            throw new ArgumentException("The report name must be ALIAS/path.rep");
        return (name[..slash], name[(slash + 1)..]);
    }

    /// <summary>
    /// Opens a stored report, and returns it with the report version (modification date) it has,
    /// which the designer must send back on Write to detect overwriting concurrent changes.
    /// </summary>
    public (Report Report, string ETag) ReadStored(string? reportName)
    {
        (string alias, string path) = SplitName(reportName);
        // The stored bytes are parsed by the document service, and the ETag is passed through
        // untouched so the client can hand it back to Write.
        StoredReport stored = _store.Open(alias, path);
        return (_documents.FromXml(stored.Content), stored.ETag);
    }

    /// <summary>
    /// Invalid Base64 makes Convert.FromBase64String throw FormatException before any parsing.
    /// </summary>
    public Report ReadFromBase64Xml(string base64) => _documents.FromXml(Convert.FromBase64String(base64));

    /// <summary>
    /// Saves the report, and returns the new version (modification date).
    /// When <paramref name="expectedETag"/> is null, the current version of the stored report is used
    /// (and the report is created if it does not exist).
    /// </summary>
    public string Write(string? reportName, Report report, string? expectedETag)
    {
        (string alias, string path) = SplitName(reportName);
        // refresh the references from the report's current state
        // before it is serialized for storage
        report.UpdateReferences();
        // drop the history of changes older than four years (UndoCue clean-up at save time)
        report.UndoCue?.RemoveOperationsOlderThan(DateTime.Now.AddYears(-4));
        byte[] xml = _documents.ToXml(report);
        try
        {
            // With no expected version, the stored report's current ETag is looked up and used, so
            // such a save overwrites whatever is stored. If Save itself reports the report
            // missing, it is saved again with a null version as a new report. For example, a
            // client sends the version of a report deleted meanwhile and gets back a fresh ETag.
            return _store.Save(alias, path, xml, expectedETag ?? CurrentETagOrNull(alias, path)).ETag;
        }
        catch (ReportNotFoundException)
        {
            // it did not exist: save it as new (no conflict and no expected version)
            return _store.Save(alias, path, xml, null).ETag;
        }
    }

    /// <summary>
    /// Only ReportNotFoundException turns into null; any other store failure propagates to Write's
    /// caller.
    /// </summary>
    private string? CurrentETagOrNull(string alias, string path)
    {
        try
        {
            return _store.Open(alias, path).ETag;
        }
        catch (ReportNotFoundException)
        {
            return null;
        }
    }

    /// <summary>
    /// connect the report's datasets and give report parameters their saved
    /// default values.
    /// </summary>
    private void BindWithDefaults(Report report)
    {
        // Connections are bound first and defaults applied second. This method never disconnects,
        // so Evaluate and ReadDataset call DisconnectAll themselves, including when binding fails.
        _documents.BindConnections(report);
        ReportParameters.ApplyDefaults(report);
    }

    /// <summary>
    /// Execute the report and return the PDF with its page information.
    /// </summary>
    public ReportResult Execute(Report report, List<int>? subreportIndexes)
    {
        // References are refreshed before running, as in Write. A null index list leaves the
        // report's own subreport selection as it was.
        report.UpdateReferences();
        if (subreportIndexes != null)
            report.ExecuteSubReportIndexes = subreportIndexes;

        // bind the connections and give the report's parameters their default values
        _documents.BindConnections(report);
        // Connections stay bound through ApplyDefaults and ExecuteToPdf and are handed back in
        // finally even if either fails.
        byte[] pdf;
        try
        {
            ReportParameters.ApplyDefaults(report);
            pdf = _execution.ExecuteToPdf(report, null);
        }
        finally
        {
            // hand the connections back to the pool
            ReportConnections.DisconnectAll(report);
        }

        var result = new ReportResult
        {
            Base64Pdf = Convert.ToBase64String(pdf)
        };
        // Page data is read from the MetaFile left on the report by the run. With no MetaFile the
        // count and sizes are 0 and the size index and name are null.
        MetaFile? meta = report.MetaFile;
        result.PageCount = meta?.Pages?.CurrentCount ?? 0;
        result.PageWidth = meta?.CustomX ?? 0;
        result.PageHeight = meta?.CustomY ?? 0;
        result.PageSizeIndex = meta == null ? null : meta.PageSizeIndex;
        result.PageSizeName = meta == null ? null : PageSizeName(meta.PageSizeIndex);
        return result;
    }

    /// <summary>Names of the predefined page sizes, indexed like MetaFile.PageSizeIndex.</summary>
    private static readonly string[] PageSizeNames = {"A4", "B5", "Letter", "Legal", "Executive", "A0", "A1",
        "A2", "A3", "A5", "A6", "A7", "A8", "A9", "B0", "B1", "B10", "B2", "B3", "B4", "B6", "B7", "B8", "B9",
        "C5E", "Comm10E", "DLE", "Folio", "Ledger", "Tabloid"};

    /// <summary>
    /// Index 2 gives "Letter", while a negative index or one past the 30 names, such as 30, gives
    /// "Custom".
    /// </summary>
    private static string PageSizeName(int index)
        => (index >= 0 && index < PageSizeNames.Length) ? PageSizeNames[index] : "Custom";

    /// <summary>
    /// The stored bytes are copied as they are, without parsing, to the new name, which may be
    /// under another alias. The copy is saved with no expected version.
    /// </summary>
    public void Duplicate(string? reportName, string? newReportName)
    {
        (string alias, string path) = SplitName(reportName);
        (string newAlias, string newPath) = SplitName(newReportName);
        StoredReport stored = _store.Open(alias, path);
        _store.Save(newAlias, newPath, stored.Content, null);
    }

    /// <summary>
    /// The XML is parsed and serialized again before saving, so a payload that does not parse
    /// throws before anything is stored. The result is saved with no expected version.
    /// </summary>
    public void ImportName(string? reportName, string? base64Xml)
    {
        (string alias, string path) = SplitName(reportName);
        Report report = ReadFromBase64Xml(base64Xml!);
        _store.Save(alias, path, _documents.ToXml(report), null);
    }

    /// <summary>
    /// Functions, variables and constants of the engine come first, then the operators and,
    /// when <paramref name="readColumns"/> is set, the dataset columns taken from the queries.
    /// Datasets whose columns could not be read are skipped; the call fails only when no dataset
    /// gave columns and some failed.
    /// </summary>
    public List<FunctionHelp> ReadFunctionList(Report report, bool readColumns, bool refreshColumns = false)
    {
        var list = new List<FunctionHelp>();
        // A fresh evaluator with the report's language and items is the source of the identifier
        // list.
        var evaluator = new Evaluator();
        Translator trans = EngineTranslator();
        evaluator.Language = report.Language;
        report.AddReportItemsToEvaluator(evaluator);
        // the same identifier may appear more than once: keep one per category
        var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (EvalIdentifier iden in evaluator.Identifiers)
        {
            // Only expression, function, variable and constant identifiers are listed. Any other
            // identifier kind maps to 0 and is skipped. The key travels with each entry so the
            // client can resolve the category's translation itself.
            int trankey = iden switch
            {
                EvalIdenExpression => CategoryExpressions,
                IdenFunction => CategoryFunctions,
                IdenVariable => CategoryVariables,
                IdenConstant => CategoryConstants,
                _ => 0
            };
            if (trankey == 0)
                continue;
            string category = trans[trankey];
            // Deduplication uses the translated category plus the name, ignoring case. Two
            // functions "Sum" and "SUM" therefore give one entry, while the same name as a
            // variable and as a function gives two.
            if (!seen.Add(category + "|" + iden.Name))
                continue;
            list.Add(new FunctionHelp
            {
                Category = category,
                CategoryKey = trankey,
                Model = iden.Model,
                Name = iden.Name,
                Hint = iden.Help
            });
        }
        // operators, after the generated list: the category already has its
        // translation and carries the key to resolve it
        string catOperators = trans[CategoryOperators];
        // Builds an entry in the operators category whose model text is translated from modelKey,
        // keeping the key alongside.
        FunctionHelp Operator(string name, int modelKey) => new FunctionHelp
        {
            Category = catOperators,
            CategoryKey = CategoryOperators,
            Name = name,
            Model = trans[modelKey],
            ModelKey = modelKey
        };
        list.Add(Operator("+", TransAddition));
        list.Add(Operator("-", TransSubtraction));
        list.Add(Operator("*", TransMultiplication));
        list.Add(Operator("/", TransDivision));
        // The assignment operator has fixed English model text and no model key.
        list.Add(new FunctionHelp { Category = catOperators, CategoryKey = CategoryOperators, Name = ":=", Model = "Assign value to variable" });
        // All six comparison operators share one translated model, and the three logical operators
        // share another.
        foreach (var cmp in new[] { "=", ">=", "<=", "<", ">", "<>" })
            list.Add(Operator(cmp, TransComparison));
        foreach (var lop in new[] { "AND", "OR", "NOT" })
            list.Add(Operator(lop, TransLogicalOperator));
        // The separator entry carries no category or category key.
        list.Add(new FunctionHelp { Name = ";", Model = trans[TransSeparator], ModelKey = TransSeparator });
        // IIF takes the separator's translated text as its hint, together with the separator key.
        FunctionHelp iif = Operator("IIF", TransIif);
        iif.Hint = trans[TransSeparator];
        iif.HintKey = TransSeparator;
        list.Add(iif);
        if (readColumns)
        {
            var errors = new List<string>();
            // GetAll returns columns keyed by alias and appends a message per failed dataset to
            // errors. If one of two datasets fails, the other's columns are listed and the error
            // dropped. If both fail, the call throws with the messages joined by "; ".
            Dictionary<string, IReadOnlyList<DatasetColumnsCache.Column>> columns = _columns.GetAll(report, refreshColumns, errors);
            string categoryDataSets = trans[CategoryDataSets];
            // Walking DataInfo keeps the report's dataset order, and aliases without columns are
            // skipped. For example, dataset CUSTOMERS with an Int32 column ID gives name and model
            // "CUSTOMERS.ID" with hint "integer". An unmapped type such as System.Guid is shown as
            // is.
            foreach (DataInfo info in report.DataInfo)
            {
                if (!columns.TryGetValue(info.Alias, out IReadOnlyList<DatasetColumnsCache.Column>? cols))
                    continue;
                foreach (DatasetColumnsCache.Column column in cols)
                {
                    list.Add(new FunctionHelp
                    {
                        Category = categoryDataSets,
                        CategoryKey = CategoryDataSets,
                        Name = info.Alias + "." + column.Name,
                        Model = info.Alias + "." + column.Name,
                        Hint = TypeLabel(column.Type)
                    });
                }
            }
            // fail only when no dataset gave columns and some query failed
            if (errors.Count > 0 && columns.Count == 0)
                throw new InvalidOperationException(string.Join("; ", errors));
        }
        return list;
    }

    /// <summary>
    /// syntax check WITHOUT running the SQLs: every dataset is offered to the
    /// engine as a schema-only column list, so columns and functions
    /// are recognized and a dataset without known columns is still present. A dataset whose columns could
    /// not be read keeps no columns here and is reported in DatasetErrors.
    /// </summary>
    public SyntaxCheckResult CheckSyntax(Report report, string expression)
    {
        var evaluator = new Evaluator { Language = report.Language };
        report.AddReportItemsToEvaluator(evaluator);
        // only the column lists below are offered, no dataset is opened
        evaluator.AliasList = new DatasetAlias();
        // Column errors are gathered, never thrown, and returned with either outcome. Cached
        // columns are used without a refresh.
        var errors = new List<string>();
        Dictionary<string, IReadOnlyList<DatasetColumnsCache.Column>> columns = _columns.GetAll(report, false, errors);
        foreach (DataInfo info in report.DataInfo)
        {
            // A dataset without known columns still gets an entry, holding an empty table from
            // ToTable, so its alias is present to the evaluator.
            if (!columns.TryGetValue(info.Alias, out IReadOnlyList<DatasetColumnsCache.Column>? cols))
                cols = Array.Empty<DatasetColumnsCache.Column>();
            evaluator.AliasList.List.Add(new AliasCollectionItem
            {
                Alias = info.Alias,
                Data = DatasetColumnsCache.ToTable(info.Alias, cols)
            });
        }
        // A null expression is checked as empty. An EvalException adds its source line and
        // position to the result. Any other exception gives only the message, so every failure
        // comes back as Valid false rather than being thrown.
        try
        {
            evaluator.CheckSyntax(expression ?? "");
            return new SyntaxCheckResult { Valid = true, DatasetErrors = errors };
        }
        catch (EvalException ex)
        {
            return new SyntaxCheckResult
            {
                Valid = false,
                Message = ex.Message,
                Line = ex.SourceLine,
                Position = ex.SourcePos,
                DatasetErrors = errors
            };
        }
        catch (Exception ex)
        {
            return new SyntaxCheckResult { Valid = false, Message = ex.Message, DatasetErrors = errors };
        }
    }

    /// <summary>
    /// Type shown in the hover, from the dataset column's .NET type.
    /// </summary>
    private static string TypeLabel(string dotNetType) => dotNetType switch
    {
        "System.String" or "System.Char" => "string",
        "System.UInt16" or "System.UInt32" or "System.UInt64"
            or "System.Byte" or "System.Int16" or "System.Int32" or "System.Int64" or "System.SByte" => "integer",
        "System.Decimal" => "currency",
        "System.Double" or "System.Single" => "float",
        "System.DateTime" or "System.DateTimeOffset" => "datetime",
        "System.TimeSpan" or "System.TimeOnly" => "time",
        "System.DateOnly" => "date",
        "System.Boolean" => "boolean",
        "System.Byte[]" => "blob",
        _ => dotNetType
    };

    /// <summary>
    /// Unlike CheckSyntax, evaluation opens real datasets, so connections and parameter defaults
    /// are bound first and always handed back at the end.
    /// </summary>
    public EvaluateResult Evaluate(Report report, string expression)
    {
        var evaluator = new Evaluator { Language = report.Language };
        // connect the report's datasets and give report parameters their saved
        // default values before anything is opened
        try
        {
            // If binding or defaults fail, the connections bound so far are returned and the
            // exception rethrown, because the finally around the evaluation is not yet in force.
            BindWithDefaults(report);
        }
        catch
        {
            // params missing/invalid: nothing to evaluate over, hand the connections back
            ReportConnections.DisconnectAll(report);
            throw;
        }
        // open the datasets the evaluation needs; a dataset already being opened is not opened again
        var opening = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        // Runs when the evaluator needs data. With no dataset name every dataset is opened; with a
        // name, only that one, after a null lookup result is filtered out. The case-insensitive
        // opening set makes a nested request for a dataset already being opened return at once.
        // The name is removed in finally so a later request can open it again.
        evaluator.OnDatasetNeeded += delegate (DataNeededEventArgs args)
        {
            if (!opening.Add(args.Dataset ?? ""))
                return;
            try
            {
                foreach (DataInfo info in string.IsNullOrEmpty(args.Dataset)
                             ? report.DataInfo.Cast<DataInfo>().ToList()
                             : new List<DataInfo> { report.DataInfo[args.Dataset] }.Where(d => d != null).ToList())
                {
                    // A dataset that already has a reader, or a table with columns, counts as open
                    // and is skipped.
                    if (info.DataReader != null || (((DataTable)info.Data)?.Columns.Count > 0))
                        continue;
                    // Parameters are pushed into the dataset by its index before Connect. A
                    // failure is swallowed only for the open-all request; when a specific dataset
                    // was asked for, the exception propagates out of the handler.
                    try
                    {
                        report.UpdateParamsBeforeOpen(report.DataInfo.IndexOf(info.Alias), true);
                        info.Connect();
                    }
                    catch when (string.IsNullOrEmpty(args.Dataset))
                    {
                        // without forcing the dataset, a failure is not reported here: the evaluation
                        // goes on and it is reported when something depends on it
                    }
                }
            }
            finally
            {
                opening.Remove(args.Dataset ?? "");
            }
        };
        report.AddReportItemsToEvaluator(evaluator);
        evaluator.AliasList = new DatasetAlias();
        // The alias list is built from each dataset's current Data before the evaluation starts;
        // the handler above connects datasets during it.
        foreach (DataInfo info in report.DataInfo)
        {
            evaluator.AliasList.List.Add(new AliasCollectionItem
            {
                Alias = info.Alias,
                Data = (DataTable)info.Data
            });
        }
        evaluator.Expression = expression;
        try
        {
            // The Variant comes back as its string form plus the name of its DbType. DisconnectAll
            // runs in finally whether evaluation succeeds or throws.
            Variant result = evaluator.Evaluate();
            return new EvaluateResult
            {
                Value = result.ToString(),
                DataType = result.GetDbType().ToString()
            };
        }
        finally
        {
            // the evaluation may have run queries (connect dataset for values): hand them back
            ReportConnections.DisconnectAll(report);
        }
    }

    /// <summary>
    /// Execute the given query on the named dataset, with the report's parameter defaults, and return its columns and rows
    /// </summary>
    public List<DataSetInformation> ReadDataset(Report report, string sql, string datasetName, int maxRows = 500)
    {
        // Only the first dataset whose alias matches, ignoring case, is run. An unknown name
        // returns an empty list without binding anything, though DisconnectAll still runs.
        var result = new List<DataSetInformation>();
        try
        {
            foreach (DataInfo info in report.DataInfo)
            {
                if (!string.Equals(info.Alias, datasetName, StringComparison.OrdinalIgnoreCase))
                    continue;
                // apply the report's params default values first, then run the given query
                BindWithDefaults(report);
                // The given SQL is assigned to SQLOverride and the parameter values are pushed
                // into the dataset before Connect, and binding happens just before that.
                info.SQLOverride = sql;
                report.UpdateParamsBeforeOpen(report.DataInfo.IndexOf(info.Alias), true);
                info.Connect();
                var dataset = new DataSetInformation { Name = info.Alias };
                foreach (var (name, type) in ReportConnections.Columns(info))
                    dataset.Columns.Add(new DataSetColumn { Name = name, DbType = type });
                // maxRows, 500 by default, is passed to ReportConnections.Rows as the row limit,
                // and each row's values are wrapped in a DataSetRow.
                dataset.Rows = ReportConnections.Rows(info, maxRows).Select(values => new DataSetRow { Values = values }).ToList();
                result.Add(dataset);
                break;
            }
        }
        finally
        {
            // the query has run at this point; hand the connections back to the pool
            ReportConnections.DisconnectAll(report);
        }
        return result;
    }

    /// <summary>
    /// Every table of every report connection with its columns, schema only (no rows),
    /// no SQLs executed: the detected type of each column when known, otherwise its data type.
    /// </summary>
    public async Task<List<DataSetInformation>> ReadAllTableColumnsAsync(Report report, CancellationToken ct)
    {
        var result = new List<DataSetInformation>();
        var errors = new List<string>();
        foreach (DatabaseInfo databaseInfo in report.DatabaseInfo)
        {
            // The schema is requested per connection alias, with a null alias passed as empty, and
            // cancellation flows through ct.
            SqlSchemaService.SqlSchema schema = await _sqlSchema.GetAsync(databaseInfo.Alias ?? "", false, ct);
            // A connection counts as failed only when it has an error and no tables, so one with
            // an error but some tables is still listed. A failure whose Kind is "unknown" is
            // skipped without being recorded. The method throws only when no table was found and
            // some failure was recorded, joining the messages with "; ".
            if (schema.Error is { } error && schema.SchemaTables.Count == 0)
            {
                if (schema.Kind != "unknown")
                    errors.Add(error);
                continue;
            }
            foreach (SqlSchemaService.SchemaTable table in schema.SchemaTables)
            {
                // Rows is an empty list since only the schema is returned. Each column's type
                // prefers DetectedType and falls back to DataType when that is null or empty.
                var dataset = new DataSetInformation { Name = table.Name, Rows = new List<DataSetRow>() };
                foreach (SqlSchemaService.SchemaColumn column in table.Columns)
                    dataset.Columns.Add(new DataSetColumn
                    {
                        Name = column.Name,
                        DbType = string.IsNullOrEmpty(column.DetectedType) ? column.DataType : column.DetectedType
                    });
                result.Add(dataset);
            }
        }
        // when nothing was retrieved and some connection failed, report it instead of an empty list
        if (result.Count == 0 && errors.Count > 0)
            throw new InvalidOperationException(string.Join("; ", errors));
        return result;
    }

    /// <summary>
    /// Produces the same Base64 XML that ImportName and ImportSubReport accept as input, typed
    /// "System.String".
    /// </summary>
    public EvaluateResult ExportReport(Report report)
        => new() { Value = Convert.ToBase64String(_documents.ToXml(report)), DataType = "System.String" };

    /// <summary>
    /// Export a subreport in the engine's subreport stream format, encoded in Base64.
    /// </summary>
    public EvaluateResult ExportSubReport(Report report, int subreportIndex)
    {
        Ixrevo.Reporting.SubReport subReport = report.SubReports[subreportIndex];
        // The subreport is written to a memory stream in Version1 format, and the whole buffer is
        // returned as Base64.
        using var stream = new MemoryStream();
        Ixrevo.Reporting.ExternalReport.ExportSubReport(subReport, stream, Ixrevo.Reporting.StreamVersion.Version1);
        return new EvaluateResult { Value = Convert.ToBase64String(stream.ToArray()), DataType = "System.String" };
    }

    /// <summary>
    /// Import a report given as Base64 XML into the target report, and return the target.
    /// </summary>
    public Report ImportSubReport(Report target, string base64Xml)
    {
        // The source is parsed from Base64 XML and merged into target, which is changed in place
        // and returned as the same instance.
        Report source = ReadFromBase64Xml(base64Xml);
        Ixrevo.Reporting.ExternalReport.ImportReport(target, source);
        return target;
    }

    /// <summary>The engine's "Constants" resource, translated.</summary>
    public string ConstantsCategory() => EngineTranslator()[CategoryConstants];

    /// <summary>
    /// A new translator is created on every call, reading the "ixrevores" resources from the
    /// assembly that defines Translator. Indexing it by a resource key gives the translated text.
    /// </summary>
    private static Translator EngineTranslator()
        => new Translator
        {
            Filename = "ixrevores",
            ResourceAssembly = System.Reflection.Assembly.GetAssembly(typeof(Translator)),
            Active = true
        };
}
