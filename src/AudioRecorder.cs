/*
 * Captures microphone input and speaker loopback through NAudio WASAPI, mixes them into 16 kHz
 * mono 16-bit PCM, and passes each two-second chunk to a caller callback as Base64 text.
 * StartRecording stops any earlier session, builds the captures, per-device buffers and a mixer,
 * then starts a timer. Each ProcessBuffers tick drains the mixer into a MemoryStream and calls
 * SendAudioChunk; with no usable device, a timer feeds zero-filled chunks instead. Capture
 * callbacks and timer ticks share the buffers, stream and loudness state under lockObject. The
 * isDisposed flag also serves as the stopped state: StopRecordingSync sets it and every callback
 * checks it.
 */
using NAudio.CoreAudioApi;
using NAudio.Wave;
using System;
using System.IO;
using System.Text.Json;
using System.Threading.Tasks;
using System.Threading;
using System.Collections.Generic;
using NAudio.Wave.SampleProviders;
using Newtonsoft.Json;
using Serilog;
using System.Linq;
using System.Text;
using NAudio.Utils;
using System.Runtime.CompilerServices;
using Lorbetra.Helpers;
using Microsoft.Web.WebView2.WinForms;

namespace Lorbetra
{
    public partial class AudioRecorder : IDisposable
    {
        /// <summary>
        /// Event data for SpeakerSwitchRequested and MicSwitchRequested: plain settable properties
        /// with no validation or defaults beyond the language's.
        /// </summary>
        public class DeviceSwitchRequestEventArgs : EventArgs
        {
            public int AttemptCount { get; set; }
            public string CurrentDeviceId { get; set; }
            public float CurrentLoudness { get; set; }
            public string DeviceType { get; set; }  // "speaker" or "mic"
        }

        // Speaker capture properties
        private bool streamAllSpeaker = true;  // Flag to capture from all speakers
        /// <summary>
        /// Nullable because Dispose releases and clears it; it is created once in the constructor
        /// and used to resolve, default and enumerate endpoints.
        /// </summary>
        private MMDeviceEnumerator? deviceEnumerator;
        /// <summary>
        /// speakerCaptures, speakerBuffers and speakerResamplers are parallel lists. The device
        /// index bound into each DataAvailable handler picks the capture (for its format) and the
        /// buffer at the same position.
        /// </summary>
        private List<WasapiLoopbackCapture> speakerCaptures = new List<WasapiLoopbackCapture>();
        private List<BufferedWaveProvider> speakerBuffers = new List<BufferedWaveProvider>();
        private List<ISampleProvider> speakerResamplers = new List<ISampleProvider>();

        // Add properties for defining the desired output wave format
        private readonly WaveFormat desiredWaveFormat = new WaveFormat(16000, 16, 1);
        /// <summary>
        /// With integer division the chunk length in seconds is 2000 / 1000 = 2, so chunk sizes
        /// below are SampleRate × bytes per frame × 2. A value under 1000 would make that factor
        /// zero.
        /// </summary>
        private readonly int ChunkDurationInMilliseconds = 2000; // In Milliseconds
        /// <summary>
        /// Holds one latest loudness per speaker device, indexed like speakerCaptures.
        /// SendAudioChunk zeroes the entries after each chunk, and zero entries are left out of the
        /// combined value.
        /// </summary>
        private List<float> recentSpeakerLoudness = new List<float>();
        /// <summary>
        /// Guards recentSpeakerLoudness and currentSpeakerLoudness. Whenever both locks are held,
        /// lockObject is taken first; StopRecordingSync takes this one alone.
        /// </summary>
        private readonly object speakerLoudnessLock = new object();

        /// <summary>
        /// Serializes capture callbacks, timer ticks and teardown over the buffers, mixer, memory
        /// stream, isFirstChunk and the processing timer.
        /// </summary>
        private readonly object lockObject = new object();
        /// <summary>
        /// The microphone chain is filled in by InitializeCaptures and SetupWaveFormats and nulled
        /// by StopRecordingSync. The capture stays null when no microphone could be opened.
        /// </summary>
        private WasapiCapture? microphoneCapture;
        private BufferedWaveProvider? microphoneBuffer;
        private ISampleProvider? microphoneResampler;
        /// <summary>
        /// Sums the resampled microphone and speaker streams. ProcessBuffers reads it only through
        /// mixerWaveProvider, which converts its float samples to 16-bit PCM.
        /// </summary>
        private MixingSampleProvider? mixer;
        private SampleToWaveProvider16? mixerWaveProvider;

        /// <summary>
        /// Raised on the capture thread with the 0–1 loudness of each received buffer; both
        /// loudness events fire while lockObject is held, so handlers run inside that lock.
        /// </summary>
        public event Action<float>? MicrophoneLoudnessChanged;
        public event Action<float>? SpeakerLoudnessChanged;

        private WaveFormat? waveFormat;
        private MemoryStream? memoryStream;
        /// <summary>
        /// Latest microphone loudness; SendAudioChunk compares it with currentSpeakerLoudness to
        /// pick the dominant source.
        /// </summary>
        private float currentMicLoudness = 0f;
        private float currentSpeakerLoudness = 0f;
        /// <summary>
        /// Raised with false when the OS microphone setting turns off, and with true one second
        /// after it turns back on; see CheckMicrophoneSettingsChange.
        /// </summary>
        public event EventHandler<bool>? MicrophoneSettingsChanged;
        /// <summary>
        /// Receives (payload, isWaveFormat, isMicSource). The payload is either the wave-format
        /// JSON with true and false, or a Base64 PCM chunk with false and the source flag.
        /// </summary>
        private readonly Action<string, bool, bool> onAudioChunkAvailable;
        /// <summary>
        /// A single permit serializes StartRecording and StopRecording. SemaphoreSlim is not
        /// reentrant, so neither may call the other while holding it.
        /// </summary>
        private readonly SemaphoreSlim recordingSemaphore = new SemaphoreSlim(1, 1);
        private readonly WebView2 webView;
        /// <summary>
        /// Fires ProcessBuffers or GenerateSilentAudio once every chunk period. It is replaced per
        /// session and disposed under lockObject.
        /// </summary>
        private Timer? processingTimer;
        /// <summary>
        /// Set at session start and cleared by the first SendAudioChunk, so the wave format goes
        /// out once per session, ahead of any audio.
        /// </summary>
        private bool isFirstChunk;
        /// <summary>
        /// Volatile so that timer ticks on different thread-pool threads see each other's writes. A
        /// tick returns at once while an earlier tick is still working.
        /// </summary>
        private volatile bool isProcessingBuffers = false;
        /// <summary>
        /// Means stopped as much as disposed: it is false only between a successful StartRecording
        /// and the next StopRecordingSync. Every capture and timer callback returns once it is
        /// true.
        /// </summary>
        private volatile bool isDisposed = false;

