/*
 * Sends one question to the store's default agent and returns its combined answer. It first checks
 * the agent, its nine-digit id and its saved token, and throws a localized AskException if any is
 * missing. Each call builds its own Signaling and AgentLink. Signaling events start the link and
 * relay signals both ways. Once the channel opens, the link sends device_info, authenticates and
 * then sends the chat. Reply pieces are gathered until the final one completes a shared
 * TaskCompletionSource. The caller races that task against the timeout, and both connections are
 * closed afterwards.
 */
using System.Text.Json.Nodes;
using Lorbetra.Voice;

namespace Lorbetra.Net;

/// <summary>
/// Asks the default agent a single question: connects through signaling, opens the
/// agent link, authenticates, sends the prompt and waits for the final reply. Each
/// ask gets its own connection.
/// </summary>
public static class HeadlessAgentClient
{
    /// <summary>
    /// The message is passed through SpokenText.Clean before it is stored in the exception.
    /// </summary>
    public sealed class AskException : Exception
    {
        public AskException(string message) : base(SpokenText.Clean(message)) { }
    }

    /// <param name="sessionId">The console chat this turn belongs to. Omitted for the
    ///   default voice thread.</param>
    public static async Task<string> AskAsync(AgentStore store, string text, int timeoutMs = 90_000, string? sessionId = null)
    {
        var agent = store.EffectiveDefault
            ?? throw new AskException(Strings.T(
                "No agent is set up yet. Open Lorbetra and add one.",
                "Aucun agent n'est configuré. Ouvrez Lorbetra et ajoutez-en un."));

        // Only digits are kept, so "123-456-789" becomes "123456789" and passes. Anything that is
        // not exactly nine digits after stripping is rejected.
        var numeric = new string(agent.NumericId.Where(char.IsDigit).ToArray());
        if (numeric.Length != 9)
            throw new AskException(Strings.T(
                $"{agent.Name} needs a Connection ID for this (its local address has no notification channel).",
                $"{agent.Name} a besoin d'un ID de connexion pour ceci (son adresse locale n'a pas de canal)."));

        // The agent and token checks run before the blank-prompt check, so even an empty question
        // fails when no agent or token is available.
        var token = store.Token(agent.Id)
            ?? throw new AskException(Strings.T(
                $"Open Lorbetra and sign in to {agent.Name} once, then try again.",
                $"Ouvrez Lorbetra et connectez-vous une fois à {agent.Name}, puis réessayez."));

        var prompt = text.Trim();
        // A blank prompt returns an empty string without opening any connection.
        if (prompt.Length == 0)
            return "";

        // A built-in rendezvous address is used when the agent has none configured.
        var rendezvous = string.IsNullOrWhiteSpace(agent.RendezvousUrl)
            ? "https://rendezvous.example"
            : agent.RendezvousUrl;

        var sig = new Signaling(rendezvous);
        var link = new AgentLink();
        // RunContinuationsAsynchronously keeps the awaiting code from running inline on whichever
        // event thread completes the task.
        var done = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
        // After the data channel opens, signaling failures and PeerGone no longer fail the ask,
        // and only link events decide the outcome.
        var channelUp = false;
        // The message id is the first eight hex characters of a new GUID.
        var sentId = Guid.NewGuid().ToString("N").Substring(0, 8);

        // The agent may split its answer across several messages; `final: true` ends
        // the turn. The pieces are gathered in arrival order.
        var chunks = new List<string>();

        // Signaling payloads produced by the link are relayed to the agent through the rendezvous
        // connection.
        link.OnLocalSignal = payload => sig.SendSignal(payload);

        sig.OnEvent += ev =>
        {
            switch (ev)
            {
                case Signaling.Event.Connected c:
                    link.Start(c.IceServers, false);
                    break;
                case Signaling.Event.Signal s:
                    link.HandleRemoteSignal(s.Payload);
                    break;
                case Signaling.Event.Failed f:
                    if (!channelUp)
                        done.TrySetException(new AskException(
                            f.Code == "rejected" && f.Message == "device_blocked"
                                ? AgentSession.RemovedText(agent.Name)
                                : Signaling.Explain(f.Code)));
                    break;
                case Signaling.Event.PeerGone:
                    if (!channelUp)
                        done.TrySetException(new AskException(
                            Strings.T("The agent disconnected.", "L'agent s'est déconnecté.")));
                    break;
            }
        };

        link.OnEvent += ev =>
        {
            switch (ev)
            {
                case AgentLink.Event.ChannelOpen:
                    // The flag is set before anything is sent, so a signaling failure from this
                    // point on cannot fail the turn.
                    channelUp = true;
                    link.SendControl(new JsonObject
                    {
                        ["type"] = "device_info",
                        ["device_id"] = store.DeviceId,
                        ["device_name"] = Environment.MachineName,
                        ["platform"] = "windows",
                    });
                    // Device info goes out before authentication, and the chat is sent only after
                    // AuthOk.
                    link.Authenticate(token, isLink: false);
                    break;
                case AgentLink.Event.AuthOk:
                    link.SendChat(sentId, prompt, sessionId);
                    break;
                case AgentLink.Event.AuthFailed:
                    // The rejected token is cleared, so the next ask stops at the token check with
                    // a sign-in message.
                    store.SetToken(null, agent.Id);
                    done.TrySetException(new AskException(
                        Strings.T($"Open Lorbetra and sign in to {agent.Name} again.", $"Ouvrez Lorbetra et reconnectez-vous à {agent.Name}.")));
                    break;
                case AgentLink.Event.Reply r:
                    // Empty pieces are dropped. For example, "Hello", "", then a final "world"
                    // yields "Hello\nworld".
                    if (r.Text.Length > 0)
                        chunks.Add(r.Text);
                    // Every outcome uses TrySet, so only the first one counts. A Disconnected
                    // event after the final reply is ignored.
                    if (r.Final)
                        // Speak the gathered answer, not the last piece in isolation.
                        done.TrySetResult(SpokenText.Clean(string.Join("\n", chunks)));
                    break;
                case AgentLink.Event.DeviceBlocked d:
                    done.TrySetException(new AskException(
                        AgentSession.RemovedText(d.AgentName.Length == 0 ? agent.Name : d.AgentName)));
                    break;
                case AgentLink.Event.Failed f:
                    done.TrySetException(new AskException(f.Reason));
                    break;
                case AgentLink.Event.Disconnected:
                    done.TrySetException(new AskException(
                        Strings.T("Connection closed.", "Connexion fermée.")));
                    break;
            }
        };

        // Connect is called only after both handlers are attached, so no early event is missed.
        sig.Connect(numeric, store.DeviceId);

        try
        {
            // If the delay wins, the ask times out with an AskException. Otherwise awaiting
            // done.Task returns the answer or rethrows the stored exception.
            var finished = await Task.WhenAny(done.Task, Task.Delay(timeoutMs)).ConfigureAwait(false);
            if (finished != done.Task)
                throw new AskException(Strings.T("The agent didn't answer in time.", "L'agent n'a pas répondu à temps."));
            return await done.Task.ConfigureAwait(false);
        }
        finally
        {
            // Close errors are swallowed so they cannot replace the answer or the exception
            // already produced.
            try { sig.Close(); } catch { }
            try { link.Close(); } catch { }
        }
    }
}
