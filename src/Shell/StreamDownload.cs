/*
 * Downloads one resource in a retry loop: each pass gets a response from the injected opener,
 * copies its body into the stream the begin callback supplies, and after a dropped or failed
 * attempt asks again with a Range header starting at the bytes already written. The first response
 * must be a full 200, which sets the total length and a validator (a strong ETag or
 * Last-Modified). Later responses must be 206 replies that begin exactly at the current offset.
 * The pause callback decides whether to keep retrying, and the stall count resets whenever an
 * attempt writes bytes. Cancel may run on another thread: it sets a flag and disposes the live
 * body so that a blocked read ends.
 */
namespace Lorbetra.Shell;

using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

/// <summary>
/// A download that survives a dying transport.
///
/// The client owns the destination file and offset; the server only answers
/// with Range / ETag / Content-Range.
///
/// Every tunnel request is an independent stream. When a transport dies, we
/// close the body, abort that request, reopen with fresh headers, and send
/// <code>Range: bytes=&lt;offset&gt;-</code> plus <code>If-Range: &lt;validator&gt;</code>.
/// </summary>
public sealed class StreamDownload
{
    /// <summary>
    /// Failure codes carried in Outcome.Code; a bad first response uses "http_" plus its status
    /// instead.
    /// </summary>
    public const string Lost = "lost";              // tunnel stayed down past the budget
    public const string NotResumable = "resume";    // I/O lost and current bytes cannot resume
    public const string Storage = "storage";        // local file unwritable

    /// <summary>
    /// A throw or a null result from the opener counts as a stall, the same as a lost tunnel.
    /// </summary>
    readonly Func<Dictionary<string, string>, Task<Opened>> _open;
    /// <summary>
    /// Called with the content type (empty when absent) and the total (-1 when unknown); RunAsync
    /// disposes the returned stream when it finishes.
    /// </summary>
    readonly Func<string, long, Stream> _begin;
    /// <summary>
    /// Receives (received, total), throttled to once per _progressEveryMs while reading, plus once
    /// at completion, where an unknown total is replaced by the received count.
    /// </summary>
    readonly Action<long, long> _onProgress;
    /// <summary>
    /// Receives the stall count, starting at 1; returning false ends the run with Lost.
    /// </summary>
    readonly Func<int, Task<bool>> _pause;          // attempt → keep retrying?
    readonly int _maxStalls;
    readonly int _progressEveryMs;

    /// <summary>
    /// Volatile because Cancel writes these fields from another thread while RunAsync reads them.
    /// </summary>
    volatile bool _cancelled;
    volatile Stream? _live;
    /// <summary>
    /// Written through Interlocked so that Received and Total read whole values from other threads;
    /// -1 in _total means unknown.
    /// </summary>
    long _received;
    long _total = -1;

    public long Received => Interlocked.Read(ref _received);
    public long Total => Interlocked.Read(ref _total);

    public StreamDownload(
        Func<Dictionary<string, string>, Task<Opened>> open,
        Func<string, long, Stream> begin,
        Action<long, long> onProgress,
        Func<int, Task<bool>> pause,
        int maxStalls = 5,
        int progressEveryMs = 250)
    {
        _open = open;
        _begin = begin;
        _onProgress = onProgress;
        _pause = pause;
        _maxStalls = maxStalls;
        _progressEveryMs = progressEveryMs;
    }

    /// <summary>Stop now and close the live body.</summary>
    public void Cancel()
    {
        // The flag is set before the body is disposed, so the read failure this causes is reported
        // as Cancelled rather than as a stall.
        _cancelled = true;
        try { _live?.Dispose(); } catch { }
    }

    /// <summary>One tunnel request.</summary>
    public sealed record Opened(int Status, IReadOnlyDictionary<string, string> Headers, Stream Body);

    public enum Result { Done, Cancelled, Failed }

    /// <summary>Code is "" for Done and Cancelled.</summary>
    public sealed record Outcome(Result Result, string Code = "");

