/*
 * Lets a host move the designer's API routes. The options carry a base path, and the attribute
 * marks the designer controllers. When MVC builds its application model, the convention rewrites
 * the attribute routes of marked controllers from the "api" prefix to the configured base.
 * Unmarked controllers, and routes that do not start with "api/", are never touched.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.ApplicationModels;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Configuration for the designer, passed to <see cref="DesignerServiceCollectionExtensions.AddIxrevoDesigner"/>.
/// </summary>
public sealed class DesignerOptions
{
    /// <summary>
    /// Prefix prepended to all designer endpoints. The designer sends its
    /// requests to "/api/Designer/..." by default:
    /// - null, empty or "api": the default routes are kept.
    /// - Any other value: the designer controllers move to that base.
    /// </summary>
    public string ApiBase { get; set; } = "api";
}

/// <summary>
/// Marks the controller(s) of the report designer. Classes without this attribute
/// are left untouched.
/// </summary>
[AttributeUsage(AttributeTargets.Class, Inherited = false)]
public sealed class DesignerApiAttribute : Attribute
{
}

/// <summary>
/// applies only to controllers marked <see cref="DesignerApiAttribute"/>; the other application
/// controllers are left with their original route.
/// </summary>
internal sealed class DesignerRouteConvention : IApplicationModelConvention
{
    private const string DefaultBase = "api";
    private readonly string _base;

    public DesignerRouteConvention(string apiBase)
    {
        // Spaces and outer slashes are removed, so " /reports/v2/ " becomes "reports/v2" and null
        // becomes empty.
        _base = (apiBase ?? "").Trim().Trim('/');
    }

    public void Apply(ApplicationModel application)
    {
        // nothing to change when the base is empty or unchanged
        if (_base.Length == 0 || _base == DefaultBase)
            return;
        // Only controllers carrying DesignerApiAttribute are rewritten, and the attribute is not
        // inherited by subclasses.
        foreach (ControllerModel controller in application.Controllers)
        {
            if (!controller.Attributes.OfType<DesignerApiAttribute>().Any())
                continue;
            foreach (SelectorModel selector in controller.Selectors)
            {
                // prefix the explicit route (api/Designer/x); the controller name token
                // inside it is resolved as always
                AttributeRouteModel? route = selector.AttributeRouteModel;
                string? template = route?.Template;
                // With base "reports/v2", "api/Designer/Open" becomes "reports/v2/Designer/Open":
                // the three characters of the default base are cut and the leading slash is kept.
                // The match ignores case, so "API/..." is rewritten too. Selectors with no
                // attribute route are skipped.
                if (template != null && template.StartsWith("api/", StringComparison.OrdinalIgnoreCase))
                    route!.Template = _base + template.Substring(DefaultBase.Length);
            }
        }
    }
}
