/*
 * Collects, for one report, what an AI assistant needs to write expressions: the function and
 * constant catalogue, the report's parameters as memory variables, and the columns of each
 * dataset. Build takes the DesignerService function list and splits it into functions and
 * constants by category. It renders parameters and columns as tagged text blocks and asks
 * DatasetColumnsCache for all dataset columns in a single call. A dataset whose columns are
 * missing is still listed, marked for refresh and carrying its open error, so one failing dataset
 * does not stop the rest.
 */
using System.Text;
using Microsoft.Extensions.Logging;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public sealed class AiContextBuilder(DesignerService designer, DatasetColumnsCache columns, ILogger<AiContextBuilder> logger)
{
  public sealed class RuntimeIssue
  {
    public string Severity { get; set; } = "error";
    public string Code { get; set; } = "";
    public string Message { get; set; } = "";
  }

  public sealed class RuntimeSchema
  {
    /// <summary>
    /// These defaults stay in place for a dataset whose columns were found; Build only overwrites
    /// Status when opening failed.
    /// </summary>
    public string Status { get; set; } = "live_context";
    public string Source { get; set; } = "server_live";
    public string DatasetColumnsBlock { get; set; } = "";
    public bool RefreshRequired { get; set; }
    public List<RuntimeIssue> Issues { get; set; } = [];
  }

  public sealed class RuntimeDataSource
  {
    public string Name { get; set; } = "";
    public string Alias { get; set; } = "";
    public RuntimeSchema RuntimeSchema { get; set; } = new();
  }

  public sealed class FunctionEntry
  {
    public string Model { get; set; } = "";
    public string Help { get; set; } = "";
  }

  public sealed class ExpressionContext
  {
    public List<string> DatasetColumnsBlocks { get; set; } = [];
    public List<FunctionEntry> Functions { get; set; } = [];
    public List<FunctionEntry> Constants { get; set; } = [];
    public string MemoryVariablesBlock { get; set; } = "";
  }

  public sealed class AiContext
  {
    public ExpressionContext ExpressionContext { get; set; } = new();
    public List<RuntimeDataSource> RuntimeDataSources { get; set; } = [];
    public List<string> OpenErrors { get; set; } = [];
  }

  private readonly DesignerService _designer = designer;
  private readonly DatasetColumnsCache _columns = columns;
  private readonly ILogger<AiContextBuilder> _logger = logger;

  public AiContext Build(Ixrevo.Reporting.Report report, bool refresh = false)
  {
    var res = new AiContext();
    var constantsCategory = _designer.ConstantsCategory();
    foreach (var fn in _designer.ReadFunctionList(report, false, false))
    {
      // Entries without a name are skipped, and Model falls back to the name, so a function
      // "Today" with no model is offered as "Today".
      if (string.IsNullOrEmpty(fn.Name))
        continue;
      var entry = new FunctionEntry
      {
        Model = fn.Model ?? fn.Name,
        Help = fn.Hint ?? ""
      };
      // The category match ignores case, so both "constants" and "Constants" land in Constants.
      if (string.Equals(fn.Category, constantsCategory, StringComparison.OrdinalIgnoreCase))
        res.ExpressionContext.Constants.Add(entry);
      else
        res.ExpressionContext.Functions.Add(entry);
    }

    var mem = new StringBuilder();
    mem.Append("[MEMORY_VARIABLES]\n");
    // Each parameter becomes one line: alias CUSTID of type pInteger gives "M.CUSTID:integer". The
    // tags are written even when there are no parameters.
    foreach (var p in report.Params)
      mem.Append("M.").Append(p.Alias).Append(':').Append(ParamTypeName(p.ParamType)).Append('\n');
    mem.Append("[/MEMORY_VARIABLES]");
    res.ExpressionContext.MemoryVariablesBlock = mem.ToString();

    var issues = new List<string>();
    // GetAll adds the open errors of the datasets it could not read to issues. The refresh flag is
    // passed through so that columns are re-read rather than served from the cache.
    var all = _columns.GetAll(report, refresh, issues);
    foreach (var dinfo in report.DataInfo)
    {
      var ds = new RuntimeDataSource{Name = dinfo.Alias, Alias = dinfo.DatabaseAlias ?? ""};
      if (all.TryGetValue(dinfo.Alias, out var cols))
      {
        var sb = new StringBuilder();
        sb.Append("[DATASET_COLUMNS ").Append(dinfo.Alias).Append(" columns]\n");
        foreach (var c in cols)
          sb.Append(c.Name).Append(':').Append(TypeName(c.Type)).Append('\n');
        sb.Append("[/DATASET_COLUMNS]");
        ds.RuntimeSchema.DatasetColumnsBlock = sb.ToString();
        // The same text goes on the data source and into the shared expression context.
        res.ExpressionContext.DatasetColumnsBlocks.Add(sb.ToString());
      }
      else
      {
        // The issue is matched on the "Alias:" prefix, ignoring case, and the colon keeps dataset
        // "A" from taking "AB: timeout". With no match, the generic "<alias>: not opened" is used.
        var msg = issues.FirstOrDefault(e => e.StartsWith(dinfo.Alias + ":", StringComparison.OrdinalIgnoreCase))
          ?? dinfo.Alias + ": not opened";
        _logger.LogInformation("AI context: dataset {Alias} could not be opened: {Message}", dinfo.Alias, msg);
        ds.RuntimeSchema.Status = "refresh_failed";
        ds.RuntimeSchema.RefreshRequired = true;
        ds.RuntimeSchema.Issues.Add(new RuntimeIssue{Code = "open_failed", Message = msg});
        res.OpenErrors.Add(msg);
      }
      res.RuntimeDataSources.Add(ds);
    }
    return res;
  }

  /// <summary>
  /// Maps a .NET type full name to the assistant's type word. Any unlisted type, such as
  /// System.Guid, becomes string, and both TimeSpan and TimeOnly become time.
  /// </summary>
  private static string TypeName(string dotNetType) => dotNetType switch
  {
    "System.String" or "System.Char" => "string",
    "System.UInt16" or "System.UInt32" or "System.UInt64" or "System.Byte" or "System.Int16" or "System.Int32" or "System.Int64" or "System.SByte" => "integer",
    "System.Decimal" => "currency",
    "System.Double" or "System.Single" => "float",
    "System.DateTime" or "System.DateTimeOffset" => "datetime",
    "System.TimeSpan" => "time",
    "System.DateOnly" => "date",
    "System.TimeOnly" => "time",
    "System.Boolean" => "boolean",
    "System.Byte[]" => "blob",
    _ => "string",
  };

  /// <summary>
  /// Parameter types without a case here are reported as string.
  /// </summary>
  private static string ParamTypeName(ParamType type) => type switch
  {
    ParamType.pBoolean => "boolean",
    ParamType.pInteger => "integer",
    ParamType.pFloat => "float",
    ParamType.pCurrency => "currency",
    ParamType.pDate => "date",
    ParamType.pTime => "time",
    ParamType.pDateTime => "datetime",
    _ => "string",
  };
}
