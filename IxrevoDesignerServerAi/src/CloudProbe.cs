/*
 * Checks whether this server can reach the cloud API by sending one POST to a status route through
 * the shared "cloud-api" client, with a 5-second limit linked to the caller's token. CheckAsync
 * returns a Result instead of throwing for timeouts, transport errors and non-success statuses;
 * only cancellation by the caller itself propagates.
 */
using System.Net.Http.Json;

namespace Ixrevo.Designer.Server.Ai;

/// <summary>
/// Whether this server can actually talk to Ixrevo Cloud — asked on the way next to the
/// login, so the designer knows what is wrong BEFORE the user has typed his code, instead of
/// letting him do it all and only then be told. It asks the cheapest thing the cloud has that
/// proves the whole road: a connection, the certificate on the other end, and one request
/// through the same HTTP client every other cloud call uses.
/// </summary>
public sealed class CloudProbe
{
    /// <summary>
    /// Kept short so a check run beside the login returns quickly even when the cloud is silent.
    /// </summary>
    private static readonly TimeSpan Timeout = TimeSpan.FromSeconds(5);

    private readonly IHttpClientFactory _httpClientFactory;
    private readonly IxrevoAiOptions _options;
    private readonly IAiInstallation _installation;

    public CloudProbe(IHttpClientFactory httpClientFactory, Microsoft.Extensions.Options.IOptions<IxrevoAiOptions> options, IAiInstallation installation)
    {
        _httpClientFactory = httpClientFactory;
        _options = options.Value;
        _installation = installation;
    }

    /// <summary>Ms is how long the cloud took to say it; Error is the technical reason why not, for the log — never for the screen.</summary>
    public sealed record Result(bool Ok, int? Status, long Ms, string? Error);

    public async Task<Result> CheckAsync(CancellationToken ct)
    {
        // Started before the request, so Ms includes connecting and the TLS handshake.
        var watch = System.Diagnostics.Stopwatch.StartNew();
        // The linked source fires on either the caller's token or the timeout, and the catch
        // filter below tells the two apart.
        using var deadline = CancellationTokenSource.CreateLinkedTokenSource(ct);
        deadline.CancelAfter(Timeout);
        try
        {
            Uri upstream = new(_options.ApiUrl.TrimEnd('/') + "/");
            // An empty JSON object as the body.
            using var request = new HttpRequestMessage(HttpMethod.Post, new Uri(upstream, "api/userprofile/status")) { Content = new StringContent("{}", System.Text.Encoding.UTF8, "application/json") };
            request.Headers.TryAddWithoutValidation("X-Ixrevo-WebInstallId", _installation.InstallId);
            // Through the same client the extension talks through, so the certificate has to
            // pass here if it is to pass for anybody using this server.
            using var reply = await _httpClientFactory.CreateClient("cloud-api").SendAsync(request, deadline.Token);
            // A 401 reply gives Ok false, Status 401 and Error "HTTP 401"; any 2xx gives Ok true
            // and a null Error.
            return new Result(reply.IsSuccessStatusCode, (int)reply.StatusCode, watch.ElapsedMilliseconds, reply.IsSuccessStatusCode ? null : "HTTP " + (int)reply.StatusCode);
        }
        catch (OperationCanceledException) when (!ct.IsCancellationRequested)
        {
            // Reached only when the timeout fired; the message reads "no answer in 5 s". Status
            // stays null because no reply came.
            return Fail(watch, "no answer in " + Timeout.TotalSeconds + " s");
        }
        catch (HttpRequestException ex)
        {
            // Connection or certificate failures land here with the handler's message and no
            // status.
            return Fail(watch, ex.Message);
        }
    }

    private static Result Fail(System.Diagnostics.Stopwatch watch, string error) => new(false, null, watch.ElapsedMilliseconds, error);
}
