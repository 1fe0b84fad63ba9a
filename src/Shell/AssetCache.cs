/*
 * Keeps a per-agent folder of cached static asset responses, each stored as two files named by the
 * SHA-256 of the request path: a .bin file with the body and a .json file with the path, ETag and
 * selected headers. Store writes a pair and then evicts the least recently used bodies once the
 * folder exceeds its capacity, and Lookup reads a pair back and refreshes its timestamp. Gathering
 * wraps a response stream so that a body read to its end is handed to Store. One lock per instance
 * serializes lookups, stores, clears and eviction.
 */
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;

namespace Lorbetra.Shell;

/// <summary>A bounded, on-disk cache of a mini-app's static assets, kept per agent and
/// keyed by request path. Entries are stored only when the response carries an ETag.</summary>
public sealed class AssetCache
{
    /// <summary>
    /// Eviction starts above this total and stops at three quarters of it, which is 36 MiB.
    /// </summary>
    public const long Capacity = 48L * 1024 * 1024;           // 48 MiB per agent
    /// <summary>
    /// Matching is ordinal and case-sensitive, so "/JS/app.js" is not cached.
    /// </summary>
    static readonly string[] Prefixes = { "/js/", "/vendor/", "/icons/", "/fonts/",
                                          "/css/", "/branding/", "/img/", "/static/" };
    /// <summary>
    /// Only these headers are written to the .json file; Store drops all others.
    /// </summary>
    static readonly HashSet<string> Keep = new(StringComparer.OrdinalIgnoreCase)
    { "content-type", "etag", "last-modified", "cache-control", "content-length" };

    /// <summary>A cached response: bytes plus the headers worth replaying.</summary>
    public sealed record Entry(string ETag, Dictionary<string, string> Headers, byte[] Body);

    readonly string _dir;
    readonly object _lock = new();

