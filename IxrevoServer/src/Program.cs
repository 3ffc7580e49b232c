/*
 * Builds and runs the report server's web host. It first registers the configuration, store,
 * access, identity and audit services, then the designer, cookie authentication, a file-backed
 * data-protection key ring, JSON controllers and an OpenAPI document. After the build it creates
 * the data layout, sets up fonts and direct providers, and initializes access before any request
 * is served. Each request then passes through a Monaco path rewrite, static files with hash-aware
 * caching, cookie authentication plus SessionAuthMiddleware, and the controllers, and unmatched
 * non-file paths outside api/ fall back to index.html.
 */
using System.Text.Json.Serialization;
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Authentication.Cookies;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.AspNetCore.Mvc;
using Ixrevo.Designer.Server;
using Ixrevo.Server;
using Ixrevo.Server.Audit;
using Ixrevo.Server.Configuration;
using Ixrevo.Server.Connections;
using Ixrevo.Server.Designer;
using Ixrevo.Server.Engine;
using Ixrevo.Server.Identity;
using Ixrevo.Server.Options;
using Ixrevo.Server.Security;
using Scalar.AspNetCore;

var builder = WebApplication.CreateBuilder(args);
builder.Services.Configure<ServerOptions>(builder.Configuration.GetSection("Server"));
builder.Services.AddSingleton<ServerPaths>();
builder.Services.AddSingleton<ServerConfigStore>();
builder.Services.AddSingleton<ConnectionsStore>();
builder.Services.AddSingleton<ReportAuthorization>();
builder.Services.AddSingleton<ApiKeysStore>();
builder.Services.AddSingleton<AccessStore>();
builder.Services.AddSingleton<AccessService>();
builder.Services.AddSingleton<LoginThrottle>();
builder.Services.AddSingleton<LocalIdentityProvider>();
// Both service types resolve to the one LocalIdentityProvider singleton, so callers of
// IIdentityProvider share its state instead of getting a second instance.
builder.Services.AddSingleton<IIdentityProvider>(sp => sp.GetRequiredService<LocalIdentityProvider>());
builder.Services.AddSingleton<AuditLog>();
builder.Services.AddServerDesigner();
builder.Services.AddServerDesignerAi();

// Durable key ring: persisted under the data directory so protected data survives a restart.
var dataPath = ServerPaths.Resolve(builder.Configuration["Server:DataPath"] ?? "data", builder.Environment.ContentRootPath);
// The key directory is computed from raw configuration because the container isn't built yet.
// SetApplicationName isolates these keys from other applications that might share the same
// directory.
builder.Services.AddDataProtection().PersistKeysToFileSystem(new DirectoryInfo(ServerPaths.KeysPathOf(dataPath))).SetApplicationName("Ixrevo.Server");

// A missing setting gives 7 days, and with sliding expiration a request past the half-way point of
// that window reissues the cookie.
var sessionDays = builder.Configuration.GetValue<int?>("Server:SessionDays") ?? 7;
builder.Services.AddAuthentication("Cookies")
    .AddCookie(options =>
    {
        options.Cookie.Name = "rpsrv_session";
        options.Cookie.HttpOnly = true;
        options.Cookie.SameSite = SameSiteMode.Strict;
        options.Cookie.SecurePolicy = CookieSecurePolicy.SameAsRequest; // Secure when the request is HTTPS
        options.ExpireTimeSpan = TimeSpan.FromDays(sessionDays);
        options.SlidingExpiration = true;
        // The SPA handles navigation itself: API calls expect 401/403 statuses, not HTML redirects to an MVC login page.
        options.Events.OnRedirectToLogin = ctx => { ctx.Response.StatusCode = StatusCodes.Status401Unauthorized; return Task.CompletedTask; };
        // Same as the login redirect: an authenticated user without rights gets a bare 403.
        options.Events.OnRedirectToAccessDenied = ctx => { ctx.Response.StatusCode = StatusCodes.Status403Forbidden; return Task.CompletedTask; };
    });

