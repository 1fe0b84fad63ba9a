/*
 * Holds cookies from Set-Cookie headers in memory, keyed by name and path, and serves them back as
 * a Cookie header or as single values for a request path. Store splits and parses raw header
 * lines, removes cookies whose expiry has passed and replaces the rest, while Live drops expired
 * entries and matches paths. When an account is given, the constructor loads that account's saved
 * entries from SecureStore, and every change writes a snapshot back, keeping only cookies that
 * carry an expiry. StoreSession seeds the saved jar for an account without needing a live
 * instance.
 */
using System.Text;
using System.Text.Json;

namespace Lorbetra.Shell;

/// <summary>The agent's auth cookies, kept apart from the browser's.
/// The agent's login cookie and the app's CSRF token live here instead of in
/// the browser, persisted per account when one is given.</summary>
public sealed class CookieJar
{
    private readonly string? _persistAccount;
    /// <summary>
    /// The key is the name, a \x01 separator and the path, so one name at two paths gives two
    /// entries and a repeat at the same path replaces the old one; guarded by _lock.
    /// </summary>
    private readonly Dictionary<string, Entry> _jar = new();
    private readonly object _lock = new();

    public CookieJar(string? persistAccount = null)
    {
        _persistAccount = persistAccount;
        if (persistAccount == null) return;
        var json = SecureStore.Get(persistAccount);
        if (json == null) return;
        try
        {
            // Saved JSON that fails to deserialise is swallowed by the catch and leaves the jar
            // empty; entries already past their expiry are dropped on load, and a missing expiry
            // counts as never expiring.
            var list = JsonSerializer.Deserialize<List<Entry>>(json) ?? [];
            var now = DateTime.UtcNow;
            foreach (var e in list)
                if ((e.Expires ?? DateTime.MaxValue) > now) _jar[e.Name + "\x01" + e.Path] = e;
        }
        catch { }
    }

    public void Store(IDictionary<string, string> headers)
    {
        // Header names match case-insensitively, and each value may hold several cookies, which
        // Split separates.
        var raws = headers.Where(h => h.Key.Equals("Set-Cookie", StringComparison.OrdinalIgnoreCase))
            .SelectMany(h => Split(h.Value)).ToList();
        if (raws.Count == 0) return;
        List<Entry> snap;
        lock (_lock)
        {
            var now = DateTime.UtcNow;
            foreach (var raw in raws)
            {
                var e = Parse(raw, now);
                if (e == null) continue;
                var key = e.Name + "\x01" + e.Path;
                // A null Expires compares false here, so session cookies are kept; Max-Age=0 or a
                // past Expires deletes the entry with the same name and path.
                if (e.Expires <= now) _jar.Remove(key); else _jar[key] = e;
            }
            // The snapshot is taken inside the lock and persisted outside it, so serialising and
            // SecureStore never run while the lock is held.
            snap = _jar.Values.ToList();
        }
        Persist(snap);
    }

    /// <summary>The Cookie header for a request - the agent's HttpClient can't
    /// see this jar on its own.</summary>
    public string? CookieHeader(string? requestPath)
    {
        var live = Live(requestPath);
        return live.Count == 0 ? null : string.Join("; ", live.Select(e => e.Name + "=" + e.Value));
    }

    /// <summary>One cookie's value for this request, or null if it isn't held.</summary>
    public string? Value(string name, string? requestPath) =>
        Live(requestPath).FirstOrDefault(e => e.Name == name)?.Value;

    public void Clear()
    {
        lock (_lock) _jar.Clear();
        // An empty list makes Persist hand SecureStore null for this account.
        Persist(new());
    }

    /// <summary>A login or device pairing, stored before the agent's HttpClient
    /// is up: the session cookie and the CSRF token both expire after
    /// <paramref name="maxAge"/> seconds (at least a minute).</summary>
    public static void StoreSession(string account, string name, string value, string csrf, int maxAge)
    {
        // The new jar first loads whatever is already saved for the account, so other stored
        // cookies survive this write.
        var jar = new CookieJar(account);
        // Example: maxAge 30 gives an expiry 60 seconds from now; maxAge 3600 gives one hour.
        var expires = DateTime.UtcNow.AddSeconds(Math.Max(60, maxAge));
        List<Entry> snap;
        lock (jar._lock)
        {
            jar._jar[name + "\x01/"] = new Entry { Name = name, Value = value, Path = "/", Expires = expires };
            // With an empty csrf only the session cookie is written, and a csrf_token already
            // saved stays as it was.
            if (csrf.Length > 0) jar._jar["csrf_token\x01/"] =
                new Entry { Name = "csrf_token", Value = csrf, Path = "/", Expires = expires };
            snap = jar._jar.Values.ToList();
        }
        jar.Persist(snap);
    }

