/*
 * Sets up, once per test class, two cloud hosts on loopback ports picked by the OS: one over plain
 * HTTP and one over TLS with a freshly made certificate. Both serve the same SQLite agent database
 * as hub databases 7 and 8. It then starts the first report server against the plain cloud and
 * signs in as ADMIN. That session creates aliases, groups, permissions and two users, and three
 * agent connection entries are appended to that server's dbxconnections.ini. Server builds further
 * report servers, each with its own data folder recorded for DataOf. Everything started is kept in
 * _owned, so DisposeAsync can stop it before deleting Root.
 */
using System.Net;
using System.Net.Http.Json;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using IxrevoCloud;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Data.Sqlite;

namespace IxrevoAi.Tests;

/// <summary>The cloud stand-in on 127.0.0.1 (plain and TLS with a self-signed certificate), with
/// an agent database, and the report server as Program.cs builds it, pointed at it.</summary>
public sealed class Stand : IAsyncLifetime
{
    public const string Password = "Admin-Pass-2026!";
    /// <summary>
    /// A fresh temp folder that holds the agent database, the certificate and every server's data
    /// folder; DisposeAsync deletes it.
    /// </summary>
    public readonly string Root = Directory.CreateTempSubdirectory("ixrevo-ai-").FullName;
    /// <summary>
    /// Cloud apps and report server factories in the order they were made, disposed together at
    /// teardown.
    /// </summary>
    private readonly List<IAsyncDisposable> _owned = [];
    public string Cloud = "", TlsCloud = "";
    public WebApplicationFactory<Program> Up = null!;

