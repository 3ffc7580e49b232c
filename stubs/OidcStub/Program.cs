// Stand-in for the OpenID Connect identity providers the authentication part signs in with
// (Okta, and Entra ID with its Microsoft Graph group calls). It serves, for any issuer path P:
// P/.well-known/openid-configuration, /keys (JWKS), the authorize and token endpoints named in
// discovery (authorization code with PKCE, refresh token, client credentials), Okta's
// /api/v1/users/{id}/groups, /api/v1/groups[/{id}] (SSWS token) and Graph's
// /v1.0/users/{id}/transitiveMemberOf (paged), /v1.0/groups, /v1.0/$batch (bearer token from client
// credentials). Users, groups and clients come from a JSON file (--data, default directory.json).
// An issuer path ending in /v2.0 gets Entra's endpoint shapes (/{tenant}/oauth2/v2.0/...), any other Okta's (P/v1/...).
// Start: dotnet OidcStub.dll --urls https://127.0.0.1:PORT --Kestrel:Certificates:Default:Path=x.pfx --Kestrel:Certificates:Default:Password=pw
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

var app = WebApplication.CreateBuilder(args).Build();
var dir = JsonNode.Parse(File.ReadAllText(app.Configuration["data"] ?? Path.Combine(AppContext.BaseDirectory, "directory.json")))!;
var rsa = RSA.Create(2048);
const string Kid = "stub-key";
var codes = new ConcurrentDictionary<string, (JsonNode user, string client, string redirect, string challenge, string nonce, string issuer)>();
var refreshTokens = new ConcurrentDictionary<string, (JsonNode user, string client, string issuer)>();
var appTokens = new ConcurrentDictionary<string, string>();

string B64(byte[] b) => Convert.ToBase64String(b).TrimEnd('=').Replace('+', '-').Replace('/', '_');
string Random() => B64(RandomNumberGenerator.GetBytes(24));
JsonNode? User(string id) => dir["users"]!.AsArray().FirstOrDefault(u => (string?)u!["id"] == id || (string?)u!["email"] == id);
IEnumerable<JsonNode> Groups() => dir["groups"]!.AsArray().Select(g => g!);
JsonNode? Group(string id) => Groups().FirstOrDefault(g => (string?)g["id"] == id);
IEnumerable<JsonNode> UserGroups(JsonNode u) => u["groups"]!.AsArray().Select(id => Group((string)id!)).Where(g => g != null)!;
string Base(HttpContext c) => $"{c.Request.Scheme}://{c.Request.Host}";

