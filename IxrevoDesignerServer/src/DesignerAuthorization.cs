/*
 * Turns the yes-or-no answers of IDesignerAuthorization into exceptions. Each extension method
 * asks one question and returns quietly when the answer is yes. When it is no, it throws
 * ForbiddenException with a message naming the alias.
 */
namespace Ixrevo.Designer.Server;

/// <summary>
/// Thrown when the request's user may not operate on the reports of an alias.
/// </summary>
public sealed class ForbiddenException(string message) : Exception(message);

/// <summary>
/// Checks over <see cref="IDesignerAuthorization"/> that throw
/// <see cref="ForbiddenException"/> when the user is not allowed.
/// </summary>
public static class DesignerAuthorizationChecks
{
    /// <summary>
    /// Callers use this before running any report of the alias.
    /// </summary>
    public static void RequireRun(this IDesignerAuthorization authorization, string alias)
    {
        if (!authorization.CanRun(alias))
            throw new ForbiddenException($"You cannot run the reports of alias {alias}.");
    }

    public static void RequireDesign(this IDesignerAuthorization authorization, string alias)
    {
        if (!authorization.CanDesign(alias))
            throw new ForbiddenException($"You cannot change the reports of alias {alias}.");
    }

    /// <summary>
    /// Not tied to any alias: it asks IsDesigner alone.
    /// </summary>
    public static void RequireDesigner(this IDesignerAuthorization authorization)
    {
        if (!authorization.IsDesigner())
            throw new ForbiddenException("Only the users who design reports can do this.");
    }
}
