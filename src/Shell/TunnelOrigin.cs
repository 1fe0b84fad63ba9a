namespace Lorbetra.Shell;

using System;
using System.Collections.Generic;

/// <summary>
/// The origin Lorbetra runs under — and the one thing that makes its state survive.
///
/// Every cookie, login, and setting Lorbetra keeps is keyed to an origin. Because every
/// build and every start presents the identical origin, WebView2's per-site storage
/// stays keyed to the same place. Retarget it and sign-in, remembered device tokens,
/// and settings all start over — silently, because there is no longer a login to fail.
/// </summary>
public static class TunnelOrigin
{
    public const string Scheme = "https";
    public const string Host = "lorbetra.agent.local";
    public const string Root = "https://lorbetra.agent.local/";

    public static bool Owns(Uri u) =>
        u.Scheme.Equals(Scheme, StringComparison.OrdinalIgnoreCase)
        && u.Host.Equals(Host, StringComparison.OrdinalIgnoreCase);

    public static bool IsSelf(string? origin) =>
        string.Equals((origin ?? "").Trim().TrimEnd('/'), Root.TrimEnd('/'), StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// A «null» Origin counts as this site only when it looks like its own request:
    /// no referrer, and either same-origin fetch metadata or an API call with a
    /// content type a plain form cannot send.
    /// </summary>
    public static bool IsOwnNullOrigin(IReadOnlyDictionary<string, string> headers, string path)
    {
        // Header lookups use the caller's dictionary comparer, so whether header names match
        // regardless of case depends on how that dictionary was built.
        if (!headers.TryGetValue("Origin", out var origin) || origin.Trim() != "null") return false;
        if (headers.TryGetValue("Referer", out var referer) && !string.IsNullOrWhiteSpace(referer)) return false;
        // When present, Sec-Fetch-Site alone decides the result; the path and content type are not
        // checked.
        if (headers.TryGetValue("Sec-Fetch-Site", out var site) && !string.IsNullOrWhiteSpace(site))
            return site.Trim().Equals("same-origin", StringComparison.OrdinalIgnoreCase);
        // Without fetch metadata, only API paths with a suitable content type qualify.
        if (!path.StartsWith("/api/", StringComparison.Ordinal)) return false;
        if (!headers.TryGetValue("Content-Type", out var type) || string.IsNullOrWhiteSpace(type)) return false;
        // Example: "Application/JSON; charset=utf-8" becomes "application/json" and passes, while
        // "text/plain;charset=utf-8" becomes "text/plain" and fails.
        var media = type.Split(';')[0].Trim().ToLowerInvariant();
        return media.Length > 0
            && media is not ("application/x-www-form-urlencoded" or "multipart/form-data" or "text/plain");
    }

    /// <summary>Maps a lorbetra://agent link onto the same path and query under this origin; anything else is null.</summary>
    public static string? FromLorbetraScheme(string url)
    {
        if (!Uri.TryCreate(url, UriKind.Absolute, out var u)) return null;
        if (!u.Scheme.Equals("lorbetra", StringComparison.OrdinalIgnoreCase)
            || !u.Host.Equals("agent", StringComparison.OrdinalIgnoreCase))
            return null;
        return Root.TrimEnd('/') + (u.AbsolutePath.Length == 0 ? "/" : u.AbsolutePath) + u.Query;
    }
}
