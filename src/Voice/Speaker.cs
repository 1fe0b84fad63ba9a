/*
 * Speaks replies one at a time through a single SpeechSynthesizer that is created on first use and
 * shared by every call. SpeakAsync scrubs the text, stops any current playback, then starts an
 * asynchronous prompt. It returns a task that a SpeakCompleted handler completes when that same
 * prompt ends. _current holds the prompt now playing and backs Speaking. Stop clears it at once,
 * and the completion handler clears it on the WPF dispatcher only if it still refers to the same
 * prompt.
 */
using System.Globalization;
using System.Speech.Synthesis;
using Application = System.Windows.Application;

namespace Lorbetra.Voice;

/// <summary>
/// Reads replies aloud through .NET's built-in System.Speech synthesizer on the default audio
/// device. It needs no install and is available on every Windows machine.
/// </summary>
public static class Speaker
{
    /// <summary>The synthesizer, created on first use and kept afterwards.</summary>
    private static SpeechSynthesizer? _synth;
    /// <summary>
    /// The prompt most recently started, or null when idle or after Stop. It is compared by
    /// reference on completion, so a late callback from an older prompt cannot clear a newer one.
    /// </summary>
    private static Prompt? _current;

    public static bool Speaking => _current is not null;

    /// <summary>
    /// Read a reply aloud, cancelling whatever was playing.
    ///
    /// The text is scrubbed for speech first. The task completes when this reply has finished
    /// or been cancelled, and completes at once when nothing is left to say or the synthesizer
    /// cannot be created.
    /// </summary>
    public static Task SpeakAsync(string raw)
    {
        string text = SpeechScrub.SanitizeForSpeech(raw);
        if (text.Length == 0) return Task.CompletedTask;

        SpeechSynthesizer s;
        try
        {
            s = Synth();
        }
        catch (Exception ex)
        {
            Log.Info($"tts: {ex.Message}");
            return Task.CompletedTask;
        }

        // Stop runs only once there is something to say and a synthesizer exists. An empty
        // scrubbed reply or a failed creation leaves the current playback running.
        Stop();

        // RunContinuationsAsynchronously keeps awaiting code from running inline on the
        // synthesizer's event thread when the result is set.
        var tcs = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
        Prompt? mine = null;
        EventHandler<SpeakCompletedEventArgs>? handler = null;
        handler = (_, e) =>
        {
            // A cancelled earlier prompt also reports in; it is not ours and must not complete us.
            if (e.Prompt != mine) return;
            s.SpeakCompleted -= handler;
            // When there is no WPF Application, _current is left for the next Stop or SpeakAsync
            // to overwrite.
            Application.Current?.Dispatcher.BeginInvoke(() =>
            {
                if (ReferenceEquals(_current, mine)) _current = null;
            });
            tcs.TrySetResult(true);
        };
        s.SpeakCompleted += handler;

        try
        {
            // The handler captured the variable mine rather than its value, so it compares against
            // the prompt assigned here.
            mine = s.SpeakAsync(text);
            _current = mine;
        }
        catch (Exception ex)
        {
            Log.Info($"tts speak: {ex.Message}");
            s.SpeakCompleted -= handler;
            tcs.TrySetResult(false);
            return tcs.Task;
        }

        return tcs.Task;
    }

    /// <summary>Stop speaking and drop anything still queued.</summary>
    public static void Stop()
    {
        _current = null;
        try { _synth?.SpeakAsyncCancelAll(); }
        catch { }
    }

    private static SpeechSynthesizer Synth()
    {
        if (_synth is not null) return _synth;
        var synth = new SpeechSynthesizer();
        try { synth.SetOutputToDefaultAudioDevice(); }
        catch (Exception ex) { Log.Info($"tts output: {ex.Message}"); }
        // Prefer a voice for the UI culture; the default voice stays when none is installed.
        try { synth.SelectVoiceByHints(VoiceGender.NotSet, VoiceAge.NotSet, 0, CultureInfo.CurrentUICulture); }
        catch (Exception ex) { Log.Info($"tts voice: {ex.Message}"); }
        _synth = synth;
        return synth;
    }
}
