/*
 * Request and response shapes exchanged between the designer client and the server. Reads return a
 * report with its ETag and optional help data. Writes send either a report object or Base64 XML
 * and get the new ETag back. Executions return the PDF as Base64 with page data and a no-data
 * flag.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

// ----- Requests / responses -----

public class ReadReportResponse : ReportGenericResponse
{
    public Report? Report { get; set; }
    public List<FunctionHelp>? Functions { get; set; }
    public List<DataSetInformation>? DataSets { get; set; }
    public EvaluateResult? EvaluateResult { get; set; }
    public SyntaxCheckResult? SyntaxCheck { get; set; }
    /// <summary>Version of the loaded .rep (a modification date); save back using it.</summary>
    public string? ETag { get; set; }
}

public class WriteReportRequest : ReportGenericRequest
{
    public string? ReportName { get; set; }
    /// <summary>
    /// A write carries the report either as this object or as Base64 XML in ReportJson.
    /// </summary>
    public Report? Report { get; set; }
    /// <summary>The report encoded in Base64 (its XML), instead of the <see cref="Report"/> object.</summary>
    public string? ReportJson { get; set; }
}

public class WriteReportResponse : ReportGenericResponse
{
    /// <summary>The new version of the .rep written.</summary>
    public string? ETag { get; set; }
}

public class ExecuteReportRequest : ReportGenericRequest
{
    public string? ReportName { get; set; }
    public Report? Report { get; set; }
    /// <summary>
    /// When null, DesignerService.Execute leaves the report's own ExecuteSubReportIndexes
    /// unchanged.
    /// </summary>
    public List<int>? SubreportIndexes { get; set; }
}

public class ReportResult
{
    /// <summary>The PDF, encoded in Base64.</summary>
    public string? Base64Pdf { get; set; }
    /// <summary>
    /// Width and height come from the MetaFile's CustomX and CustomY, and are 0 when no MetaFile
    /// was produced.
    /// </summary>
    public int PageWidth { get; set; }
    public int PageHeight { get; set; }
    /// <summary>
    /// The page count is also 0 when there is no MetaFile.
    /// </summary>
    public int PageCount { get; set; }
    /// <summary>Index in the list of predefined page sizes.</summary>
    public int? PageSizeIndex { get; set; }
    /// <summary>Name of the predefined size, or "Custom".</summary>
    public string? PageSizeName { get; set; }
    /// <summary>Printer selected by a PrintOnPageX sentence, if any.</summary>
    public int? PrinterSelect { get; set; }
}

public class ExecuteReportResponse : ReportGenericResponse
{
    public ReportResult? Result { get; set; }
    /// <summary>True when the result is blank because the dataset queries return no rows with the given parameters/connections.</summary>
    public bool NoData { get; set; }
}
