/*
 * Checks whether an agent's direct address answers, using a fresh handler and client on every
 * call. It sends one GET to /health and returns true for any status from 100 to 499. A 5xx status,
 * a timeout or any exception returns false. When normal TLS validation fails, the certificate goes
 * to DirectTrust.Accept, so a probe can pin an agent's fingerprint on first use.
 */
using System.Net.Http;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace Lorbetra.Net;

/// <summary>
/// Direct HTTP helpers: the cert-pinned /health probe.
/// </summary>
public static class DirectProbe
{
    /// <summary>
    /// Quick TLS+HTTP reachability check against an agent's advertised address: one
    /// GET <c>/health</c> with a short timeout. Any HTTP answer (even 401/404) counts as
    /// reachable — we're testing whether the address answers, not the request — while
    /// connection error / timeout / refused counts as not. Certificates that fail normal
    /// validation are accepted only when they match the agent's pinned fingerprint.
    /// </summary>
    public static async Task<bool> ReachableAsync(AgentStore store, string agentId, Uri baseUri, int timeoutMs = 3000)
    {
        try
        {
            // Redirects are off, so a 3xx answer is itself the result and counts as reachable.
            using var h = new HttpClientHandler
            {
                AllowAutoRedirect = false,
                UseCookies = false,
                ServerCertificateCustomValidationCallback = (_, cert, _, errors) =>
                    errors == SslPolicyErrors.None
                    || (cert != null && DirectTrust.Accept(store, agentId, new X509Certificate2(cert))),
            };
            using var http = new HttpClient(h) { Timeout = TimeSpan.FromMilliseconds(timeoutMs) };
            using var req = new HttpRequestMessage(HttpMethod.Get, new Uri(baseUri.ToString().TrimEnd('/') + "/health"));
            // ResponseHeadersRead returns as soon as the headers arrive, and the body is never
            // read.
            using var rsp = await http.SendAsync(req, HttpCompletionOption.ResponseHeadersRead).ConfigureAwait(false);
            return (int)rsp.StatusCode is >= 100 and <= 499; // any HTTP answer → address is up
        }
        catch (Exception ex)
        {
            // Only the exception type name is logged, not its message.
            Log.Info($"direct: {baseUri} did not answer: {ex.GetType().Name}");
            return false;
        }
    }
}
