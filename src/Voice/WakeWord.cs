/*
 * Runs one shared System.Speech recognizer in two modes: continuous wake-phrase listening and
 * one-shot dictation for voice notes. Start, Stop, AgentOnScreen and Hold handles all lead into
 * Apply, which starts wake recognition only when it is wanted, no agent is on screen and no hold
 * is open, and otherwise cancels it. Recognizer events arrive on the recognizer's thread and are
 * posted to the UI thread, where the static flags are read and written. ListenOnceAsync takes a
 * hold, awaits the end of the running recognition through the _idle task, swaps in a dictation
 * grammar, and reloads the wake grammars before its hold is released.
 */
using System.Globalization;
using System.Speech.Recognition;
using System.Windows;
using System.Windows.Threading;

namespace Lorbetra.Voice;

/// <summary>Listens for the wake phrase with the built-in speech recognizer while no agent
/// is on screen and nothing holds the microphone.</summary>
public static class WakeWord
{
    /// <summary>
    /// Apply keeps NoRecognizer and NoMicrophone while listening is wanted; Stop turns the status
    /// to Off, and a successful StartListening clears NoMicrophone.
    /// </summary>
    public enum Status { Off, Listening, Paused, NoRecognizer, NoMicrophone }

    public static Status Current { get; private set; } = Status.Off;

    /// <summary>Fires on the UI thread when the state changes.</summary>
    public static event Action? Changed;

    /// <summary>Fires on the UI thread when a wake phrase is heard.</summary>
    public static event Action<string>? Heard;

    /// <summary>Description of the recognizer in use.</summary>
    public static string RecognizerName { get; private set; } = "";

    public static bool RecognizerAvailable => Pick() is not null;

    /// <summary>
    /// Minimum confidence for the bare wake grammar; the question grammar accepts 0.35 instead, so
    /// a result at 0.4 passes only when it came from the question grammar.
    /// </summary>
    private const float WakeConfidence = 0.55f;
    private const float WakeQuestionConfidence = 0.35f;

    private static SpeechRecognitionEngine? _engine;
    private static Grammar[] _wakeGrammars = Array.Empty<Grammar>();
    private static DictationGrammar? _dictation;
    /// <summary>
    /// _wanted is the Start/Stop switch and _agentOnScreen mirrors AgentOnScreen. _recognizing is
    /// true from each RecognizeAsync call until OnCompleted runs on the UI thread. _holds counts
    /// the open Hold handles.
    /// </summary>
    private static bool _wanted, _agentOnScreen, _recognizing;
    private static int _holds;
    // One recognizer, one mode at a time: wake alternates with the voice-note dictation
    // console, and the modes' async recognition must not race each other.
    private enum Mode { Wake, Dictation }
    private static Mode _mode = Mode.Wake;
    /// <summary>
    /// Cancel creates _idle and OnCompleted completes it, so callers can await the end of a
    /// cancelled recognition; _dictated receives the current note's text and _partial its running
    /// hypotheses.
    /// </summary>
    private static TaskCompletionSource<bool>? _idle;
    private static TaskCompletionSource<string>? _dictated;
    private static Action<string>? _partial;
    /// <summary>
    /// Incremented by each ListenOnceAsync call; a capture whose number no longer matches has been
    /// superseded by a newer one.
    /// </summary>
    private static int _listenGen;
    private static DateTime _engineRetryAt = DateTime.MinValue, _engineDroppedAt = DateTime.MinValue;

    public static bool AgentOnScreen
    {
        get => _agentOnScreen;
        // Repeated values are ignored, so Apply runs only on a real change.
        set { if (_agentOnScreen == value) return; _agentOnScreen = value; Apply(); }
    }

    private static Dispatcher Ui => Application.Current.Dispatcher;

    /// <summary>Pause wake listening until the returned handle is disposed.</summary>
    public static IDisposable Hold()
    {
        // Each Hold call must be matched by exactly one dispose of its handle, because the count
        // is what Apply checks.
        _holds++;
        Apply();
        return new Release();
    }

    public static void Start() { _wanted = true; Apply(); }
    public static void Stop() { _wanted = false; Apply(); }