    public async Task InitializeAsync()
    {
        var db = Path.Combine(Root, "agent.db");
        // Pooling=False lets dispose really close the file, so no pooled connection keeps holding
        // it while the cloud hosts use it or Root is deleted.
        using (var connection = new SqliteConnection("Data Source=" + db + ";Pooling=False"))
        {
            connection.Open();
            using var command = connection.CreateCommand();
            // agent.sql is read from the test output folder and runs as one command that creates
            // and fills the agent tables.
            command.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "agent.sql"));
            command.ExecuteNonQuery();
        }
        // Both hub entries share the one database file and differ only in id, name and API key.
        string[] hub = ["--Cloud:Databases:0:Id=7", "--Cloud:Databases:0:Name=Shop", "--Cloud:Databases:0:File=" + db, "--Cloud:Databases:0:ApiKey=k7",
            "--Cloud:Databases:1:Id=8", "--Cloud:Databases:1:Name=Stock", "--Cloud:Databases:1:File=" + db, "--Cloud:Databases:1:ApiKey=k8"];
        Cloud = await StartCloud(["--urls", "http://127.0.0.1:0", .. hub]);
        // The TLS host loads the PFX written by SelfSigned, with x as the password used at export.
        TlsCloud = await StartCloud(["--urls", "https://127.0.0.1:0", "--Kestrel:Certificates:Default:Path=" + SelfSigned(),
            "--Kestrel:Certificates:Default:Password=x", .. hub]);

        // Up is the first server made, so its data folder is data0.
        Up = Server(Cloud);
        var admin = await Login(Up);
        // Each setup call must succeed, or the fixture fails before any test runs.
        foreach (var (path, body) in new (string, object)[]
        {
            ("aliases/SHOP", new { folder = "shop" }), ("aliases/STOCK", new { folder = "stock" }),
            ("groups/VENTAS", new { description = "sales" }), ("groups/LECTORES", new { description = "readers" }),
        })
            (await admin.PutAsJsonAsync("/api/console/" + path, body)).EnsureSuccessStatusCode();
        // VENTAS designs SHOP, LECTORES only runs STOCK, and nobody else has rights on any alias.
        foreach (var alias in (await admin.GetFromJsonAsync<List<Dictionary<string, object>>>("/api/console/permissions"))!.Select(p => p["alias"].ToString()))
            (await admin.PutAsJsonAsync("/api/console/permissions/" + alias, new
            {
                run = alias == "STOCK" ? new[] { "LECTORES" } : [],
                design = alias == "SHOP" ? new[] { "VENTAS" } : [],
            })).EnsureSuccessStatusCode();
        // Both users share Password, so Login can sign them in with a name alone.
        foreach (var (name, group) in new[] { ("ana", "VENTAS"), ("rita", "LECTORES") })
            (await admin.PostAsJsonAsync("/api/console/users", new { name, password = Password, groups = new[] { group } })).EnsureSuccessStatusCode();
        // The running server's connections file gains three agent entries. OTHERKEY pairs database
        // 7 with database 8's key, for the tests of a key that does not list its database.
        File.AppendAllText(Path.Combine(DataOf(Up), "dbxconnections.ini"),
            "\n[SHOP]\nDriverName=Ixrevo AI Agent\nHubDatabaseId=7\nApiKey=k7\n\n[STOCK]\nDriverName=Ixrevo AI Agent\nHubDatabaseId=8\nApiKey=k8\n"
            + "\n[OTHERKEY]\nDriverName=Ixrevo AI Agent\nHubDatabaseId=7\nApiKey=k8\n");
    }

    private async Task<string> StartCloud(string[] args)
    {
        // The app is started before its URL is read, because the real port is known only once it
        // binds. Adding it to _owned gets it stopped at teardown.
        var app = CloudStandIn.Build(args);
        await app.StartAsync();
        _owned.Add(app);
        return app.Urls.First();
    }

    private string SelfSigned()
    {
        using var rsa = RSA.Create(2048);
        // The CN and an IP subject alternative name for loopback make the certificate match the
        // address the clients dial, so only its self-signed issuer stays unverified.
        var request = new CertificateRequest("CN=127.0.0.1", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var names = new SubjectAlternativeNameBuilder();
        names.AddIpAddress(IPAddress.Loopback);
        request.CertificateExtensions.Add(names.Build());
        // Validity runs from a day back to a day ahead, so small clock differences do not make the
        // certificate not yet valid.
        using var certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1));
        var path = Path.Combine(Root, "cloud.pfx");
        File.WriteAllBytes(path, certificate.Export(X509ContentType.Pfx, "x"));
        return path;
    }

    /// <summary>An address where nothing listens: the cloud is down.</summary>
    public static string NoCloud()
    {
        // Binding port 0 and stopping at once yields a port with no listener behind it, as long as
        // nothing else takes that port in the meantime.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return "http://127.0.0.1:" + port;
    }

    /// <summary>
    /// Maps each server to its data folder. The map's count names the next folder, so servers get
    /// data0, data1 and so on in creation order.
    /// </summary>
    private readonly Dictionary<WebApplicationFactory<Program>, string> _data = [];

    public string DataOf(WebApplicationFactory<Program> server) => _data[server];

    public WebApplicationFactory<Program> Server(string apiUrl, bool acceptAnyCertificate = false)
    {
        var data = Path.Combine(Root, "data" + _data.Count);
        // Each server gets its data folder, users auth, the fixed admin password, the cloud
        // address and the certificate flag as host settings; the flag goes in as True or False
        // text.
        var server = new WebApplicationFactory<Program>().WithWebHostBuilder(b =>
        {
            b.UseSetting("Server:DataPath", data);
            b.UseSetting("Server:Auth", "users");
            b.UseSetting("Server:AdminPassword", Password);
            b.UseSetting("Server:ApiUrl", apiUrl);
            b.UseSetting("Server:AcceptAnyCertificate", acceptAnyCertificate.ToString());
        });
        _data[server] = data;
        _owned.Add(server);
        return server;
    }

    public static async Task<HttpClient> Login(WebApplicationFactory<Program> server, string user = "ADMIN")
    {
        // AllowAutoRedirect is off so tests can see 302 replies and their Location. The client
        // keeps the cookies set at login for later calls.
        var client = server.CreateClient(new WebApplicationFactoryClientOptions { AllowAutoRedirect = false });
        (await client.PostAsJsonAsync("/api/session/login", new { userName = user, password = Password })).EnsureSuccessStatusCode();
        return client;
    }

    public async Task DisposeAsync()
    {
        // Owned items are disposed in creation order. An IOException from the delete, such as a
        // file still in use, is swallowed so teardown does not fail.
        foreach (var owned in _owned) await owned.DisposeAsync();
        try { Directory.Delete(Root, true); } catch (IOException) { }
    }
}
