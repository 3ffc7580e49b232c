/*
 * Result shapes for the expression tools. One holds an evaluated value with its type name. The
 * other holds a syntax check's validity, its error message with line and position, and the
 * datasets whose columns were unknown.
 */
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

public class EvaluateResult
{
    public string? DataType { get; set; }
    public object? Value { get; set; }
}

public class SyntaxCheckResult
{
    public bool Valid { get; set; }
    public string? Message { get; set; }
    public int? Line { get; set; }
    public int? Position { get; set; }
    /// <summary>Datasets with no query, or whose query could not be executed; their columns are unknown.</summary>
    public List<string> DatasetErrors { get; set; } = new();
}