    /// <summary>Voice-note capture: listen until the user pauses, return what was said.
    /// Wake listening is held off meanwhile and the wake grammars are restored afterwards;
    /// a newer capture takes over from one that is still waiting to start.</summary>
    public static async Task<string> ListenOnceAsync(Action<string>? onPartial = null, double seconds = 10)
    {
        // The handle is disposed at the very end, after _mode is back to Wake, so the Apply run by
        // Release can restart wake listening.
        using var _ = Hold();   // no wake phrase, and no other toggle, while dictating
        var eng = Engine();
        if (eng is null) return "";

        // A previous capture may still be unwinding: start this one only at its idle
        // point, or its single-mode recognition never begins. The generation check lets a
        // newer request take over while this one waits.
        var gen = ++_listenGen;
        // The hold above has already cancelled wake recognition. This awaits its OnCompleted, or
        // the end of a dictation from an earlier capture. If capture B starts while capture A
        // waits here, _listenGen moves on and A returns an empty note.
        await StopAndWaitAsync();
        if (gen != _listenGen) return "";

        _mode = Mode.Dictation;
        _partial = onPartial;
        // RunContinuationsAsynchronously keeps the rest of this method from running inline inside
        // OnCompleted's UI callback when the result is set.
        var done = new TaskCompletionSource<string>(TaskCreationOptions.RunContinuationsAsynchronously);
        _dictated = done;
        try
        {
            eng.UnloadAllGrammars();
            // Only free dictation is matched during a note. The dictation grammar is created once
            // and reused.
            eng.LoadGrammar(_dictation ??= new DictationGrammar());
            // The seconds argument limits both silence before speech and unrecognizable babble;
            // with the default 10, a capture that hears nothing ends after ten seconds.
            eng.InitialSilenceTimeout = TimeSpan.FromSeconds(seconds);
            eng.BabbleTimeout = TimeSpan.FromSeconds(seconds);
            eng.EndSilenceTimeout = TimeSpan.FromSeconds(.8);   // the user's pause ends a note
            _recognizing = true;
            // Single-mode RecognizeAsync stops after one utterance, and OnCompleted then delivers
            // the note text.
            eng.RecognizeAsync();
        }
        catch (Exception e)
        {
            Log.Info("dictation: " + e.Message);
            _recognizing = false;
            // This resolves the capture with an empty note so the await below does not wait
            // forever.
            done.TrySetResult("");
        }

        var text = await done.Task;
        // A completion belonging to an abandoned capture says nothing about whatever is
        // listening now — its own finally restores the grammars.
        if (gen != _listenGen) return text.Trim();

        // Wake grammars are reloaded and the dictation timeouts reset, so the engine is ready for
        // continuous wake listening again.
        _dictated = null;
        _partial = null;
        try
        {
            eng.UnloadAllGrammars();
            foreach (var g in _wakeGrammars) eng.LoadGrammar(g);
            eng.InitialSilenceTimeout = TimeSpan.Zero;
            eng.BabbleTimeout = TimeSpan.Zero;
            eng.EndSilenceTimeout = TimeSpan.FromSeconds(.5);
        }
        catch (Exception e) { Log.Info("wake grammars: " + e.Message); }
        // This is set before the hold is released at return, so the Apply in Release updates the
        // status instead of skipping it as it does during dictation.
        _mode = Mode.Wake;
        return text.Trim();
    }

    private sealed class Release : IDisposable
    {
        private bool _done;
        public void Dispose()
        {
            // A second dispose of the same handle is ignored, so one handle can never release
            // another's hold.
            if (_done) return;
            _done = true;
            _holds = Math.Max(0, _holds - 1);
            Apply();
        }
    }

    private static void Apply()
    {
        // blocked is true when something blocks listening: an agent on screen or at least one open
        // hold.
        var blocked = _agentOnScreen || _holds > 0;
        // StopListening does nothing during dictation, so holds and toggles never cancel a running
        // note.
        if (_wanted && !blocked) StartListening(); else StopListening();
        if (_mode != Mode.Wake) return;   // dictation owns the status line while it runs
        // For example, wanted with no agent and no hold gives Listening, and wanted with an open
        // hold gives Paused.
        Set(!_wanted ? Status.Off :
            Current is Status.NoRecognizer or Status.NoMicrophone ? Current :
            blocked ? Status.Paused : Status.Listening);
    }

    private static void Set(Status s)
    {
        if (Current == s) return;
        Current = s;
        Changed?.Invoke();
    }