    public AssetCache(string agentId)
    {
        // A null agentId uses the "default" folder.
        _dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "Lorbetra", "assets", agentId ?? "default");
        Directory.CreateDirectory(_dir);
    }

    /// <summary>Asset GETs on the allowlisted prefixes only — HTML, manifests and every other
    /// path pass through untouched.</summary>
    public static bool IsCacheable(string method, string path) =>
        method.Equals("GET", StringComparison.OrdinalIgnoreCase)
        && Prefixes.Any(p => path.StartsWith(p, StringComparison.Ordinal));

    /// <summary>
    /// The key is 64 lowercase hex characters, used as the shared base name of an entry's two
    /// files.
    /// </summary>
    static string Key(string path) =>
        Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(path))).ToLowerInvariant();

    public Entry? Lookup(string path)
    {
        lock (_lock)
        {
            try
            {
                var key = Key(path);
                var meta = Path.Combine(_dir, key + ".json");
                var blob = Path.Combine(_dir, key + ".bin");
                // Both files must exist; a .bin file without its .json file, or the reverse,
                // counts as a miss.
                if (!File.Exists(meta) || !File.Exists(blob)) return null;
                if (JsonNode.Parse(File.ReadAllText(meta)) is not JsonObject o
                    || o["path"]?.GetValue<string>() != path) return null;   // hash collision or stale
                var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                if (o["headers"] is JsonObject hs)
                    foreach (var (k, v) in hs) headers[k] = v?.GetValue<string>() ?? "";
                var body = File.ReadAllBytes(blob);
                // Refreshing the write time on every hit is what makes EvictIfNeeded delete the
                // least recently used bodies first.
                File.SetLastWriteTimeUtc(blob, DateTime.UtcNow);   // LRU touch
                return new Entry(o["etag"]?.GetValue<string>() ?? "", headers, body);
            }
            catch { return null; }   // lint:ok-swallow — corrupt entry is a miss, refill heals it
        }
    }

    public void Store(string path, IDictionary<string, string> headers, byte[] body)
    {
        var etag = headers.FirstOrDefault(h => h.Key.Equals("ETag", StringComparison.OrdinalIgnoreCase)).Value;
        // Responses without an ETag, or with a body over 12 MiB, are not stored.
        if (string.IsNullOrEmpty(etag) || body.Length > 12L * 1024 * 1024) return;
        var hs = new JsonObject();
        // Only headers named in Keep are written, under the name casing they arrived with.
        foreach (var (k, v) in headers) if (Keep.Contains(k)) hs[k] = v;
        var meta = new JsonObject { ["path"] = path, ["etag"] = etag, ["headers"] = hs };
        lock (_lock)
        {
            try
            {
                var key = Key(path);
                var tmp = Path.Combine(_dir, key + ".tmp");
                // The body goes to a .tmp file and is moved over the .bin file, so the .bin file
                // is replaced whole rather than rewritten in place.
                File.WriteAllBytes(tmp, body);
                File.Move(tmp, Path.Combine(_dir, key + ".bin"), overwrite: true);
                // The .json file is written after the body; Lookup needs both files and checks the
                // path inside the .json file.
                File.WriteAllText(Path.Combine(_dir, key + ".json"), meta.ToJsonString());
            }
            catch (Exception e) { Log.Info("asset cache store failed: " + e.Message); }
            // Eviction runs even when the write failed, still under the lock.
            EvictIfNeeded();
        }
    }

    public void Clear()
    {
        lock (_lock)
        {
            // Delete errors are ignored, and the folder is recreated so later stores have
            // somewhere to write.
            try { Directory.Delete(_dir, true); } catch { }
            Directory.CreateDirectory(_dir);
        }
    }

    /// <summary>A pass-through stream that assembles the body as the viewer reads it and stores
    /// the result only once the underlying stream has reached end-of-stream — a response that
    /// fails mid-transfer is never observed to EOF here and is therefore never cached.</summary>
    public Stream Gathering(string path, IDictionary<string, string> headers, Stream body) =>
        new GatheringStream(this, path, new Dictionary<string, string>(headers, StringComparer.OrdinalIgnoreCase), body);

    sealed class GatheringStream : Stream
    {
        readonly AssetCache _cache;
        readonly string _path;
        readonly Dictionary<string, string> _headers;
        readonly Stream _inner;
        readonly MemoryStream _buf = new();
        /// <summary>
        /// _overflow means the body passed the 12 MiB limit; _done means Store has already been
        /// called.
        /// </summary>
        bool _overflow, _done;

        public GatheringStream(AssetCache c, string p, Dictionary<string, string> h, Stream inner)
        { _cache = c; _path = p; _headers = h; _inner = inner; }

        public override bool CanRead => true;
        public override bool CanSeek => false;
        public override bool CanWrite => false;
        public override long Length => throw new NotSupportedException();
        public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
        public override void Flush() { }
        public override long Seek(long o, SeekOrigin s) => throw new NotSupportedException();
        public override void SetLength(long v) => throw new NotSupportedException();
        public override void Write(byte[] b, int o, int c) => throw new NotSupportedException();

        // Only what was actually handed to the reader is eligible — accumulate it as observed,
        // never again from scratch, never before. Stop counting once it exceeds what Store
        // would accept anyway, so a huge body's tail isn't kept around for nothing.
        void Note(byte[] b, int off, int n)
        {
            if (_overflow) return;
            // For example, with 11 MiB buffered, a 2 MiB chunk would make 13 MiB, so the buffer is
            // emptied and this body is never stored.
            if (_buf.Length + n > 12L * 1024 * 1024) { _overflow = true; _buf.SetLength(0); return; }
            _buf.Write(b, off, n);
        }

        // End-of-stream is the only determination; Store itself requires a non-empty ETag
        // and won't keep an oversize body.
        void Finish() { if (_done || _overflow) return; _done = true; _cache.Store(_path, _headers, _buf.ToArray()); }

        public override int Read(byte[] b, int off, int len)
        {
            var n = _inner.Read(b, off, len);
            // A zero-byte read means end-of-stream and is what triggers Finish.
            if (n > 0) Note(b, off, n); else Finish();
            return n;
        }
        public override async Task<int> ReadAsync(byte[] b, int off, int len, CancellationToken ct)
        {
            // A cancelled or failing read throws before Finish runs, so such a body is not stored.
            var n = await _inner.ReadAsync(b.AsMemory(off, len), ct);
            if (n > 0) Note(b, off, n); else Finish();
            return n;
        }
        /// <summary>
        /// Disposing the wrapper also disposes the wrapped response stream, and an unfinished body
        /// is simply dropped.
        /// </summary>
        protected override void Dispose(bool disposing) { if (disposing) _inner.Dispose(); base.Dispose(disposing); }
    }

    void EvictIfNeeded()
    {
        try
        {
            // The total counts every file in the folder, including .json files and any leftover
            // .tmp files.
            var files = new DirectoryInfo(_dir).GetFiles();
            var total = files.Sum(f => f.Length);
            if (total <= Capacity) return;
            // Only .bin lengths are subtracted, oldest write time first, and each body's .json
            // file is deleted with it.
            foreach (var f in files.Where(f => f.Name.EndsWith(".bin")).OrderBy(f => f.LastWriteTimeUtc))
            {
                var len = f.Length;
                f.Delete();
                var meta = Path.Combine(_dir, Path.GetFileNameWithoutExtension(f.Name) + ".json");
                if (File.Exists(meta)) File.Delete(meta);
                total -= len;
                // For example, a 50 MiB total exceeds 48 MiB, so bodies are deleted until at most
                // 36 MiB remain.
                if (total <= Capacity * 3 / 4) break;   // headroom: drop below high-water mark
            }
        }
        catch { }   // lint:ok-swallow — eviction is best-effort hygiene, never a caller error
    }
}