string Sign(JsonObject claims)
{
    var header = new JsonObject { ["alg"] = "RS256", ["typ"] = "JWT", ["kid"] = Kid };
    var input = B64(Encoding.UTF8.GetBytes(header.ToJsonString())) + "." + B64(Encoding.UTF8.GetBytes(claims.ToJsonString()));
    return input + "." + B64(rsa.SignData(Encoding.ASCII.GetBytes(input), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
}

object Tokens(JsonNode u, string client, string issuer, string nonce)
{
    var now = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
    var email = (string)u["email"]!;
    // The access token is the same signed claim set as the ID token, with the client as audience,
    // whereas the real providers issue access tokens addressed to an API.
    JsonObject Claims(string aud) => new()
    {
        ["iss"] = issuer, ["aud"] = aud, ["sub"] = (string)u["id"]!, ["oid"] = (string)u["id"]!, ["email"] = email,
        ["preferred_username"] = email, ["given_name"] = (string?)u["given_name"], ["family_name"] = (string?)u["family_name"],
        ["name"] = $"{u["given_name"]} {u["family_name"]}", ["iat"] = now, ["nbf"] = now, ["exp"] = now + 3600, ["nonce"] = nonce
    };
    var refresh = Random();
    refreshTokens[refresh] = (u, client, issuer);
    return new { access_token = Sign(Claims(client)), id_token = Sign(Claims(client)), refresh_token = refresh, expires_in = 3600, token_type = "Bearer" };
}

IResult Error(string code, string text, int status = 400) => Results.Json(new { error = code, error_description = text }, statusCode: status);

app.Run(async c =>
{
    var path = c.Request.Path.Value ?? "";
    var q = c.Request.Query;
    IResult result;
    if (path.EndsWith("/.well-known/openid-configuration"))
    {
        var prefix = path[..^"/.well-known/openid-configuration".Length];
        var entra = prefix.EndsWith("/v2.0");
        var ep = entra ? Base(c) + prefix[..^"/v2.0".Length] + "/oauth2/v2.0" : Base(c) + prefix + "/v1";
        result = Results.Json(new
        {
            issuer = Base(c) + prefix, authorization_endpoint = ep + "/authorize", token_endpoint = ep + "/token",
            jwks_uri = Base(c) + "/keys", response_types_supported = new[] { "code" }, subject_types_supported = new[] { "public" },
            id_token_signing_alg_values_supported = new[] { "RS256" }, code_challenge_methods_supported = new[] { "S256" }
        });
    }
    else if (path == "/keys")
    {
        var p = rsa.ExportParameters(false);
        result = Results.Json(new { keys = new[] { new { kty = "RSA", use = "sig", alg = "RS256", kid = Kid, n = B64(p.Modulus!), e = B64(p.Exponent!) } } });
    }
    else if (path.EndsWith("/authorize"))
    {
        // The signed-in user is the one named by login_hint, else the first user of the directory.
        var u = string.IsNullOrEmpty(q["login_hint"]) ? dir["users"]![0] : User(q["login_hint"]!);
        // No sign-in page is shown and redirect_uri is not checked against registered URIs; the
        // code is issued at once, unlike Okta and Entra ID, which authenticate the user and accept
        // only registered redirect URIs.
        var redirect = (string?)q["redirect_uri"];
        if (u == null || string.IsNullOrEmpty(redirect) || (string?)q["code_challenge_method"] != "S256") { result = Error("invalid_request", "unknown user, no redirect_uri or no S256 challenge"); }
        else
        {
            var endpoint = path[..^"/authorize".Length];
            var issuer = Base(c) + (endpoint.EndsWith("/oauth2/v2.0") ? endpoint[..^"/oauth2/v2.0".Length] + "/v2.0" : endpoint[..^"/v1".Length]);
            var code = Random();
            codes[code] = (u, (string)q["client_id"]!, redirect, (string)q["code_challenge"]!, (string?)q["nonce"] ?? "", issuer);
            result = Results.Redirect($"{redirect}?code={Uri.EscapeDataString(code)}&state={Uri.EscapeDataString(q["state"]!)}");
        }
    }
    else if (path.EndsWith("/token") && c.Request.Method == "POST")
    {
        var f = await c.Request.ReadFormAsync();
        string client = f["client_id"]!, secret = f["client_secret"]!;
        var known = dir["clients"]![client ?? ""];
        if (known == null || (!string.IsNullOrEmpty(secret) && (string)known! != secret)) result = Error("invalid_client", "unknown client or wrong secret", 401);
        else switch ((string?)f["grant_type"])
        {
            case "authorization_code":
                if (!codes.TryRemove((string)f["code"]!, out var g) || g.client != client || g.redirect != f["redirect_uri"]) { result = Error("invalid_grant", "code, client or redirect_uri does not match"); break; }
                if (B64(SHA256.HashData(Encoding.ASCII.GetBytes((string?)f["code_verifier"] ?? ""))) != g.challenge) { result = Error("invalid_grant", "PKCE verification failed"); break; }
                result = Results.Json(Tokens(g.user, client, g.issuer, g.nonce));
                break;
            case "refresh_token":
                result = refreshTokens.TryRemove((string)f["refresh_token"]!, out var r) && r.client == client ? Results.Json(Tokens(r.user, client, r.issuer, "")) : Error("invalid_grant", "unknown refresh token");
                break;
            case "client_credentials":
                if (string.IsNullOrEmpty(secret)) { result = Error("invalid_client", "client_secret required", 401); break; }
                // This access token is a random string held in memory rather than a signed JWT as
                // Entra ID issues, and any scope parameter is ignored.
                var t = Random();
                appTokens[t] = client;
                result = Results.Json(new { access_token = t, token_type = "Bearer", expires_in = 3600 });
                break;
            default: result = Error("unsupported_grant_type", "unsupported grant_type"); break;
        }
    }
    else if (path.StartsWith("/api/v1/"))
    {
        // Okta's management API, authorised by the SSWS API token.
        var parts = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
        object Okta(JsonNode g) => new { id = (string)g["id"]!, profile = new { name = (string)g["name"]!, description = (string?)g["description"] } };
        if ((string?)c.Request.Headers.Authorization != "SSWS " + (string)dir["api_token"]!) result = Error("E0000011", "Invalid token provided", 401);
        else if (parts.Length == 5 && parts[2] == "users" && parts[4] == "groups")
            result = User(parts[3]) is { } u ? Results.Json(UserGroups(u).Select(Okta)) : Error("E0000007", "Not found: user", 404);
        else if (parts.Length == 4 && parts[2] == "groups")
            result = Group(parts[3]) is { } g ? Results.Json(Okta(g)) : Error("E0000007", "Not found: group", 404);
        else if (parts.Length == 3 && parts[2] == "groups")
            result = Results.Json(Groups().Where(g => string.IsNullOrEmpty(q["q"]) || ((string)g["name"]!).StartsWith(q["q"]!, StringComparison.OrdinalIgnoreCase)).Select(Okta));
        else result = Error("E0000022", "not found", 404);
    }
    else if (path.StartsWith("/v1.0/"))
    {
        // Microsoft Graph, authorised by a client-credentials token of this stand-in.
        var parts = path.Split('/', StringSplitOptions.RemoveEmptyEntries);
        object Graph(JsonNode g) => new Dictionary<string, object?> { ["@odata.type"] = "#microsoft.graph.group", ["id"] = (string)g["id"]!, ["displayName"] = (string)g["name"]!, ["description"] = (string?)g["description"] };
        var bearer = ((string?)c.Request.Headers.Authorization ?? "").Replace("Bearer ", "");
        if (!appTokens.ContainsKey(bearer)) result = Error("InvalidAuthenticationToken", "Access token is missing or invalid", 401);
        else if (parts.Length == 4 && parts[1] == "users" && parts[3] == "transitiveMemberOf")
        {
            // One group a page; a page with more to come names the next in @odata.nextLink.
            var skip = int.TryParse(q["$skiptoken"], out var n) ? n : 0;
            // Graph pages are larger and its $skiptoken is opaque; here the token is the plain
            // index of the next group.
            var all = User(parts[2]) is { } u ? UserGroups(u).ToList() : null;
            result = all == null ? Error("Request_ResourceNotFound", "user not found", 404) : Results.Json(new Dictionary<string, object?>
            {
                ["value"] = all.Skip(skip).Take(1).Select(Graph),
                ["@odata.nextLink"] = skip + 1 < all.Count ? $"{Base(c)}{path}?$skiptoken={skip + 1}" : null,
            });
        }
        else if (parts.Length == 2 && parts[1] == "groups")
        {
            // Only a startswith(displayName,'...') filter is honoured; with any other filter or
            // none, the prefix is empty and every group is listed.
            var prefix = System.Text.RegularExpressions.Regex.Match(q["$filter"].ToString(), @"startswith\(displayName,'(.*)'\)").Groups[1].Value.Replace("''", "'");
            result = Results.Json(new { value = Groups().Where(g => ((string)g["name"]!).StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).Select(Graph) });
        }
        else if (parts.Length == 2 && parts[1] == "$batch" && c.Request.Method == "POST")
        {
            var body = (await JsonNode.ParseAsync(c.Request.Body))!;
            result = Results.Json(new
            {
                responses = body["requests"]!.AsArray().Select(r =>
                {
                    // Each batch item is answered as a group lookup by the last url segment,
                    // whatever its method or path, unlike Graph, which runs each request as sent.
                    var g = Group(((string)r!["url"]!).Split('/').Last());
                    return new { id = (string)r["id"]!, status = g == null ? 404 : 200, body = g == null ? null : Graph(g) };
                })
            });
        }
        else result = Error("Request_ResourceNotFound", "not found", 404);
    }
    else result = Results.NotFound();
    await result.ExecuteAsync(c);
});
app.Run();