    private static void StartListening()
    {
        // The flag stays true until OnCompleted, which prevents a second RecognizeAsync on an
        // engine that is still running.
        if (_recognizing) return;
        var eng = Engine();
        if (eng is null) return;
        try
        {
            _mode = Mode.Wake;
            _recognizing = true;
            // Multiple mode keeps recognizing one utterance after another until it is cancelled.
            eng.RecognizeAsync(RecognizeMode.Multiple);
            if (Current == Status.NoMicrophone) Current = Status.Off;
        }
        catch (Exception e)
        {
            _recognizing = false;
            Log.Info("wake listen: " + e.Message);
            Set(Status.NoMicrophone);
        }
    }

    private static void StopListening()
    {
        // Only wake recognition is cancelled here. Dictation ends through its own timeouts or
        // through StopAndWaitAsync.
        if (!_recognizing || _mode != Mode.Wake) return;
        Cancel();
    }

    /// <summary>Cancel whatever recognition is running (all modes share one engine until
    /// <see cref="DropEngine"/> rebuilds it) and report when it has fully stopped.</summary>
    private static Task StopAndWaitAsync()
    {
        if (!_recognizing) return Task.CompletedTask;
        Cancel();
        return _idle?.Task ?? Task.CompletedTask;
    }

    private static void Cancel()
    {
        // An existing _idle is reused, so several waiters share one completion, which OnCompleted
        // resolves and clears.
        _idle ??= new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
        try { _engine?.RecognizeAsyncCancel(); }
        catch (Exception e) { Log.Info("recognize cancel: " + e.Message); }
    }

    private static void DropEngine()
    {
        var eng = _engine;
        _engine = null;
        var now = DateTime.UtcNow;
        // Two drops within 15 seconds block engine creation: a drop at 0 s and another at 10 s set
        // the retry time to 25 s.
        if (now - _engineDroppedAt < TimeSpan.FromSeconds(15)) _engineRetryAt = now.AddSeconds(15);
        _engineDroppedAt = now;
        if (eng is null) return;
        // Handlers are detached so events from the disposed engine no longer reach this class.
        eng.SpeechRecognized -= OnRecognized;
        eng.SpeechHypothesized -= OnHypothesized;
        eng.RecognizeCompleted -= OnCompleted;
        try { eng.Dispose(); } catch (Exception e) { Log.Info("speech engine dispose: " + e.Message); }
    }

    private static SpeechRecognitionEngine? Engine()
    {
        if (_engine is not null) return _engine;
        if (DateTime.UtcNow < _engineRetryAt) return null;   // back off after a failure
        var info = Pick();
        if (info is null) { Set(Status.NoRecognizer); return null; }
        SpeechRecognitionEngine? eng = null;
        try
        {
            eng = new SpeechRecognitionEngine(info);
            // Wake grammars are built for the chosen recognizer's culture and kept so
            // ListenOnceAsync can reload them after dictation.
            _wakeGrammars = BuildWakeGrammars(info.Culture);
            foreach (var g in _wakeGrammars) eng.LoadGrammar(g);

            // End an utterance 0.5 s after speech stops.
            eng.EndSilenceTimeout = TimeSpan.FromSeconds(.5);
            eng.SpeechRecognized += OnRecognized;
            eng.SpeechHypothesized += OnHypothesized;
            eng.RecognizeCompleted += OnCompleted;
            // A throw anywhere in this block, including binding the default audio device, is
            // reported as NoMicrophone and delays the next attempt by 15 seconds.
            eng.SetInputToDefaultAudioDevice();
            RecognizerName = info.Description;
            _engine = eng;
            return _engine;
        }
        catch (Exception e)
        {
            Log.Info("speech engine: " + e.Message);
            // The engine built above is not kept, so it is released here.
            try { eng?.Dispose(); } catch (Exception x) { Log.Info("speech engine dispose: " + x.Message); }
            _engineRetryAt = DateTime.UtcNow.AddSeconds(15);
            Set(Status.NoMicrophone);
            return null;
        }
    }

    /// <summary>The recognizer that matches the UI language: exact culture, then the same
    /// language, then English, then whatever is there at all.</summary>
    private static RecognizerInfo? Pick()
    {
        try
        {
            var all = SpeechRecognitionEngine.InstalledRecognizers();
            if (all.Count == 0) return null;
            var ui = CultureInfo.CurrentUICulture;
            // For example, with the UI in fr-CA and recognizers for en-US and fr-FR installed,
            // there is no exact match, so the same-language rule picks fr-FR.
            return all.FirstOrDefault(r => r.Culture.Name.Equals(ui.Name, StringComparison.OrdinalIgnoreCase))
                ?? all.FirstOrDefault(r => r.Culture.TwoLetterISOLanguageName == ui.TwoLetterISOLanguageName)
                ?? all.FirstOrDefault(r => r.Culture.Name == "en-US")
                ?? all[0];
        }
        catch (Exception e)
        {
            Log.Info("recognizers: " + e.Message);
            return null;
        }
    }

