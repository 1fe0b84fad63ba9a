/*
 * Uses a named mutex to decide which launch runs. The first launch creates two named auto-reset
 * events and starts a background thread that waits on both and raises Activated or VoiceRequested.
 * A later launch, which gets false from Claim, calls Signal or SignalVoice to set the matching
 * event by name inside the running process. Handlers run on the waiter thread, not on a UI thread.
 */
namespace Lorbetra.Shell;

using System;
using System.Threading;

/// <summary>
/// A second launch hands itself over rather than running a second copy — the
/// tray icon and the hotkey belong to one process.
/// </summary>
public static class SingleInstance
{
    /// <summary>
    /// Base name shared by the mutex and both events, which add ".show" and ".voice" to it; each
    /// launch must use the same string.
    /// </summary>
    const string Name = "net.fenvebex.lorbetra.windows.main";
    /// <summary>
    /// Kept in static fields so the handles, and the mutex ownership, last for the life of the
    /// process.
    /// </summary>
    static Mutex? _mutex;
    static EventWaitHandle? _signal;
    static EventWaitHandle? _voice;

    /// <summary>Fires when another launch asks this one to come forward.</summary>
    public static event Action? Activated;

    /// <summary>Fires when another launch asks this one to start listening.</summary>
    public static event Action? VoiceRequested;

    /// <summary>True when this is the first instance; false means another one is already running.</summary>
    public static bool Claim()
    {
        // first is true only when this call created the mutex; a launch that finds it already
        // existing gets false and does not create the events.
        _mutex = new Mutex(initiallyOwned: true, Name, out var first);
        if (!first) return false;

        // Auto-reset: each wait consumes one Set, and several Sets made before the thread waits
        // again merge into one event.
        _signal = new EventWaitHandle(false, EventResetMode.AutoReset, Name + ".show");
        _voice = new EventWaitHandle(false, EventResetMode.AutoReset, Name + ".voice");
        var waiter = new Thread(() =>
        {
            // Two handles rather than one, because "come to the front" and "listen" are different requests.
            var wait = new WaitHandle[] { _signal, _voice };
            while (true)
            {
                int which;
                // The index from WaitAny tells the two events apart: 0 is show and 1 is voice.
                try { which = WaitHandle.WaitAny(wait); }
                catch { break; }               // handle disposed on exit
                if (which == 1) VoiceRequested?.Invoke();
                else Activated?.Invoke();
            }
        })
        { IsBackground = true, Name = "lorbetra-single-instance" };
        waiter.Start();
        return true;
    }

    /// <summary>
    /// A second launch sets the voice handle this instance already holds rather
    /// than starting its own Lorbetra on top of it. Best-effort: if this instance is
    /// somehow winding down, the signal simply finds nobody to wake.
    /// </summary>
    public static void SignalVoice()
    {
        try
        {
            // OpenExisting throws when no running instance holds the event; the failure is only
            // logged.
            using var voice = EventWaitHandle.OpenExisting(Name + ".voice");
            voice.Set();
        }
        catch (Exception e) { Log.Info("single instance voice signal: " + e.Message); }
    }

    public static void Signal()
    {
        try
        {
            using var signal = EventWaitHandle.OpenExisting(Name + ".show");
            signal.Set();
        }
        catch (Exception e) { Log.Info("single instance signal: " + e.Message); }
    }
}
