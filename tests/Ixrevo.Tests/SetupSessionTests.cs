/*
 * Covers first-start setup and sessions. It covers an administrator configured by settings, the
 * setup wizard's refusals, and logging in with per-alias rights. It also covers password change,
 * logout, the login lockout and the trusted-network guest.
 */
using System.Net;
using System.Net.Http.Json;
using static Ixrevo.Tests.ServerFactory;

namespace Ixrevo.Tests;

public class SetupSessionTests
{
    [Fact]
    public async Task FirstStartInstallsTheSamplesAndTheConfiguredAdminNeedsNoSetupCode()
    {
        // A blank AdminUser setting still creates an administrator, who logs in as ADMIN with the
        // configured password.
        using var server = new ServerFactory(null, "Server:Auth=users", "Server:AdminUser= ", "Server:AdminPassword=" + Password);
        using var admin = await server.LoginAsync("ADMIN");

        Assert.False((await Json(await admin.GetAsync("/api/setup"))).GetProperty("required").GetBoolean());
        Assert.Contains(server.Log, l => l == "Administrator ADMIN created from the container settings");
        // Because the settings created the administrator, no installation code is logged and setup
        // is not required.
        Assert.DoesNotContain(server.Log, l => l.Contains("installation code"));
        foreach (var file in new[] { "informes/Ejemplos/fishes.rep", "informes/Ejemplos/fishes_by_category.rep", "informes/Ejemplos/samples.ini", "ejemplos/samples.db", "dbxschemas/SAMPLES.json" })
            Assert.True(File.Exists(Path.Combine(server.DataPath, file)), file);
        Assert.Contains("[SAMPLES]", File.ReadAllText(Path.Combine(server.DataPath, "dbxconnections.ini")));
    }

    [Fact]
    public async Task SetupWizardRefusesWrongCodeBadInputAndASecondSetup()
    {
        using var server = new ServerFactory();
        using var client = server.CreateClient();
        Assert.True((await Json(await client.GetAsync("/api/setup"))).GetProperty("required").GetBoolean());
        // Until setup is done, session calls answer ServiceUnavailable.
        Assert.Equal(HttpStatusCode.ServiceUnavailable, (await client.GetAsync("/api/session/me")).StatusCode);

        // A wrong installation code is Forbidden before the request body is checked.
        Assert.Equal(HttpStatusCode.Forbidden, (await client.PostAsJsonAsync("/api/setup", new { code = "AAAA-2222", mode = "users" })).StatusCode);
        // With the right code, mode "open" is refused, and so is a password that is too short.
        Assert.Equal(HttpStatusCode.BadRequest, (await client.PostAsJsonAsync("/api/setup", new { code = server.SetupCode, mode = "open" })).StatusCode);
        Assert.Equal(HttpStatusCode.BadRequest, (await client.PostAsJsonAsync("/api/setup", new { code = server.SetupCode, mode = "users", adminPassword = "short" })).StatusCode);
        // The code is accepted in lower case.
        var done = await client.PostAsJsonAsync("/api/setup", new { code = server.SetupCode.ToLowerInvariant(), mode = "users", adminUser = "boss", adminPassword = Password });
        Assert.Equal("boss", (await Json(done)).GetProperty("admin").GetString());
        Assert.Equal("boss", (await Json(await client.GetAsync("/api/session/me"))).GetProperty("name").GetString());
        // Once setup is done, a further setup is a Conflict.
        Assert.Equal(HttpStatusCode.Conflict, (await client.PostAsJsonAsync("/api/setup", new { code = server.SetupCode, mode = "users" })).StatusCode);
    }

    [Fact]
    public async Task SessionLogsInShowsRightsPerAliasChangesThePasswordAndLogsOut()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        await admin.PutAsJsonAsync("/api/console/aliases/COMPRAS", new { });
        await admin.PutAsJsonAsync("/api/console/groups/VENTAS", new { });
        await admin.PostAsJsonAsync("/api/console/users", new { name = "ana", password = Password, groups = new[] { "VENTAS" } });
        await admin.PutAsJsonAsync("/api/console/permissions/COMPRAS", new { run = new[] { "VENTAS" }, design = Array.Empty<string>() });
        Assert.Equal("users", (await Json(await admin.GetAsync("/api/session/config"))).GetProperty("mode").GetString());

        var ana = server.CreateClient();
        var login = await ana.PostAsJsonAsync("/api/session/login", new { userName = "ana", password = Password });
        // Login sets the rpsrv_session cookie that the client sends on later calls.
        Assert.StartsWith("rpsrv_session=", login.Headers.GetValues("Set-Cookie").Single());
        var aliases = (await Json(await ana.GetAsync("/api/session/me"))).GetProperty("aliases").EnumerateArray()
            .ToDictionary(a => a.GetProperty("alias").GetString()!, a => a.GetProperty("design").GetBoolean());
        // The user runs COMPRAS through VENTAS without design, and gets design on INFORMES from
        // its default rights.
        Assert.Equal(new Dictionary<string, bool> { ["COMPRAS"] = false, ["INFORMES"] = true }, aliases);

        Assert.Equal(HttpStatusCode.BadRequest, (await ana.PostAsJsonAsync("/api/session/password", new { current = "wrong-one", newPassword = "Other-Pass-1" })).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await ana.PostAsJsonAsync("/api/session/password", new { current = Password, newPassword = "Other-Pass-1" })).StatusCode);
        // Changing the password keeps the current session valid.
        Assert.Equal(HttpStatusCode.OK, (await ana.GetAsync("/api/session/me")).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await ana.PostAsync("/api/session/logout", null)).StatusCode);
        Assert.Equal(HttpStatusCode.Unauthorized, (await ana.GetAsync("/api/session/me")).StatusCode);

        var statuses = new List<HttpStatusCode>();
        for (var i = 0; i < 6; i++)
            statuses.Add((await ana.PostAsJsonAsync("/api/session/login", new { userName = "ana", password = Password })).StatusCode);
        // After the change, the old password fails five times with Unauthorized, and the sixth try
        // is TooManyRequests.
        Assert.Equal([.. Enumerable.Repeat(HttpStatusCode.Unauthorized, 5), HttpStatusCode.TooManyRequests], statuses);
        // During the lockout even the correct new password gets TooManyRequests.
        Assert.Equal(HttpStatusCode.TooManyRequests, (await ana.PostAsJsonAsync("/api/session/login", new { userName = "ana", password = "Other-Pass-1" })).StatusCode);
    }

    [Fact]
    public async Task TrustedNetworkGivesEveryCallerTheGuest()
    {
        using var server = new ServerFactory(null, "Server:TrustedNetwork=true");
        var me = await Json(await server.CreateClient().GetAsync("/api/session/me"));
        Assert.True(me.GetProperty("anonymous").GetBoolean());
        // On a trusted network every caller is an anonymous guest with admin rights, and a login
        // request is refused with BadRequest.
        Assert.True(me.GetProperty("admin").GetBoolean());
        Assert.Equal(HttpStatusCode.BadRequest, (await server.CreateClient().PostAsJsonAsync("/api/session/login", new { userName = "x", password = "y" })).StatusCode);
    }
}
