/*
 * Pins each agent's certificate through AgentStore and remembers, in a process-wide concurrent
 * map, which agents were last refused because their certificate stopped matching. Accept hashes
 * the certificate with SHA-256, pins it the first time an agent is seen and compares it on every
 * later call. CertificateChanged reports that refusal flag to callers, and Forget clears it.
 */
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Lorbetra.Net;

/// <summary>
/// Certificate pinning for the direct path: an agent's certificate fingerprint is
/// pinned on first use, and later connections are refused when it no longer matches.
/// </summary>
public static class DirectTrust {
    /// <summary>Agents whose connection was refused because the certificate changed.</summary>
    static readonly ConcurrentDictionary<string, bool> _changed = new();

    /// <summary>Whether a connection to this agent was refused for the certificate no
    /// longer matching.</summary>
    public static bool CertificateChanged(string agentId) => _changed.ContainsKey(agentId);

    /// <summary>
    /// Forget clears only the refusal flag. The pinned fingerprint stays in the store, so the next
    /// mismatching certificate is refused and flagged again.
    /// </summary>
    public static void Forget(string agentId) => _changed.TryRemove(agentId, out _);

    /// <summary>SHA-256 of the raw DER certificate, lower-case hex.</summary>
    public static string Fingerprint(X509Certificate2 cert)
        => cert.GetCertHashString(HashAlgorithmName.SHA256).ToLowerInvariant();

    /// <summary>
    /// Pin the agent's fingerprint on first use; thereafter it must match. A mismatch
    /// means the agent's certificate changed or someone else holds that address — the
    /// connection is refused.
    /// </summary>
    public static bool Accept(AgentStore store, string agentId, X509Certificate2 cert)
    {
        var fp = Fingerprint(cert);
        var pinned = store.Pin(agentId);
        // A null pin means this agent was never pinned, so the first certificate presented is
        // trusted without any comparison.
        if (pinned == null)
        {
            // SetPin takes the fingerprint first and the agent id second.
            store.SetPin(fp, agentId);
            _changed.TryRemove(agentId, out _);
            return true;
        }
        // The comparison ignores case, so a pin stored in upper-case hex still matches the
        // lower-case fingerprint.
        var ok = string.Equals(pinned, fp, StringComparison.OrdinalIgnoreCase);
        if (!ok)
        {
            // The flag stays set until a matching certificate is accepted or Forget is called.
            _changed[agentId] = true;
            Log.Info($"direct: certificate changed for agent {agentId} — refused");
        }
        else
        {
            _changed.TryRemove(agentId, out _);
        }
        return ok;
    }
}
