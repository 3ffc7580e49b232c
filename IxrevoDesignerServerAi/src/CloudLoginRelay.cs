/*
 * Relays a fixed set of login routes from the browser to the cloud API address in the options and
 * copies the cloud's answer back. Register adds the relay as a singleton and a named HttpClient
 * that never follows redirects, so a 3xx from the cloud reaches the browser with its Location
 * intact. HandleAsync checks route and method against Routes, builds the upstream request with a
 * few chosen headers and, for non-GET calls, the streamed body. It then copies status, Location,
 * content type and body back. An unlisted route gets a JSON 404 and a transport failure a JSON
 * 502.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// Forwards the public login routes to Ixrevo Cloud. Like <see cref="CloudBridge"/> but
/// public: there is no token to send, the answer is what the browser follows, and the
/// redirects it carries name Ixrevo Cloud’s address on purpose.
/// </summary>
public sealed class CloudLoginRelay
{
    /// <summary>
    /// Shared by Register and HandleAsync, so the requests go through the client built with
    /// redirects off.
    /// </summary>
    public const string HttpClientName = "cloud-login-relay";

    /// <summary>
    /// Only these three headers and the fixed User-Agent go upstream; cookies and any other browser
    /// headers stay behind.
    /// </summary>
    private static readonly string[] ForwardedHeaders = ["Accept", "Accept-Language", "X-Ixrevo-WebInstallId"];

    /// <summary>The routes this designer is willing to pass on — exactly the ones its own page uses.</summary>
    public static readonly IReadOnlyDictionary<string, string> Routes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
    {
        ["api/LoginResend/send"] = "POST",
        ["api/login/email"] = "POST",
        ["api/login/google/web"] = "GET",
        ["api/login/microsoft/web"] = "GET",
        ["api/login/apple/web"] = "GET",
    };

    internal static void Register(Microsoft.Extensions.DependencyInjection.IServiceCollection services)
    {
        // A singleton works here because the instance holds only the client factory, the options
        // value and the logger.
        services.AddSingleton<CloudLoginRelay>();
        services.AddHttpClient(HttpClientName)
            .ConfigurePrimaryHttpMessageHandler(sp => new System.Net.Http.SocketsHttpHandler
            {
                ConnectTimeout = TimeSpan.FromSeconds(15),
                // A redirect is the answer, and the browser has to follow it — so it must come
                // back to the browser and not get quietly followed here.
                AllowAutoRedirect = false,
                SslOptions = CloudApi.SslOptions(sp),
            });
    }

    private readonly IHttpClientFactory _httpClientFactory;
    private readonly IxrevoAiOptions _options;
    private readonly Microsoft.Extensions.Logging.ILogger<CloudLoginRelay> _logger;

    public CloudLoginRelay(
        IHttpClientFactory httpClientFactory,
        Microsoft.Extensions.Options.IOptions<IxrevoAiOptions> options,
        Microsoft.Extensions.Logging.ILogger<CloudLoginRelay> logger)
    {
        _httpClientFactory = httpClientFactory;
        _options = options.Value;
        _logger = logger;
    }

    public async Task HandleAsync(HttpContext context, string route)
    {
        // Slashes are trimmed at both ends, so "/api/login/email/" becomes "api/login/email"; a
        // null route becomes "", which no entry matches, so it gets 404.
        string normalized = (route ?? "").Trim('/');
        // The method must equal the one listed for the route, so a GET to api/login/email gets the
        // same 404 as an unknown route.
        if (!Routes.TryGetValue(normalized, out var method) || !string.Equals(method, context.Request.Method, StringComparison.OrdinalIgnoreCase))
        {
            context.Response.StatusCode = StatusCodes.Status404NotFound;
            await context.Response.WriteAsJsonAsync(new { error = "This login route is not relayed by the server.", code = "NotRelayed" });
            return;
        }

        Uri upstream = new(_options.ApiUrl.TrimEnd('/') + "/");
        // QueryString carries its own leading "?" or is empty, so appending it directly is enough.
        using var request = new HttpRequestMessage(new HttpMethod(context.Request.Method), new Uri(upstream, normalized + context.Request.QueryString.ToString()));
        request.Headers.TryAddWithoutValidation("User-Agent", "Ixrevo.Server");
        foreach (string header in ForwardedHeaders)
        {
            string value = context.Request.Headers[header].ToString();
            if (value.Length > 0) request.Headers.TryAddWithoutValidation(header, value);
        }
        // Only GET requests go without a body; the listed POST routes stream the browser's body as
        // it arrives, unbuffered.
        if (!HttpMethods.IsGet(context.Request.Method))
        {
            var content = new StreamContent(context.Request.Body);
            if (!string.IsNullOrEmpty(context.Request.ContentType)) content.Headers.TryAddWithoutValidation("Content-Type", context.Request.ContentType);
            request.Content = content;
        }

        HttpResponseMessage reply;
        try
        {
            // RequestAborted cancels the cloud call if the browser disconnects; that cancellation
            // is not caught here and ends the request.
            reply = await _httpClientFactory.CreateClient(HttpClientName).SendAsync(request, context.RequestAborted);
        }
        catch (HttpRequestException ex)
        {
            _logger.LogWarning("AI login relay {Route}: cloud unreachable: {Message}", normalized, ex.Message);
            context.Response.StatusCode = StatusCodes.Status502BadGateway;
            await context.Response.WriteAsJsonAsync(new { error = "Could not reach the Ixrevo AI cloud: " + ex.Message, code = "CloudUnreachable" });
            return;
        }

        // The reply is disposed only after its body has been copied to the browser.
        using (reply)
        {
            _logger.LogInformation("AI login relay {Route}: {Status}", normalized, (int)reply.StatusCode);
            context.Response.StatusCode = (int)reply.StatusCode;
            // Location matters because redirects are not followed, so the browser is the one that
            // goes to the cloud's sign-in page.
            if (reply.Headers.Location is not null) context.Response.Headers.Location = reply.Headers.Location.ToString();
            // Status, Location, content type and body are the only parts of the reply that reach
            // the browser.
            if (reply.Content.Headers.ContentType is { } contentType) context.Response.ContentType = contentType.ToString();
            await reply.Content.CopyToAsync(context.Response.Body, context.RequestAborted);
        }
    }
}