builder.Services.AddControllers().AddJsonOptions(options =>
{
    // Clients may send "connectionName" or "ConnectionName", and enum values travel as their names
    // rather than numbers.
    options.JsonSerializerOptions.PropertyNameCaseInsensitive = true;
    options.JsonSerializerOptions.Converters.Add(new JsonStringEnumConverter());
});
builder.Services.AddOpenApi(options =>
{
    options.AddDocumentTransformer((document, context, ct) =>
    {
        // Sort tags alphabetically (Scalar keeps document order).
        if (document.Tags is { Count: > 1 } tags)
        {
            // Ordinal order puts uppercase first, so "Zeta" sorts before "audit". The sorted copy
            // is written back into the same collection so the document keeps its tag list.
            var sorted = tags.OrderBy(t => t.Name, StringComparer.Ordinal).ToList();
            tags.Clear();
            foreach (var tag in sorted)
            {
                tags.Add(tag);
            }
        }
        return Task.CompletedTask;
    });
});

var app = builder.Build();

// Resolve the data directories against the content root and create the standard layout.
var paths = app.Services.GetRequiredService<ServerPaths>();
// The directories must exist before the font setup and access initialization below read from them.
paths.EnsureLayout();

EngineSetup.ConfigureFonts(paths.FontsPath, app.Logger);
DirectProviders.Register();
app.Logger.LogInformation("Data: {Data}. Providers: {Providers}", paths.DataPath, string.Join(", ", DirectProviders.Providers.Select(p => p.Name)));

// Runs once before app.Run, so access data is ready before the first request.
app.Services.GetRequiredService<AccessService>().Initialize();

// API description (OpenAPI document + interactive Scalar UI).
app.MapOpenApi("/openapi/{documentName}.json");
app.MapScalarApiReference(options => options.WithTitle("Ixrevo Server API"));

// Serve the SPA from wwwroot.
var webRoot = Path.Combine(app.Environment.ContentRootPath, "wwwroot");
// PhysicalFileProvider rejects a root that doesn't exist, so the folder is created even when no
// app has been deployed.
Directory.CreateDirectory(webRoot);
var staticFileProvider = new Microsoft.Extensions.FileProviders.PhysicalFileProvider(webRoot);
var staticFileOptions = new StaticFileOptions
{
    FileProvider = staticFileProvider,
    // Hashed build assets (chunk-*.js, *-<hash>.css, fonts) are cached forever; everything else
    // must revalidate so a reload after an update is never stale.
    OnPrepareResponse = ctx =>
    {
        var name = ctx.File.Name;
        // "chunk-AB12CD34.js" and "main-7F3K9QZ1.css" count as hashed, while "index.html" and a
        // lowercase "-ab12cd34.js" get no-cache.
        var hashed = name.StartsWith("chunk-", StringComparison.Ordinal)
            || System.Text.RegularExpressions.Regex.IsMatch(name, @"-[A-Z0-9]{8}\.(js|css|woff2?|ttf)$");
        ctx.Context.Response.Headers.CacheControl = hashed ? "public, max-age=31536000, immutable" : "no-cache";
    },
};

// Requests for Monaco under /element/assets/monaco-editor are rewritten to the app-root
// monaco folder so a single bundled copy serves both.
var elementMonaco = new PathString("/element/assets/monaco-editor");
var appMonaco = new PathString("/assets/monaco-editor");
// StartsWithSegments matches whole segments, so "/element/assets/monaco-editor/vs/loader.js"
// becomes "/assets/monaco-editor/vs/loader.js" and "/element/assets/monaco-editorx" is left alone.
// This must run before the static file middleware.
app.Use((context, next) =>
{
    if (context.Request.Path.StartsWithSegments(elementMonaco, out var rest))
        context.Request.Path = appMonaco.Add(rest);
    return next(context);
});

// Must come before UseStaticFiles so "/" is rewritten to index.html before a file is looked up.
app.UseDefaultFiles(new DefaultFilesOptions { FileProvider = staticFileProvider });
app.UseStaticFiles(staticFileOptions);

app.UseRouting();
// Authentication populates the user before SessionAuthMiddleware and the controllers see the
// request.
app.UseAuthentication();
app.UseMiddleware<SessionAuthMiddleware>();
app.MapControllers();

// Any unmatched GET goes to the SPA index (client-side routing).
app.MapFallbackToFile("{*path:nonfile:regex(^(?!api/).*$)}", "index.html", staticFileOptions);

app.Run();
