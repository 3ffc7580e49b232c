/*
 * Stand-in for the Ixrevo AI cloud (Server:ApiUrl) that IxrevoDesignerServerAi calls: the
 * agent databases and their catalog (api/agent/*), the account status, the schema list, the
 * streamed AI routes as server-sent events and the login routes. Its agent databases are SQLite
 * files named in the configuration (Cloud:Databases:N:Id|Name|File|ApiKey|Example); every answer
 * is read from them or computed from the request. Started on 127.0.0.1 (--port N or --urls).
 */
using System.Net.Mail;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using Microsoft.Data.Sqlite;

namespace IxrevoCloud;

/// <summary>One agent database of the hub: a SQLite file reached with an API key (or by anybody
/// when it is an example).</summary>
public sealed class AgentDatabase
{
    public long Id { get; set; }
    public string Name { get; set; } = "";
    public string File { get; set; } = "";
    public string? ApiKey { get; set; }
    public bool Example { get; set; }
}

/// <summary>The body of the api/agent/* calls.</summary>
public sealed record AgentRequest(long HubDatabaseId, string? TableName, int? MaxRows);

public static class CloudStandIn
{
    private const string InstallIdHeader = "X-Ixrevo-WebInstallId";
    private const string ApiKeyHeader = "X-Ixrevo-ApiKey";

    /// <summary>The streamed AI routes; each answers with the words of its request.</summary>
    public static readonly string[] StreamRoutes =
    [
        "NlToSql/TranslateToSQLStream", "NlToSql/SuggestSqlCodeStream", "NlToSql/ExplainSQLStream",
        "NlToSql/AnalyzeSchemaStream", "IxrevoExpression/SuggestExpressionStream",
        "ReportDesigner/PreprocessSqlContextStream", "ReportDesigner/ModifyReportStream", "api/aireport",
    ];

    public static void Main(string[] args) => Build(args).Run();

    public static WebApplication Build(string[] args)
    {
        var builder = WebApplication.CreateBuilder(args);
        if (builder.Configuration["urls"] is null)
            builder.WebHost.UseUrls("http://127.0.0.1:" + (builder.Configuration["port"] ?? "5080"));
        var app = builder.Build();
        var databases = app.Configuration.GetSection("Cloud:Databases").Get<List<AgentDatabase>>() ?? [];
        // Tokens are signed with a key of this run: a token of an earlier run is refused.
        var secret = RandomNumberGenerator.GetBytes(32);

        IEnumerable<AgentDatabase> Visible(HttpRequest request)
        {
            var key = request.Headers[ApiKeyHeader].ToString();
            return databases.Where(d => d.Example || (key.Length > 0 && d.ApiKey == key));
        }

        app.MapGet("/api/agent/databases", (HttpRequest request) =>
            NoInstall(request) ?? Results.Json(Visible(request).Select(Describe)));

        app.MapPost("/api/agent/readtables", (HttpRequest request, AgentRequest body) =>
            Agent(request, body, false, c => new { tables = Tables(c) }));
        app.MapPost("/api/agent/readcolumns", (HttpRequest request, AgentRequest body) =>
            Agent(request, body, true, c => new
            {
                columns = Columns(c, body.TableName!).Select(col => new
                {
                    name = col.Name, declaredDbType = col.Declared, detectedNetType = TypeOf(col.Declared).Net,
                    isPrimaryKey = col.Pk, ordinalPosition = col.Position,
                }),
            }));
        app.MapPost("/api/agent/readforeignkeys", (HttpRequest request, AgentRequest body) =>
            Agent(request, body, true, c => new { foreignKeys = ForeignKeys(c, body.TableName!) }));
        app.MapPost("/api/agent/previewdata", (HttpRequest request, AgentRequest body) =>
            Agent(request, body, true, c => Preview(c, body.TableName!, Math.Max(0, body.MaxRows ?? 50))));

        IResult Agent(HttpRequest request, AgentRequest body, bool needsTable, Func<SqliteConnection, object> read)
        {
            if (NoInstall(request) is { } refused) return refused;
            var database = databases.FirstOrDefault(d => d.Id == body.HubDatabaseId);
            if (database is null)
                return Results.Json(new { success = false, error = "No hub database " + body.HubDatabaseId }, statusCode: 404);
            if (!Visible(request).Contains(database))
                return Results.Json(new { error = new { message = "The API key does not open hub database " + database.Id, code = "Forbidden" } }, statusCode: 403);
            using var connection = Open(database);
            if (needsTable && !Tables(connection).Contains(body.TableName ?? "", StringComparer.OrdinalIgnoreCase))
                return Results.Json(new { success = false, error = "No table " + body.TableName + " in " + database.Name });
            return Results.Json(new { success = true, data = read(connection) });
        }

        app.MapGet("/api/schema/list", (HttpRequest request) => NoInstall(request) ?? Results.Json(
            Visible(request).Select(d => new { hubSchemaId = d.Id, hubDatabaseId = d.Id, name = d.Name, dialect = "SQLite" })));
        app.MapGet("/api/schema/{id:long}", (HttpRequest request, long id) => NoInstall(request)
            ?? (Visible(request).FirstOrDefault(d => d.Id == id) is { } d ? Results.Json(Describe(d))
                : Results.Json(new { error = "No schema " + id }, statusCode: 404)));

        app.MapPost("/api/userprofile/status", (HttpRequest request) =>
        {
            if (NoInstall(request) is { } refused) return refused;
            var bearer = request.Headers.Authorization.ToString();
            var email = bearer.StartsWith("Bearer ") ? Verify(bearer[7..].Trim()) : null;
            if (bearer.Length > 0 && email is null)
                return Results.Json(new { error = "The token is not valid", code = "InvalidToken" }, statusCode: 401);
            return Results.Json(new { installId = request.Headers[InstallIdHeader].ToString(), signedIn = email is not null, email });
        });

        foreach (var route in StreamRoutes)
            app.MapPost("/" + route, (HttpContext context) => StreamAsync(context, route));

        // The login routes: an address that can take mail gets a token (its login), the resend
        // names the address it goes to, and a provider's web login redirects to its sign-in page.
        app.MapPost("/api/login/email", async (HttpRequest request) =>
            await EmailOf(request) is { } email
                ? Results.Json(new { success = true, email, token = Sign(email) })
                : Results.Json(new { error = "A valid email address is required", code = "InvalidEmail" }, statusCode: 400));
        app.MapPost("/api/LoginResend/send", async (HttpRequest request) =>
            await EmailOf(request) is { } email
                ? Results.Json(new { success = true, sentTo = email })
                : Results.Json(new { error = "A valid email address is required", code = "InvalidEmail" }, statusCode: 400));
        app.MapGet("/api/login/{provider:regex(^(google|microsoft|apple)$)}/web", (HttpRequest request, string provider) =>
            Results.Redirect($"{request.Scheme}://{request.Host}/signin/{provider}{request.QueryString}"));

        string Sign(string email)
        {
            var payload = Convert.ToBase64String(Encoding.UTF8.GetBytes(email));
            return payload + "." + Convert.ToHexString(HMACSHA256.HashData(secret, Encoding.UTF8.GetBytes(payload)));
        }

        string? Verify(string token)
        {
            var dot = token.IndexOf('.');
            try
            {
                var email = dot < 0 ? "" : Encoding.UTF8.GetString(Convert.FromBase64String(token[..dot]));
                return email.Length > 0 && Sign(email) == token ? email : null;
            }
            catch (FormatException)
            {
                return null;
            }
        }

        return app;
    }

