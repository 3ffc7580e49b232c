/*
 * Serves the designer's HTTP API under api/designer. Each action checks the caller's rights
 * through DesignerAuthorizationChecks, then hands the work to DesignerService,
 * ReportDocumentService, SqlSchemaService, DatasetColumnsCache or AiContextBuilder. ReadReport,
 * WriteReport and ExecuteReport read the raw body with Newtonsoft and the report JSON settings,
 * and call UpdateReferences on any report the body carries. These three always answer 200, with
 * any failure in ErrorMessage, while the other actions answer 400 or 403 with an error object. A
 * stored report needs run or design rights on the category that SplitName takes from its name,
 * while a report sent in the body needs general designer rights.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Ixrevo.Reporting;
using Ixrevo.Reporting.Design.Json;

namespace Ixrevo.Designer.Server.Controllers;

[ApiController]
[Route("api/designer")]
[DesignerApi]
public sealed class DesignerController : ControllerBase
{
  private readonly DesignerService _designer;
  private readonly IDesignerAuthorization _authorization;
  private readonly AiContextBuilder _aiContext;
  private readonly SqlSchemaService _sqlSchema;
  private readonly ReportDocumentService _documents;
  private readonly ILogger<DesignerController> _logger;
  private readonly DatasetColumnsCache _columns;

  public DesignerController(DesignerService designer, ReportDocumentService documents, IDesignerAuthorization authorization, AiContextBuilder aiContext, SqlSchemaService sqlSchema, DatasetColumnsCache columns, ILogger<DesignerController> logger)
  {
    _aiContext = aiContext;
    _columns = columns;
    _sqlSchema = sqlSchema;
    _designer = designer;
    _documents = documents;
    _authorization = authorization;
    _logger = logger;
  }

  /// <summary>The schema of a dataset alias. Needs design rights; `refresh` re-reads it.</summary>
  [HttpGet("SqlSchema")]
  public async Task<IActionResult> SqlSchema([FromQuery] string alias, [FromQuery] bool refresh = false)
  {
    // The alias is checked before the rights, so an empty alias gets 400 even for a caller without
    // design rights.
    if (string.IsNullOrWhiteSpace(alias))
      return BadRequest(new { error = "alias is required" });
    try
    {
      DesignerAuthorizationChecks.RequireDesigner(_authorization);
    }
    catch (ForbiddenException ex)
    {
      return StatusCode(403, new { error = ex.Message });
    }
    // The request's abort token is passed on, so a closed connection cancels the schema read.
    var schema = await _sqlSchema.GetAsync(alias, refresh, HttpContext.RequestAborted);
    return Ok(schema);
  }

  /// <summary>The schemas for the designer's agent tools, trimmed to the reports the caller
  /// can run. Needs design rights.</summary>
  [HttpGet("agent-schemas")]
  public async Task<IActionResult> AgentSchemas()
  {
    try
    {
      DesignerAuthorizationChecks.RequireDesigner(_authorization);
    }
    catch (ForbiddenException ex)
    {
      return StatusCode(403, new { error = ex.Message });
    }
    // CanRun is passed as the filter, so only schemas for reports the caller may run come back.
    var list = await _sqlSchema.AgentSchemasAsync(_authorization.CanRun, HttpContext.RequestAborted);
    return Ok(list);
  }

  /// <summary>
  /// One JSON body in, one JSON body out, exceptions caught and turned into
  /// <c>Response.ErrorMessage</c>.
  /// </summary>
  [HttpPost("ReadReport")]
  public async Task<IActionResult> ReadReport()
  {
    var request = await ReadBodyAsync<ReadReportRequest>();
    var response = new ReadReportResponse();
    try
    {
      // Reading a stored report by name needs only run rights on its category. Every other
      // operation, including reading an uploaded base64 .rep, first needs general designer rights.
      if (request.Operation == ReadReportOperation.ReadReport && !string.IsNullOrWhiteSpace(request.ReportName))
        DesignerAuthorizationChecks.RequireRun(_authorization, DesignerService.SplitName(request.ReportName).Category);
      else
        DesignerAuthorizationChecks.RequireDesigner(_authorization);
      switch (request.Operation)
      {
        case ReadReportOperation.ReadReport:
          if (!string.IsNullOrWhiteSpace(request.ReportName))
          {
            // The ETag goes back to the client so that a later WriteReport can send it and detect
            // a concurrent save.
            var (report, eTag) = _designer.ReadStored(request.ReportName);
            response.Report = report;
            response.ETag = eTag;
          }
          else if (!string.IsNullOrWhiteSpace(request.Expression))
          {
            response.Report = _designer.ReadFromBase64Xml(request.Expression);
          }
          else
            throw new ArgumentException("reportName or a base64 .rep in expression is required");
          break;
        case ReadReportOperation.Duplicate:
          // Duplicate copies ReportName to the name held in Expression. It needs run rights on the
          // source category and design rights on the target category, on top of the designer check
          // above.
          DesignerAuthorizationChecks.RequireRun(_authorization, DesignerService.SplitName(request.ReportName).Category);
          DesignerAuthorizationChecks.RequireDesign(_authorization, DesignerService.SplitName(request.Expression!).Category);
          _designer.Duplicate(request.ReportName!, request.Expression!);
          break;
        case ReadReportOperation.ImportName:
          DesignerAuthorizationChecks.RequireDesign(_authorization, DesignerService.SplitName(request.ReportName!).Category);
          _designer.ImportName(request.ReportName!, request.Expression);
          break;
        case ReadReportOperation.ReadFunctions:
          response.Functions = _designer.ReadFunctionList(RequireReport(request), false, false);
          break;
        case ReadReportOperation.ReadFunctionsColumns:
          // Only a "refresh" property equal to "true", in any case, re-reads the columns; anything
          // else, or no property, uses the cached ones.
          response.Functions = _designer.ReadFunctionList(RequireReport(request), true, string.Equals(request.Property("refresh"), "true", StringComparison.OrdinalIgnoreCase));
          break;
        case ReadReportOperation.Evaluate:
          response.EvaluateResult = _designer.Evaluate(RequireReport(request), request.Expression ?? "");
          break;
        case ReadReportOperation.CheckSyntax:
          response.SyntaxCheck = _designer.CheckSyntax(RequireReport(request), request.Expression ?? "");
          break;
        case ReadReportOperation.ReadAllTableColumns:
          response.DataSets = await _designer.ReadAllTableColumnsAsync(RequireReport(request), HttpContext.RequestAborted);
          break;
        case ReadReportOperation.ReadDataset:
          response.DataSets = _designer.ReadDataset(RequireReport(request), request.Expression ?? "", request.DatasetName ?? "", 500);
          break;
        case ReadReportOperation.ExportReport:
          // A report sent in the body is exported when present; otherwise the stored report named
          // by ReportName is used.
          if (request.Report is null)
            DesignerAuthorizationChecks.RequireRun(_authorization, DesignerService.SplitName(request.ReportName!).Category);
          response.EvaluateResult = _designer.ExportReport(request.Report ?? _designer.ReadStored(request.ReportName!).Report);
          break;
        case ReadReportOperation.ExportSubReport:
          // Expression holds the subreport index. A null value converts to 0, and non-numeric text
          // throws a FormatException that ends up in ErrorMessage.
          response.EvaluateResult = _designer.ExportSubReport(RequireReport(request), Convert.ToInt32(request.Expression));
          break;
        case ReadReportOperation.Import:
          response.Report = _designer.ImportSubReport(RequireReport(request), request.Expression ?? "");
          break;
        case ReadReportOperation.ImportEmpty:
          // ImportEmpty always builds on a fresh Report, so a report in the request is refused
          // rather than ignored.
          if (request.Report is not null)
            throw new ArgumentException("Import empty must have no report");
          response.Report = _designer.ImportSubReport(new Report(), request.Expression ?? "");
          break;
        default:
          throw new NotSupportedException("Unknown operation " + request.Operation);
      }
    }
    catch (Exception ex)
    {
      // Every failure, including a rights failure, becomes ErrorMessage on a 200 response, with
      // the component and property filled in when the exception names them.
      _logger.LogWarning(ex, "ReadReport {Operation} failed", request.Operation);
      response.ErrorMessage = ex.Message;
      FillComponent(response, ex);
    }
    return Json(response);
  }

  [HttpPost("WriteReport")]
  public async Task<IActionResult> WriteReport()
  {
    var request = await ReadBodyAsync<WriteReportRequest>();
    var response = new WriteReportResponse();
    try
    {
      // A report object in the body wins over ReportJson. When both are missing, that error is
      // raised before the name is checked.
      var report = request.Report ?? (string.IsNullOrWhiteSpace(request.ReportJson) ? null : _documents.FromJson(request.ReportJson));
      if (report is null)
        throw new ArgumentException("No report was provided");
      if (string.IsNullOrWhiteSpace(request.ReportName))
        throw new ArgumentException("reportName is required");
      // Design rights are checked on the category of the name the report is saved under.
      DesignerAuthorizationChecks.RequireDesign(_authorization, DesignerService.SplitName(request.ReportName).Category);
      // The eTag property is handed to Write. A mismatch raises ReportStoreConflictException,
      // which is answered without a warning log.
      response.ETag = _designer.Write(request.ReportName, report, request.Property("eTag"));
      _logger.LogInformation("{User} saved {Name}", _authorization.CallerName, request.ReportName);
    }
    catch (ReportStoreConflictException ex)
    {
      response.ErrorMessage = ex.Message;
    }
    catch (Exception ex)
    {
      _logger.LogWarning(ex, "WriteReport failed");
      response.ErrorMessage = ex.Message;
    }
    return Json(response);
  }

  [HttpPost("ExecuteReport")]
  public async Task<IActionResult> ExecuteReport()
  {
    var request = await ReadBodyAsync<ExecuteReportRequest>();
    var response = new ExecuteReportResponse();
    try
    {
      // A report sent in the body needs general designer rights; running a stored report needs
      // only run rights on its category.
      if (request.Report is not null)
        DesignerAuthorizationChecks.RequireDesigner(_authorization);
      else
        DesignerAuthorizationChecks.RequireRun(_authorization, DesignerService.SplitName(request.ReportName!).Category);
      var report = request.Report ?? _designer.ReadStored(request.ReportName ?? "").Report;
      response.Result = _designer.Execute(report, request.SubreportIndexes);
    }
    catch (ReportNoDataException ex)
    {
      // No data is not treated as a failure: it is flagged with NoData and not logged as a
      // warning.
      response.ErrorMessage = ex.Message;
      response.NoData = true;
    }
    catch (Exception ex)
    {
      _logger.LogWarning(ex, "ExecuteReport failed");
      response.ErrorMessage = ex.Message;
      FillComponent(response, ex);
    }
    return Json(response);
  }

  /// <summary>
  /// The prompt context for the designer's AI assistant: the function and constant catalogues,
  /// the memory variables and the columns of each data source of the report. Needs design rights.
  /// </summary>
  [HttpPost("AiContext")]
  public async Task<IActionResult> AiContext()
  {
    // This action reuses the WriteReport request shape. The report is parsed before the rights
    // check, so a missing report yields 400 rather than 403.
    var request = await ReadBodyAsync<WriteReportRequest>();
    var report = request.Report ?? (string.IsNullOrWhiteSpace(request.ReportJson) ? null : _documents.FromJson(request.ReportJson));
    if (report is null)
      return BadRequest(new { error = "No report was provided" });
    try
    {
      DesignerAuthorizationChecks.RequireDesigner(_authorization);
    }
    catch (ForbiddenException ex)
    {
      return StatusCode(403, new { error = ex.Message });
    }
    try
    {
      // Only the text "true", in any case, forces the dataset columns to be re-read.
      var refresh = string.Equals(request.Property("refresh"), "true", StringComparison.OrdinalIgnoreCase);
      return Ok(_aiContext.Build(report, refresh));
    }
    catch (Exception ex)
    {
      _logger.LogWarning(ex, "AiContext failed");
      return BadRequest(new { error = ex.Message });
    }
  }

  /// <summary>The columns and their types a copilot SELECT returns on a database alias, or the
  /// error it raised. Needs design rights.</summary>
  [HttpPost("SqlColumns")]
  public IActionResult SqlColumns([FromBody] SqlColumnsRequest request)
  {
    try
    {
      DesignerAuthorizationChecks.RequireDesigner(_authorization);
    }
    catch (ForbiddenException ex)
    {
      return StatusCode(403, new { error = ex.Message });
    }
    // All three fields are required; Parameters may be null and then counts as none.
    if (string.IsNullOrWhiteSpace(request.Xml) || string.IsNullOrWhiteSpace(request.DatabaseAlias) || string.IsNullOrWhiteSpace(request.Sql))
      return BadRequest(new { error = "xml, databaseAlias and sql are required" });
    try
    {
      var report = _documents.FromXml(System.Text.Encoding.UTF8.GetBytes(request.Xml));
      // A missing parameter name becomes an empty string, while value and DbType pass through
      // unchanged.
      var probeParams = (request.Parameters ?? []).Select(p => new DatasetColumnsCache.ProbeParameter(p.Name ?? "", p.Value, p.DbType));
      var cols = _columns.Probe(report, request.DatabaseAlias, request.Sql, probeParams);
      return Ok(new { columns = cols.Select(c => new { name = c.Name, dataType = c.Type }) });
    }
    catch (Exception ex)
    {
      // A failed probe still answers 200 with the error text, so the caller receives the
      // database's own message instead of an error status.
      _logger.LogInformation("The copilot's SQL did not run on {Alias}: {Message}", request.DatabaseAlias, ex.Message);
      return Ok(new { error = ex.Message });
    }
  }

  [HttpPost("ToXml")]
  public async Task<IActionResult> ToXml()
  {
    var request = await ReadBodyAsync<WriteReportRequest>();
    var report = request.Report ?? (string.IsNullOrWhiteSpace(request.ReportJson) ? null : _documents.FromJson(request.ReportJson));
    if (report is null)
      return BadRequest(new { error = "No report was provided" });
    // The bytes from ToXml are decoded as UTF-8 into the xml property.
    return Ok(new { xml = System.Text.Encoding.UTF8.GetString(_documents.ToXml(report)) });
  }

  [HttpPost("FromXml")]
  public IActionResult FromXml([FromBody] XmlDocumentRequest request)
  {
    if (string.IsNullOrWhiteSpace(request.Xml))
      return BadRequest(new { error = "No xml was provided" });
    try
    {
      var report = _documents.FromXml(System.Text.Encoding.UTF8.GetBytes(request.Xml));
      return Json(new { report });
    }
    catch (Exception ex)
    {
      return BadRequest(new { error = ex.Message });
    }
  }

  public sealed class XmlDocumentRequest
  {
    public string? Xml { get; set; }
  }

  /// <summary>The report being edited as XML, the database alias and the statement, with the
  /// values of its parameters.</summary>
  public sealed class SqlColumnsRequest
  {
    public string? Xml { get; set; }
    public string? DatabaseAlias { get; set; }
    public string? Sql { get; set; }
    public List<SqlColumnsParameter>? Parameters { get; set; }
  }

  public sealed class SqlColumnsParameter
  {
    public string? Name { get; set; }
    public object? Value { get; set; }
    public int? DbType { get; set; }
  }

  /// <summary>
  /// Used by the operations that work on the report in the body; a missing report throws, and
  /// ReadReport turns that into ErrorMessage.
  /// </summary>
  private static Report RequireReport(ReadReportRequest request) =>
    request.Report ?? throw new ArgumentException("This operation needs the report in the request");

  /// <summary>
  /// Fills the component and property fields from the most specific exception first. The inner
  /// exception of a ReportExecutionException wins when it is a ReportException or a
  /// ReportNamedException, and the wrapper's own ComponentName and PropertyName only fill what is
  /// still null. For example, a wrapper around a plain InvalidOperationException reports the
  /// wrapper's component.
  /// </summary>
  private static void FillComponent(ReportGenericResponse response, Exception ex)
  {
    // A ReportExecutionException wraps the error: component and property live on the inner one.
    var root = ex is ReportExecutionException rex ? rex.InnerException! : ex;
    if (root is ReportException rep)
    {
      response.ErrorComponentName = rep.Item?.Name;
      response.ErrorComponentProperty = rep.PropertyName;
    }
    else if (root is ReportNamedException named)
    {
      response.ErrorComponentName = named.ItemName;
      response.ErrorComponentProperty = named.PropertyName;
    }
    if (ex is ReportExecutionException wrapped)
    {
      response.ErrorComponentName ??= wrapped.ComponentName;
      response.ErrorComponentProperty ??= wrapped.PropertyName;
    }
  }

  private async Task<T> ReadBodyAsync<T>() where T : new()
  {
    // The whole body is read as UTF-8. An empty body deserializes to null, so a default request
    // object is used instead.
    using var reader = new StreamReader(Request.Body, System.Text.Encoding.UTF8);
    var text = await reader.ReadToEndAsync();
    var value = JsonConvert.DeserializeObject<T>(text, ReportBatchJsonAdapter.ReportJsonSettings) ?? new T();
    // UpdateReferences runs on any deserialized report, for each of the three request types that
    // carry one, before an action uses it.
    if (value is ReadReportRequest read && read.Report is not null)
      read.Report.UpdateReferences();
    if (value is WriteReportRequest write && write.Report is not null)
      write.Report.UpdateReferences();
    if (value is ExecuteReportRequest execute && execute.Report is not null)
      execute.Report.UpdateReferences();
    return value;
  }

  /// <summary>
  /// Serializes with the same Newtonsoft settings used to read requests, so reports go out in the
  /// shape the client sends. Ok and BadRequest results go through the MVC output formatter instead.
  /// </summary>
  private ContentResult Json(object response) =>
    Content(JsonConvert.SerializeObject(response, ReportBatchJsonAdapter.ReportJsonSettings), "application/json; charset=utf-8");
}
