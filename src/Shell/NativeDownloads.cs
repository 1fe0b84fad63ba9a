/*
 * Runs page-requested downloads through a supplied opener, restricting each request to a path and
 * query on the page's own origin. Start registers a job keyed by agent and path, or attaches the
 * caller to a running one, and launches RunAsync. RunAsync streams into a uniquely named partial
 * file in the Downloads folder, then renames it to a free final name or deletes it. Every listener
 * of a job receives progress and a final state as a script calling window.__lorbetraDl. The Jobs
 * dictionary is shared state under one lock, and a dedicated thread keeps the system awake from
 * the first registered job until the last is removed.
 */
using System.IO;
using System.Runtime.InteropServices;
using System.Text.Json;

namespace Lorbetra.Shell;

/// <summary>
/// Native downloads, same-origin only.
///
/// The page calls a LorbetraShell binding (a js-to-native message), and this class
/// re-downloads through the cookie-carrying agent HttpClient using path + query
/// only, so a cross-origin absolute URL can never receive the cookie. The file
/// streams to disk while SetThreadExecutionState(CONTINUOUS|SYSTEM_REQUIRED)
/// holds for the whole transfer, and the finished file is handed back to the
/// caller.
/// </summary>
public static class NativeDownloads
{
    /// <summary>
    /// Id is echoed back into the page script so the page can route the update to its callback;
    /// Eval runs that script in the page that asked.
    /// </summary>
    public sealed record Listener(string Id, Action<string> Eval);

    /// <summary>
    /// Listeners are changed only under lock(Jobs); Transfer stays null until RunAsync has built
    /// the transfer.
    /// </summary>
    private sealed class Job
    {
        public required string Key;
        public required string Name;
        public StreamDownload? Transfer;
        public readonly List<Listener> Listeners = new();
    }

    /// <summary>
    /// Keyed by agent key and path plus query; also the lock for job state and for switching
    /// KeepAwake.
    /// </summary>
    private static readonly Dictionary<string, Job> Jobs = new();

    /// <summary>Bound to the lorbetra-download message from native-bindings.js.
    /// Same agent, same path already downloading: the caller joins it instead
    /// of starting a second stream, and hears the running transfer's progress
    /// at once.</summary>
    public static void Start(Listener listener, string url, string name, string agentKey,
        Uri pageOrigin, Func<string, Dictionary<string, string>?, Task<StreamDownload.Opened>> open,
        Func<bool> routeUp, Action<string, string> onSaved)
    {
        // A rejected address is reported to this caller alone, and no job is created.
        var pathQuery = OwnPath(url, pageOrigin);
        if (pathQuery == null)
        {
            Tell([listener], "error", 0, 0, "address");
            return;
        }
        var key = agentKey + "|" + pathQuery;
        Job job;
        lock (Jobs)
        {
            if (Jobs.TryGetValue(key, out var live))
            {
                // A joining caller's name is not used: the file is saved under the name given by
                // whoever started the job. If Transfer is not yet assigned, the joiner gets no
                // immediate progress and waits for the next update.
                live.Listeners.Add(listener);
                if (live.Transfer is { } t)
                    Tell([listener], "progress", t.Received, t.Total, "");
                return;
            }
            job = new Job { Key = key, Name = name, Listeners = { listener } };
            Jobs[key] = job;
            // Called under the same lock as the KeepAwake(false) in RunAsync, so switching on and
            // off never interleave.
            KeepAwake(true);
        }
        // Not awaited: the caller learns the outcome only through its listener.
        _ = Task.Run(() => RunAsync(job, pathQuery, open, routeUp, onSaved));
    }

