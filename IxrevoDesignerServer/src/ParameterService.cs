/*
 * Shapes report parameters for a client. ParameterDescription carries one parameter's declared
 * type, options, selections, current value and input constraints. ParameterOption pairs the shown
 * text with the submitted value. ParameterException reports which parameter failed and what kind
 * of problem it had.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using Ixrevo.Drawing;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>One option offered for a parameter.</summary>
public sealed record ParameterOption(string Text, string Value);

/// <summary>
/// What the client needs to show and capture one report parameter: the
/// declared type, options and selections, and the constraints the value must
/// meet before execution.
/// </summary>
public sealed class ParameterDescription
{
    public string Name { get; init; } = "";
    public int Type { get; init; }
    public string TypeName { get; init; } = "";
    public string Description { get; init; } = "";
    public string Hint { get; init; } = "";
    public string ErrorMessage { get; init; } = "";
    /// <summary>
    /// Options and Selected default to empty arrays rather than null, so a description built
    /// without them can still be iterated.
    /// </summary>
    public IReadOnlyList<ParameterOption> Options { get; init; } = Array.Empty<ParameterOption>();
    public IReadOnlyList<string> Selected { get; init; } = Array.Empty<string>();
    public object? Value { get; init; }
    public bool AllowNulls { get; init; }
    public bool ReadOnly { get; init; }
    public bool FreeText { get; init; }
    public bool Editable { get; init; }
    public bool HasSearch { get; init; }
}

/// <summary>
/// Carries the parameter's name and a ParameterProblem kind alongside the message, so callers can
/// report which parameter failed and why.
/// </summary>
public sealed class ParameterException : Exception
{
    public string Parameter { get; }
    public ParameterProblem Problem { get; }

    public ParameterException(string parameter, ParameterProblem problem, string message)
        : base(message)
    {
        Parameter = parameter;
        Problem = problem;
    }
}