    private List<Entry> Live(string? requestPath)
    {
        // A null or empty path is treated as the root, which only matches cookies whose Path is /.
        var reqPath = string.IsNullOrEmpty(requestPath) ? "/" : requestPath;
        var now = DateTime.UtcNow; // cookies arrive here as UTC, whatever Kind they wear
        lock (_lock)
        {
            return _jar.Values.Where(e =>
            {
                if (e.Expires <= now) return false;
                // Example: an entry with Path /app matches /app itself and /app/x through the
                // prefix /app/, but not /apple.
                if (e.Path == "/" || reqPath == e.Path) return true;
                return reqPath.StartsWith(e.Path.EndsWith('/') ? e.Path : e.Path + "/", StringComparison.Ordinal);
            }).ToList();
        }
    }

    private void Persist(List<Entry> entries)
    {
        if (_persistAccount == null) return;
        // Session cookies, with a null Expires, are left out, so they last only as long as this
        // instance.
        var keep = entries.Where(e => e.Expires != null).ToList();
        SecureStore.Set(_persistAccount, keep.Count == 0 ? null : JsonSerializer.Serialize(keep));
    }

    /// <summary>Two Set-Cookie headers can share one line in HttpResponseMessage's
    /// header map. Commas also occur inside an Expires date, so a split only
    /// happens where the next chunk can only be a cookie name= - without this an
    /// expired line could land in the middle of a real cookie and overwrite it.</summary>
    public static List<string> Split(string value)
    {
        var parts = new List<string>();
        // Each newline-separated line is scanned on its own; empty parts are removed after
        // trimming.
        foreach (var line in value.Split('\n'))
        {
            var sb = new StringBuilder();
            for (var i = 0; i < line.Length; i++)
            {
                var ch = line[i];
                if (ch == ',')
                {
                    var rest = line[(i + 1)..].TrimStart(' ');
                    var eq = rest.IndexOf('=');
                    // Splits only when the text after the comma reaches an = with no ;, space or
                    // comma before it. Example: in a=1; Expires=Wed, ... GMT, b=2 the comma after
                    // the weekday stays because the text up to the next = holds spaces, while the
                    // comma before b=2 splits.
                    if (eq > 0 && rest[..eq].IndexOfAny([';', ' ', ',']) < 0)
                    {
                        parts.Add(sb.ToString());
                        sb.Clear();
                        continue;
                    }
                }
                sb.Append(ch);
            }
            parts.Add(sb.ToString());
        }
        return parts.Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
    }

    public static Entry? Parse(string raw, DateTime now)
    {
        var pieces = raw.Split(';').Select(p => p.Trim()).ToList();
        var first = pieces[0];
        var eq = first.IndexOf('=');
        if (eq < 0) return null;
        var name = first[..eq].Trim();
        var value = first[(eq + 1)..];
        // Only a value wrapped in a pair of double quotes is unwrapped; a lone quote stays.
        if (value.Length >= 2 && value.StartsWith('"') && value.EndsWith('"')) value = value[1..^1];
        if (name.Length == 0) return null;
        var path = "/";
        DateTime? expires = null;
        int? maxAge = null;
        // Only path, max-age and expires are recognised, compared case-insensitively; any other
        // attribute, such as Domain, is ignored. A Path not starting with / leaves the default /,
        // and an unparsable Max-Age is skipped.
        foreach (var attr in pieces.Skip(1).Where(a => a.Length > 0))
        {
            var kv = attr.Split('=', 2);
            var k = kv[0].ToLowerInvariant();
            var v = kv.Length > 1 ? kv[1].Trim() : "";
            switch (k)
            {
                case "path":
                    if (v.StartsWith('/')) path = v;
                    break;
                case "max-age":
                    if (int.TryParse(v, out var s)) maxAge = s;
                    break;
                case "expires":
                    // An unparsable date yields null, which makes the cookie a session cookie
                    // unless Max-Age is present.
                    expires = HttpDate(v);
                    break;
            }
        }
        // Max-Age wins over Expires, exactly as RFC 6265 §5.3 orders it.
        if (maxAge is { } age) expires = now.AddSeconds(age);
        return new Entry { Name = name, Value = value, Path = path, Expires = expires };
    }

    private static DateTime? HttpDate(string s)
    {
        string[] formats = ["ddd, dd MMM yyyy HH:mm:ss 'GMT'", "ddd, dd-MMM-yyyy HH:mm:ss 'GMT'", "ddd, dd-MMM-yy HH:mm:ss 'GMT'"];
        // AssumeUniversal with AdjustToUniversal returns a UTC DateTime, matching the UtcNow
        // comparisons elsewhere; the formats cover the space-separated form and dashed forms with
        // four- and two-digit years.
        return DateTime.TryParseExact(s, formats, System.Globalization.CultureInfo.InvariantCulture,
            System.Globalization.DateTimeStyles.AssumeUniversal | System.Globalization.DateTimeStyles.AdjustToUniversal,
            out var dt)
            ? dt : null;
    }

    public sealed class Entry
    {
        public string Name { get; set; } = "";
        public string Value { get; set; } = "";
        public string Path { get; set; } = "/";
        /// <summary>Null for session cookies (no Expires/Max-Age attribute).</summary>
        public DateTime? Expires { get; set; }
    }
}
