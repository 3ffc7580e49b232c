/*
 * Request model for report-reading operations, adding the operation, report, expression, group and
 * dataset to the generic properties.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public class ReadReportRequest : ReportGenericRequest
{
    public ReadReportOperation Operation { get; set; }
    public string? ReportName { get; set; }
    public Report? Report { get; set; }
    public string? Expression { get; set; }
    public string? Group { get; set; }
    public string? DatasetName { get; set; }
}