    public async Task<Outcome> RunAsync()
    {
        Stream? dest = null;
        string? validator = null;
        int stalls = 0;
        // One 64 KiB buffer is reused across every attempt.
        var buf = new byte[65536];
        long lastTick = 0;

        try
        {
            while (true)
            {
                if (_cancelled) return new(Result.Cancelled);

                var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase) { ["Accept"] = "*/*" };
                // Nothing written yet means a plain full request. If a 200 attempt delivered zero
                // bytes, the retry repeats the first-response path, and dest ??= keeps the
                // existing stream instead of calling _begin again.
                if (_received > 0)
                {
                    headers["Range"] = $"bytes={_received}-";
                    // With If-Range, a server whose resource changed answers 200 with the whole
                    // body, which the 206 check below rejects as NotResumable.
                    if (validator != null) headers["If-Range"] = validator;
                }

                Opened? r = null;
                try { r = await _open(headers).ConfigureAwait(false); }
                catch { r = null; }

                if (_cancelled) { try { r?.Body.Dispose(); } catch { } return new(Result.Cancelled); }

                if (r == null)
                {
                    // With _maxStalls 5, the sixth consecutive stall fails at once without calling
                    // _pause.
                    if (++stalls > _maxStalls || !await _pause(stalls).ConfigureAwait(false))
                        return new(Result.Failed, Lost);
                    continue;
                }

                // Published so that Cancel can dispose the body that is being read.
                _live = r.Body;
                var ioError = false;
                // Compared after reading to tell whether this attempt made progress.
                var before = _received;

                try
                {
                    if (_received == 0)
                    {
                        if (r.Status != 200)   // the first request must be a full response
                            return new(Result.Failed, "http_" + r.Status);
                        Interlocked.Exchange(ref _total, long.TryParse(Header(r, "Content-Length"), out var cl) ? cl : -1);
                        // A weak ETag cannot validate a range; fall back to Last-Modified.
                        var tag = Header(r, "ETag");
                        validator = (string.IsNullOrEmpty(tag) || tag.StartsWith("W/", StringComparison.Ordinal))
                            ? (Header(r, "Last-Modified") is { Length: > 0 } lm ? lm : null)
                            : tag;
                        dest ??= _begin(Header(r, "Content-Type") ?? "", _total);
                    }
                    else
                    {
                        var cr = Header(r, "Content-Range") ?? "";
                        // The validator no longer matched, or the server ignored the range.
                        if (r.Status != 206 || !cr.StartsWith($"bytes {_received}-", StringComparison.Ordinal))
                            return new(Result.Failed, NotResumable);
                        // The text after the last slash is the total; "*" fails to parse, so the
                        // total stays unknown.
                        var slash = cr.LastIndexOf('/');    // learn the total from Content-Range when it was unknown
                        if (_total < 0 && slash >= 0 && long.TryParse(cr[(slash + 1)..], out var t)) Interlocked.Exchange(ref _total, t);
                    }

                    if (dest == null) return new(Result.Failed, Storage);

                    while (true)
                    {
                        int n;
                        // A read failure is treated as a transport drop and leads to a retry; a
                        // write failure reaches the outer catch as Storage.
                        try { n = r.Body.Read(buf, 0, buf.Length); }
                        catch (Exception) { ioError = true; break; }
                        if (n <= 0) break;
                        dest.Write(buf, 0, n);
                        Interlocked.Add(ref _received, n);

                        var now = Environment.TickCount64;
                        if (now - lastTick >= _progressEveryMs)
                        {
                            lastTick = now;
                            _onProgress(_received, _total);
                        }
                    }
                }
                finally
                {
                    // This finally block also runs on the early returns above, so the body is
                    // released on those paths too.
                    _live = null;
                    try { r.Body.Dispose(); } catch { }
                }

                if (_cancelled) return new(Result.Cancelled);

                // Done when the known total is reached; with no total, when the stream ended cleanly.
                if (_total >= 0 ? _received >= _total : !ioError)
                {
                    try { dest?.Flush(); } catch { return new(Result.Failed, Storage); }
                    _onProgress(_received, _total >= 0 ? _total : _received);
                    return new(Result.Done);
                }

                // Without a validator, bytes already written cannot be resumed.
                if (_received > 0 && validator == null)
                    return new(Result.Failed, NotResumable);

                // The stall budget therefore counts consecutive attempts that wrote nothing.
                if (_received > before) stalls = 0;
                if (++stalls > _maxStalls || !await _pause(stalls).ConfigureAwait(false))
                    return new(Result.Failed, Lost);
            }
        }
        catch (Exception)
        {
            // Failures from _begin, Write or the callbacks land here and are reported as Storage
            // unless the run was cancelled.
            return _cancelled ? new(Result.Cancelled) : new(Result.Failed, Storage);
        }
        finally
        {
            try { dest?.Dispose(); } catch { }
        }
    }

    /// <summary>
    /// Case-insensitive linear search that returns the first match, trimmed.
    /// </summary>
    static string? Header(Opened r, string name)
    {
        foreach (var (k, v) in r.Headers)
            if (k.Equals(name, StringComparison.OrdinalIgnoreCase)) return v.Trim();
        return null;
    }
}