    private static IResult? NoInstall(HttpRequest request) =>
        request.Headers[InstallIdHeader].ToString().Length > 0 ? null
            : Results.Json(new { error = InstallIdHeader + " is required", code = "NoInstallId" }, statusCode: 400);

    private static async Task<string?> EmailOf(HttpRequest request)
    {
        try
        {
            using var body = await JsonDocument.ParseAsync(request.Body);
            var email = body.RootElement.TryGetProperty("email", out var e) && e.ValueKind == JsonValueKind.String ? e.GetString()!.Trim() : "";
            return MailAddress.TryCreate(email, out var address) && address.Host.Contains('.') ? address.Address : null;
        }
        catch (JsonException)
        {
            return null;
        }
    }

    /// <summary>A server-sent event per word of the request body's texts, then [DONE].</summary>
    private static async Task StreamAsync(HttpContext context, string route)
    {
        if (NoInstall(context.Request) is { } refused)
        {
            await refused.ExecuteAsync(context);
            return;
        }
        var words = new List<string>();
        try
        {
            using var body = await JsonDocument.ParseAsync(context.Request.Body);
            Collect(body.RootElement, words);
        }
        catch (JsonException)
        {
            await Results.Json(new { error = "The body is not JSON", code = "BadRequest" }, statusCode: 400).ExecuteAsync(context);
            return;
        }
        context.Response.ContentType = "text/event-stream";
        await context.Response.WriteAsync("data: " + JsonSerializer.Serialize(new { route }) + "\n\n");
        foreach (var word in words)
        {
            await context.Response.WriteAsync("data: " + JsonSerializer.Serialize(new { text = word + " " }) + "\n\n");
            await context.Response.Body.FlushAsync();
        }
        await context.Response.WriteAsync("data: [DONE]\n\n");
    }