    private static async Task RunAsync(Job job, string pathQuery,
        Func<string, Dictionary<string, string>?, Task<StreamDownload.Opened>> open,
        Func<bool> routeUp, Action<string, string> onSaved)
    {
        // Both stay null until the file-opening callback runs; the cleanup below relies on null
        // meaning nothing was written to disk.
        string? partial = null, folder = null;
        var transfer = new StreamDownload(
            headers => open(pathQuery, headers),
            (_, _) =>
            {
                // Opened only when the transfer asks for it, not up front.
                folder = DownloadsFolder();
                Directory.CreateDirectory(folder);
                // Example: the name report.pdf gives report.pdf.<eight hex
                // characters>.milidownload; CreateNew throws rather than reuse an existing file.
                partial = Path.Combine(folder,
                    SafeName(job.Name) + "." + Guid.NewGuid().ToString("N")[..8] + ".milidownload");
                return new FileStream(partial, FileMode.CreateNew, FileAccess.Write, FileShare.Read, 64 * 1024);
            },
            (received, total) => Tell(Snapshot(job), "progress", received, total, ""),
            async attempt =>
            {
                // Waits up to a minute for the route to come back, then backs
                // off a little longer per attempt before retrying.
                for (var waited = 0; !routeUp() && waited < 60_000; waited += 500)
                    await Task.Delay(500).ConfigureAwait(false);
                // The loop above polls every 500 ms, at most 120 times; a route still down after
                // that returns false so no retry follows.
                if (!routeUp()) return false;
                // Example: attempt 1 waits 500 ms, attempt 3 waits 1.5 s, and attempt 5 or later
                // caps at 2.5 s.
                await Task.Delay(Math.Min(attempt, 5) * 500).ConfigureAwait(false);
                return true;
            },
            attempts: 5, idleTimeoutSeconds: 250);
        // Assigned before the run starts so callers joining mid-transfer can read Received and
        // Total.
        job.Transfer = transfer;
        StreamDownload.Outcome outcome;
        try
        {
            outcome = await transfer.RunAsync().ConfigureAwait(false);
        }
        catch (Exception ex)
        {
            Log.Info("download failed: " + ex.Message);
            // Any exception escaping the transfer is reported as a failure with code storage.
            outcome = new StreamDownload.Outcome(StreamDownload.Result.Failed, "storage");
        }
        List<Listener> listeners;
        lock (Jobs)
        {
            // Removal and the listener copy happen together under the lock, so every caller that
            // joined before removal hears the final state, and one arriving later starts a new
            // job.
            Jobs.Remove(job.Key);
            listeners = [.. job.Listeners];
            // Only the last open job releases the awake thread.
            if (Jobs.Count == 0) KeepAwake(false);
        }
        switch (outcome.Result)
        {
            // A Done outcome with no partial file matches no case above the default and is
            // reported there as an error.
            case StreamDownload.Result.Done when partial != null && folder != null:
                // FreeName picks a free name, then Move with no overwrite, so a
                // name taken in the meantime fails instead of clobbering that file.
                try
                {
                    var final = FreeName(folder, SafeName(job.Name));
                    File.Move(partial, final);
                    // Listeners hear done before onSaved receives the final file's name and full
                    // path.
                    Tell(listeners, "done", transfer.Received, transfer.Total, "");
                    try { onSaved(Path.GetFileName(final), final); }
                    catch { } // never willing to spoil the page's own success
                }
                catch (Exception ex)
                {
                    Log.Info("download could not be moved into place: " + ex.Message);
                    TryDelete(partial);
                    Tell(listeners, "error", transfer.Received, transfer.Total, "storage");
                }
                break;
            case StreamDownload.Result.Cancelled:
                TryDelete(partial);
                Tell(listeners, "cancelled", transfer.Received, transfer.Total, "");
                break;
            default:
                Log.Info($"download failed after {transfer.Received} bytes: {outcome.Code}");
                TryDelete(partial);
                Tell(listeners, "error", transfer.Received, transfer.Total,
                    outcome.Code.Length > 0 ? outcome.Code : "storage");
                break;
        }
    }

    /// <summary>
    /// Copies the list under the lock so Tell can iterate while another caller joins.
    /// </summary>
    private static List<Listener> Snapshot(Job job) { lock (Jobs) return [.. job.Listeners]; }

