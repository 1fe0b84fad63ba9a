/*
 * Connects to a remote agent over a WebRTC peer connection and turns what arrives into typed
 * events. Start builds the peer connection and its channels on a background task and passes the
 * offer and local ICE candidates to OnLocalSignal. HandleRemoteSignal feeds the answer and remote
 * candidates back in. Requests, chat and control messages go out as JSON text frames through
 * SendFrame. Each incoming frame passes through HandleAgentMessage, which either raises an Event
 * or routes a response frame to the ResponseSink registered under the request's id. The _sinks
 * map, guarded by _lock, is shared by sending, routing, cancelling and teardown, and removing an
 * id is how each of those paths stops further delivery to that sink.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using SIPSorcery.Net;

namespace Lorbetra.Net;

/// <summary>
/// The production link to a Lorbetra agent: one peer connection per target agent, one data
/// channel that carries every request, each told apart by its id.
///
/// Keeping a connection and its own request map together is what stops a late answer from
/// landing on a window for an agent the user has since switched away from.
/// </summary>
public sealed class AgentLink
{
    /// <summary>
    /// Raised from the background task in Start, from WebRTC callbacks and from timer
    /// continuations, so handlers run on whichever thread raised it and never on the UI thread by
    /// way of this class.
    /// </summary>
    public event Action<Event>? OnEvent;

    /// <summary>
    /// Assigned inside Start's background task and read without a lock elsewhere; null until that
    /// task constructs it, and again after Close.
    /// </summary>
    private RTCPeerConnection? _pc;
    private RTCDataChannel? _dc;
    /// <summary>
    /// Only set when Start is called with control true; Ping prefers it when it is open.
    /// </summary>
    private RTCDataChannel? _control;
    /// <summary>
    /// Maps a request id to its sink. An entry lives from OpenRequest until a final chunk, an
    /// error, a cancel or channel teardown removes it.
    /// </summary>
    private readonly Dictionary<string, ResponseSink> _sinks = [];
    private readonly object _lock = new();
    /// <summary>
    /// Kept as ticks so Interlocked can read and write it atomically across threads; it starts at
    /// construction time, so LastInbound reports the link's creation until a first frame arrives.
    /// </summary>
    private long _lastInboundTicks = DateTime.UtcNow.Ticks;

    /// <summary>
    /// When the agent last sent us anything at all, heartbeats included. A channel can stay
    /// "open" through a sleep where its inactivity timers never fire, so this is the only way
    /// to tell a live link from one that has silently died.
    /// </summary>
    public DateTime LastInbound =>
        new(Interlocked.Read(ref _lastInboundTicks), DateTimeKind.Utc);

    /// Our data channel is up. A caller that is about to spend tens of seconds bootstrapping
    /// over it keys off this rather than the link object, which exists long before the channel
    /// does.
    public bool IsChannelOpen => _dc?.readyState == RTCDataChannelState.open;

    /// The peer connection itself. Distinct from the channel: the channel can walk away while
    /// the connection stays up, and tearing on that case folds a live link for nothing.
    public bool IsPeerConnected => _pc?.connectionState == RTCPeerConnectionState.connected;

    /// <summary>
    /// Build the connection and the signal that opens it. Both on a background thread: the
    /// peer connection's constructor resolves STUN hostnames over the network, and holding the
    /// UI thread for that would freeze the window every time the user switches agent.
    /// </summary>
    /// <param name="control">Also open the unordered control channel.</param>
    public void Start(Signaling.IceServer[] iceServers, bool control = false)
    {
        // Each URL of a server becomes its own RTCIceServer with that server's credentials, so a
        // server listing two URLs yields two entries.
        var servers = new List<RTCIceServer>();
        foreach (var s in iceServers)
        {
            foreach (var url in s.Urls)
            {
                servers.Add(new RTCIceServer
                {
                    urls = url,
                    username = s.Username,
                    credential = s.Credential,
                    credentialType = RTCIceCredentialType.password,
                });
            }
        }

        var config = new RTCConfiguration
        {
            iceServers = servers,
            iceTransportPolicy = RTCIceTransportPolicy.all,
        };

        // Start returns before this task runs, so _pc and _dc can still be null right after the
        // call. Any exception inside is reported as a Failed event rather than thrown to the
        // caller.
        _ = Task.Run(async () =>
        {
            try
            {
                var pc = new RTCPeerConnection(config);
                // Published before any await, so HandleRemoteSignal can use the connection as soon
                // as it exists and the disconnect timer below can compare against it.
                _pc = pc;
                pc.onicecandidate += c =>
                {
                    // A null or empty candidate is not forwarded to the signalling consumer.
                    if (c is null || string.IsNullOrEmpty(c.candidate)) return;
                    // sdpMid falls back to "0", the same default HandleRemoteSignal applies on the
                    // receiving side.
                    OnLocalSignal?.Invoke(new JsonObject
                    {
                        ["kind"] = "ice",
                        ["candidate"] = c.candidate,
                        ["sdpMid"] = c.sdpMid ?? "0",
                        ["sdpMLineIndex"] = (int)c.sdpMLineIndex,
                    });
                };

                pc.onconnectionstatechange += state =>
                {
                    Log.Info($"peer state: {state}");
                    switch (state)
                    {
                        case RTCPeerConnectionState.connected:
                            // Only now is a session authentication allowed to go out. A direct
                            // message sent before this is written straight into a channel that
                            // is still closed, and vanishes without error or reply.
                            OnEvent?.Invoke(new Event.Connected());
                            break;

                        case RTCPeerConnectionState.failed:
                            OnEvent?.Invoke(new Event.Failed(Strings.T(
                                "Could not open a direct connection. This network may need a TURN relay.",
                                "Impossible d'ouvrir une connexion directe. Ce réseau a peut-être besoin d'un relais TURN.")));
                            break;

                        case RTCPeerConnectionState.disconnected:
                            // A short dip is a network change re-pathing the same connection,
                            // not a dead link. Only a "disconnected" that lingers past a
                            // generous window, on the connection still in use, tears down.
                            _ = Task.Delay(TimeSpan.FromSeconds(25)).ContinueWith(_ =>
                            {
                                // The identity check stops a stale timer from reporting. If Close
                                // or a new Start has replaced _pc, or the state has left
                                // disconnected, nothing is raised. For example, disconnected at 0
                                // s and connected again at 10 s means the check at 25 s sees
                                // connected and stays silent.
                                if (ReferenceEquals(_pc, pc) && pc.connectionState == RTCPeerConnectionState.disconnected)
                                {
                                    OnEvent?.Invoke(new Event.Disconnected());
                                }
                            }, TaskScheduler.Default);
                            break;

                        case RTCPeerConnectionState.closed:
                            // Unlike disconnected, closed is reported at once with no grace
                            // window.
                            OnEvent?.Invoke(new Event.Disconnected());
                            break;
                    }
                };

                // An ordered channel delivers frames in send order. SendBodyAsync relies on that
                // when it sends chunks after the request frame.
                var dc = await pc.createDataChannel("lorbetra", new RTCDataChannelInit { ordered = true });
                _dc = dc;
                dc.onopen += () => OnEvent?.Invoke(new Event.ChannelOpen());
                // Closing the channel errors every pending request but raises no Event; link state
                // events come only from the peer connection.
                dc.onclose += () => FailAllSinks(Strings.T(
                    "The connection to the agent closed.",
                    "La connexion à l'agent s'est fermée."));
                // Both channels feed the same handler, so any frame type is accepted on either
                // one.
                dc.onmessage += (_, _, data) => OnAgentMessage(data);

                if (control)
                {
                    // Created unordered, so a late frame on this channel does not hold back the
                    // frames after it.
                    var hid = await pc.createDataChannel(ControlLabel, new RTCDataChannelInit { ordered = false });
                    _control = hid;
                    hid.onmessage += (_, _, data) => OnAgentMessage(data);
                }

                OnEvent?.Invoke(new Event.Connecting());
                // The channels are created before the offer so that the offer includes the data
                // channel section.
                var offer = pc.createOffer();
                await pc.setLocalDescription(offer);
                OnLocalSignal?.Invoke(new JsonObject
                {
                    ["kind"] = "offer",
                    ["sdp"] = offer.sdp,
                });
            }
            catch (Exception ex)
            {
                Log.Info($"start failed: {ex}");
                OnEvent?.Invoke(new Event.Failed(Strings.T(
                    "Could not initialise the connection.",
                    "Impossible d'initialiser la connexion.")));
            }
        });
    }

    /// The local signal's consumer. A plain field rather than an event, so whoever owns the
    /// link decides where that signal goes.
    public Action<JsonObject>? OnLocalSignal;

    /// <summary>
    /// Reads the kind field and handles only "answer" and "ice"; other kinds and missing fields are
    /// ignored. Signals that arrive before Start's task has set _pc are dropped, not queued.
    /// </summary>
    public void HandleRemoteSignal(JsonObject payload)
    {
        var pc = _pc;
        if (pc is null) return;
        switch (payload["kind"]?.GetValue<string>())
        {
            case "answer":
            {
                var sdp = payload["sdp"]?.GetValue<string>();
                if (sdp is null) break;
                var r = pc.setRemoteDescription(new RTCSessionDescriptionInit { type = RTCSdpType.answer, sdp = sdp });
                if (r != SetDescriptionResultEnum.OK)
                {
                    // The SIPSorcery result name is appended to the message so the cause shows in
                    // the UI.
                    OnEvent?.Invoke(new Event.Failed(Strings.T(
                        $"Could not set up the connection ({r}).",
                        $"Impossible d'établir la connexion ({r}).")));
                }
                break;
            }
            case "ice":
            {
                var candidate = payload["candidate"]?.GetValue<string>();
                if (string.IsNullOrEmpty(candidate)) break;
                // A rejected candidate is only logged, so one bad candidate does not fail the
                // whole link.
                try
                {
                    pc.addIceCandidate(new RTCIceCandidateInit
                    {
                        candidate = candidate,
                        sdpMid = payload["sdpMid"]?.GetValue<string>() ?? "0",
                        sdpMLineIndex = (ushort)(payload["sdpMLineIndex"]?.GetValue<int>() ?? 0),
                    });
                }
                catch (Exception ex) { Log.Info($"addIceCandidate: {ex.Message}"); }
                break;
            }
        }
    }

    /// <summary>
    /// SendFrame's result is discarded, so an auth frame sent while the channel is not open is lost
    /// without notice.
    /// </summary>
    public void Authenticate(string token, bool web)
    {
        var obj = new JsonObject { ["type"] = "auth_token", ["device_token"] = token };
        if (web) obj["web"] = true;
        SendFrame(obj);
    }
    /// <summary>
    /// Goes over the ordered data channel through SendFrame, like every frame except a ping.
    /// </summary>
    public bool SendControl(JsonObject obj) => SendFrame(obj);
    public bool SendChat(string id, string text, string? sessionId = null)
    {
        var obj = new JsonObject { ["type"] = "chat", ["id"] = id, ["text"] = text };
        if (!string.IsNullOrEmpty(sessionId)) obj["session_id"] = sessionId;
        return SendFrame(obj);
    }

    /// <summary>
    /// Keep the link alive—called by the app's keep-alive timer. Goes over the control
    /// channel when it is open, and over the data channel otherwise.
    /// </summary>
    public void Ping()
    {
        // The timestamp is Unix seconds with a millisecond fraction; for example, 1234567 ms gives
        // 1234.567.
        var msg = new JsonObject { ["type"] = "ping", ["ts"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds() / 1000.0 };
        var ctrl = _control;
        if (ctrl?.readyState == RTCDataChannelState.open)
        {
            // A send failure on the control channel falls through to the data channel below.
            try { ctrl.send(msg.ToJsonString()); return; }
            catch { /* control channel went away: fall through to the labelled one. */ }
        }
        SendFrame(msg);
    }


    /// <summary>
    /// Start an HTTP fetch and stream its response into sink.
    ///
    /// The request is a frame, so it alone is bounded. The body may be gigantic: it is
    /// announced and sent in windows, each its own frame. A body small enough to inline is
    /// sent that way, as before.
    /// </summary>
    public void OpenRequest(
        string id,
        string method,
        string path,
        IDictionary<string, string> headers,
        byte[]? body,
        ResponseSink sink)
    {
        // Set before the send, so from here on an agent "error" frame is treated as non-fatal,
        // even if this request fails to go out.
        _tunnelStarted = true;
        // The sink is registered before sending so a fast reply still finds it; a repeated id
        // replaces the earlier sink without notifying it.
        lock (_lock) _sinks[id] = sink;

        var headersJson = new JsonArray();
        foreach (var (name, value) in headers)
        {
            // Headers travel as two-element [name, value] arrays, the same shape RouteResponse
            // reads back.
            headersJson.Add(new JsonArray(name, value));
        }

        var msg = new JsonObject
        {
            ["type"] = "http_request",
            ["id"] = id,
            ["method"] = method,
            ["path"] = path,
            ["headers"] = headersJson,
        };

        // Only bodies over BodyInlineMax are chunked. A body of exactly 12000 bytes goes inline,
        // and one of 30000 bytes is announced with body_len 30000. An empty or null body sends
        // neither field.
        var chunked = body is not null && body.Length > BodyInlineMax;
        if (body is { Length: > 0 })
        {
            if (chunked)
            {
                // Announced here, then sent in chunks after the request frame.
                msg["body_chunked"] = true;
                msg["body_len"] = body.Length;
            }
            else
            {
                msg["body_b64"] = Convert.ToBase64String(body);
            }
        }

        // If the request frame cannot be sent, the sink is removed and errored synchronously, and
        // no upload starts.
        if (!SendFrame(msg))
        {
            lock (_lock) _sinks.Remove(id);
            sink.OnError(Strings.T("Not connected to the agent.", "Non connecté à l'agent."));
            return;
        }

        // Fire-and-forget: upload failures are reported through the sink, not this call.
        if (chunked) _ = SendBodyAsync(id, body!);
    }

    /// <summary>
    /// A single permit serialises uploads, so a second large body waits until the first has
    /// finished or stopped.
    /// </summary>
    private readonly SemaphoreSlim _bodyLane = new(1, 1);

    private async Task SendBodyAsync(string id, byte[] body)
    {
        // One body at a time, and ahead of nothing: the request frame went first.
        await _bodyLane.WaitAsync().ConfigureAwait(false);
        try
        {
            var offset = 0;
            while (offset < body.Length)
            {
                bool cancelled;
                // Checked before each chunk, so CancelRequest or teardown stops the upload between
                // chunks; chunks already sent are not recalled.
                lock (_lock) cancelled = !_sinks.ContainsKey(id);
                if (cancelled) return;

                // Offsets are always multiples of BodyInlineMax here, so this pauses every 16th
                // chunk; for example, offset 192000 gives 192000 / 12000 = 16, and 16 % 16 == 0
                // triggers the delay.
                if (offset > 0 && (offset / BodyInlineMax) % 16 == 0)
                {
                    // Pacing keeps the upload from crowding out the rest of the channel.
                    await Task.Delay(5).ConfigureAwait(false);
                }

                var take = Math.Min(BodyInlineMax, body.Length - offset);
                // A 30000-byte body goes as chunks of 12000, 12000 and 6000, and only the last
                // carries final.
                var final = offset + take >= body.Length;

                var frame = new JsonObject
                {
                    ["type"] = "http_request_chunk",
                    ["id"] = id,
                    ["chunk_b64"] = Convert.ToBase64String(body, offset, take),
                };
                if (final) frame["final"] = true;

                if (!SendFrame(frame))
                {
                    // The sink may already have been removed by a cancel or teardown, in which
                    // case no error is raised here.
                    ResponseSink? s;
                    lock (_lock)
                    {
                        _sinks.TryGetValue(id, out s);
                        _sinks.Remove(id);
                    }
                    s?.OnError(Strings.T("The connection to the agent closed.", "La connexion à l'agent s'est fermée."));
                    return;
                }

                offset += take;
            }
        }
        finally
        {
            _bodyLane.Release();
        }
    }

    /// <summary>
    /// A cancel frame goes out only while the id is still pending, so cancelling a finished or
    /// unknown id sends nothing; the sink itself gets no callback.
    /// </summary>
    public void CancelRequest(string id)
    {
        bool had;
        lock (_lock) had = _sinks.Remove(id);
        if (had)
        {
            SendFrame(new JsonObject { ["type"] = "http_cancel", ["id"] = id });
        }
    }

    /// <summary>
    /// Returns false when there is no channel, when the channel is not open, or when the send
    /// throws. Callers decide what a failed send means.
    /// </summary>
    private bool SendFrame(JsonObject obj)
    {
        var dc = _dc;
        if (dc is null || dc.readyState != RTCDataChannelState.open)
        {
            return false;
        }
        try
        {
            dc.send(obj.ToJsonString());
            return true;
        }
        catch
        {
            return false;
        }
    }

    private void OnAgentMessage(byte[] data)
    {
        // Exceptions from parsing, from event handlers or from sink callbacks stop here, so one
        // bad frame or throwing subscriber drops only that frame.
        try { HandleAgentMessage(data); }
        catch (Exception ex) { Log.Info($"agent frame dropped: {ex.GetType().Name}: {ex.Message}"); }
    }

    private void HandleAgentMessage(byte[] data)
    {
        // Stamped before parsing, so even a frame that fails to decode counts as proof the link is
        // alive.
        Interlocked.Exchange(ref _lastInboundTicks, DateTime.UtcNow.Ticks);
        JsonObject? msg;
        // Anything that is not a JSON object is ignored.
        try { msg = JsonNode.Parse(Encoding.UTF8.GetString(data)) as JsonObject; }
        catch { return; }
        if (msg is null) return;
        // A missing key gives an empty string. A non-string value makes GetValue throw, which
        // OnAgentMessage catches, dropping the whole frame.
        string Str(string k) => msg![k]?.GetValue<string>() ?? "";

        var type = msg["type"]?.GetValue<string>() ?? "";
        switch (type)
        {
            case "auth_ok":
                // WebSession is raised before AuthOk from the same frame, so subscribers see the
                // session cookie first.
                if (msg["web_session"] is JsonObject web)
                {
                    OnEvent?.Invoke(new Event.WebSession(
                        web["name"]?.GetValue<string>() ?? "",
                        web["value"]?.GetValue<string>() ?? "",
                        web["csrf"]?.GetValue<string>() ?? "",
                        web["max_age"]?.GetValue<int>() ?? 604800));
                }
                // An empty or missing token becomes null, so AuthOk carries null rather than an
                // empty string.
                var issued = Str("device_token");
                OnEvent?.Invoke(new Event.AuthOk(
                    issued.Length == 0 ? null : issued,
                    msg["agent_name"]?.GetValue<string>() ?? "Lorbetra"));
                break;
            case "auth_fail":
                OnEvent?.Invoke(new Event.AuthFailed(Str("reason")));
                break;
            case "error":
                // Once the channel is open the agent reports framing trouble on the tunnel, so
                // this is a warning and not a reason to declare the link dead.
                if (_tunnelStarted) break;
                OnEvent?.Invoke(new Event.Failed(AgentErrorText(msg["message"]?.GetValue<string>() ?? "")));
                break;
            case "login_required":
                // Treated like a hello with LoginRequired forced to true, and it also marks the
                // tunnel as started.
                _tunnelStarted = true;
                OnEvent?.Invoke(new Event.Hello(
                    msg["agent_name"]?.GetValue<string>() ?? "Lorbetra",
                    true,
                    CapsOf(msg)));
                break;
            case "hello":
                // The agent speaks first once the channel opens: from here on it is a tunnel,
                // and trouble framing one frame is a warning, not a reason to close.
                _tunnelStarted = true;
                OnEvent?.Invoke(new Event.Hello(
                    msg["agent_name"]?.GetValue<string>() ?? "Lorbetra",
                    msg["login_required"]?.GetValue<bool>() ?? false,
                    CapsOf(msg)));
                break;
            case "http_response":
            case "http_response_chunk":
                // Both types share one route; a single frame may carry a head, a body or both.
                RouteResponse(msg);
                break;
            case "session_ready":
                var dt = Str("device_token");
                OnEvent?.Invoke(new Event.SessionReady(dt.Length == 0 ? null : dt));
                break;
            case "device_blocked":
                OnEvent?.Invoke(new Event.DeviceBlocked(msg["agent_name"]?.GetValue<string>() ?? "Lorbetra"));
                break;
            case "push_registered":
            case "push_prefs_saved":
            case "push_unregistered":
                // The frame type is passed through so one event distinguishes registration, saved
                // preferences and unregistration.
                OnEvent?.Invoke(new Event.Push(
                    type,
                    msg["ok"]?.GetValue<bool>() ?? false,
                    msg["prefs"] as JsonObject,
                    msg["error"]?.GetValue<string>()));
                break;
            case "push":
                OnEvent?.Invoke(new Event.PushMessage(msg));
                break;
            case "chat_ack":
                OnEvent?.Invoke(new Event.Ack(Str("id")));
                break;
            case "chat_reply":
                OnEvent?.Invoke(new Event.Reply(
                    Str("id"),
                    Str("text"),
                    msg["final"]?.GetValue<bool>() ?? true));
                break;
            case "chat_error":
                // Raised as Failed whether or not the tunnel has started, unlike the "error" frame
                // above.
                OnEvent?.Invoke(new Event.Failed(AgentErrorText(Str("error"))));
                break;
        }
    }

    /// <summary>
    /// A `{"type":"error"}` frame from the agent is a typed code like `busy` or
    /// `not authenticated`, never a displayable sentence. Pass every raw error through here
    /// before it reaches the UI.
    /// </summary>
    internal static string AgentErrorText(string raw) => raw.Trim().ToLowerInvariant() switch
    {
        "busy" => Strings.T(
            "Lorbetra is busy with another request. Try again in a moment.",
            "Lorbetra est occupé par une autre demande. Réessayez dans un instant."),
        "not authenticated" or "not_authenticated" => Strings.T(
            "This computer is not signed in to the agent. Open it in Lorbetra and sign in again.",
            "Cet ordinateur n'est pas connecté à l'agent. Ouvrez-le dans Lorbetra et reconnectez-vous."),
        "" => Strings.T("The agent reported an error.", "L'agent a signalé une erreur."),
        _ => Strings.T($"The agent reported an error ({raw}).", $"L'agent a signalé une erreur ({raw})."),
    };

    /// <summary>
    /// Frames for ids no longer in the map, such as late replies after a cancel, are dropped here.
    /// </summary>
    private void RouteResponse(JsonObject msg)
    {
        var id = msg["id"]?.GetValue<string>();
        if (id is null) return;

        ResponseSink? sink;
        lock (_lock) _sinks.TryGetValue(id, out sink);
        if (sink is null) return;

        // A status field marks a head frame, and OnHead runs before any body from the same frame.
        if (msg["status"] is JsonValue s && s.TryGetValue<int>(out var status))
        {
            var headersOut = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (msg["headers"] is JsonArray hl)
            {
                foreach (var node in hl)
                {
                    if (node is JsonArray pair && pair.Count == 2)
                    {
                        var name = pair[0]?.GetValue<string>();
                        if (name is null) continue;
                        // Non-string values are kept as JSON text; for example, a number 42
                        // becomes "42".
                        var value = pair[1] is JsonValue jv && jv.TryGetValue<string>(out var sv)
                            ? sv
                            : pair[1]?.ToJsonString() ?? "";
                        // Set-Cookie cannot be comma-joined (its Expires date contains one), so
                        // it keeps its own lines.
                        var sep = name.Equals("Set-Cookie", StringComparison.OrdinalIgnoreCase) ? "\n" : ", ";
                        // Repeated names are joined, so two Vary values "a" and "b" become "a, b",
                        // while two Set-Cookie values are joined with a newline.
                        headersOut[name] = headersOut.TryGetValue(name, out var prev) ? prev + sep + value : value;
                    }
                }
            }
            else if (msg["headers"] is JsonObject legacy)
            {
                // The object form can hold only one value per name, so nothing is joined here.
                foreach (var (name, node) in legacy)
                {
                    var value = node is JsonValue jv && jv.TryGetValue<string>(out var sv)
                        ? sv
                        : node?.ToJsonString() ?? "";
                    headersOut[name] = value;
                }
            }
            sink.OnHead(status, headersOut);
        }

        // A frame with no final flag is treated as more to come.
        var final = msg["final"]?.GetValue<bool>() ?? false;

        // A gzip+base64 chunk is inflated before the body sink sees it, so every consumer
        // keeps getting plain bytes.
        var gz = msg["chunk_gz_b64"]?.GetValue<string>();
        if (gz is not null)
        {
            byte[]? inflated = null;
            // Any failure in decoding or inflating leaves inflated null and is handled as
            // corruption below.
            try { inflated = Gunzip.Inflate(Convert.FromBase64String(gz), 4 * 1024 * 1024); } catch { }
            if (inflated is null)
            {
                Log.Info($"bad gzip frame for {id}");
                // Drop the request and tell the agent its reply is unwanted.
                lock (_lock) _sinks.Remove(id);
                SendFrame(new JsonObject { ["type"] = "http_cancel", ["id"] = id });
                sink.OnError(Strings.T("Corrupt response from the agent.", "Réponse corrompue de l'agent."));
                return;
            }
            sink.OnChunk(inflated, final);
            // This branch returns early, so it removes the finished request itself.
            if (final) lock (_lock) _sinks.Remove(id);
            return;
        }
        else if ((msg["chunk_b64"] ?? msg["body"] ?? msg["data"] ?? msg["chunk"])?.GetValue<string>() is { } b64)
        {
            byte[] bytes;
            try { bytes = Convert.FromBase64String(b64); }
            catch
            {
                Log.Info($"bad chunk for {id}");
                lock (_lock) _sinks.Remove(id);
                // The agent must be told its reply is unwanted, or it keeps pushing frames
                // at an id this map no longer holds.
                SendFrame(new JsonObject { ["type"] = "http_cancel", ["id"] = id });
                sink.OnError(Strings.T("Corrupt response from the agent.", "Réponse corrompue de l'agent."));
                return;
            }
            sink.OnChunk(bytes, final);
        }
        else if (final)
        {
            // A final frame without a body still delivers an empty final chunk, so the sink always
            // sees the end.
            sink.OnChunk(Array.Empty<byte>(), true);
        }

        // Removal follows delivery, so the sink's final OnChunk runs while the id is still
        // registered.
        if (final) lock (_lock) _sinks.Remove(id);
    }

    /// <summary>The agent's capability set, carried only when there is something to say.</summary>
    private static string[] CapsOf(JsonObject msg)
    {
        // A missing caps field gives an empty array, and non-string or empty entries are skipped.
        if (msg["caps"] is not JsonArray arr) return [];
        var list = new List<string>();
        foreach (var node in arr)
        {
            if (node is JsonValue v && v.TryGetValue<string>(out var s) && s.Length > 0) list.Add(s);
        }
        return [.. list];
    }

    private void FailAllSinks(string message)
    {
        List<ResponseSink> snapshot;
        lock (_lock)
        {
            // Sinks are copied and cleared under the lock, and their callbacks run outside it, so
            // a slow callback does not hold other threads waiting on the map.
            snapshot = [.. _sinks.Values];
            _sinks.Clear();
        }
        foreach (var s in snapshot) s.OnError(message);
    }

    /// <summary>
    /// Fails pending requests first, then closes both channels and the connection, ignoring errors.
    /// Nulling the fields makes later sends return false, makes HandleRemoteSignal drop signals,
    /// and stops a pending disconnect timer from reporting.
    /// </summary>
    public void Close()
    {
        FailAllSinks(Strings.T("The connection to the agent closed.", "La connexion à l'agent s'est fermée."));
        try { _dc?.close(); } catch { }
        try { _control?.close(); } catch { }
        try { _pc?.close(); } catch { }
        _dc = null; _control = null; _pc = null;
    }

    /// <summary>
    /// The stream of things that happen over one link. A record, so that comparing two events
    /// compares what actually happened rather than object identity.
    /// </summary>
    public abstract record Event
    {
        public sealed record Connecting() : Event;
        public sealed record Connected() : Event;
        public sealed record ChannelOpen() : Event;
        /// <summary>
        /// Caps is empty when the agent sent none.
        /// </summary>
        public sealed record Hello(string AgentName, bool LoginRequired, string[] Caps) : Event;
        /// <summary>
        /// DeviceToken is null when the agent issued no new token.
        /// </summary>
        public sealed record AuthOk(string? DeviceToken, string AgentName) : Event;
        public sealed record AuthFailed(string Reason) : Event;
        public sealed record SessionReady(string? DeviceToken) : Event;
        public sealed record WebSession(string Name, string Value, string Csrf, int MaxAge) : Event;
        public sealed record DeviceBlocked(string AgentName) : Event;
        public sealed record Push(string Type, bool Ok, JsonObject? Prefs, string? Error) : Event;
        public sealed record PushMessage(JsonObject Payload) : Event;
        public sealed record Ack(string Id) : Event;
        public sealed record Reply(string Id, string Text, bool Final) : Event;
        /// <summary>
        /// Used for link failures, setup errors, agent error frames and chat errors alike.
        /// </summary>
        public sealed record Failed(string Reason) : Event;
        public sealed record Disconnected() : Event;
    }

    /// <summary>The desktop's control data channel.</summary>
    public const string ControlLabel = "control";

    /// <summary>true once the agent has spoken on the open data channel, or a request has
    /// gone out over it. From then on an agent "error" frame is not fatal to the link.</summary>
    private volatile bool _tunnelStarted;

    /// <summary>A request body goes inline up to this many bytes; anything larger takes the
    /// chunked path, in pieces of this size.</summary>
    public const int BodyInlineMax = 12_000;

    /// <summary>
    /// Outcome sink for one in-flight request. Every method must be safe to call from any
    /// thread: the agent's frames are delivered on the WebRTC stack's own.
    /// </summary>
    public sealed class ResponseSink
    {
        /// <summary>
        /// The defaults are no-ops, so every callback can be invoked without a null check; the
        /// headers dictionary passed here compares names case-insensitively.
        /// </summary>
        public Action<int, Dictionary<string, string>> OnHead = (_, _) => { };
        public Action<byte[], bool> OnChunk = (_, _) => { };
        public Action<string> OnError = _ => { };
    }
}
