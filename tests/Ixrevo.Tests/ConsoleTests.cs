/*
 * Drives the administration console API end to end against the report server hosted in process by
 * ServerFactory. It covers aliases, the sample install, API keys, the audit log, diagnostics,
 * users, groups and permissions, and the repwebexe ini import. Each test starts a server on a new
 * temporary data folder and completes setup as the administrator "boss". Several tests then start
 * a second ServerFactory on the same DataPath to see what a restart loads. Responses are read
 * through the static Json helper, and the data folder's files are read or overwritten directly to
 * check how the server stores and loads them.
 */
using System.Net;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Text.Json;
using static Ixrevo.Tests.ServerFactory;

namespace Ixrevo.Tests;

public class ConsoleTests
{
    [Fact]
    public async Task AliasesAreListedSavedAndDeletedIgnoringCaseAfterARestart()
    {
        using var first = new ServerFactory();
        using var admin = await first.AdminAsync();
        // With an empty body the alias is placed in a folder under the data folder's "informes"
        // directory, named as the URL gives it (lowercase here).
        var saved = await Json(await admin.PutAsJsonAsync("/api/console/aliases/compras", new { }));
        Assert.Equal(Path.Combine(first.DataPath, "informes", "compras"), saved.GetProperty("path").GetString());

        // Passing the first server's DataPath makes this a restart: no new temporary folder is
        // made and nothing is deleted on dispose. The alias and the administrator must therefore
        // come back from disk.
        using var restarted = new ServerFactory(first.DataPath);
        using var again = await restarted.LoginAsync("boss");
        // The listing gives names in upper case with the default INFORMES first, so an alias given
        // as "compras" is stored as COMPRAS.
        Assert.Equal(["INFORMES", "COMPRAS"], (await Json(await again.GetAsync("/api/console/aliases"))).EnumerateArray().Select(a => a.GetProperty("alias").GetString()));
        // Deleting by the lowercase name still finds the upper-case alias, so lookup ignores case.
        Assert.Equal(HttpStatusCode.NoContent, (await again.DeleteAsync("/api/console/aliases/compras")).StatusCode);
        // The default INFORMES alias can't be deleted and answers BadRequest rather than
        // NoContent.
        Assert.Equal(HttpStatusCode.BadRequest, (await again.DeleteAsync("/api/console/aliases/informes")).StatusCode);

        // An unreadable server.json gives the default alias for this run and stays on disk as it was.
        File.WriteAllText(Path.Combine(first.DataPath, "server.json"), "{ \"aliases\": ");
        using var broken = new ServerFactory(first.DataPath);
        using var third = await broken.LoginAsync("boss");
        Assert.Equal(["INFORMES"], (await Json(await third.GetAsync("/api/console/aliases"))).EnumerateArray().Select(a => a.GetProperty("alias").GetString()));
        // The start that fell back to the default alias did not rewrite the broken file.
        Assert.Equal("{ \"aliases\": ", File.ReadAllText(Path.Combine(first.DataPath, "server.json")));
    }

    [Fact]
    public async Task InstallSamplesPutsBackAMissingReportAndPatchesAnOldSchemaTableAndSubschema()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        // Removing one shipped report leaves exactly one file for the install to put back.
        File.Delete(Path.Combine(server.DataPath, "informes", "Ejemplos", "fishes.rep"));
        var schemaFile = Path.Combine(server.DataPath, "dbxschemas", "SAMPLES.json");
        var old = JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(File.ReadAllText(schemaFile))!;
        // Renaming the GRAPHIC column to NOTES and changing the first schema's description makes
        // the schema file look like an older one.
        File.WriteAllText(schemaFile, File.ReadAllText(schemaFile).Replace("\"GRAPHIC\"", "\"NOTES\"")
            .Replace(old["schemas"][0].GetProperty("description").GetString()!, "The classic fishes sample, without the pictures."));

