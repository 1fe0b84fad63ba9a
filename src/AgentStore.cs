/*
 * Keeps the saved agents, a per-install device id and an optional default choice in one JSON file,
 * read once when the shared instance is first built. Each mutating method edits the in-memory
 * list, then Save writes the whole file atomically and raises Changed. Per-agent secrets live in
 * the sealed secret store instead, under token_, cookies_ and tlspin_ keys joined to the agent id.
 * Removing an agent also drops its notification choices.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;

namespace Lorbetra;

public sealed class AgentStore
{
    public static AgentStore Shared { get; } = new();
    public const string DefaultRendezvous = "https://rendezvous.example";

    private static readonly string FilePath = System.IO.Path.Combine(AppPaths.Dir, "agents.json");

    public List<SavedAgent> Agents { get; private set; } = new();
    public string DeviceId { get; private set; } = "";
    public string DefaultAgentId { get; private set; }

    public event Action Changed;

    private sealed class Persisted
    {
        public List<SavedAgent> Agents { get; set; }
        public string DeviceId { get; set; }
        public string DefaultAgentId { get; set; }
    }

    public AgentStore()
    {
        // Only non-JSON errors are retried, 40 ms apart, up to five reads; a JSON error ends the
        // loop at once by clearing seen after the file is moved to .bad.
        bool seen = File.Exists(FilePath);
        bool read = false;
        for (int i = 0; seen && !read && i < 5; i++)
        {
            try
            {
                var j = System.Text.Json.JsonSerializer.Deserialize<Persisted>(System.IO.File.ReadAllText(FilePath));
                if (j != null)
                {
                    Agents = j.Agents ?? new List<SavedAgent>();
                    DeviceId = j.DeviceId ?? "";
                    DefaultAgentId = j.DefaultAgentId;
                }
                read = true;
            }
            catch (JsonException e)
            {
                // A truncated file would otherwise look exactly like a first run, and the next Save would write over it.
                Log.Info("agents.json is damaged, set aside: " + e.Message);
                try { File.Move(FilePath, FilePath + ".bad", true); } catch { }
                seen = false;
            }
            catch (Exception e)
            {
                // A sync client or an antivirus scan can hold the file for a moment.
                Log.Info("agents.json not readable: " + e.GetType().Name);
                Thread.Sleep(40);
            }
        }
        // True only when a file existed and all five reads failed for reasons other than bad JSON;
        // every Save in this run then leaves the file alone.
        _unreadable = seen && !read;
        if (DeviceId.Length == 0)
        {
            // Also fills a missing id in a file that was read. The new id is used for this run
            // either way, but is written only unless the file exists and could not be read.
            DeviceId = Guid.NewGuid().ToString("N");
            if (!_unreadable)
            {
                Save();   // do not write what exists but was not read
            }
        }
    }

    private bool _unreadable;

    private void Save()
    {
        try
        {
            if (_unreadable)
            {
                Log.Info("agent store: agents.json was not readable at start, change kept for this run only");
            }
            else
            {
                var j = new Persisted { Agents = Agents, DeviceId = DeviceId, DefaultAgentId = DefaultAgentId };
                AtomicFile.WriteAllText(FilePath, System.Text.Json.JsonSerializer.Serialize(j, new JsonSerializerOptions { WriteIndented = true }));
            }
        }
        catch (Exception e)
        {
            Log.Info("agent store: " + e.Message);
        }
        // Raised even when the write was skipped or threw, since the in-memory state did change.
        Changed?.Invoke();
    }

    public SavedAgent Find(string id) => Agents.FirstOrDefault(x => x.Id == id);

    /// <summary>The one the window goes to when nothing else is open.</summary>
    /// <returns>The chosen one, or the one used most recently, or nothing.</returns>
    public SavedAgent EffectiveDefault
    {
        get
        {
            var chosen = DefaultAgentId is string id ? Find(id) : null;
            // Used when no id was chosen or the chosen agent is gone. Never-used agents sort as
            // DateTime.MinValue so they come last, and an empty list gives null.
            return chosen ?? Agents.OrderByDescending(a => a.LastUsed ?? DateTime.MinValue).FirstOrDefault();
        }
    }

    public bool IsDefault(string id) => DefaultAgentId == id;

    /// <summary>Chooses which one the window opens on.</summary>
    /// <param name="id">The one to open on, or <c>null</c> to follow which was used most recently.</param>
    public void SetDefault(string id)
    {
        // An id not in the list is stored as null, which makes EffectiveDefault follow the most
        // recently used agent.
        DefaultAgentId = id != null && Find(id) != null ? id : null;
        Save();
    }

    public SavedAgent Add(string name, string numericId, string rendezvousUrl, string directUrl = "")
    {
        // Normalized as in Update: a blank name gets the fallback name, the id keeps only digits
        // (384-794 512 becomes 384794512), and an unusable direct address becomes empty.
        var a = new SavedAgent
        {
            Name = string.IsNullOrWhiteSpace(name) ? "Lorbetra" : name.Trim(),
            NumericId = new string(numericId.Where(char.IsDigit).ToArray()),
            RendezvousUrl = rendezvousUrl.Trim(),
            DirectUrl = SavedAgent.ParseDirect(directUrl) ?? "",
        };
        Agents.Add(a);
        Save();
        return a;
    }

    /// <summary>
    /// Normalizes the given instance's name, id and direct address and saves the whole list; the
    /// rendezvous address is left as it is.
    /// </summary>
    public void Update(SavedAgent a)
    {
        a.Name = string.IsNullOrWhiteSpace(a.Name) ? "Lorbetra" : a.Name.Trim();
        a.NumericId = new string(a.NumericId.Where(char.IsDigit).ToArray());
        a.DirectUrl = SavedAgent.ParseDirect(a.DirectUrl) ?? "";
        Save();
    }

    public void Touch(string id, string name = null)
    {
        var a = Find(id);
        if (a == null)
        {
            return;
        }
        // Stored in UTC and read for ordering in EffectiveDefault. An unknown id returns without
        // saving, and a given name replaces the stored one untrimmed.
        a.LastUsed = DateTime.UtcNow;
        if (!string.IsNullOrEmpty(name))
        {
            a.Name = name;
        }
        Save();
    }

    public void Remove(SavedAgent a)
    {
        // Removes every entry with that id, then clears the same three secrets ForgetIdentity
        // clears, plus the agent's notification choices.
        Agents.RemoveAll(x => x.Id == a.Id);
        SecureStore.Set("token_" + a.Id, null);     // an orphan in the keychain must not attach again if the same address comes back
        SecureStore.Set("cookies_" + a.Id, null);
        SecureStore.Set("tlspin_" + a.Id, null);    // a re-added agent must be asked about, not silently trusted
        PushStore.Forget(a.Id);
        if (DefaultAgentId == a.Id)
        {
            DefaultAgentId = null;
        }
        Save();
    }

    /// <summary>Forgets a device's token so only a new link can get it back.</summary>
    public void ForgetIdentity(string agentId)
    {
        // Leaves the agent in the list and keeps its notification choices; only its token, cookies
        // and pinned fingerprint are cleared.
        SecureStore.Set("token_" + agentId, null);
        SecureStore.Set("cookies_" + agentId, null);
        SecureStore.Set("tlspin_" + agentId, null);
    }

    // -- per-agent secrets --------------------------------------------------
    public string Token(string agentId) => SecureStore.Get("token_" + agentId);
    public void SetToken(string token, string agentId) => SecureStore.Set("token_" + agentId, token);
    public string Pin(string agentId) => SecureStore.Get("tlspin_" + agentId);
    public void SetPin(string fingerprint, string agentId) => SecureStore.Set("tlspin_" + agentId, fingerprint);
}