    /// <summary>Every caller waiting on this transfer, not just its first -
    /// each page's own bell lives in its own runtime.</summary>
    private static void Tell(IEnumerable<Listener> listeners, string state, long received, long total, string message)
    {
        foreach (var l in listeners)
        {
            // Id, state and message are JSON-serialised into JavaScript string literals; the
            // numbers are appended as they are, with a negative total sent as 0.
            var script = "window.__lorbetraDl && window.__lorbetraDl(" + JsonSerializer.Serialize(l.Id) + ", "
                + JsonSerializer.Serialize(state) + ", " + received + ", " + Math.Max(total, 0) + ", "
                + JsonSerializer.Serialize(message) + ");";
            try { l.Eval(script); }
            catch { } // that page's runtime may be gone - the others still hear
        }
    }

    // --- pure rules ----------------------------------------------------------

    /// <summary>Path + query if <paramref name="url"/> is this page's own
    /// origin, else null. The agent base can go stale at any login, so a
    /// resolved absolute URL that happened to point at another agent would
    /// ship this agent's cookie there; path + query pins the request to ours.</summary>
    public static string? OwnPath(string url, Uri pageOrigin)
    {
        if (!Uri.TryCreate(pageOrigin, url, out var resolved)) return null;
        if (!resolved.Scheme.Equals(pageOrigin.Scheme, StringComparison.OrdinalIgnoreCase)
            || !resolved.Host.Equals(pageOrigin.Host, StringComparison.OrdinalIgnoreCase)
            || resolved.Port != pageOrigin.Port) return null;
        return (resolved.AbsolutePath.Length == 0 ? "/" : resolved.AbsolutePath) + resolved.Query;
    }

    /// <summary>A single component, safe on every Windows filesystem:
    /// control characters and \ / : * ? " &lt; &gt; | neutralised, trailing
    /// dots and spaces trimmed (they silently vanish in path handling),
    /// reserved device names prefixed, capped well inside MAX_PATH.</summary>
    public static string SafeName(string name)
    {
        // Example: a:b?.txt. becomes a_b_.txt after replacement and trimming of the trailing dot.
        var n = new string(name.Select(c => c < 0x20 || "\\/:*?\"<>|".Contains(c) ? '_' : c).ToArray()).Trim().TrimEnd('.', ' ');
        // Truncation can expose new trailing dots or spaces, so they are trimmed again.
        if (n.Length > 120) n = n[..120].TrimEnd('.', ' ');
        if (n.Length == 0) n = "file";
        var bare = Path.GetFileNameWithoutExtension(n).ToUpperInvariant();
        // Checks the uppercased stem only: con.txt becomes _con.txt and COM1.log becomes
        // _COM1.log, while COM10 is left alone because its stem has five characters.
        if (bare is "CON" or "PRN" or "AUX" or "NUL" || bare.Length == 4 && (bare.StartsWith("COM") || bare.StartsWith("LPT")) && char.IsDigit(bare[3]))
            n = "_" + n;
        return n;
    }

    /// <summary>Windows convention: a collision gets "name (1).ext".</summary>
    public static string FreeName(string folder, string name)
    {
        var path = Path.Combine(folder, name);
        // A folder with the same name also counts as taken.
        if (!File.Exists(path) && !Directory.Exists(path)) return path;
        var stem = Path.GetFileNameWithoutExtension(name);
        var ext = Path.GetExtension(name);
        // Example: if report.pdf and report (1).pdf exist, report (2).pdf is returned; after 9,999
        // taken numbers an eight-character random suffix is used instead.
        for (var i = 1; i < 10_000; i++)
        {
            var candidate = Path.Combine(folder, $"{stem} ({i}){ext}");
            if (!File.Exists(candidate) && !Directory.Exists(candidate)) return candidate;
        }
        return Path.Combine(folder, stem + " " + Guid.NewGuid().ToString("N")[..8] + ext);
    }

    private static void TryDelete(string? path)
    {
        if (path == null) return; // never opened - nothing on disk to clean
        try { File.Delete(path); }
        catch { } // already gone is the state we want
    }

    // --- Windows bits --------------------------------------------------------

    private static readonly Guid FolderDownloads = new("374DE290-123F-4565-9164-39C4925E467B");

