/*
 * Plain model describing an expression function for the editor's wizard. The text fields and the
 * optional integer keys are set independently of one another.
 */
namespace Ixrevo.Designer.Server;

/// <summary>
/// One of the expression functions, as the editor's wizard consumes it, with optional
/// keys for its category, model and hint.
/// </summary>
public class FunctionHelp
{
    public string? Name { get; set; }
    public string? Category { get; set; }
    public string? Model { get; set; }
    public string? Hint { get; set; }
    public int? CategoryKey { get; set; }
    public int? ModelKey { get; set; }
    public int? HintKey { get; set; }
}