        // Track device identifiers to avoid switching to the same device
        private string? currentMicDeviceId = null;
        /// <summary>
        /// Both device IDs are stored by StartRecording and cleared by StopRecordingSync.
        /// </summary>
        private string? currentSpeakerDeviceId = null;

        /// <summary>
        /// Last decided dominant source, kept when microphone and speaker loudness tie. It starts
        /// true, so a tie before any decision counts as microphone.
        /// </summary>
        private bool prevIsMicSource = true;
        /// <summary>
        /// Assumed enabled at start, so the first check that finds the microphone disabled raises
        /// the OFF event.
        /// </summary>
        private bool wasMicEnabledLastCheck = true;
        /// <summary>
        /// MinValue makes the first throttled settings check run immediately.
        /// </summary>
        private DateTime lastMicCheckTime = DateTime.MinValue;
        private readonly TimeSpan micCheckInterval = TimeSpan.FromMilliseconds(500);

        /// <summary>
        /// The value handed to the chunk callback; SendAudioChunk copies it from prevIsMicSource.
        /// </summary>
        private bool isMicSource = false;
        /// <summary>
        /// Armed by an ON→OFF transition. Only while it is armed does the following OFF→ON
        /// transition raise MicrophoneSettingsChanged(true).
        /// </summary>
        private bool startMonitoringMicRegularly = false;

        // Auto switching properties
        private bool speakerAutoSwitchingEnabled = true;
        private bool micAutoSwitchingEnabled = true;

        // Constants for loudness detection and device switching
        private const float THRESHOLD_LOUDNESS = 0.15f;
        private const int MAXATTEMPTS = 10;
        private const int LOW_LOUDNESS_DURATION_SECONDS = 60;  // Duration to check for low loudness

        // Track the state of speaker device monitoring
        private bool haveWeFoundCorrectSpeaker = false;
        private int speakerAttemptCount = 0;
        private DateTime? speakerLowLoudnessStartTime = null;

        // Track the state of mic device monitoring
        private bool haveWeFoundCorrectMic = false;
        private int micAttemptCount = 0;
        private DateTime? micLowLoudnessStartTime = null;

        // Timers for device monitoring
        private System.Threading.Timer? speakerMonitorTimer;
        /// <summary>
        /// Both monitor timers are disposed by Dispose rather than by StopRecordingSync, so they
        /// outlive a single recording session.
        /// </summary>
        private System.Threading.Timer? micMonitorTimer;
        public event EventHandler<DeviceSwitchRequestEventArgs>? SpeakerSwitchRequested;
        public event EventHandler? SwitchToDefaultSpeakerRequested;
        public event EventHandler<DeviceSwitchRequestEventArgs>? MicSwitchRequested;
        public event EventHandler? SwitchToDefaultMicRequested;
        private bool isMeetingActive = false;

        /// <summary>
        /// Only stores the callback and the WebView2 and creates the device enumerator; no capture
        /// starts until StartRecording.
        /// </summary>
        public AudioRecorder(WebView2 webView, Action<string, bool, bool> onAudioChunkAvailable)
        {
            LogInfo("AudioRecorder constructor called");
            this.onAudioChunkAvailable = onAudioChunkAvailable;
            this.webView = webView;
            deviceEnumerator = new MMDeviceEnumerator();
            LogInfo("AudioRecorder initialized");
        }

        /// <summary>
        /// Opens the microphone and speaker captures and, if at least one exists, builds the mixing
        /// chain; it does not start recording. The IDs "dummy-mic" and "dummy-speaker" skip the
        /// matching side. A device that fails to open is logged and leaves its side empty; only an
        /// exception escaping those handlers is rethrown to StartRecording.
        /// </summary>
        private async Task InitializeCaptures(string micDeviceId, string speakerDeviceId)
        {
            LogInfo("InitializeCaptures called");

            try
            {
                // Skip initialization for completely dummy devices
                if (micDeviceId == "dummy-mic" && speakerDeviceId == "dummy-speaker")
                {
                    LogInfo("Both devices are dummy devices, skipping real device initialization");
                    return;
                }

                // Initialize microphone capture
                MMDevice? micDevice = null;

                // Only try to get a real device if it's not a dummy device
                if (micDeviceId != "dummy-mic")
                {
                    try
                    {
                        // GetDevice throws for an unknown ID; the catch turns that into null so
                        // the default capture endpoint is tried next.
                        micDevice = deviceEnumerator.GetDevice(micDeviceId);
                        LogInfo("Found microphone device: " + (micDevice?.FriendlyName ?? "unknown"));
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error getting microphone device with ID {micDeviceId}: {ex.Message}");
                        micDevice = null;
                    }

                    if (micDevice == null)
                    {
                        LogError($"Microphone device with ID {micDeviceId} not found. Trying default device.");
                        try
                        {
                            // Falls back to the default Console-role capture endpoint; if none
                            // exists the microphone side stays empty.
                            micDevice = deviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Capture, Role.Console);
                            LogInfo("Using default microphone device: " + (micDevice?.FriendlyName ?? "unknown"));
                        }
                        catch (Exception ex)
                        {
                            LogError($"Default microphone device also not found: {ex.Message}");
                            micDevice = null;
                        }
                    }
                }

                // Initialize microphone capture if we have a device
                if (micDevice != null)
                {
                    try
                    {
                        LogInfo("Creating microphone capture. Listening from Device - " + micDevice.FriendlyName);

                        // Create microphone capture with error handling
                        microphoneCapture = new WasapiCapture(micDevice)
                        {
                            ShareMode = AudioClientShareMode.Shared,
                            WaveFormat = desiredWaveFormat
                        };

                        microphoneCapture.DataAvailable += OnMicrophoneDataAvailable;
                        microphoneCapture.RecordingStopped += OnRecordingStopped;
                        LogInfo("Microphone capture initialized successfully");
                    }
                    catch (Exception ex)
                    {
                        LogError($"Failed to create microphone capture with desired format: {ex.Message}");

                        // Try with default format as fallback
                        try
                        {
                            // Fallback capture in the device's default format, wired to the same
                            // handlers; if this also throws, microphoneCapture stays null.
                            microphoneCapture = new WasapiCapture(micDevice);
                            microphoneCapture.DataAvailable += OnMicrophoneDataAvailable;
                            microphoneCapture.RecordingStopped += OnRecordingStopped;
                            LogInfo("Created microphone capture with default settings");
                        }
                        catch (Exception innerEx)
                        {
                            LogError($"Failed to create microphone capture with default settings: {innerEx.Message}");
                            microphoneCapture = null;
                        }
                    }
                }
                else
                {
                    LogInfo("No microphone device available for capture");
                }

                // Initialize speaker capture
                if (speakerDeviceId != "dummy-speaker")
                {
                    try
                    {
                        // The single-device path with speakerDeviceId runs only when the
                        // all-devices attempt throws. If that also fails, the error logged is the
                        // one from the first attempt.
                        if (streamAllSpeaker)
                        {
                            // Option 1: Initialize ALL active speaker devices
                            LogInfo("Capturing ALL speaker devices");
                            await InitializeAllSpeakerDevices();
                        }
                    }
                    catch (Exception ex)
                    {
                        try
                        {
                            // Option 2: Fall back to a specific speaker device
                            LogInfo($"Capturing single speaker device: {speakerDeviceId}");
                            await InitializeSingleSpeakerDevice(speakerDeviceId);
                        }
                        catch (Exception)
                        {
                            LogError($"Failed to initialize speaker devices: {ex.Message}");
                        }
                    }
                }
                else
                {
                    LogInfo("No speaker device available for capture (dummy-speaker)");
                    // Don't set speakerCaptures - just leave it empty
                }

                // Setup wave formats if we have at least one capture
                if (microphoneCapture != null || speakerCaptures.Count > 0)
                {
                    // Skipped when nothing was opened, because the mixer needs at least one
                    // source; StartRecording then falls back to the silent generator.
                    SetupWaveFormats();
                    LogInfo("Captures initialized successfully");
                }
                else
                {
                    LogInfo("No capture devices could be initialized");
                }
            }
            catch (Exception ex)
            {
                LogError($"Error in InitializeCaptures: {ex.Message}");
                // StartRecording catches this, tears everything down with StopRecordingSync and
                // rethrows.
                throw;
            }
        }

