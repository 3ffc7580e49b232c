using System.Collections.Concurrent;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Extensions.Logging;

namespace Ixrevo.Tests;

/// The report server as Program.cs builds it, on its own temporary data folder, with its log kept.
public sealed class ServerFactory : WebApplicationFactory<Program>, ILoggerProvider, ILogger
{
    public string DataPath { get; } = Path.Combine(Path.GetTempPath(), "ixrevo-test-" + Guid.NewGuid().ToString("N"));
    public ConcurrentQueue<string> Log { get; } = new();

    protected override void ConfigureWebHost(IWebHostBuilder builder)
    {
        builder.UseSetting("Server:DataPath", DataPath);
        builder.ConfigureLogging(logging => logging.AddProvider(this));
    }

    protected override void Dispose(bool disposing)
    {
        base.Dispose(disposing);
        if (disposing && Directory.Exists(DataPath)) Directory.Delete(DataPath, true);
    }

    ILogger ILoggerProvider.CreateLogger(string categoryName) => this;
    IDisposable? ILogger.BeginScope<TState>(TState state) => null;
    bool ILogger.IsEnabled(LogLevel logLevel) => true;
    void ILogger.Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception? exception, Func<TState, Exception?, string> formatter)
        => Log.Enqueue(formatter(state, exception));
}
