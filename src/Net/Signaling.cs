/*
 * Runs one signaling session over a WebSocket: Connect starts a background task that opens the
 * socket, sends a connect message with both IDs, and then reads whole text messages until the
 * socket closes. Each message is parsed as JSON and dispatched on its type field; pings are
 * answered with pongs and the other known types are raised through OnEvent. The session ID from
 * the connected message gates SendSignal and the bye that Close sends. All sends share one
 * semaphore, so only one send is in flight at a time. Close sets a flag that ends the receive loop
 * and silences close and network-failure events, then cancels and disposes the socket.
 */
using System.Net.WebSockets;
using System.Text;
using System.Text.Json.Nodes;

namespace Lorbetra.Net;

/// <summary>
/// WebSocket client for the signaling endpoint (<c>/v1/app/ws</c>).
/// Events are delivered on the receive thread — the caller must marshal to
/// the UI thread itself.
/// </summary>
public sealed class Signaling
{
    private readonly Uri _url;
    private readonly ClientWebSocket _ws = new();
    private readonly CancellationTokenSource _cts = new();
    private readonly SemaphoreSlim _sendLock = new(1, 1);
    private string? _sessionId;
    /// <summary>
    /// Marked volatile because Close sets it on the caller's thread while the receive task reads
    /// it.
    /// </summary>
    private volatile bool _closed;

    public event Action<Event>? OnEvent;

    public Signaling(string baseUrl)
    {
        // The trailing slash is trimmed first so the appended path has a single separator; the
        // http and https schemes map to ws and wss.
        var url = baseUrl.Trim().TrimEnd('/')
            .Replace("https://", "wss://").Replace("http://", "ws://");
        _url = new Uri(url + "/v1/app/ws");
    }

    /// <summary>Connect and pair with the agent.</summary>
    public void Connect(string numericId, string deviceId)
    {
        // Fire-and-forget: Connect returns at once, and success or failure reaches the caller only
        // through OnEvent.
        _ = Task.Run(async () =>
        {
            try
            {
                await _ws.ConnectAsync(_url, _cts.Token);
                await SendAsync(new JsonObject
                {
                    ["type"] = "connect",
                    ["numeric_id"] = numericId,
                    ["device_id"] = deviceId,
                });
                // The connect message goes out before any read, and this await lasts for the whole
                // session.
                await ReceiveLoop();
            }
            catch (OperationCanceledException) { }
            catch (Exception ex)
            {
                // Cancellation from Close lands in the catch above; other errors after Close are
                // dropped here so a deliberate shutdown doesn't surface as a network failure.
                if (!_closed)
                    OnEvent?.Invoke(new Event.Failed("network", ex.Message));
            }
        });
    }

    private async Task ReceiveLoop()
    {
        // A message longer than 64 KiB arrives over several reads, and its chunks are joined in sb
        // until EndOfMessage.
        var buf = new byte[64 * 1024];
        var sb = new StringBuilder();
        while (!_closed && _ws.State == WebSocketState.Open)
        {
            sb.Clear();
            WebSocketReceiveResult res;
            do
            {
                res = await _ws.ReceiveAsync(buf, _cts.Token);
                if (res.MessageType == WebSocketMessageType.Close)
                {
                    // A close frame ends the loop; Closed is raised only when Close was not called
                    // locally.
                    if (!_closed) OnEvent?.Invoke(new Event.Closed());
                    return;
                }
                sb.Append(Encoding.UTF8.GetString(buf, 0, res.Count));
            } while (!res.EndOfMessage);

            Handle(sb.ToString());
        }
    }

    private void Handle(string text)
    {
        JsonObject? msg;
        // Text that isn't valid JSON, or isn't a JSON object, is silently dropped.
        try { msg = JsonNode.Parse(text) as JsonObject; } catch { return; }
        if (msg == null) return;

        // A missing type becomes an empty string, so it matches no case and the message is
        // ignored, as are unknown types.
        switch (msg["type"]?.GetValue<string>() ?? "")
        {
            case "ping":
                // The pong is not awaited, so the receive loop never waits on a send.
                _ = SendAsync(new JsonObject { ["type"] = "pong" });
                break;
            case "connected":
                // A missing session_id becomes an empty string, which still counts as connected
                // for SendSignal and Close.
                _sessionId = msg["session_id"]?.GetValue<string>() ?? "";
                OnEvent?.Invoke(new Event.Connected(_sessionId, ParseIce(msg)));
                break;
            case "signal":
                // A missing or non-object payload is passed on as an empty object.
                OnEvent?.Invoke(new Event.Signal(msg["payload"] as JsonObject ?? new JsonObject()));
                break;
            case "peer_gone":
                OnEvent?.Invoke(new Event.PeerGone());
                break;
            case "error":
                OnEvent?.Invoke(new Event.Failed(
                    msg["code"]?.GetValue<string>() ?? "error",
                    msg["message"]?.GetValue<string>() ?? ""));
                break;
        }
    }

