/*
 * Checks that a plain start with no setup creates the data layout and the connections file, and
 * registers the SQLite provider. It also checks that the installation code is written to the log,
 * and that the public health answer reports ok without revealing the data path or aliases.
 */
using System.Data.Common;
using System.Net.Http.Json;
using System.Text.Json;
using System.Text.RegularExpressions;

namespace Ixrevo.Tests;

public class ServerStartTests
{
    [Fact]
    public async Task StartCreatesTheLayoutRegistersProvidersLogsTheSetupCodeAndAnswersHealth()
    {
        using var server = new ServerFactory();
        using var client = server.CreateClient();

        var health = await client.GetFromJsonAsync<JsonElement>("/api/health");

        Assert.Equal("ok", health.GetProperty("status").GetString());
        // Anyone may ask: the data path and the aliases stay out of the answer.
        Assert.False(health.TryGetProperty("dataPath", out _));
        Assert.False(health.TryGetProperty("aliases", out _));
        Assert.True(Directory.Exists(Path.Combine(server.DataPath, "informes")));
        Assert.True(File.Exists(Path.Combine(server.DataPath, "dbxconnections.ini")));
        Assert.True(DbProviderFactories.TryGetFactory("SQLiteCore", out _));
        // The installation code is logged on a line of its own as two groups of four upper-case
        // letters or digits.
        Assert.Contains(server.Log, line => Regex.IsMatch(line, @"^\s+[A-Z0-9]{4}-[A-Z0-9]{4}$", RegexOptions.Multiline));
    }
}