    private const string GrammarWake = "lorbetra.wake";
    private const string GrammarWakeQuestion = "lorbetra.wake.question";

    /// <summary>Two small grammars: an optional greeting followed by the name, and the same
    /// followed by free dictation carrying a question.</summary>
    private static Grammar[] BuildWakeGrammars(CultureInfo c)
    {
        // Only French has its own word lists; every other language uses the English words.
        var fr = c.TwoLetterISOLanguageName == "fr";
        var head = (GrammarBuilder)(fr
            ? new Choices("hé", "hey", "salut", "allo", "dis", "ok", "bonjour")
            : new Choices("hey", "hi", "hello", "ok", "okay"));
        var name = (GrammarBuilder)(fr
            ? new Choices("Lorbetra", "Milie", "Mily", "Milly", "Émilie")
            : new Choices("Lorbetra", "Milly", "Millie", "Emily"));
        var bare = new GrammarBuilder { Culture = c };
        // The greeting may appear zero or one time, so both "Lorbetra" and "hey Lorbetra" match.
        bare.Append(head, 0, 1);
        bare.Append(name);
        var question = new GrammarBuilder { Culture = c };
        question.Append(head, 0, 1);
        question.Append(name);
        // Free dictation after the name carries the question.
        question.AppendDictation();
        return new[]
        {
            new Grammar(bare) { Name = GrammarWake },
            new Grammar(question) { Name = GrammarWakeQuestion }
        };
    }

    private static void OnRecognized(object? sender, SpeechRecognizedEventArgs e)
    {
        // Plain values are read from the result on the recognizer's thread, and only those are
        // passed to the UI thread, where _mode is checked.
        var text = e.Result?.Text ?? "";
        var confidence = e.Result?.Confidence ?? 0;
        var grammar = e.Result?.Grammar?.Name ?? "";
        Ui.BeginInvoke(() =>
        {
            if (_mode != Mode.Wake) return;   // a dictation owns the microphone
            var minimum = grammar == GrammarWakeQuestion ? WakeQuestionConfidence : WakeConfidence;
            if (confidence < minimum) return;
            // Passing the confidence check is not enough: WakePhrase.Find must also return a
            // match, or Heard is not raised.
            var match = WakePhrase.Find(text);
            if (match is null) return;
            Log.Info($"wake: \"{text}\" ({confidence:0.00})");
            Heard?.Invoke(match.Question);
        });
    }

    /// <summary>Word-by-word guesses while a voice note is being dictated.</summary>
    private static void OnHypothesized(object? sender, SpeechHypothesizedEventArgs e)
    {
        var text = e.Result?.Text ?? "";
        if (text.Length == 0) return;
        // Hypotheses are forwarded only in dictation mode and dropped while wake listening.
        Ui.BeginInvoke(() => { if (_mode == Mode.Dictation) _partial?.Invoke(text); });
    }

    private static void OnCompleted(object? sender, RecognizeCompletedEventArgs e)
    {
        var error = e.Error?.Message;
        var text = e.Result?.Text ?? "";
        Ui.BeginInvoke(() =>
        {
            _recognizing = false;
            if (error is not null) Log.Info("recognition ended: " + error);
            // The idle task is completed first so a waiting ListenOnceAsync can continue once this
            // callback returns.
            var idle = _idle;
            _idle = null;
            idle?.TrySetResult(true);
            // An error tears the engine down; it is rebuilt on the next StartListening.
            if (error is not null) DropEngine();
            // A dictation's completion resolves its capture and skips Apply, leaving
            // ListenOnceAsync to reload the wake grammars and release its hold.
            if (_mode == Mode.Dictation) { _dictated?.TrySetResult(text); return; }
            // After a failure while wake listening is wanted, Apply tries to restart, building a
            // new engine unless the backoff is active.
            if (error is not null && _wanted) Set(Status.NoMicrophone);
            Apply();
        });
    }
}