    private static IceServer[] ParseIce(JsonObject msg)
    {
        // Without an ice_servers array, the result is an empty array.
        if (msg["ice_servers"] is not JsonArray arr) return Array.Empty<IceServer>();
        var list = new List<IceServer>();
        foreach (var n in arr)
        {
            if (n is not JsonObject o) continue;
            var urls = new List<string>();
            // urls may be one string or an array of strings; entries that aren't strings are
            // skipped.
            if (o["urls"] is JsonValue v && v.TryGetValue<string>(out var one)) urls.Add(one);
            else if (o["urls"] is JsonArray a)
                foreach (var u in a)
                    if (u is JsonValue uv && uv.TryGetValue<string>(out var us)) urls.Add(us);

            // Empty strings become null, so blank and absent credentials look the same to callers.
            string? Str(string key)
            {
                var s = o[key]?.GetValue<string>();
                return string.IsNullOrEmpty(s) ? null : s;
            }

            list.Add(new IceServer(
                urls.ToArray(),
                Str("username"),
                Str("credential")));
        }
        return list.ToArray();
    }

    /// <summary>Send an SDP/ICE payload to the agent.</summary>
    public void SendSignal(JsonObject payload)
    {
        // Signals sent before the connected message arrives are dropped without notice.
        if (_sessionId == null) return;
        _ = SendAsync(new JsonObject
        {
            ["type"] = "signal",
            ["session_id"] = _sessionId,
            ["payload"] = payload,
        });
    }

    private async Task SendAsync(JsonObject obj)
    {
        // This early check skips encoding on a dead socket; the state is checked again under the
        // lock because it can change while waiting.
        if (_ws.State != WebSocketState.Open) return;
        var bytes = Encoding.UTF8.GetBytes(obj.ToJsonString());
        await _sendLock.WaitAsync();
        try
        {
            if (_ws.State == WebSocketState.Open)
                await _ws.SendAsync(bytes, WebSocketMessageType.Text, true, CancellationToken.None);
        }
        catch { }
        finally { _sendLock.Release(); }
    }

    public void Close()
    {
        // Repeated calls do nothing, so the bye and the dispose happen only once.
        if (_closed) return;
        _closed = true;
        _ = Task.Run(async () =>
        {
            try
            {
                // The bye goes out before the close frame; the finally block then cancels the
                // pending receive and disposes the socket even if sending failed.
                if (_sessionId != null)
                    await SendAsync(new JsonObject { ["type"] = "bye", ["session_id"] = _sessionId });
                if (_ws.State == WebSocketState.Open)
                    await _ws.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "bye", CancellationToken.None);
            }
            catch { }
            finally { _cts.Cancel(); _ws.Dispose(); }
        });
    }

    /// <summary>A human-readable message for a failure code.</summary>
    public static string Explain(string code) => code switch
    {
        "not_found" => Strings.T("No agent has that Connection ID. Check the number in Settings → Server.",
            "Aucun agent n'a cet ID de connexion. Vérifiez le numéro dans Réglages → Serveur."),
        "agent_offline" => Strings.T("That agent isn't online right now.",
            "Cet agent n'est pas en ligne pour le moment."),
        "rejected" => Strings.T("The agent refused the connection. Check that the Mobile App knob is on.",
            "L'agent a refusé la connexion. Vérifiez que l'option Application mobile est activée."),
        "rate_limited" => Strings.T("Too many attempts. Wait a minute and try again.",
            "Trop de tentatives. Attendez une minute et réessayez."),
        "bad_message" => Strings.T("The Connection ID must be 9 digits.",
            "L'ID de connexion doit avoir 9 chiffres."),
        _ => Strings.T($"Could not connect ({code}).", $"Connexion impossible ({code})."),
    };

    public sealed record IceServer(string[] Urls, string? Username, string? Credential);

    public abstract record Event
    {
        public sealed record Connected(string SessionId, IceServer[] IceServers) : Event;
        public sealed record Signal(JsonObject Payload) : Event;
        public sealed record Failed(string Code, string Message) : Event;
        public sealed record PeerGone : Event;
        public sealed record Closed : Event;
    }
}
