using System.Collections.Concurrent;
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Extensions.Logging;

namespace Ixrevo.Tests;

/// The report server as Program.cs builds it, on its own temporary data folder (or a given one,
/// as a restart sees it), with its log kept.
public sealed class ServerFactory(string? dataPath = null, params string[] settings) : WebApplicationFactory<Program>, ILoggerProvider, ILogger
{
    public const string Password = "Admin-Pass-2026";
    public string DataPath { get; } = dataPath ?? Path.Combine(Path.GetTempPath(), "ixrevo-test-" + Guid.NewGuid().ToString("N"));
    public ConcurrentQueue<string> Log { get; } = new();
    /// Another content root (its wwwroot is what the server serves).
    public string? ContentRoot { get; init; }

    protected override void ConfigureWebHost(IWebHostBuilder builder)
    {
        builder.UseSetting("Server:DataPath", DataPath);
        foreach (var setting in settings)
            builder.UseSetting(setting[..setting.IndexOf('=')], setting[(setting.IndexOf('=') + 1)..]);
        if (ContentRoot != null) builder.UseContentRoot(ContentRoot);
        builder.ConfigureLogging(logging => logging.AddProvider(this));
    }

    /// The installation code the log shows.
    public string SetupCode => Log.Select(l => Regex.Match(l, @"^\s+([A-Z0-9]{4}-[A-Z0-9]{4})$", RegexOptions.Multiline))
        .Last(m => m.Success).Groups[1].Value;

    /// Completes the setup in users mode; the client keeps the administrator's session.
    public async Task<HttpClient> AdminAsync()
    {
        var client = CreateClient();
        (await client.PostAsJsonAsync("/api/setup", new { code = SetupCode, mode = "users", adminUser = "boss", adminPassword = Password })).EnsureSuccessStatusCode();
        return client;
    }

    public async Task<HttpClient> LoginAsync(string user, string password = Password)
    {
        var client = CreateClient();
        (await client.PostAsJsonAsync("/api/session/login", new { userName = user, password })).EnsureSuccessStatusCode();
        return client;
    }

    public static async Task<JsonElement> Json(HttpResponseMessage response) => await response.Content.ReadFromJsonAsync<JsonElement>();

    protected override void Dispose(bool disposing)
    {
        base.Dispose(disposing);
        if (disposing && dataPath == null && Directory.Exists(DataPath)) Directory.Delete(DataPath, true);
    }

    ILogger ILoggerProvider.CreateLogger(string categoryName) => this;
    IDisposable? ILogger.BeginScope<TState>(TState state) => null;
    bool ILogger.IsEnabled(LogLevel logLevel) => true;
    void ILogger.Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
        => Log.Enqueue(formatter(state, exception));
}
