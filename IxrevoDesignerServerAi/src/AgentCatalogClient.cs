/*
 * Reads an agent-connected database's table list, columns, foreign keys and a capped row preview
 * from the cloud. Each public read builds an anonymous body keyed by hubDatabaseId and posts it
 * through CallAsync. CallAsync adds the installation and API key headers, and it throws
 * InvalidOperationException on an error status, a non-JSON answer or a success:false envelope.
 * Otherwise it returns the data object or the bare root. The read then walks its expected array
 * with the lenient Str, Strings and Text helpers, so missing or mistyped properties give empty
 * strings, empty lists or skipped entries. Nothing is kept between calls beyond the injected
 * services.
 */
using System.Net;
using System.Net.Http.Json;
using System.Text.Json;
using Microsoft.Extensions.Options;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server.Ai
{
    /// <summary>
    /// Reads an Agent connection's catalog and sample rows through the cloud's
    /// <c>api/agent/*</c> endpoints, authenticated by the installation's WebInstallId
    /// and the connection's <c>ApiKey</c>.
    /// </summary>
    public sealed class AgentCatalogClient : IAgentCatalog
    {
        private readonly IHttpClientFactory _httpClientFactory;
        private readonly IAiInstallation _installation;
        /// <summary>
        /// Taken once from options.Value; every call builds its base address from this ApiUrl.
        /// </summary>
        private readonly IxrevoAiOptions _options;

        public AgentCatalogClient(
            IHttpClientFactory httpClientFactory,
            IAiInstallation installation,
            IOptions<IxrevoAiOptions> options)
        {
            _httpClientFactory = httpClientFactory;
            _installation = installation;
            _options = options.Value;
        }

        /// <summary>
        /// Returns trimmed, non-blank table names in the order of the tables array; an answer
        /// without that array gives an empty list, not an error.
        /// </summary>
        public async Task<List<string>> ReadTablesAsync(long hubDatabaseId, string? apiKey, CancellationToken ct)
        {
            var result = await CallAsync("readtables", new { hubDatabaseId }, apiKey, ct);
            var tables = new List<string>();
            if (result.TryGetProperty("tables", out var list) && list.ValueKind == JsonValueKind.Array)
            {
                foreach (var entry in list.EnumerateArray())
                {
                    // The Agent sends plain names; an object is tolerated too.
                    var name = entry.ValueKind == JsonValueKind.String ? entry.GetString() : Str(entry, "name");
                    // Blank names are dropped, and so are entries that are neither strings nor
                    // objects with a string name; the ! only silences the nullable warning, since
                    // IsNullOrWhiteSpace has already excluded null.
                    if (!string.IsNullOrWhiteSpace(name)) tables.Add(name!.Trim());
                }
            }
            return tables;
        }

        /// <summary>
        /// Maps each entry of the columns array to an AgentCatalogColumn; missing string properties
        /// become empty strings, and entries are never skipped, even when they have no name.
        /// </summary>
        public async Task<List<AgentCatalogColumn>> ReadColumnsAsync(long hubDatabaseId, string? apiKey,
            string table, CancellationToken ct)
        {
            var result = await CallAsync("readcolumns",
                new { hubDatabaseId, tableName = table }, apiKey, ct);
            var columns = new List<AgentCatalogColumn>();
            if (result.TryGetProperty("columns", out var list) && list.ValueKind == JsonValueKind.Array)
            {
                var index = 0;
                foreach (var entry in list.EnumerateArray())
                {
                    // IsPrimaryKey is set only by a JSON true, so "true" or 1 reads as false.
                    // OrdinalPosition falls back to the entry's zero-based index when the property
                    // is missing or not an Int32, so with no positions sent the third column gets
                    // 2.
                    columns.Add(new AgentCatalogColumn
                    {
                        Name = Str(entry, "name"),
                        DetectedNetType = Str(entry, "detectedNetType"),
                        DeclaredDbType = Str(entry, "declaredDbType"),
                        IsPrimaryKey = entry.TryGetProperty("isPrimaryKey", out var pk)
                            && pk.ValueKind == JsonValueKind.True,
                        OrdinalPosition = entry.TryGetProperty("ordinalPosition", out var po)
                            && po.ValueKind == JsonValueKind.Number
                            && po.TryGetInt32(out var ordinal) ? ordinal : index,
                    });
                    // The index counts every entry, so a fallback position always matches the
                    // array order, even when earlier entries carried their own positions.
                    index++;
                }
            }
            return columns;
        }

        /// <summary>
        /// Returns the keys whose source is the requested table, with source and target column
        /// lists kept in the order sent.
        /// </summary>
        public async Task<List<LocalSchemaForeignKey>> ReadForeignKeysAsync(long hubDatabaseId, string? apiKey,
            string table, CancellationToken ct)
        {
            var result = await CallAsync("readforeignkeys",
                new { hubDatabaseId, tableName = table }, apiKey, ct);
            var keys = new List<LocalSchemaForeignKey>();
            if (result.TryGetProperty("foreignKeys", out var list) && list.ValueKind == JsonValueKind.Array)
            {
                foreach (var entry in list.EnumerateArray())
                {
                    // Keys owned by another table are reported by that table's own read.
                    var source = Str(entry, "sourceTable");
                    // An entry without a string sourceTable is kept as belonging to the requested
                    // table; the comparison ignores case, so ORDERS matches orders.
                    if (source.Length > 0 && !string.Equals(source, table, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    keys.Add(new LocalSchemaForeignKey
                    {
                        ConstraintName = Str(entry, "constraintName"),
                        TargetTable = Str(entry, "targetTable"),
                        SourceColumns = Strings(entry, "sourceColumns"),
                        TargetColumns = Strings(entry, "targetColumns"),
                    });
                }
            }
            return keys;
        }

        /// <summary>
        /// The cloud is sent maxRows, and the cap is applied again here, so an answer with extra
        /// rows is cut; with maxRows 0 or below no rows are kept.
        /// </summary>
        public async Task<(List<string> Labels, List<List<string>> Rows)> PreviewAsync(long hubDatabaseId,
            string? apiKey, string table, int maxRows, CancellationToken ct)
        {
            var result = await CallAsync("previewdata",
                new { hubDatabaseId, tableName = table, maxRows }, apiKey, ct);
            var columns = new List<string>();
            if (result.TryGetProperty("columns", out var cols) && cols.ValueKind == JsonValueKind.Array)
            {
                foreach (var column in cols.EnumerateArray())
                {
                    // A column sent as a string is used as is, an object gives its name property,
                    // and a null or other value gives an empty string, so the list keeps one entry
                    // per column sent.
                    columns.Add(column.ValueKind == JsonValueKind.String ? column.GetString() ?? "" : Str(column, "name"));
                }
            }
            var rows = new List<List<string>>();
            if (result.TryGetProperty("rows", out var data) && data.ValueKind == JsonValueKind.Array)
            {
                foreach (var row in data.EnumerateArray())
                {
                    // Checked before adding, so rows stops at exactly maxRows; for example,
                    // maxRows 50 with 80 rows sent keeps the first 50.
                    if (rows.Count >= maxRows) break;
                    // Rows that are not arrays are skipped and do not count toward the cap.
                    if (row.ValueKind == JsonValueKind.Array)
                    {
                        // Each cell goes through Text; a JSON null cell becomes a null entry
                        // rather than an empty string.
                        rows.Add(row.EnumerateArray().Select(Text).ToList());
                    }
                }
            }
            return (columns, rows);
        }

        /// <summary>
        /// POSTs to the cloud's <c>api/agent/&lt;action&gt;</c> and unwraps the
        /// <c>{success, data}</c> envelope.
        /// </summary>
        private async Task<JsonElement> CallAsync(string action, object body, string? apiKey, CancellationToken ct)
        {
            // A client is taken from the factory on each call, and BaseAddress is set here because
            // the named client is registered without one. The trailing slash keeps a path segment
            // of ApiUrl: an ApiUrl ending in /app becomes /app/, and api/agent/readtables resolves
            // beneath it instead of replacing app.
            var http = _httpClientFactory.CreateClient(CloudApi.HttpClientName);
            http.BaseAddress = new Uri(_options.ApiUrl.TrimEnd('/') + "/");

            using var request = new HttpRequestMessage(HttpMethod.Post, "api/agent/" + action)
            {
                Content = JsonContent.Create(body),
            };
            // The installation id is always sent; the API key header is added, trimmed, only for a
            // non-blank key.
            request.Headers.TryAddWithoutValidation(CloudApi.InstallIdHeader, _installation.InstallId);
            if (!string.IsNullOrWhiteSpace(apiKey))
            {
                request.Headers.TryAddWithoutValidation(CloudApi.ApiKeyHeader, apiKey.Trim());
            }

            using var reply = await http.SendAsync(request, ct);
            // The body is read and parsed before the status is checked, so error answers can
            // supply their JSON details; a body that is not JSON leaves parsed false instead of
            // throwing.
            var text = await reply.Content.ReadAsStringAsync(ct);
            JsonElement root = default;
            var parsed = false;
            try
            {
                using var document = JsonDocument.Parse(text);
                // Clone detaches the root from the document, which is disposed at the end of this
                // block; without it the returned element would be unusable.
                root = document.RootElement.Clone();
                parsed = true;
            }
            catch (JsonException)
            {
            }

            // A failing status throws with the JSON error details when the body parsed, otherwise
            // the raw body text. If that is empty it uses the status code and reason, for example
            // "502 Bad Gateway".
            if (!reply.IsSuccessStatusCode)
            {
                // Gates answer details as a string as often as {message,code}.
                var explained = parsed ? ErrorOf(root) : text.Trim();
                if (string.IsNullOrEmpty(explained)) explained = $"{(int)reply.StatusCode} {reply.ReasonPhrase}";
                // A 403 on a call sent without an API key gets a note that the connection has
                // none.
                if (reply.StatusCode == HttpStatusCode.Forbidden && string.IsNullOrWhiteSpace(apiKey))
                {
                    explained += " (the Agent connection has no API key)";
                }
                throw new InvalidOperationException(explained);
            }
            // A success status still requires a JSON object; an array, a scalar or a non-JSON body
            // throws.
            if (!parsed || root.ValueKind != JsonValueKind.Object)
            {
                throw new InvalidOperationException($"The answer of api/agent/{action} is not JSON");
            }
            // Only an explicit false fails; a missing or non-boolean success counts as success.
            if (root.TryGetProperty("success", out var success) && success.ValueKind == JsonValueKind.False)
            {
                var explained = ErrorOf(root);
                throw new InvalidOperationException(
                    string.IsNullOrEmpty(explained) ? $"api/agent/{action} failed" : explained);
            }
            // Returns the data object when present, otherwise the root, so enveloped and bare
            // answers are read by the same property lookups.
            return root.TryGetProperty("data", out var data) && data.ValueKind == JsonValueKind.Object
                ? data
                : root;
        }

        /// <summary>
        /// The cloud sends details as a string in some gates and as an object in
        /// others, so both are read.
        /// </summary>
        private static string ErrorOf(JsonElement root)
        {
            // A string root is its own message; any other non-object root gives no details.
            if (root.ValueKind != JsonValueKind.Object) return root.ValueKind == JsonValueKind.String ? root.GetString() ?? "" : "";
            // A string error wins. An object error gives its first non-empty message, detail or
            // code, in that order, so {error:{code:"E1"}} yields "E1". Failing both, the root's
            // message property is used.
            if (root.TryGetProperty("error", out var error))
            {
                if (error.ValueKind == JsonValueKind.String) return error.GetString() ?? "";
                if (error.ValueKind == JsonValueKind.Object)
                {
                    foreach (var name in new[] { "message", "detail", "code" })
                    {
                        var value = Str(error, name);
                        if (value is { Length: > 0 }) return value;
                    }
                }
            }
            return Str(root, "message");
        }

        /// <summary>
        /// Numbers that fit a decimal print in invariant form, so 1.50 stays "1.50" whatever the
        /// server culture; larger numbers, objects and arrays come back as their raw JSON text.
        /// </summary>
        private static string Text(JsonElement value)
        {
            return value.ValueKind switch
            {
                JsonValueKind.Undefined or JsonValueKind.Null => null!,
                JsonValueKind.String => value.GetString() ?? "",
                JsonValueKind.True => "true",
                JsonValueKind.False => "false",
                JsonValueKind.Number => value.TryGetDecimal(out var number)
                    ? number.ToString(System.Globalization.CultureInfo.InvariantCulture) : value.GetRawText(),
                _ => value.GetRawText(),
            };
        }

        /// <summary>
        /// Returns the trimmed string value of a property, or an empty string when the element is
        /// not an object or the property is missing or not a string; it never throws.
        /// </summary>
        private static string Str(JsonElement e, string name) =>
            e.ValueKind == JsonValueKind.Object && e.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.String
                ? (v.GetString() ?? "").Trim()
                : "";

        /// <summary>
        /// Keeps only string items, trimmed and in the order sent; numbers and nulls in the array
        /// are dropped.
        /// </summary>
        private static List<string> Strings(JsonElement e, string name)
        {
            var result = new List<string>();
            if (e.TryGetProperty(name, out var list) && list.ValueKind == JsonValueKind.Array)
            {
                foreach (var item in list.EnumerateArray())
                {
                    if (item.ValueKind == JsonValueKind.String) result.Add((item.GetString() ?? "").Trim());
                }
            }
            return result;
        }
    }
}
