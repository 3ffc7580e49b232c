/*
 * Runs the whole server through ServerFactory and checks its web surface: the OpenAPI document
 * lists API routes, the Scalar page renders, and static files resolve as a single-page app.
 */
using System.Net;

namespace Ixrevo.Tests;

public class WebTests
{
    [Fact]
    public async Task OpenApiDocumentAndScalarPage()
    {
        using var server = new ServerFactory();
        using var client = server.CreateClient();
        var document = await ServerFactory.Json(await client.GetAsync("/openapi/v1.json"));
        Assert.True(document.GetProperty("paths").TryGetProperty("/api/setup", out _));
        Assert.True(document.GetProperty("paths").TryGetProperty("/api/designer/ReadReport", out _));
        var scalar = await client.GetAsync("/scalar");
        Assert.Equal(HttpStatusCode.OK, scalar.StatusCode);
        Assert.Contains("Ixrevo Server API", await scalar.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task SpaFilesFallBackToIndexAndMonacoIsServedFromTheAppRoot()
    {
        // A fresh temp content root gives the server its own wwwroot with only an index page and
        // the Monaco loader, so each reply can be matched to one file.
        var root = Directory.CreateTempSubdirectory("ixrevo-web-").FullName;
        Directory.CreateDirectory(Path.Combine(root, "wwwroot", "assets", "monaco-editor", "vs"));
        File.WriteAllText(Path.Combine(root, "wwwroot", "index.html"), "<html>spa</html>");
        File.WriteAllText(Path.Combine(root, "wwwroot", "assets", "monaco-editor", "vs", "loader.js"), "// loader");
        using var server = new ServerFactory { ContentRoot = root };
        using var client = server.CreateClient();

        Assert.Equal("<html>spa</html>", await client.GetStringAsync("/"));
        // A client-side route with no file behind it falls back to index.html.
        Assert.Equal("<html>spa</html>", await client.GetStringAsync("/reports/INFORMES/list"));
        // The loader sits under wwwroot/assets but is fetched under /element/assets. A near-miss
        // folder name gets 404 instead of the index fallback.
        Assert.Equal("// loader", await client.GetStringAsync("/element/assets/monaco-editor/vs/loader.js"));
        Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync("/element/assets/monaco-editorx/vs/loader.js")).StatusCode);
        // Unknown paths under /api do not fall back to the index page.
        Assert.Equal(HttpStatusCode.NotFound, (await client.GetAsync("/api/health/nothing")).StatusCode);
        Directory.Delete(root, true);
    }
}
