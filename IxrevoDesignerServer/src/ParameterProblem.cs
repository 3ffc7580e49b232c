/*
 * Lists the kinds of problem a report parameter check can report.
 */
namespace Ixrevo.Designer.Server;

/// <summary>
/// The kinds of problem a report parameter can have.
/// </summary>
public enum ParameterProblem
{
    Unknown,

    NotEditable,

    Required,

    WrongType,

    NotAnOption,

    Validation,
}