    private static void Collect(JsonElement element, List<string> words)
    {
        if (element.ValueKind == JsonValueKind.String)
            words.AddRange(element.GetString()!.Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries));
        else if (element.ValueKind == JsonValueKind.Array)
            foreach (var item in element.EnumerateArray()) Collect(item, words);
        else if (element.ValueKind == JsonValueKind.Object)
            foreach (var property in element.EnumerateObject()) Collect(property.Value, words);
    }

    private static SqliteConnection Open(AgentDatabase database)
    {
        var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = database.File, Mode = SqliteOpenMode.ReadOnly }.ToString());
        connection.Open();
        return connection;
    }

    private static object Describe(AgentDatabase d)
    {
        var online = File.Exists(d.File);
        using var connection = online ? Open(d) : null;
        return new
        {
            hubDatabaseId = d.Id, hubSchemaId = d.Id, name = d.Name, dialect = "SQLite", isExample = d.Example,
            isOnline = online, agentName = "ixrevo-cloud-stand-in",
            schemaTables = connection is null ? [] : Tables(connection).Select(t => new
            {
                name = t,
                columns = Columns(connection, t).Select(c => new { name = c.Name, dataType = TypeOf(c.Declared).Designer, isPrimaryKey = c.Pk }),
                foreignKeys = ForeignKeys(connection, t),
            }).ToList(),
        };
    }

    private static List<string> Tables(SqliteConnection connection)
    {
        using var command = connection.CreateCommand();
        command.CommandText = "SELECT name FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite_%' ORDER BY name";
        using var reader = command.ExecuteReader();
        var tables = new List<string>();
        while (reader.Read()) tables.Add(reader.GetString(0));
        return tables;
    }

    private static string Quote(string name) => "\"" + name.Replace("\"", "\"\"") + "\"";

    private static List<(string Name, string Declared, bool Pk, int Position)> Columns(SqliteConnection connection, string table)
    {
        using var command = connection.CreateCommand();
        command.CommandText = "PRAGMA table_info(" + Quote(table) + ")";
        using var reader = command.ExecuteReader();
        var columns = new List<(string, string, bool, int)>();
        while (reader.Read()) columns.Add((reader.GetString(1), reader.GetString(2), reader.GetInt64(5) > 0, reader.GetInt32(0)));
        return columns;
    }

    private static List<object> ForeignKeys(SqliteConnection connection, string table)
    {
        using var command = connection.CreateCommand();
        command.CommandText = "PRAGMA foreign_key_list(" + Quote(table) + ")";
        using var reader = command.ExecuteReader();
        var keys = new Dictionary<long, (string Target, List<string> From, List<string> To)>();
        while (reader.Read())
        {
            if (!keys.TryGetValue(reader.GetInt64(0), out var key))
                keys[reader.GetInt64(0)] = key = (reader.GetString(2), [], []);
            key.From.Add(reader.GetString(3));
            key.To.Add(reader.IsDBNull(4) ? "" : reader.GetString(4));
        }
        return keys.Select(k => (object)new
        {
            constraintName = $"FK_{table}_{k.Key}", sourceTable = table, targetTable = k.Value.Target,
            sourceColumns = k.Value.From, targetColumns = k.Value.To,
        }).ToList();
    }

    private static object Preview(SqliteConnection connection, string table, int maxRows)
    {
        using var command = connection.CreateCommand();
        command.CommandText = "SELECT * FROM " + Quote(table) + " LIMIT @max";
        command.Parameters.AddWithValue("@max", maxRows);
        using var reader = command.ExecuteReader();
        var columns = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToList();
        var rows = new List<object?[]>();
        while (reader.Read())
            rows.Add(Enumerable.Range(0, reader.FieldCount)
                .Select(i => reader.IsDBNull(i) ? null : reader.GetValue(i) is byte[] blob ? Convert.ToBase64String(blob) : reader.GetValue(i)).ToArray());
        return new { columns, rows };
    }

    /// <summary>The .NET type an agent reads from a column of this declared type (SQLite's
    /// affinity rules), and the designer's type for it.</summary>
    private static (string Net, string Designer) TypeOf(string declared)
    {
        var upper = declared.ToUpperInvariant();
        if (upper.Contains("INT")) return ("System.Int64", "Integer");
        if (upper.Contains("CHAR") || upper.Contains("CLOB") || upper.Contains("TEXT"))
            return ("System.String", upper.Contains("CHAR") ? "String" : "TextLong");
        if (upper.Length == 0 || upper.Contains("BLOB")) return ("System.Byte[]", "String");
        if (upper.Contains("BOOL")) return ("System.Boolean", "Boolean");
        if (upper.Contains("TIME")) return ("System.DateTime", "TimeStamp");
        if (upper.Contains("DATE")) return ("System.DateTime", "Date");
        return upper.Contains("REAL") || upper.Contains("FLOA") || upper.Contains("DOUB")
            ? ("System.Double", "Numeric") : ("System.Decimal", "Numeric");
    }
}
