/*
 * Each test signs in to a report server from the shared Stand fixture and asserts on the JSON or
 * server-sent-event text it returns. The class fixture builds one Stand for all these tests, so
 * its users, groups, permissions and connection entries are set up once. Tests that need another
 * cloud address ask the fixture for a new server instead of changing the first one. Read turns a
 * response body into a root JsonElement for property checks.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text.Json;

namespace IxrevoAi.Tests;

/// <summary>The AI bridge, the login relay, the agent schemas and the cloud probe through the
/// report server, against the cloud stand-in.</summary>
public sealed class CloudJobsTests(Stand stand) : IClassFixture<Stand>
{
    private static HttpContent Json(object body) => JsonContent.Create(body);

    /// <summary>
    /// Reads the body as text first, so a non-JSON reply fails here with a JsonException and not at
    /// a later property lookup.
    /// </summary>
    private static async Task<JsonElement> Read(HttpResponseMessage response) =>
        JsonDocument.Parse(await response.Content.ReadAsStringAsync()).RootElement;

    [Fact]
    public async Task BridgeStreamsADesignersCallWithItsTokenAndAuditsIt()
    {
        // ADMIN relays an email login through /api/ai-login. The token that comes back is what the
        // bridge expects in X-Ixrevo-AI-Token on later AI calls.
        var admin = await Stand.Login(stand.Up);
        var login = await Read(await admin.PostAsync("/api/ai-login/api/login/email", Json(new { email = "ana@shop.example" })));
        var token = login.GetProperty("token").GetString()!;

        var call = new HttpRequestMessage(HttpMethod.Post, "/api/ai/NlToSql/TranslateToSQLStream") { Content = Json(new { question = "orders per customer" }) };
        call.Headers.Add("X-Ixrevo-AI-Token", token);
        var stream = await (await admin.SendAsync(call)).Content.ReadAsStringAsync();
        // The streamed reply is a series of data lines, each carrying a text chunk, and it ends
        // with the [DONE] marker.
        Assert.Contains("data: {\"text\":\"customer \"}", stream);
        Assert.EndsWith("data: [DONE]\n\n", stream);

        var status = new HttpRequestMessage(HttpMethod.Post, "/api/ai/api/userprofile/status") { Content = Json(new { }) };
        status.Headers.Add("X-Ixrevo-AI-Token", token);
        Assert.Equal("ana@shop.example", (await Read(await admin.SendAsync(status))).GetProperty("email").GetString());

        // Bridge calls land in the console audit with format ai. The entry records the route after
        // /api/ai/ as its report, ai:account as its parameters, and status 200.
        var audit = (await Read(await admin.GetAsync("/api/console/audit"))).GetProperty("entries").EnumerateArray()
            .Where(e => e.GetProperty("format").GetString() == "ai").ToList();
        var entry = Assert.Single(audit, e => e.GetProperty("report").GetString() == "NlToSql/TranslateToSQLStream");
        Assert.Equal("ai:account", entry.GetProperty("parameters").GetString());
        Assert.Equal(200, entry.GetProperty("status").GetInt32());
    }

    [Fact]
    public async Task BridgeRefusesUnlistedRoutesWrongMethodsAndNonDesigners()
    {
        var admin = await Stand.Login(stand.Up);
        // An unlisted route gets 404 with code NotBridged. A listed route called with GET instead
        // of POST also gets 404.
        var unlisted = await admin.PostAsync("/api/ai/NlToSql/DropEverything", Json(new { }));
        Assert.Equal(HttpStatusCode.NotFound, unlisted.StatusCode);
        Assert.Equal("NotBridged", (await Read(unlisted)).GetProperty("code").GetString());
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/ai/NlToSql/ExplainSQLStream")).StatusCode);

        // The LECTORES user only runs STOCK and designs nothing, so both the bridge and the login
        // relay answer 403.
        var reader = await Stand.Login(stand.Up, "rita");
        Assert.Equal(HttpStatusCode.Forbidden, (await reader.PostAsync("/api/ai/NlToSql/ExplainSQLStream", Json(new { sql = "SELECT 1" }))).StatusCode);
        Assert.Equal(HttpStatusCode.Forbidden, (await reader.PostAsync("/api/ai-login/api/login/email", Json(new { email = "rita@shop.example" }))).StatusCode);
    }

    [Fact]
    public async Task CloudDownGivesTheErrorFrameAndCloudUnreachable()
    {
        // NoCloud gives an address with no listener, so this server's cloud calls fail to connect.
        var down = stand.Server(Stand.NoCloud());
        var admin = await Stand.Login(down);
        // Even when the call fails, the stream carries an error frame with errorCode and still
        // ends with [DONE].
        var stream = await (await admin.PostAsync("/api/ai/NlToSql/TranslateToSQLStream", Json(new { question = "x" }))).Content.ReadAsStringAsync();
        Assert.Contains("\"errorCode\"", stream);
        Assert.EndsWith("data: [DONE]\n\n", stream);

        // The login relay reports the same failure as 502 with code CloudUnreachable.
        var relay = await admin.PostAsync("/api/ai-login/api/login/email", Json(new { email = "ana@shop.example" }));
        Assert.Equal(HttpStatusCode.BadGateway, relay.StatusCode);
        Assert.Equal("CloudUnreachable", (await Read(relay)).GetProperty("code").GetString());

        // Diagnostics show the failed probe as cloudOk false with a non-empty cloudError.
        var ai = (await Read(await admin.GetAsync("/api/console/diagnostics"))).GetProperty("ai");
        Assert.False(ai.GetProperty("cloudOk").GetBoolean());
        Assert.False(string.IsNullOrEmpty(ai.GetProperty("cloudError").GetString()));
    }

    [Fact]
    public async Task LoginRelayPassesStatusLocationAndBodyBack()
    {
        var admin = await Stand.Login(stand.Up);
        // The relay passes the cloud's 400 status and its InvalidEmail code back to the caller.
        var bad = await admin.PostAsync("/api/ai-login/api/LoginResend/send", Json(new { email = "nobody" }));
        Assert.Equal(HttpStatusCode.BadRequest, bad.StatusCode);
        Assert.Equal("InvalidEmail", (await Read(bad)).GetProperty("code").GetString());

        // Stand.Login's client does not follow redirects, so the 302 can be checked. Its Location
        // points at the cloud's Google sign-in with returnUrl still encoded.
        var google = await admin.GetAsync("/api/ai-login/api/login/google/web?returnUrl=%2Fdesigner");
        Assert.Equal(HttpStatusCode.Found, google.StatusCode);
        Assert.Equal(stand.Cloud + "/signin/google?returnUrl=%2Fdesigner", google.Headers.Location!.ToString());

        // The github web login path answers 404, unlike the google one above.
        Assert.Equal(HttpStatusCode.NotFound, (await admin.GetAsync("/api/ai-login/api/login/github/web")).StatusCode);
    }

    [Fact]
    public async Task AgentSchemasListOnlyTheAliasesTheCallerMayRun()
    {
        // Collects the alias names and sorts them, so the comparison does not depend on the order
        // the server lists them in.
        static async Task<string[]> Aliases(HttpClient client) => (await Read(await client.GetAsync("/api/designer/agent-schemas")))
            .EnumerateArray().Select(s => s.GetProperty("alias").GetString()!).Order().ToArray();

        // OTHERKEY's key lists database 8 only, so its database 7 is not among them.
        Assert.Equal(["SHOP", "STOCK"], await Aliases(await Stand.Login(stand.Up)));
        // The VENTAS user designs SHOP only, so SHOP is the single alias listed for it.
        var ana = await Stand.Login(stand.Up, "ana");
        Assert.Equal(["SHOP"], await Aliases(ana));
        // Index 0 is SHOP, the only entry; its tables are the ones the agent database exposes.
        var shop = (await Read(await ana.GetAsync("/api/designer/agent-schemas")))[0];
        Assert.Equal(["CUSTOMERS", "ORDERS"], shop.GetProperty("schemaTables").EnumerateArray().Select(t => t.GetProperty("name").GetString()));
    }

    [Fact]
    public async Task SqlSchemaOfAnAgentAliasComesFromTheHubThenTheAgentCatalog()
    {
        var admin = await Stand.Login(stand.Up);
        // Without a kept schema file, the SHOP schema comes from the hub and reports the hub
        // database's SQLite dialect.
        var hub = await Read(await admin.GetAsync("/api/designer/SqlSchema?alias=SHOP"));
        Assert.Equal("hub", hub.GetProperty("source").GetString());
        Assert.Equal("SQLite", hub.GetProperty("dialect").GetString());

        // OTHERKEY pairs database 7 with database 8's key, so the reply carries an error naming
        // database 7.
        var wrongKey = await Read(await admin.GetAsync("/api/designer/SqlSchema?alias=OTHERKEY"));
        Assert.Contains("does not list Hub database 7", wrongKey.GetProperty("error").GetString());

        // With a kept schema file the refresh reads the agent's catalog table by table.
        var connections = Path.Combine(stand.DataOf(stand.Up), "dbxconnections.ini");
        // FolderFor and PathFor place the file where the server looks for schema files next to its
        // dbxconnections.ini. A file with only Alias set is enough for refresh to fill it.
        var folder = Ixrevo.Reporting.LocalSchemaStore.FolderFor(connections);
        Directory.CreateDirectory(folder);
        Ixrevo.Reporting.LocalSchemaStore.Save(new Ixrevo.Reporting.LocalSchemaFile { Alias = "SHOP" }, Ixrevo.Reporting.LocalSchemaStore.PathFor(folder, "SHOP"));
        // The refreshed reply has kind agent, types ORDERED as Date, and gives ORDERS a foreign
        // key to CUSTOMERS.
        var file = await Read(await admin.GetAsync("/api/designer/SqlSchema?alias=SHOP&refresh=true"));
        Assert.Equal("agent", file.GetProperty("kind").GetString());
        var orders = file.GetProperty("schemaTables").EnumerateArray().Single(t => t.GetProperty("name").GetString() == "ORDERS");
        Assert.Equal("Date", orders.GetProperty("columns").EnumerateArray().Single(c => c.GetProperty("name").GetString() == "ORDERED").GetProperty("dataType").GetString());
        Assert.Equal("CUSTOMERS", orders.GetProperty("foreignKeys")[0].GetProperty("targetTable").GetString());
    }

    [Fact]
    public async Task DiagnosticsProbeTheCloud()
    {
        // The default server points at the plain HTTP cloud, so the probe succeeds and apiUrl
        // echoes that address.
        var ai = (await Read(await (await Stand.Login(stand.Up)).GetAsync("/api/console/diagnostics"))).GetProperty("ai");
        Assert.True(ai.GetProperty("cloudOk").GetBoolean());
        Assert.Equal(stand.Cloud, ai.GetProperty("apiUrl").GetString());
    }

    [Fact]
    public async Task AcceptAnyCertificateLetsEveryCloudClientThroughASelfSignedCloud()
    {
        // With acceptAnyCertificate set, the self-signed TLS cloud is accepted by the diagnostics
        // probe, the login relay and the bridge alike.
        var trusting = await Stand.Login(stand.Server(stand.TlsCloud, acceptAnyCertificate: true));
        Assert.True((await Read(await trusting.GetAsync("/api/console/diagnostics"))).GetProperty("ai").GetProperty("cloudOk").GetBoolean());
        Assert.Equal(HttpStatusCode.OK, (await trusting.PostAsync("/api/ai-login/api/login/email", Json(new { email = "ana@shop.example" }))).StatusCode);
        var stream = await (await trusting.PostAsync("/api/ai/NlToSql/ExplainSQLStream", Json(new { sql = "SELECT 1" }))).Content.ReadAsStringAsync();
        Assert.Contains("data: {\"text\":\"SELECT \"}", stream);

        // Without the flag, the same TLS cloud's certificate does not validate, so the probe
        // reports cloudOk false.
        var checking = await Stand.Login(stand.Server(stand.TlsCloud));
        Assert.False((await Read(await checking.GetAsync("/api/console/diagnostics"))).GetProperty("ai").GetProperty("cloudOk").GetBoolean());
    }
}
