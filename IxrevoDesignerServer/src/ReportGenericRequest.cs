/*
 * Base request model carrying a loose list of name and value pairs. Property returns the first
 * pair whose name matches ignoring case, or null when the list is null or lacks the name.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public class ReportRequestProperty
{
    public string? Name { get; set; }
    public string? Value { get; set; }
}

public class ReportGenericRequest
{
    public List<ReportRequestProperty>? Properties { get; set; }

    /// <summary>
    /// The value of one of the request's <see cref="Properties"/>, null if it does not
    /// carry it. The name is compared case-insensitively.
    /// </summary>
    public string? Property(string name) => Properties?
        .FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))?.Value;
}