        var result = await Json(await admin.PostAsync("/api/console/samples", null));
        // The install reports one restored report, the deleted one, and connection false while the
        // SAMPLES connection is still configured.
        Assert.Equal(1, result.GetProperty("reports").GetInt32());
        Assert.False(result.GetProperty("connection").GetBoolean());
        Assert.True(File.Exists(Path.Combine(server.DataPath, "informes", "Ejemplos", "fishes.rep")));
        var schema = await Json(await admin.GetAsync("/api/designer/SqlSchema?alias=SAMPLES"));
        // GRAPHIC must be back both in the table's column list and in the FISHES column list of
        // the first subschema, so the existing file is patched rather than left as it was.
        Assert.Contains("GRAPHIC", schema.GetProperty("schemaTables")[0].GetProperty("columns").EnumerateArray().Select(c => c.GetProperty("name").GetString()));
        Assert.Contains("GRAPHIC", schema.GetProperty("schemas")[0].GetProperty("columns").GetProperty("FISHES").EnumerateArray().Select(c => c.GetString()));
    }

    [Fact]
    public async Task ApiKeysAreCreatedRotatedUpdatedAndDeletedAndOnlyOpenTheirPrefixes()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        using var anonymous = server.CreateClient();
        // The plain key is returned only in this answer, next to the stored record and its id.
        var created = await Json(await admin.PostAsJsonAsync("/api/console/keys", new { name = "script", aliases = new[] { "INFORMES" } }));
        var key = created.GetProperty("key").GetString()!;
        var id = created.GetProperty("record").GetProperty("id").GetString();
        Assert.StartsWith("rpsk_", key);
        // A valid key gets through to the reports route, which answers NotFound for this path,
        // whereas a rotated-out or disabled key gets Unauthorized below.
        Assert.Equal(HttpStatusCode.NotFound, (await anonymous.GetAsync("/api/reports/INFORMES?apikey=" + key)).StatusCode);
        var header = new HttpRequestMessage(HttpMethod.Get, "/api/session/me") { Headers = { { "X-IxrevoServer-ApiKey", key } } };
        // The same key sent as a header to the session endpoint is Forbidden, because the key only
        // opens the API prefixes it was made for.
        Assert.Equal(HttpStatusCode.Forbidden, (await anonymous.SendAsync(header)).StatusCode);
        Assert.Equal("script", (await Json(await admin.GetAsync("/api/console/keys")))[0].GetProperty("name").GetString());

        var rotated = (await Json(await admin.PostAsync($"/api/console/keys/{id}/rotate", null))).GetProperty("key").GetString();
        // Rotation makes the old key Unauthorized straight away.
        Assert.Equal(HttpStatusCode.Unauthorized, (await anonymous.GetAsync("/api/reports/INFORMES?apikey=" + key)).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await anonymous.GetAsync("/api/reports/INFORMES?apikey=" + rotated)).StatusCode);
        Assert.True((await Json(await admin.PutAsJsonAsync($"/api/console/keys/{id}", new { disabled = true }))).GetProperty("disabled").GetBoolean());
        // A disabled key is refused even though it is the current rotated one.
        Assert.Equal(HttpStatusCode.Unauthorized, (await anonymous.GetAsync("/api/reports/INFORMES?apikey=" + rotated)).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync($"/api/console/keys/{id}")).StatusCode);
        // A second delete of the same id finds nothing and gives NotFound.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.DeleteAsync($"/api/console/keys/{id}")).StatusCode);

        // A keys file that can't be read at start is not replaced by a new key.
        await admin.PostAsJsonAsync("/api/console/keys", new { name = "kept" });
        var keysFile = Path.Combine(server.DataPath, "apikeys.json");
        // Dropping the last character leaves JSON that can't be parsed.
        var unreadable = File.ReadAllText(keysFile)[..^1];
        File.WriteAllText(keysFile, unreadable);
        using var restarted = new ServerFactory(server.DataPath);
        using var again = await restarted.LoginAsync("boss");
        // With the keys file unreadable, creating a key fails with InternalServerError instead of
        // writing a new file, and the broken file stays byte for byte as it was.
        Assert.Equal(HttpStatusCode.InternalServerError, (await again.PostAsJsonAsync("/api/console/keys", new { name = "new" })).StatusCode);
        Assert.Equal(unreadable, File.ReadAllText(keysFile));
    }

    [Fact]
    public async Task AuditLogHoldsTheAiBridgeCallsByDayFilterCsvAndJsonl()
    {
        // Binding to port 0 and stopping at once yields a local port with nothing listening, so
        // every AI bridge call to ApiUrl fails and the audit entry carries an error.
        var closed = new TcpListener(System.Net.IPAddress.Loopback, 0);
        closed.Start();
        var port = ((System.Net.IPEndPoint)closed.LocalEndpoint).Port;
        closed.Stop();
        // Each setting is split at its first '=' by ServerFactory, so the URL's own characters
        // stay in the value.
        using var server = new ServerFactory(null, $"Server:ApiUrl=http://127.0.0.1:{port}");
        using var admin = await server.AdminAsync();
        // Reading the streamed body to its end lets the call finish before the audit log is
        // queried.
        await (await admin.PostAsJsonAsync("/api/ai/NlToSql/TranslateToSQLStream", new { question = "x" })).Content.ReadAsStringAsync();

        // Audit days are named by the UTC date in yyyyMMdd form, and this run made exactly one
        // day.
        var day = DateTime.UtcNow.ToString("yyyyMMdd");
        Assert.Equal([day], (await Json(await admin.GetAsync("/api/console/audit/days"))).EnumerateArray().Select(d => d.GetString()));
        // The filter "translatetosql" matches a call whose path is written TranslateToSQLStream,
        // so the match ignores case.
        var entry = (await Json(await admin.GetAsync("/api/console/audit?filter=translatetosql"))).GetProperty("entries").EnumerateArray().Single();
        Assert.Equal("boss", entry.GetProperty("user").GetString());
        Assert.NotEqual("", entry.GetProperty("error").GetString());
        Assert.Empty((await Json(await admin.GetAsync("/api/console/audit?filter=nothing-like-it"))).GetProperty("entries").EnumerateArray());
        // The CSV export uses CRLF line ends, a leading byte order mark and ';' between fields.
        var csv = (await admin.GetStringAsync("/api/console/audit/csv")).Split("\r\n");
        Assert.StartsWith("\uFEFFTimeUtc;User", csv[0]);
        // The first data row shows the user followed by "session", the way the call was
        // authenticated.
        Assert.Contains("boss;session", csv[1]);
        Assert.Contains("NlToSql/TranslateToSQLStream", await admin.GetStringAsync("/api/console/audit/jsonl?day=" + day));
        // A day value of "../server", encoded, that would leave the audit folder is answered
        // NotFound.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/console/audit/jsonl?day=..%2Fserver")).StatusCode);
    }

    [Fact]
    public async Task DiagnosticsReportProvidersIdentityAndCounts()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        var diagnostics = await Json(await admin.GetAsync("/api/console/diagnostics"));
        Assert.All(diagnostics.GetProperty("providers").EnumerateArray(), p => Assert.True(p.GetProperty("registered").GetBoolean()));
        // Only the administrator made by setup exists, so the identity count is 1.
        Assert.Equal(1, diagnostics.GetProperty("identity").GetProperty("users").GetInt32());
        // The single connection is SAMPLES, which the first start installs.
        Assert.Equal(1, diagnostics.GetProperty("connections").GetInt32());
        Assert.Equal(server.DataPath, diagnostics.GetProperty("paths").GetProperty("data").GetString());
    }

    [Fact]
    public async Task UsersGroupsAndPermissionsDecideWhoRunsAndDesigns()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsJsonAsync("/api/console/groups/ventas", new { description = "sales" })).StatusCode);
        // A user naming an unknown group is refused as a whole, so the same name can be created on
        // the next line.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsJsonAsync("/api/console/users", new { name = "ana", password = Password, groups = new[] { "NONE" } })).StatusCode);
        Assert.Equal(HttpStatusCode.OK, (await admin.PostAsJsonAsync("/api/console/users", new { name = "ana", password = Password, groups = new[] { "VENTAS" } })).StatusCode);
        Assert.Equal(HttpStatusCode.NotFound, (await admin.PutAsJsonAsync("/api/console/permissions/NOPE", new { run = new[] { "VENTAS" } })).StatusCode);
        // An empty design list means no group may design INFORMES, while VENTAS may run it.
        var permission = await Json(await admin.PutAsJsonAsync("/api/console/permissions/INFORMES", new { run = new[] { "VENTAS" }, design = Array.Empty<string>() }));
        Assert.Equal(["VENTAS"], permission.GetProperty("run").EnumerateArray().Select(g => g.GetString()));
        // The new user is counted as the one member of the second group in the listing.
        Assert.Equal(1, (await Json(await admin.GetAsync("/api/console/groups")))[1].GetProperty("members").GetInt32());

        using var ana = await server.LoginAsync("ana");
        // The user can run INFORMES through VENTAS but not design it.
        Assert.False((await Json(await ana.GetAsync("/api/session/me"))).GetProperty("aliases")[0].GetProperty("design").GetBoolean());
        Assert.Equal(HttpStatusCode.Forbidden, (await ana.GetAsync("/api/console/users")).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync("/api/console/groups/VENTAS")).StatusCode);
        // Deleting the group takes away the user's only right, so the same session now sees no
        // alias at all.
        Assert.Empty((await Json(await ana.GetAsync("/api/session/me"))).GetProperty("aliases").EnumerateArray());

        Assert.Equal(HttpStatusCode.OK, (await admin.PutAsJsonAsync("/api/console/users/ana", new { disabled = true })).StatusCode);
        // Disabling a user ends a session that was already open.
        Assert.Equal(HttpStatusCode.Unauthorized, (await ana.GetAsync("/api/session/me")).StatusCode);
        // The administrator account can't be deleted.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.DeleteAsync("/api/console/users/boss")).StatusCode);
        Assert.Equal(HttpStatusCode.NoContent, (await admin.DeleteAsync("/api/console/users/ana")).StatusCode);
        Assert.Single((await Json(await admin.GetAsync("/api/console/users"))).GetProperty("users").EnumerateArray());
    }

    [Fact]
    public async Task RepwebexeImportBringsGroupsUsersAndRunRightsAndKeepsDesignRights()
    {
        using var server = new ServerFactory();
        using var admin = await server.AdminAsync();
        // COMPRAS must exist on the server for the ini's COMPRAS alias to map onto it.
        await admin.PutAsJsonAsync("/api/console/aliases/COMPRAS", new { });
        // The ini has groups, users (one of them ADMIN and one without a password), one user's
        // group membership, three aliases, and a run right for COMPRAS only.
        const string ini = "[GROUPS]\nCOMPRAS=Buyers\nTODOS=\n[USERS]\nADMIN=x\nLUIS=Luis-Old-Pass9\nMARIA=\n[USERGROUPSLUIS]\nCOMPRAS=\n"
            + "[ALIASES]\nINFORMES=/a\nCOMPRAS=/b\nOTRO=/c\n[GROUPALLOWCOMPRAS]\nCOMPRAS=\n";
        var result = await Json(await admin.PostAsJsonAsync("/api/console/import/repwebexe", new { ini }));
        Assert.Equal(["LUIS", "MARIA"], result.GetProperty("users").EnumerateArray().Select(u => u.GetString()));
        // Notes come in the order of the ini: ADMIN is skipped, MARIA is imported without a
        // password, and OTRO has no matching server alias.
        Assert.Equal(["AdminSkipped:ADMIN", "UserNoPassword:MARIA", "AliasMissing:OTRO"],
            result.GetProperty("notes").EnumerateArray().Select(n => n.GetProperty("code").GetString() + ":" + n.GetProperty("name").GetString()));
        var permissions = (await Json(await admin.GetAsync("/api/console/permissions"))).EnumerateArray()
            .ToDictionary(p => p.GetProperty("alias").GetString()!, p => string.Join(",", p.GetProperty("run").EnumerateArray()) + "/" + string.Join(",", p.GetProperty("design").EnumerateArray()));
        Assert.Equal(new Dictionary<string, string> { ["COMPRAS"] = "COMPRAS/TODOS", ["INFORMES"] = "TODOS/TODOS" }, permissions);
        // The ini's password is hashed like any other: the user logs in with it, and no plain text is stored.
        await server.LoginAsync("LUIS", "Luis-Old-Pass9");
        Assert.DoesNotContain("Luis-Old-Pass9", File.ReadAllText(Path.Combine(server.DataPath, "access.json")));
        // An ini of only whitespace is refused with BadRequest.
        Assert.Equal(HttpStatusCode.BadRequest, (await admin.PostAsJsonAsync("/api/console/import/repwebexe", new { ini = " " })).StatusCode);
    }
}
