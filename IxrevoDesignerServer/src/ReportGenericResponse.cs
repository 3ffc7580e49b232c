/*
 * Response model carrying an error message and the component and property it concerns.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public class ReportGenericResponse
{
    public string? ErrorMessage { get; set; }
    public string? ErrorComponentName { get; set; }
    public string? ErrorComponentProperty { get; set; }
}
