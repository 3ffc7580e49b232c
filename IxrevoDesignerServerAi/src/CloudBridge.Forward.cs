/*
 * The forwarding half of CloudBridge: sends the request BuildRequest makes through the "cloud-ai"
 * client and streams the cloud's answer back as it arrives. Waiting for the answer's headers is
 * limited by HeadersTimeoutSeconds and each silence in the body by IdleTimeoutSeconds. When the
 * cloud can't be reached or goes quiet, the editor gets an SSE error frame and [DONE]; when the
 * editor hangs up, the call is recorded as cancelled.
 */
using System.IO;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Http.Features;

namespace Ixrevo.Designer.Server.Ai
{
    public sealed partial class CloudBridge
    {
        // Hop-by-hop headers belong to each connection and are not relayed.
        private static readonly HashSet<string> HopHeaders = new(StringComparer.OrdinalIgnoreCase)
        {
            "Connection", "Keep-Alive", "Transfer-Encoding", "Upgrade", "Proxy-Connection", "Trailer",
        };

        /// <summary>
        /// Each caught failure ends in a return rather than an exception. The result is left in
        /// outcome as Status and Error, as Bytes, or as a Cancelled() call when the editor is gone.
        /// </summary>
        private async Task ForwardAsync(HttpContext context, string path, AiCredentials credentials, Outcome outcome)
        {
            var aborted = context.RequestAborted;
            var client = _httpClientFactory.CreateClient(HttpClientName);
            using var request = BuildRequest(context, path, credentials);
            HttpResponseMessage response;
            // The linked source fires when the editor hangs up or when HeadersTimeoutSeconds pass.
            // It is disposed once headers arrive, which stops that timer.
            using (var headers = CancellationTokenSource.CreateLinkedTokenSource(aborted))
            {
                headers.CancelAfter(TimeSpan.FromSeconds(_options.HeadersTimeoutSeconds));
                try
                {
                    // ResponseHeadersRead returns as soon as the headers are in and leaves the
                    // body unread, so this timeout never limits how long the answer streams.
                    response = await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, headers.Token);
                }
                catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException or IOException)
                {
                    // A hang-up and a timeout both surface as OperationCanceledException. Checking
                    // aborted tells them apart, so a hang-up is neither recorded as 504 nor
                    // answered.
                    if (aborted.IsCancellationRequested)
                    {
                        outcome.Cancelled();
                        return;
                    }
                    // Any other cancellation can only be the headers timer. With
                    // HeadersTimeoutSeconds at 30 this gives 504 and "no answer from the cloud in
                    // 30 s"; transport errors give 502 and the exception text.
                    var timedOut = ex is OperationCanceledException;
                    outcome.Status = timedOut ? 504 : 502;
                    outcome.Error = timedOut ? "no answer from the cloud in " + _options.HeadersTimeoutSeconds + " s" : ex.Message;
                    // Status and content type are set before the frame, since they cannot change
                    // once the body starts.
                    context.Response.StatusCode = outcome.Status;
                    context.Response.ContentType = "text/event-stream";
                    await WriteErrorFrameAsync(context.Response, "CloudUnreachable", outcome.Error, aborted);
                    return;
                }
            }

            using (response)
            {
                // The cloud's status goes through as is, error statuses included, and the body
                // after it is relayed unchanged.
                outcome.Status = (int)response.StatusCode;
                context.Response.StatusCode = outcome.Status;
                // Both header sets are copied, and each name replaces any value the editor
                // response already had.
                foreach (var (name, values) in response.Headers.Concat(response.Content.Headers))
                {
                    if (!HopHeaders.Contains(name))
                    {
                        context.Response.Headers[name] = values.ToArray();
                    }
                }
                // A streamed answer goes out chunk by chunk, never held back in a buffer.
                context.Features.Get<IHttpResponseBodyFeature>()?.DisableBuffering();

                await using var body = await response.Content.ReadAsStreamAsync(aborted);
                var buffer = new byte[BufferSize];
                while (true)
                {
                    int read;
                    // A new timer for each read makes IdleTimeoutSeconds bound each gap, not the
                    // whole answer. At 60 s, a chunk every 50 s keeps the stream going with no
                    // limit.
                    using (var idle = CancellationTokenSource.CreateLinkedTokenSource(aborted))
                    {
                        idle.CancelAfter(TimeSpan.FromSeconds(_options.IdleTimeoutSeconds));
                        try
                        {
                            read = await body.ReadAsync(buffer, idle.Token);
                        }
                        catch (Exception ex) when (ex is OperationCanceledException or IOException)
                        {
                            // The cloud's status is already sent, so an idle or read failure can
                            // only append an error frame, and outcome.Status keeps the cloud's
                            // value.
                            if (aborted.IsCancellationRequested)
                            {
                                outcome.Cancelled();
                                return;
                            }
                            outcome.Error = ex is OperationCanceledException
                                ? "the cloud was silent for " + _options.IdleTimeoutSeconds + " s"
                                : ex.Message;
                            await WriteErrorFrameAsync(context.Response, "CloudStopped", outcome.Error, aborted);
                            return;
                        }
                    }
                    // Zero bytes means the cloud closed its body, the normal end; nothing is
                    // appended.
                    if (read == 0)
                    {
                        return;
                    }
                    try
                    {
                        await context.Response.Body.WriteAsync(buffer.AsMemory(0, read), aborted);
                        // Flushing after each chunk hands it to the editor at once.
                        await context.Response.Body.FlushAsync(aborted);
                    }
                    catch (Exception ex) when (ex is OperationCanceledException or IOException)
                    {
                        // A failed write is treated as the editor being gone, even when aborted
                        // has not fired.
                        outcome.Cancelled();
                        return;
                    }
                    // Only chunks that were written in full are counted.
                    outcome.Bytes += read;
                }
            }
        }
    }
}