    [DllImport("shell32.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
    private static extern int SHGetKnownFolderPath([MarshalAs(UnmanagedType.LPStruct)] Guid rfid, uint dwFlags, IntPtr hToken, out IntPtr ppszPath);

    /// <summary>The Downloads folder, wherever it actually lives - a redirected
    /// folder makes the classic path wrong.</summary>
    private static string DownloadsFolder()
    {
        try
        {
            // Success is an HRESULT of 0 with a non-null pointer; the shell allocates the string
            // with the COM task allocator, and it is freed here whether or not it was usable.
            if (SHGetKnownFolderPath(FolderDownloads, 0, IntPtr.Zero, out var p) == 0 && p != IntPtr.Zero)
            {
                try
                {
                    var path = Marshal.PtrToStringUni(p);
                    if (!string.IsNullOrEmpty(path)) return path;
                }
                finally { Marshal.FreeCoTaskMem(p); }
            }
        }
        catch { } // fall through to the classic path
        // Reached when the call fails, throws or returns an empty path.
        return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads");
    }

    // SetThreadExecutionState is thread-affine - set and released on
    // different pool threads it would never release. A single dedicated
    // thread holds CONTINUOUS|SYSTEM_REQUIRED while any download is open.
    private static Thread? _awake;
    /// <summary>
    /// Reset before a thread starts and set to release it; the thread blocks on it.
    /// </summary>
    private static readonly ManualResetEventSlim AwakeStop = new(false);

    /// <summary>
    /// The ES_CONTINUOUS and ES_SYSTEM_REQUIRED flags of SetThreadExecutionState.
    /// </summary>
    private const uint EsContinuous = 0x80000000;
    private const uint EsSystemRequired = 0x00000001;

    [DllImport("kernel32.dll")]
    private static extern uint SetThreadExecutionState(uint esFlags);

    /// <summary>Is a transfer still open?</summary>
    public static bool Busy { get { lock (Jobs) return Jobs.Count > 0; } }

    private static void KeepAwake(bool on)
    {
        // Any failure here is swallowed, so a download still runs if the system cannot be kept
        // awake.
        try
        {
            if (on)
            {
                // Already running: a further job reuses the same thread.
                if (_awake != null) return;
                AwakeStop.Reset();
                _awake = new Thread(() =>
                {
                    try
                    {
                        SetThreadExecutionState(EsContinuous | EsSystemRequired); // the thread is the request's owner
                        AwakeStop.Wait();
                        // ES_CONTINUOUS alone clears the system-required request on the same
                        // thread that made it.
                        SetThreadExecutionState(EsContinuous);
                    }
                    catch { }
                }) { IsBackground = true, Name = "lorbetra-download-awake" };
                // As a background thread it does not keep the process alive at exit.
                _awake.Start();
            }
            else
            {
                // Releases the thread and forgets it; a later KeepAwake(true) creates a fresh one.
                AwakeStop.Set();
                _awake = null;
            }
        }
        catch { }
    }

    /// <summary>Injected into every loaded document. The page posts a
    /// lorbetra-download message over the WebView2 channel, and window.__lorbetraDl is
    /// the return path for the progress lines.</summary>
    public const string Js = @"
(function () {
  var S = window.LorbetraShell, W = window.chrome && window.chrome.webview;
  if (!S || !W || S.download) return;
  var cbs = {}, seq = 0;
  window.__lorbetraDl = function (id, state, received, total, message) {
    var cb = cbs[id];
    if (!cb) return;
    if (state !== 'progress') delete cbs[id];
    try { cb({ state: state, received: received, total: total, message: message || '' }); }
    catch (e) { console.error('download callback failed', e); }
  };
  S.download = function (url, name, cb) {
    var id = 'd' + (++seq) + '-' + Date.now();
    cbs[id] = (typeof cb === 'function') ? cb : function () {};
    W.postMessage({ type: 'lorbetra-download', id: id, url: String(url), name: String(name || 'file') });
    return id;
  };
})();";
}
