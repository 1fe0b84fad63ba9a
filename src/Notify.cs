/*
 * Persists, per agent id, which of six notification kinds are wanted, and separately six app-wide
 * boolean settings, each in its own JSON file. Both stores read their file once on first access
 * and keep the result for the process; a missing or unparsable file gives defaults. Each change is
 * written atomically in full and raises Changed. For notifications, Update records a local choice
 * as not yet synced, while MarkSynced folds in the agent's reported values and marks the entry
 * synced.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Windows.Threading;

namespace Lorbetra;

/// <summary>Which notifications an agent allowed for each kind of event.</summary>
public static class PushStore
{
    public static event Action Changed;

    private static readonly string FilePath = System.IO.Path.Combine(AppPaths.Dir, "push_prefs.json");
    private static readonly object Lock = new();
    /// <summary>
    /// Null until the first read. After that it is the only copy consulted, so later edits to the
    /// file by another process are not seen.
    /// </summary>
    private static Dictionary<string, PushPrefs> _all;

    private static Dictionary<string, PushPrefs> All()
    {
        if (_all != null)
        {
            return _all;
        }
        try
        {
            // Any read or parse error leaves an empty map, so every agent reports all kinds on.
            _all = File.Exists(FilePath)
                ? JsonSerializer.Deserialize<Dictionary<string, PushPrefs>>(File.ReadAllText(FilePath)) ?? new()
                : new();
        }
        catch
        {
            _all = new Dictionary<string, PushPrefs>();
        }
        return _all;
    }

    private static void Save()
    {
        try
        {
            AtomicFile.WriteAllText(FilePath, JsonSerializer.Serialize(_all, new JsonSerializerOptions { WriteIndented = true }));
        }
        catch (Exception e)
        {
            // Observation, not a precondition of the state change it records.
            Log.Info("push store: " + e.Message);
        }

        // Invoked while the caller still holds Lock.
        Changed?.Invoke();
    }

    /// <summary>What is asked of this agent. Absent means all of it: an agent was already
    /// receiving these, and finding out what it is allowed afterwards means asking it
    /// something all over again.</summary>
    public static PushPrefs Get(string agentId)
    {
        lock (Lock)
        {
            // Returns the stored instance when present, so callers that mutate it change the
            // cached map. An absent agent gets a fresh all-on instance that is not stored.
            return All().TryGetValue(agentId, out var p) ? p : new PushPrefs();
        }
    }

    public static void Update(string agentId, Action<PushPrefs> change)
    {
        lock (Lock)
        {
            // Get takes Lock again on the same thread, which the monitor allows.
            var p = Get(agentId);
            change(p);
            p.Synced = false;  // this device's choice again
            // Stores the instance in case Get handed back a fresh one.
            All()[agentId] = p;
            Save();
        }
    }

    /// <summary>Records what the agent now records for this device.</summary>
    public static void MarkSynced(string agentId, System.Text.Json.Nodes.JsonObject agentPrefs)
    {
        lock (Lock)
        {
            var p = Get(agentId);
            // A null object still marks the entry synced without changing any value.
            if (agentPrefs != null)
            {
                p.Unread = ReadBool(agentPrefs, "unread", p.Unread);
                p.Task = ReadBool(agentPrefs, "task", p.Task);
                p.Escalation = ReadBool(agentPrefs, "escalation", p.Escalation);
                p.Bell = ReadBool(agentPrefs, "bell", p.Bell);
                p.Prompt = ReadBool(agentPrefs, "prompt", p.Prompt);
                p.Governance = ReadBool(agentPrefs, "governance", p.Governance);
            }

            p.Synced = true;
            All()[agentId] = p;
            Save();
        }

        // Keeps the current value when the key is missing or not a JSON boolean. Given bell false
        // and task set to the string yes, Bell turns off and Task stays as it was.
        static bool ReadBool(System.Text.Json.Nodes.JsonObject o, string k, bool cur) => o[k] is System.Text.Json.Nodes.JsonValue v && v.TryGetValue<bool>(out var x) ? x : cur;
    }

    public static void Forget(string agentId)
    {
        lock (Lock)
        {
            if (All().Remove(agentId))
            {
                Save();
            }
        }
    }
}

/// <summary>Which kinds one agent allowed, as recorded on that agent.</summary>
public sealed class PushPrefs
{
    /// <summary>
    /// Stored with the choices; true after MarkSynced, false again after Update.
    /// </summary>
    public bool Synced { get; set; }

    // All on by default: these already arrived unsolicited on every attach, so the opt-in
    // must be additional rather than a loss of something the user receives.
    public bool Unread { get; set; } = true;
    public bool Task { get; set; } = true;
    public bool Escalation { get; set; } = true;
    public bool Bell { get; set; } = true;
    public bool Prompt { get; set; } = true;
    public bool Governance { get; set; } = true;

    [System.Text.Json.Serialization.JsonIgnore]
    public System.Text.Json.Nodes.JsonObject Wire => new()
    {
        ["unread"] = Unread,
        ["task"] = Task,
        ["escalation"] = Escalation,
        ["bell"] = Bell,
        ["prompt"] = Prompt,
        ["governance"] = Governance,
    };

    /// <summary>What it currently receives, for the configuration view.</summary>
    [System.Text.Json.Serialization.JsonIgnore]
    public string Summary
    {
        get
        {
            var parts = new List<string>();
            // The order here differs from Wire: approvals and governance come before alerts.
            if (Unread) parts.Add(Strings.T("messages", "messages"));
            if (Task) parts.Add(Strings.T("tasks", "tâches"));
            if (Escalation) parts.Add(Strings.T("decisions", "décisions"));
            if (Prompt) parts.Add(Strings.T("approvals", "approbations"));
            if (Governance) parts.Add(Strings.T("governance", "gouvernance"));
            if (Bell) parts.Add(Strings.T("alerts", "alertes"));

            // Zero kinds give Off and all six give Everything. Otherwise, with messages and alerts
            // on the result is Messages and alerts, and with tasks added it is Messages, tasks and
            // alerts.
            if (parts.Count == 0)
            {
                return Strings.T("Off", "Désactivées");
            }

            if (parts.Count == 6)
            {
                return Strings.T("Everything", "Tout");
            }

            string joined = parts.Count == 1
                ? parts[0]
                : string.Join(", ", parts.Take(parts.Count - 1)) + " " + Strings.T("and", "et") + " " + parts[^1];

            // Capitalizes only the first character, since the list is built from lowercase words.
            char cap = char.ToUpperInvariant(joined[0]);
            return cap + joined[1..];
        }
    }
}

/// <summary>
/// Six flags with the same read-once cache as PushStore; every getter and setter holds Lock.
/// </summary>
public static class AppSettings
{
    public static event Action Changed;

    private static Data _d;

    private static Data D()
    {
        if (_d != null)
        {
            return _d;
        }
        try
        {
            _d = File.Exists(FilePath)
                ? JsonSerializer.Deserialize<Data>(File.ReadAllText(FilePath)) ?? new()
                : new();
        }
        catch
        {
            _d = new();
        }
        return _d;
    }

    private static void Save()
    {
        try
        {
            AtomicFile.WriteAllText(FilePath, JsonSerializer.Serialize(_d, new JsonSerializerOptions { WriteIndented = true }));
        }
        catch (Exception e)
        {
            Log.Info("settings: " + e.Message);
        }
        Changed?.Invoke();
    }

    public static bool WakePhrase
    {
        get { lock (Lock) return D().WakePhrase; }
        // A setter given the current value returns early, so Save and Changed run only on a real
        // change.
        set { lock (Lock) { if (D().WakePhrase == value) return; D().WakePhrase = value; Save(); } }
    }

    public static bool RunInBackground
    {
        get { lock (Lock) return D().RunInBackground; }
        set { lock (Lock) { if (D().RunInBackground == value) return; D().RunInBackground = value; Save(); } }
    }

    public static bool SendToRemoved
    {
        get { lock (Lock) return D().SendToRemoved; }
        set { lock (Lock) { if (D().SendToRemoved == value) return; D().SendToRemoved = value; Save(); } }
    }

    public static bool TourDone
    {
        get { lock (Lock) return D().TourDone; }
        set { lock (Lock) { if (D().TourDone == value) return; D().TourDone = value; Save(); } }
    }

    public static bool TabsHintDone
    {
        get { lock (Lock) return D().TabsHintDone; }
        set { lock (Lock) { if (D().TabsHintDone == value) return; D().TabsHintDone = value; Save(); } }
    }

    public static bool TrayTipShown
    {
        get { lock (Lock) return D().TrayTipShown; }
        set { lock (Lock) { if (D().TrayTipShown == value) return; D().TrayTipShown = value; Save(); } }
    }

    private static readonly string FilePath = System.IO.Path.Combine(AppPaths.Dir, "settings.json");
    private static readonly object Lock = new();

    private sealed class Data
    {
        public bool WakePhrase { get; set; }
        public bool SendToRemoved { get; set; }
        public bool TrayTipShown { get; set; }
        public bool TourDone { get; set; }
        public bool TabsHintDone { get; set; }
        /// <summary>
        /// Defaults to true both for a new file and for a file that lacks this property; the other
        /// flags default to false.
        /// </summary>
        public bool RunInBackground { get; set; } = true;
    }
}
