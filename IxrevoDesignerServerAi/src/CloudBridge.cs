/*
 * Relays a designer user's AI request to the cloud under a fixed allow-list. HandleAsync looks up
 * the route's method through MethodOf and refuses unknown routes or mismatched methods with 404
 * and non-designers with 403. It answers the account status locally when an IAiAccountStatus
 * provides one, then takes credentials from IAiCredentials or the editor's token header. It hands
 * ForwardAsync an Outcome that the finally block later reads to audit and log the call, even when
 * forwarding throws or is cancelled. BuildRequest decides what reaches the cloud: installation id,
 * bearer token, allowed headers and the streamed body.
 */
using System.IO;
using System.Net.Http.Headers;
using System.Text.Json;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace Ixrevo.Designer.Server.Ai
{
    /// <summary>
    /// Bridges an installation's AI calls to the cloud, authenticated by its
    /// WebInstallId and the login token of its designer user.
    ///
    /// A fixed route table means a route the cloud does not have is refused here.
    /// </summary>
    public sealed partial class CloudBridge
    {
        /// <summary>The routes the bridge forwards, with their HTTP method.</summary>
        public static readonly IReadOnlyDictionary<string, string> Routes =
            new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
            {
                ["NlToSql/TranslateToSQLStream"] = "POST",
                ["NlToSql/SuggestSqlCodeStream"] = "POST",
                ["NlToSql/ExplainSQLStream"] = "POST",
                ["NlToSql/AnalyzeSchemaStream"] = "POST",
                ["IxrevoExpression/SuggestExpressionStream"] = "POST",
                ["ReportDesigner/PreprocessSqlContextStream"] = "POST",
                ["ReportDesigner/ModifyReportStream"] = "POST",
                ["api/aireport"] = "POST",
                ["api/agent/databases"] = "GET",
                ["api/userprofile/status"] = "POST",
                // The cloud's schema list; a single schema is read through NumberedRoutes.
                ["api/schema/list"] = "GET",
            };

        /// <summary>
        /// Routes addressed by sub-path when they carry a number at the end of
        /// the route (api/schema/{id}, the cloud's selected-schema fetch).
        /// </summary>
        public static readonly IReadOnlyDictionary<string, string> NumberedRoutes =
            new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
            {
                ["api/schema/"] = "GET",
            };

        // Account questions the editor asks: no token use here, so no audit row.
        private static readonly HashSet<string> Unaudited = new(StringComparer.OrdinalIgnoreCase)
        {
            "api/userprofile/status",
            "api/agent/databases",
        };

        // The headers of the installation's own request that the cloud wants to see.
        // Everything else is left out.
        private static readonly string[] ForwardedHeaders = { "Accept", "Accept-Language", "X-Ixrevo-ApiKey" };

        /// <summary>
        /// A separate named client from CloudApi.HttpClientName, so the bridge gets its own timeout
        /// and socket handler.
        /// </summary>
        public const string HttpClientName = "cloud-ai";
        private const string StatusRoute = "api/userprofile/status";
        private const int BufferSize = 16 * 1024;

        private readonly IHttpClientFactory _httpClientFactory;
        private readonly IxrevoAiOptions _options;
        private readonly IAiInstallation _installation;
        private readonly ILogger<CloudBridge> _logger;

        /// <summary>The HTTP method of a bridged route, or null when the route is not bridged.</summary>
        internal static string MethodOf(string path)
        {
            // Exact routes are looked up first, ignoring case.
            if (Routes.TryGetValue(path, out var method))
            {
                return method;
            }

            foreach (var (prefix, numberedMethod) in NumberedRoutes)
            {
                if (path.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                {
                    var suffix = path.AsSpan(prefix.Length);
                    // A numbered route needs 1 to 18 ASCII digits after the prefix and nothing
                    // else: api/schema/42 matches, but api/schema/, api/schema/4a and
                    // api/schema/42/x do not. Eighteen digits always fit in a long.
                    if (suffix.Length > 0 && suffix.Length <= 18 && !suffix.ContainsAnyExceptInRange('0', '9'))
                    {
                        return numberedMethod;
                    }
                }
            }

            // A null answer makes HandleAsync refuse the route with 404.
            return null!;
        }

        public CloudBridge(
            IHttpClientFactory httpClientFactory,
            IOptions<IxrevoAiOptions> options,
            IAiInstallation installation,
            ILogger<CloudBridge> logger)
        {
            _httpClientFactory = httpClientFactory;
            _options = options.Value;
            _installation = installation;
            _logger = logger;
        }

        public async Task HandleAsync(HttpContext context, string route, IDesignerAuthorization caller)
        {
            // Slashes are trimmed at both ends, so /NlToSql/ExplainSQLStream/ finds the same route
            // as NlToSql/ExplainSQLStream; a null route becomes empty and is refused.
            var path = (route ?? "").Trim('/');
            var method = MethodOf(path);
            // The incoming method must match the table too, so a GET on a POST-only route gets the
            // same 404 as an unknown route.
            if (method == null || !string.Equals(method, context.Request.Method, StringComparison.OrdinalIgnoreCase))
            {
                await RefuseAsync(context, 404, "NotBridged", "This cloud route is not available through the server.");
                return;
            }

            // Only whoever may open the designer spends the cloud's AI.
            if (!caller.IsDesigner())
            {
                await RefuseAsync(context, 403, "NotDesigner", "The AI of the designer is for the users who design reports.");
                return;
            }

            // The editor asks for its account state; a local accessor answers it when
            // the host has one, otherwise the question goes to the cloud.
            if (string.Equals(path, StatusRoute, StringComparison.OrdinalIgnoreCase))
            {
                // If no accessor is registered, or it returns null, the status request falls
                // through to the cloud like any other route.
                var accessor = context.RequestServices.GetService<IAiAccountStatus>();
                if (accessor is not null)
                {
                    var answer = await accessor.GetAsync(context, context.RequestAborted);
                    if (answer is not null)
                    {
                        await context.Response.WriteAsJsonAsync(answer, context.RequestAborted);
                        return;
                    }
                }
            }

            // The login token of the designer user asking through this installation;
            // without known credentials, the editor's own AI token header is used.
            var credentialService = context.RequestServices.GetService<IAiCredentials>();
            // Credentials from IAiCredentials take precedence. Only when that service is absent or
            // returns null are they built from this installation and the editor's token header. An
            // empty header leaves Token null, so no bearer header is sent.
            var credentials = credentialService is not null
                ? await credentialService.GetAsync(context, context.RequestAborted)
                : null;
            if (credentials is null)
            {
                var token = context.Request.Headers[CloudApi.AiTokenHeader].ToString().Trim();
                credentials = new AiCredentials
                {
                    InstallId = _installation.InstallId,
                    Token = token.Length > 0 ? token : null,
                };
            }

            // Timing starts after the credentials are resolved, so Ms covers only the forwarding.
            var watch = System.Diagnostics.Stopwatch.StartNew();
            // Outcome is a class because async methods cannot take ref parameters; whatever
            // ForwardAsync records in it is still visible to the finally block, even when it
            // throws.
            var outcome = new Outcome();
            try
            {
                await ForwardAsync(context, path, credentials, outcome);
            }
            finally
            {
                // Runs even when the editor hung up mid-stream.
                watch.Stop();
                if (!Unaudited.Contains(path))
                {
                    // PaidByAccount is true whenever a token was sent; the audit service is
                    // optional, and nothing is written when none is registered.
                    context.RequestServices.GetService<IAiBridgeAudit>()?.Write(context, new AiBridgeCall
                    {
                        Route = path,
                        PaidByAccount = !string.IsNullOrEmpty(credentials.Token),
                        Status = outcome.Status,
                        Bytes = outcome.Bytes,
                        Ms = watch.ElapsedMilliseconds,
                        Error = outcome.Error,
                    });
                }

                // Every route is logged, including the unaudited ones.
                _logger.LogInformation(
                    "AI bridge {Route} for {User}: {Status} {Bytes} bytes in {Ms} ms {Error}",
                    path, caller.CallerName, outcome.Status, outcome.Bytes, watch.ElapsedMilliseconds, outcome.Error);
            }
        }

        private HttpRequestMessage BuildRequest(HttpContext context, string path, AiCredentials credentials)
        {
            // The incoming query string is appended to the route unchanged; the trailing slash on
            // the base keeps any path segment of ApiUrl.
            var baseUri = new Uri(_options.ApiUrl.TrimEnd('/') + "/");
            var target = new Uri(baseUri, path + context.Request.QueryString.ToString());

            var message = new HttpRequestMessage(new HttpMethod(context.Request.Method), target);
            message.Headers.TryAddWithoutValidation(CloudApi.InstallIdHeader, credentials.InstallId);
            if (!string.IsNullOrEmpty(credentials.Token))
            {
                // The authenticated install asking on behalf of its designer user.
                message.Headers.Authorization = new AuthenticationHeaderValue("Bearer", credentials.Token);
            }
            message.Headers.TryAddWithoutValidation("User-Agent", "Ixrevo.Server");

            foreach (var name in ForwardedHeaders)
            {
                // This install's own headers, the ones that are about the request for
                // the model and not about this local installation.
                var value = context.Request.Headers[name].ToString();
                if (value.Length > 0)
                {
                    message.Headers.TryAddWithoutValidation(name, value);
                }
            }

            // Credential headers are applied last and replace any header of the same name,
            // including the forwarded ones.
            foreach (var (name, value) in credentials.Headers)
            {
                message.Headers.Remove(name);
                message.Headers.TryAddWithoutValidation(name, value);
            }

            // GET requests carry no body. Other methods stream the incoming body through without
            // buffering, and its content type and length are copied when the caller sent them.
            if (!HttpMethods.IsGet(context.Request.Method))
            {
                var content = new StreamContent(context.Request.Body);
                if (!string.IsNullOrEmpty(context.Request.ContentType))
                {
                    content.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType);
                }
                if (context.Request.ContentLength is { } length)
                {
                    // With a known length the cloud receives a Content-Length header instead of a
                    // chunked body.
                    content.Headers.ContentLength = length;
                }
                message.Content = content;
            }

            return message;
        }

        /// <summary>
        /// When the cloud cannot be read, the stream still carries the end sentinel
        /// so the editor does not wait for an answer that will not come.
        /// </summary>
        private static async Task WriteErrorFrameAsync(HttpResponse response, string code, string message, CancellationToken ct)
        {
            try
            {
                var frame = JsonSerializer.Serialize(new { errorMessage = message, errorCode = code });
                // Server-sent event framing: the leading blank lines end any event left
                // half-written, then come a JSON error event and the [DONE] sentinel, each ended
                // by a blank line.
                await response.WriteAsync("\n\ndata: " + frame + "\n\ndata: [DONE]\n\n", ct);
                await response.Body.FlushAsync(ct);
            }
            catch (Exception exception) when (exception is OperationCanceledException or IOException)
            {
                // The editor is already gone.
            }
        }

        private static async Task RefuseAsync(HttpContext context, int status, string code, string message)
        {
            // Once the response has started, its status and headers can no longer change, so a
            // refusal at that point writes nothing.
            if (context.Response.HasStarted)
            {
                return;
            }

            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            await context.Response.WriteAsJsonAsync(new { error = message, code });
        }

        /// <summary>Registers the bridge and its named client.</summary>
        internal static void Register(IServiceCollection services)
        {
            services.AddSingleton<CloudBridge>();

            // The infinite client timeout lets a long streamed answer run to its end, and only
            // connecting is limited, to 15 seconds. Decompression is off, so compressed bodies
            // pass through as sent.
            services.AddHttpClient(HttpClientName, client =>
            {
                client.Timeout = Timeout.InfiniteTimeSpan;
            }).ConfigurePrimaryHttpMessageHandler(provider => new SocketsHttpHandler
            {
                ConnectTimeout = TimeSpan.FromSeconds(15),
                AutomaticDecompression = System.Net.DecompressionMethods.None,
                SslOptions = CloudApi.SslOptions(provider),
            });
        }

        /// <summary>
        /// When nothing is recorded, Status 0, Bytes 0 and an empty Error are what gets audited and
        /// logged.
        /// </summary>
        private sealed class Outcome
        {
            public int Status;
            public long Bytes;
            public string Error = "";

            public void Cancelled()
            {
                // 499 is not a standard HTTP status; it marks a request abandoned by the client.
                Status = 499;
                Error = "stopped by the user";
            }
        }
    }
}