        /// <summary>
        /// Opens a loopback capture on every active render endpoint, so audio played on any output
        /// device is recorded. A device that fails is logged and skipped; only a failure to
        /// enumerate is rethrown.
        /// </summary>
        private async Task InitializeAllSpeakerDevices()
        {
            try
            {
                // Get all active speaker devices
                var devices = deviceEnumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active);
                LogInfo($"Found {devices.Count} active speaker devices");

                foreach (var device in devices)
                {
                    try
                    {
                        LogInfo($"Initializing speaker: {device.FriendlyName}");

                        // Create a new WasapiLoopbackCapture for each device
                        var capture = new WasapiLoopbackCapture(device)
                        {
                            ShareMode = AudioClientShareMode.Shared
                        };

                        // Set up data handler with device id for proper buffer routing
                        int deviceIndex = speakerCaptures.Count;
                        // deviceIndex is read before Add, so it equals this capture's position in
                        // speakerCaptures, and each lambda keeps its own copy. SetupWaveFormats
                        // later creates the buffers in the same order.
                        capture.DataAvailable += (s, e) => OnSpeakerDataAvailable(deviceIndex, e);
                        capture.RecordingStopped += OnRecordingStopped;

                        // Added only after the handlers are wired, so a device whose construction
                        // throws leaves no entry in the list.
                        speakerCaptures.Add(capture);
                        LogInfo($"✓ Speaker {deviceIndex + 1}/{devices.Count} initialized: {device.FriendlyName}");
                    }
                    catch (Exception ex)
                    {
                        LogError($"Failed to initialize speaker {device.FriendlyName}: {ex.Message}");
                    }
                }

                LogInfo($"Successfully initialized {speakerCaptures.Count} speaker devices");
            }
            catch (Exception ex)
            {
                LogError($"Error in InitializeAllSpeakerDevices: {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Opens a loopback capture on one render endpoint, or on the default Console one if the ID
        /// cannot be resolved. Its handler routes data to slot 0, the first speaker buffer.
        /// </summary>
        private async Task InitializeSingleSpeakerDevice(string speakerDeviceId)
        {
            try
            {
                MMDevice? speakerDevice = null;

                // Try to get device by ID
                try
                {
                    speakerDevice = deviceEnumerator.GetDevice(speakerDeviceId);
                    LogInfo("Found speaker device: " + (speakerDevice?.FriendlyName ?? "unknown"));
                }
                catch (Exception ex)
                {
                    LogError($"Error getting speaker device with ID {speakerDeviceId}: {ex.Message}");
                    speakerDevice = null;
                }

                // If that fails, try to get default
                if (speakerDevice == null)
                {
                    LogError($"Speaker device with ID {speakerDeviceId} not found. Trying default device.");
                    try
                    {
                        speakerDevice = deviceEnumerator.GetDefaultAudioEndpoint(DataFlow.Render, Role.Console);
                        LogInfo("Using default speaker device: " + (speakerDevice?.FriendlyName ?? "unknown"));
                    }
                    catch (Exception ex)
                    {
                        LogError($"Default speaker device also not found: {ex.Message}");
                        // With no default render endpoint the method returns here, and speaker
                        // capture stays empty.
                        return; // Can't proceed with null device, return from this method
                    }
                }

                // Initialize speaker capture
                if (speakerDevice != null)
                {
                    try
                    {
                        LogInfo("Creating loopback capture. Listening from Device - " + speakerDevice.FriendlyName);
                        // Create a new WasapiLoopbackCapture for the device
                        var capture = new WasapiLoopbackCapture(speakerDevice);
                        capture.DataAvailable += (s, e) => OnSpeakerDataAvailable(0, e);
                        capture.RecordingStopped += OnRecordingStopped;

                        speakerCaptures.Add(capture);
                        LogInfo("Single speaker capture initialized successfully");
                    }
                    catch (Exception ex)
                    {
                        LogError($"Failed to create loopback capture: {ex.Message}");
                    }
                }
            }
            catch (Exception ex)
            {
                LogError($"Error in InitializeSingleSpeakerDevice: {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Builds one BufferedWaveProvider per capture in that capture's native format, wraps each
        /// with CreateResampledProvider toward desiredWaveFormat, and mixes them all. It must run
        /// after the captures exist and before they start, because capture callbacks write into
        /// these buffers. The mixer pulls from the buffers only when ProcessBuffers reads.
        /// </summary>
        private void SetupWaveFormats()
        {
            var sources = new List<ISampleProvider>();

            // Setup microphone format
            if (microphoneCapture != null)
            {
                var micFormat = microphoneCapture.WaveFormat;
                LogInfo($"Microphone WaveFormat: {micFormat}");
                // DiscardOnBufferOverflow drops incoming samples once the buffer is full instead
                // of throwing, so a reader that falls behind cannot fail the capture callback.
                microphoneBuffer = new BufferedWaveProvider(micFormat) { DiscardOnBufferOverflow = true };
                microphoneResampler = CreateResampledProvider(microphoneBuffer, desiredWaveFormat);
                sources.Add(microphoneResampler);
            }

            // Setup speaker format
            foreach (var capture in speakerCaptures)
            {
                try
                {
                    var speakerFormat = capture.WaveFormat;
                    LogInfo($"Speaker WaveFormat: {speakerFormat}");

                    // Each speaker gets its own buffer in its own native format. This buffer is
                    // then added at the same index as its capture, unless an earlier speaker's
                    // setup threw.
                    var buffer = new BufferedWaveProvider(speakerFormat) { DiscardOnBufferOverflow = true };
                    var resampler = CreateResampledProvider(buffer, desiredWaveFormat);

                    speakerBuffers.Add(buffer);
                    speakerResamplers.Add(resampler);
                    sources.Add(resampler);
                    LogInfo($"Added speaker {speakerBuffers.Count} to mixer");
                }
                catch (Exception ex)
                {
                    LogError($"Failed to setup wave format for speaker: {ex.Message}");
                }
            }

            // Create mixer with all available sources
            LogInfo($"Creating mixer with {sources.Count} sources (1 mic + {speakerCaptures.Count} speakers)");
            // ReadFully makes the mixer return every requested sample and pad with zeros when the
            // buffers run short, so each ProcessBuffers read yields a full chunk even during
            // silence.
            mixer = new MixingSampleProvider(sources) { ReadFully = true };
            mixerWaveProvider = new SampleToWaveProvider16(mixer);

            LogInfo("Wave formats setup complete");
        }

        /// <summary>
        /// Runs on the capture thread for each delivered buffer. It measures loudness in the
        /// capture's own format, raises MicrophoneLoudnessChanged, then queues the raw bytes for
        /// the mixer. isDisposed is tested again inside the lock because StopRecordingSync may run
        /// between the first test and taking the lock.
        /// </summary>
        private void OnMicrophoneDataAvailable(object? sender, WaveInEventArgs e)
        {
            if (isDisposed) return;

            lock (lockObject)
            {
                if (!isDisposed)
                {
                    if (microphoneCapture != null)
                    {
                        float loudness = CalculateRMSLoudness(e.Buffer, e.BytesRecorded, microphoneCapture.WaveFormat);
                        currentMicLoudness = loudness;
                        MicrophoneLoudnessChanged?.Invoke(currentMicLoudness);
                    }
                    // microphoneBuffer is created by SetupWaveFormats before recording starts,
                    // which is why the null-forgiving operator is used.
                    microphoneBuffer!.AddSamples(e.Buffer, 0, e.BytesRecorded);
                }
            }
        }

        /// <summary>
        /// Same flow as the microphone callback, for one loopback device routed by deviceIndex. The
        /// bounds checks drop the data when StopRecordingSync has cleared the lists or when no
        /// buffer exists at that index.
        /// </summary>
        private void OnSpeakerDataAvailable(int deviceIndex, WaveInEventArgs e)
        {
            if (isDisposed) return;

            lock (lockObject)
            {
                if (!isDisposed && deviceIndex < speakerBuffers.Count && deviceIndex < speakerCaptures.Count)
                {
                    try
                    {
                        float loudness = CalculateRMSLoudness(e.Buffer, e.BytesRecorded,
                                                              speakerCaptures[deviceIndex].WaveFormat);

                        // Update current loudness with the maximum loudness among all speaker devices
                        lock (speakerLoudnessLock)
                        {
                            // Ensure the recentSpeakerLoudness list has an entry for this deviceIndex
                            while (recentSpeakerLoudness.Count <= deviceIndex)
                            {
                                // Grows the list with zeros so a device index seen for the first
                                // time gets a slot; for example, index 2 with an empty list adds
                                // three entries.
                                recentSpeakerLoudness.Add(0);
                            }

                            // Update the loudness for this device
                            recentSpeakerLoudness[deviceIndex] = loudness;

                            // Calculate the RMS of all recent readings for more stable estimation
                            float sumSquared = 0;
                            int validReadings = 0;

                            // Combines devices as the root mean square of the non-zero readings.
                            // For example, 0.6 and 0.8 give sqrt((0.36 + 0.64) / 2) ≈ 0.71, while
                            // 0.5 next to a silent device gives 0.5, because zero entries are
                            // skipped.
                            foreach (float value in recentSpeakerLoudness)
                            {
                                if (value > 0)
                                {
                                    sumSquared += value * value;
                                    validReadings++;
                                }
                            }

                            // Update current loudness using mean-square approach for stability
                            currentSpeakerLoudness = validReadings > 0
                                ? (float)Math.Sqrt(sumSquared / validReadings)
                                : 0;
                        }

                        // Fire event with updated value
                        SpeakerLoudnessChanged?.Invoke(currentSpeakerLoudness);

                        // Add samples to the appropriate buffer
                        speakerBuffers[deviceIndex].AddSamples(e.Buffer, 0, e.BytesRecorded);
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error in OnSpeakerDataAvailable for device {deviceIndex}: {ex.Message}");
                    }
                }
            }
        }
        
        /// <summary>
        /// Forwards a single-device data event to speaker slot 0 so it shares the per-device path.
        /// </summary>
        private void OnSystemAudioDataAvailable(object? sender, WaveInEventArgs e)
        {
            // For backward compatibility with single device recording
            OnSpeakerDataAvailable(0, e);
        }

        /// <summary>
        /// Turns raw bytes into samples in the range [-1, 1] according to the format's bit depth
        /// and takes their RMS. The decibel value is then mapped linearly from -60..0 dB onto 0..1.
        /// Interleaved channels are treated as one sample stream. Bit depths other than 16, 24 and
        /// 32 add zero to the sum but still count toward totalSamples.
        /// </summary>
        private float CalculateRMSLoudness(byte[] buffer, int bytesRecorded, WaveFormat waveFormat)
        {
            if (bytesRecorded == 0 || waveFormat == null)
                return 0f;

            double sumOfSquares = 0;
            int bytesPerSample = waveFormat.BitsPerSample / 8;
            // Integer division, so a trailing partial sample is not counted.
            int totalSamples = bytesRecorded / bytesPerSample;

            if (totalSamples == 0)
                return 0f;

            // Process audio samples
            for (int i = 0; i < bytesRecorded; i += bytesPerSample)
            {
                float sample = 0;

                try
                {
                    // Convert bytes to float sample based on bit depth
                    if (waveFormat.BitsPerSample == 16)
                    {
                        // Each bounds test stops a trailing partial sample from reading past
                        // bytesRecorded; such a sample adds zero.
                        if (i + 1 < bytesRecorded)
                        {
                            // Signed 16-bit PCM scaled by 32768, so -32768 maps to -1.0 and 32767
                            // to just under 1.0.
                            sample = BitConverter.ToInt16(buffer, i) / 32768f;
                        }
                    }
                    else if (waveFormat.BitsPerSample == 32)
                    {
                        // For float format (IEEE)
                        if (waveFormat.Encoding == WaveFormatEncoding.IeeeFloat)
                        {
                            if (i + 3 < bytesRecorded)
                            {
                                // IEEE float samples are already nominally in [-1, 1] and are used
                                // as they are.
                                sample = BitConverter.ToSingle(buffer, i);
                            }
                        }
                        else
                        {
                            // For integer 32-bit
                            if (i + 3 < bytesRecorded)
                            {
                                // Signed 32-bit integer PCM scaled by 2^31, which keeps the result
                                // in [-1, 1).
                                sample = BitConverter.ToInt32(buffer, i) / 2147483648f;
                            }
                        }
                    }
                    else if (waveFormat.BitsPerSample == 24)
                    {
                        if (i + 2 < bytesRecorded)
                        {
                            // A 24-bit sample fills the top three bytes of the int
                            int value = (buffer[i] << 8 |
                                       buffer[i + 1] << 16 |
                                       buffer[i + 2] << 24);
                            // Dividing by 2^31 scales the shifted value. For example, bytes 00 00
                            // 80 become 0x80000000 = int.MinValue, giving -1.0, and bytes 00 00 40
                            // give 0.5.
                            sample = value / 2147483648f;
                        }
                    }

                    // Add squared sample value
                    sumOfSquares += sample * sample;
                }
                catch (Exception ex)
                {
                    // Skip problematic samples but continue processing
                    Serilog.Log.Error($"Error processing audio sample at position {i}: {ex.Message}");
                }
            }

            // Calculate RMS loudness
            double rms = Math.Sqrt(sumOfSquares / totalSamples);

            // Safeguard against invalid calculations
            if (rms <= 0)
                return 0f;

            // Convert to decibels
            float dB = 20f * (float)Math.Log10(rms);

            // Normalize to 0-1 range with -60dB as minimum
            float normalized = (Math.Max(-60f, dB) - (-60f)) / Math.Abs(-60f);

            // Worked through: an RMS of 0.1 is -20 dB and maps to (−20 + 60) / 60 ≈ 0.67. An RMS
            // of 0.001 is -60 dB and maps to 0; anything quieter clamps to 0, and full scale maps
            // to 1.
            return Math.Max(0f, Math.Min(1f, normalized));
        }


        /// <summary>
        /// Starts a session. It stops any earlier one, then, holding recordingSemaphore, opens the
        /// devices and starts their captures and the chunk timer. StopRecording is awaited before
        /// WaitAsync because the semaphore has one permit and is not reentrant; calling it while
        /// holding the permit would block until the timeout. If the permit is not obtained within
        /// 10 seconds, the method logs and returns without starting anything.
        /// </summary>
        public async Task StartRecording(string micDeviceId, string speakerDeviceId)
        {
            // Stop any existing recording first
            await StopRecording();

            if (!await recordingSemaphore.WaitAsync(TimeSpan.FromSeconds(10)))
            {
                LogError("Timeout waiting for recording semaphore in AudioRecorder - possible deadlock detected");
                return;
            }

            try
            {
                LogInfo("StartRecording called");

                if (!isDisposed)
                {
                    // The preceding StopRecording leaves isDisposed true. Finding it false means
                    // another start finished in between, so this call does nothing.
                    LogInfo("Already recording - recorder is in use.");
                    return;
                }

                isDisposed = false;
                isFirstChunk = true;

                // Store current device IDs
                currentMicDeviceId = micDeviceId;
                currentSpeakerDeviceId = speakerDeviceId;

                try
                {
                    if (micDeviceId == "dummy-mic" && speakerDeviceId == "dummy-speaker")
                    {
                        LogInfo("Both microphone and speaker are dummy devices, sending silent audio");

                        // Create a memory stream but don't initialize real capture
                        memoryStream = new MemoryStream();

                        // Send wave format once, before the timer's first chunk could send it too
                        SendWaveFormat();
                        isFirstChunk = false;

                        // Start timer just to send silent audio
                        this.processingTimer = new System.Threading.Timer(
                            GenerateSilentAudio,
                            null,
                            0,
                            ChunkDurationInMilliseconds);
                        LogInfo("Silent audio generator started");
                        return;
                    }

                    // Initialize capture devices (if available)
                    await InitializeCaptures(micDeviceId, speakerDeviceId);

                    // Create the memory stream
                    memoryStream = new MemoryStream();

                    // Try to start microphone recording if available
                    try
                    {
                        LogInfo("Starting microphone recording");
                        // Null when no microphone was opened. A microphone failure here does not
                        // stop the speakers from starting below.
                        microphoneCapture?.StartRecording();
                        LogInfo("Microphone recording started successfully");
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error starting microphone recording: {ex.Message}");
                        // If microphone fails, dispose it but continue with speaker
                        microphoneCapture?.Dispose();
                        microphoneCapture = null;
                    }

                    // Try to start speaker recordings if available
                    try
                    {
                        LogInfo($"Starting {speakerCaptures.Count} speaker recordings");
                        int successCount = 0;

                        for (int i = 0; i < speakerCaptures.Count; i++)
                        {
                            try
                            {
                                // A speaker that fails to start stays in speakerCaptures, and its
                                // empty buffer stays in the mixer, which then pads that input with
                                // zeros.
                                speakerCaptures[i].StartRecording();
                                successCount++;
                            }
                            catch (Exception ex)
                            {
                                LogError($"Error starting speaker {i} recording: {ex.Message}");
                                // We continue with the next speaker
                            }
                        }

                        speakerCaptures.RemoveAll(c => c == null);
                        speakerBuffers.RemoveAll(b => b == null);
                        speakerResamplers.RemoveAll(r => r == null);

                        LogInfo($"Successfully started {successCount}/{speakerCaptures.Count} speaker recordings");
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error starting speaker recordings: {ex.Message}");
                        // We continue with whatever microphone recording is available
                    }

                    // If both captures failed, use silent audio generator
                    if (microphoneCapture == null && speakerCaptures.Count == 0)
                    {
                        // Reached when InitializeCaptures opened nothing. Because isFirstChunk is
                        // still true, the first silent chunk sends the wave format through
                        // SendAudioChunk.
                        LogInfo("No real audio devices could be initialized, using silent audio generator");

                        // Create a dummy silent audio stream instead
                        this.processingTimer = new System.Threading.Timer(
                            GenerateSilentAudio,
                            null,
                            0,
                            ChunkDurationInMilliseconds);
                    }
                    else
                    {
                        // Start buffer processing on timer thread
                        this.processingTimer = new System.Threading.Timer(
                            ProcessBuffers,
                            null,
                            0,
                            ChunkDurationInMilliseconds);
                    }

                    // In both branches a dueTime of 0 runs the first tick at once and then one
                    // tick every ChunkDurationInMilliseconds.
                    LogInfo("Recording started successfully");
                }
                catch (Exception ex)
                {
                    LogError($"Error starting recording: {ex.Message}");
                    // Clean up any partial state
                    StopRecordingSync();
                    // The catch above calls StopRecordingSync instead of StopRecording because
                    // this method already holds the semaphore. The exception reaches the caller
                    // after finally releases the permit.
                    throw;
                }
            }
            finally
            {
                recordingSemaphore.Release();
                LogInfo("AudioRecorder recording semaphore released");
            }
        }
        
        /// <summary>
        /// Timer callback that appends one chunk of zero bytes and sends it, so the consumer still
        /// gets a steady stream when no device is usable. The size is SampleRate × bytes per frame
        /// × whole seconds: 16000 × 2 × 2 = 64000 bytes for the 2-second chunk.
        /// </summary>
        private void GenerateSilentAudio(object? state)
        {
            if (isDisposed) return;

            try
            {
                LogInfo("Generating silent audio chunk");

                // Calculate number of bytes based on sample rate
                int bytesPerSample = desiredWaveFormat.BitsPerSample / 8 * desiredWaveFormat.Channels;

                // For a 500ms chunk at 16kHz, we'd have 8000 samples
                // So we need 8000 * bytes per sample = total silent bytes
                byte[] silentBuffer = new byte[desiredWaveFormat.SampleRate * bytesPerSample * (ChunkDurationInMilliseconds / 1000)]; // Initializes with all zeros (silence)

                lock (lockObject)
                {
                    if (isDisposed) return;

                    if (memoryStream == null)
                    {
                        memoryStream = new MemoryStream();
                    }
                    // Written under lockObject so it cannot interleave with SendAudioChunk
                    // draining the same stream.
                    memoryStream.Write(silentBuffer, 0, silentBuffer.Length);
                }

                if (memoryStream?.Length > 0)
                {
                    // The length is checked outside the lock; SendAudioChunk checks the stream
                    // again under lockObject before converting it.
                    SendAudioChunk();
                }
            }
            catch (Exception ex)
            {
                LogError("Error generating silent audio: " + ex.Message);
            }
        }

        /// <summary>
        /// Timer callback that pulls one chunk from the mixer, which drains each device buffer
        /// through its resampler, appends it to memoryStream, and sends it. The read asks for 16000
        /// × 2 × 2 = 64000 bytes, and with ReadFully set it returns that many, zero-padded when
        /// capture lags. The read and the write happen under lockObject, so capture callbacks wait
        /// for them; sending happens after the lock is released.
        /// </summary>
        private void ProcessBuffers(object? state)
        {
            // Timer ticks run on thread-pool threads and can overlap when one runs long, so the
            // flag makes a late tick skip instead of reading the mixer at the same time. The
            // finally block clears the flag on every exit path.
            if (isProcessingBuffers || isDisposed) return;
            isProcessingBuffers = true;

            try
            {
                byte[]? buffer = null;
                int bytesRead = 0;
                bool audioBufferDataIsPresentForCurrentChunk = false;

                // Get data from mixer within lock
                lock (lockObject)
                {
                    if (isDisposed) return;

                    if (mixer == null || mixerWaveProvider == null)
                    {
                        LogError("Mixer or mixerWaveProvider is null");
                        return;
                    }

                    try
                    {
                        // Calculate the buffer size for one chunk
                        int bytesPerSample = desiredWaveFormat.BitsPerSample / 8 * desiredWaveFormat.Channels;
                        int readBufferSize = desiredWaveFormat.SampleRate * bytesPerSample * (ChunkDurationInMilliseconds / 1000);

                        // Ensure buffer size is valid and not negative
                        if (readBufferSize <= 0)
                        {
                            LogError($"Invalid buffer size calculated: {readBufferSize}. Using default size.");
                            // The fallback of 32000 bytes per second is the byte rate of 16 kHz
                            // mono 16-bit audio.
                            readBufferSize = 32000 * (ChunkDurationInMilliseconds / 1000); // Use a safe default
                        }

                        buffer = new byte[readBufferSize];

                        // Read from mixer with fallback
                        try
                        {
                            bytesRead = mixerWaveProvider.Read(buffer, 0, buffer.Length);

                            if (bytesRead > 0)
                            {
                                // Only apply checks if we have data
                                bool isSilent = true;
                                // Only the first 1000 bytes are scanned, and only for the log
                                // message; silent chunks are still written and sent.
                                for (int i = 0; i < Math.Min(bytesRead, 1000); i++)
                                {
                                    if (buffer[i] != 0)
                                    {
                                        isSilent = false;
                                        break;
                                    }
                                }

                                audioBufferDataIsPresentForCurrentChunk = true;

                                if (isSilent)
                                {
                                    // This is normal in a quiet environment, so no need to log as error
                                    LogInfo("Buffer contains silence (all zeros)");
                                }

                                // Check for microphone settings change
                                CheckMicrophoneSettingsChange();
                            }
                        }
                        catch (Exception readEx)
                        {
                            LogError($"Error reading from mixerWaveProvider: {readEx.Message}");
                            return;
                        }

                        // Write to memory stream with its own safety check
                        if (bytesRead > 0 && audioBufferDataIsPresentForCurrentChunk)
                        {
                            try
                            {
                                if (memoryStream == null)
                                {
                                    memoryStream = new MemoryStream();
                                }
                                // Data builds up here until SendAudioChunk converts and truncates
                                // it. If a conversion fails, the earlier bytes stay and go out
                                // together with this chunk.
                                memoryStream.Write(buffer, 0, bytesRead);
                            }
                            catch (Exception writeEx)
                            {
                                LogError($"Error writing to memory stream: {writeEx.Message}");

                                // Try to recover
                                try
                                {
                                    // Create a new memory stream if there's a real problem with the existing one
                                    memoryStream?.Dispose();
                                    // Replaces a stream that failed to accept the write. Any
                                    // unsent earlier contents are discarded, and only this chunk
                                    // is kept.
                                    memoryStream = new MemoryStream();
                                    memoryStream.Write(buffer, 0, bytesRead);
                                    LogInfo("Successfully recovered with new memory stream");
                                }
                                catch (Exception recoverEx)
                                {
                                    LogError($"Failed to recover with new memory stream: {recoverEx.Message}");
                                    return;
                                }
                            }
                        }

                        if (bytesRead <= 0)
                        {
                            // This is normal in a quiet environment, so no need to log as error
                            LogInfo("No bytes read from mixerWaveProvider");
                        }
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error processing audio buffer: {ex.Message}");
                        return;
                    }
                }

                // Process data if we have some
                if (memoryStream?.Length > 0)
                {
                    try
                    {
                        // Called after the lock is released so the consumer callback does not
                        // delay capture threads; SendAudioChunk takes the lock again to drain the
                        // stream.
                        SendAudioChunk();
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error sending audio chunk: {ex.Message}");
                        // Continue so we don't break the processing thread
                    }
                }
            }
            catch (Exception ex)
            {
                // Catch all top-level exceptions
                LogError($"Exception in ProcessBuffers: {ex.Message}");
                return;
            }
            finally
            {
                isProcessingBuffers = false;
            }
        }

        /// <summary>
        /// Runs StopRecordingSync while holding recordingSemaphore, then returns only after a
        /// further 200 ms delay. If the semaphore is not obtained within 10 seconds, it logs and
        /// returns without stopping anything and without the delay.
        /// </summary>
        public async Task StopRecording()
        {
            if (!await recordingSemaphore.WaitAsync(TimeSpan.FromSeconds(10)))
            {
                LogError("Timeout waiting for recording semaphore in AudioRecorder StopRecording - possible deadlock detected");
                return;
            }

            try
            {
                StopRecordingSync();
                LogInfo("Recording stopped successfully");
            }
            catch (Exception ex)
            {
                LogError("Error stopping recording: " + ex.Message);
            }
            finally
            {
                LogInfo("StopRecording releasing lock");
                recordingSemaphore.Release();
            }

            // Wait a bit for cleanup
            await Task.Delay(200);
        }

        /// <summary>
        /// Detects changes in the OS microphone setting; ProcessBuffers calls it while lockObject
        /// is held. At most once per 500 ms it compares the current setting with
        /// wasMicEnabledLastCheck. An ON→OFF change raises MicrophoneSettingsChanged(false) at once
        /// and arms startMonitoringMicRegularly. The next OFF→ON change, if armed, disarms it and
        /// raises (true) one second later on a thread-pool continuation, outside the lock.
        /// </summary>
        private void CheckMicrophoneSettingsChange()
        {
            try
            {
                // Throttle checks to avoid excessive work in the audio thread
                if (DateTime.Now - lastMicCheckTime < micCheckInterval)
                    return;

                lastMicCheckTime = DateTime.Now;


                // This query runs on the timer thread while lockObject is held, so a slow answer
                // also delays the capture callbacks.
                bool isMicrophoneEnabled = Lorbetra.UserPreferenceMonitor.MicrophoneSettingsMonitor.Instance.IsMicrophoneEnabledInSettings();

                // Microphone was enabled but now disabled
                if (wasMicEnabledLastCheck && !isMicrophoneEnabled)
                {
                    LogInfo("Microphone settings changed: Microphone turned OFF");
                    startMonitoringMicRegularly = true;
                    // Fire event for microphone disabled
                    MicrophoneSettingsChanged?.Invoke(this, false);
                }
                // Microphone was disabled but now enabled
                else if (!wasMicEnabledLastCheck && isMicrophoneEnabled)
                {
                    LogInfo("Microphone settings changed: Microphone turned ON");
                    if (startMonitoringMicRegularly)
                    {
                        startMonitoringMicRegularly = false;
                        // Small delay to let the system fully apply the change
                        Task.Delay(1000).ContinueWith(async _ =>
                        {
                            LogInfo("Triggering microphone re-initialization after delay");
                            MicrophoneSettingsChanged?.Invoke(this, true);
                        });
                    }
                }

                // Update last known state
                wasMicEnabledLastCheck = isMicrophoneEnabled;
            }
            catch (Exception ex)
            {
                LogError("Error checking microphone settings change: " + ex.Message);
            }
        }

        /// <summary>
        /// Tears down a session; a second call returns at once because the first one sets
        /// isDisposed. The flag is set before anything else, so capture callbacks and timer ticks
        /// that begin afterwards return without touching the objects being released. Loudness
        /// values, device IDs and source flags are reset, so the next session starts with
        /// prevIsMicSource = true.
        /// </summary>
        public void StopRecordingSync()
        {
            LogInfo("Dispose called");
            if (isDisposed)
                return;

            isDisposed = true;

            try
            {
                // Reset internal state variables
                currentMicLoudness = 0f;
                currentSpeakerLoudness = 0f;
                lock (speakerLoudnessLock) recentSpeakerLoudness.Clear();
                currentMicDeviceId = null;
                currentSpeakerDeviceId = null;
                isMicSource = false;
                prevIsMicSource = true;

                // Stop and dispose processing timer
                lock (lockObject)
                {
                    // Change(-1, -1) stops further ticks before the timer is disposed; a tick that
                    // is already running sees isDisposed at its next check and returns.
                    processingTimer?.Change(-1, -1);
                    processingTimer?.Dispose();
                    processingTimer = null;
                }

                // Stop and dispose all speaker captures
                foreach (var capture in speakerCaptures)
                {
                    try
                    {
                        // Remove event handler before disposing
                        capture.DataAvailable -= (s, e) => OnSpeakerDataAvailable(0, e);
                        capture.RecordingStopped -= OnRecordingStopped;
                        capture?.Dispose();
                    }
                    catch (Exception ex)
                    {
                        LogError($"Error disposing speaker capture: {ex.Message}");
                    }
                }
                // Emptying the list makes any late speaker callback fail the bounds check in
                // OnSpeakerDataAvailable and drop its data.
                speakerCaptures.Clear();

                // Stop microphone capture
                if (microphoneCapture != null)
                {
                    microphoneCapture.DataAvailable -= OnMicrophoneDataAvailable;
                    microphoneCapture.RecordingStopped -= OnRecordingStopped;
                    microphoneCapture?.Dispose();
                    microphoneCapture = null;
                }

                // Clear buffer
                microphoneBuffer?.ClearBuffer();

                // Clear all speaker buffers
                foreach (var buffer in speakerBuffers)
                {
                    buffer?.ClearBuffer();
                }
                speakerBuffers.Clear();

                // Dispose resampling and mixing
                (mixerWaveProvider as IDisposable)?.Dispose();
                mixerWaveProvider = null;

                (microphoneResampler as IDisposable)?.Dispose();
                microphoneResampler = null;

                // Dispose all speaker resamplers
                foreach (var resampler in speakerResamplers)
                {
                    (resampler as IDisposable)?.Dispose();
                }
                speakerResamplers.Clear();

                // Dispose the memory stream
                memoryStream?.Dispose();
                memoryStream = null;

                LogInfo("AudioRecorder disposed");
            }
            catch (Exception ex)
            {
                LogError("Error during disposal: " + ex.Message);
            }
        }

        /// <summary>
        /// Stops any session, then releases what outlives sessions: the two monitor timers and the
        /// device enumerator. The finalizer below calls this as well.
        /// </summary>
        public void Dispose()
        {
            StopRecordingSync();
            
            speakerMonitorTimer?.Dispose();
            speakerMonitorTimer = null;
            
            micMonitorTimer?.Dispose();
            micMonitorTimer = null;
            
            deviceEnumerator?.Dispose();
            deviceEnumerator = null;
        }

        // Finalizer to ensure resources are released
        ~AudioRecorder()
        {
            Dispose();
        }

        /// <summary>
        /// Encodes the stream's entire contents as Base64; ToArray copies from the start whatever
        /// the Position is. Null or empty input, or any exception, yields string.Empty, which
        /// SendAudioChunk treats as a failed conversion and keeps the data.
        /// </summary>
        public static string ConvertToBase64PCM(MemoryStream inputData)
        {
                try
                {
                if (inputData == null || inputData.Length == 0)
                {
                        return string.Empty;
                }

                byte[] pcmBytes = inputData.ToArray();
                if (pcmBytes.Length == 0)
                {
                        return string.Empty;
                }

                string base64String = Convert.ToBase64String(pcmBytes);

                // Verify base64 string is valid by trying to decode it
                try
                {
                    // Round-trip decode; the decoded bytes are discarded, and only success or
                    // failure decides the return value.
                    byte[] testBytes = Convert.FromBase64String(base64String);
                    return base64String;
                }
                catch
                {
                    Serilog.Log.Error("Generated invalid base64 string. Returning empty string.");
                    return string.Empty;
                }
            }
            catch (Exception ex)
            {
                Serilog.Log.Error("Error converting to base64: " + ex.Message);
                return string.Empty;
            }
        }

        /// <summary>
        /// Drains memoryStream into one Base64 payload and hands it to the callback together with
        /// the dominant-source flag; on the first call of a session it sends the wave format first.
        /// The work under lockObject only copies state, and the callbacks run after the lock is
        /// released. Exceptions from the callback are logged and swallowed, so the timer keeps
        /// running.
        /// </summary>
        private void SendAudioChunk()
        {
            // Skip if disposed
            if (isDisposed) return;

            bool isFirstChunkCopy = false;
            string? pcmData = null;

            try
            {
                // Grab data from memory stream with lock
                lock (lockObject)
                {
                    // Reading and clearing isFirstChunk inside the lock means only one chunk per
                    // session sends the format, even if ticks overlap.
                    if (isFirstChunk)
                    {
                        isFirstChunkCopy = true;
                        isFirstChunk = false;
                    }

                    // Convert current buffer to Base64
                    if (memoryStream != null && memoryStream.Length > 0)
                    {
                        memoryStream.Position = 0;
                        pcmData = AudioRecorder.ConvertToBase64PCM(memoryStream);

                        // Clear memory stream if conversion succeeded
                        if (!string.IsNullOrEmpty(pcmData))
                        {
                            // Truncates only after a successful conversion. On failure the bytes
                            // stay and are retried on the next chunk, together with newer audio.
                            memoryStream.SetLength(0);
                        }
                        else
                        {
                            LogError("Failed to convert audio chunk to Base64");
                        }
                    }

                    // Decide whether the microphone is the dominant source
                    if (currentMicLoudness != currentSpeakerLoudness)
                    {
                        // A tie, such as both at zero in silence, keeps the previous decision. For
                        // example, a microphone at 0.6 against speakers at 0.4 sets true, and a
                        // later 0 against 0 keeps true.
                        prevIsMicSource = currentMicLoudness > currentSpeakerLoudness;
                    }
                    isMicSource = prevIsMicSource;

                    // Speaker readings count for one chunk: a speaker that delivers no data until
                    // the next chunk, as a loopback does once playback stops, counts as silent.
                    lock (speakerLoudnessLock)
                    {
                        for (int i = 0; i < recentSpeakerLoudness.Count; i++) recentSpeakerLoudness[i] = 0;
                        currentSpeakerLoudness = 0f;
                    }
                }

                // Send wave format if this is the first chunk
                if (isFirstChunkCopy)
                {
                    // Sent before this tick's audio, so the consumer receives the format before
                    // the first PCM payload.
                    SendWaveFormat();
                }

                // Send audio data if we have some
                if (!string.IsNullOrEmpty(pcmData))
                {
                    try
                    {
                        // isWaveFormat is false for audio, and isMicSource is the value computed
                        // under the lock for this chunk.
                        onAudioChunkAvailable?.Invoke(pcmData, false, isMicSource);
                    }
                    catch (Exception invokeEx)
                    {
                        LogError("Exception in onAudioChunkAvailable callback: " + invokeEx.Message);
                        // Continue execution - don't let callback errors stop recording
                    }
                }
            }
            catch (Exception ex)
            {
                LogError("Error in SendAudioChunk: " + ex.Message);
                // Don't propagate exceptions
            }
        }

        /// <summary>
        /// Sends the target format as JSON with isWaveFormat true; for the 16 kHz mono 16-bit
        /// format that is {"numberOfChannels":1,"bytesPerSample":2,"sampleFrequency":16000}.
        /// </summary>
        private void SendWaveFormat()
        {
            LogInfo("SendWaveFormat called");

            string waveFormatJson = JsonConvert.SerializeObject(new
            {
                numberOfChannels = desiredWaveFormat.Channels,
                bytesPerSample = desiredWaveFormat.BitsPerSample / 8,
                sampleFrequency = desiredWaveFormat.SampleRate
            });

            try
            {
                onAudioChunkAvailable?.Invoke(waveFormatJson, true, false);
            }
            catch (Exception ex)
            {
                LogError("Exception in onAudioChunkAvailable callback (SendWaveFormat): " + ex.Message);
            }
        }

        /// <summary>
        /// Shared RecordingStopped handler for the microphone and speaker captures. It logs any
        /// error that ended capture and disposes the sender; the cast to WasapiCapture also matches
        /// loopback captures, which derive from it.
        /// </summary>
        private void OnRecordingStopped(object? sender, StoppedEventArgs e)
        {
            if (e.Exception != null)
            {
                LogError($"Recording stopped due to an exception: {e.Exception.Message}");
            }
            LogInfo("Disposing the WasapiCapture object on its thread");
            var wasapiCapture = sender as WasapiCapture;
            wasapiCapture?.Dispose();
            LogInfo("Disposed the WasapiCapture object on its thread");
        }

        /// <summary>
        /// Prefixes each message with the calling file's name and the line of the call, supplied by
        /// the CallerFilePath and CallerLineNumber attributes.
        /// </summary>
        private void LogInfo(string message, [System.Runtime.CompilerServices.CallerFilePath] string filePath = "", [System.Runtime.CompilerServices.CallerLineNumber] int lineNumber = 0)
        {
            string fileName = Path.GetFileName(filePath);
            Serilog.Log.Information($"{fileName}:{lineNumber} - {message}");
        }

        /// <summary>
        /// Same as LogInfo but written at error level.
        /// </summary>
        private void LogError(string message, [System.Runtime.CompilerServices.CallerFilePath] string filePath = "", [System.Runtime.CompilerServices.CallerLineNumber] int lineNumber = 0)
        {
            string fileName = Path.GetFileName(filePath);
            Serilog.Log.Error($"{fileName}:{lineNumber} - {message}");
        }
    }
}
