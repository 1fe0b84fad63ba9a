/*
 * Exposes integer and double addition, system audio capture and microphone/speaker recording to a
 * WebView2 page through a script-defined window.mathBridge object. The page's bridge functions
 * post 'mathOperation' messages, and HandleMathOperation dispatches on their operation field. It
 * runs the arithmetic through MathLib.dll when that file sits in the application directory, and
 * through managed code otherwise. It starts or stops native capture, whose callback feeds
 * audioDataAction, or drives a shared AudioRecorder guarded by isRecording and startGate. Every
 * answer goes back by executing script that calls mathBridge.onResult, onAudioData or
 * onAudioRecording. Sends made from threads without a synchronization context are re-posted to the
 * context captured in HandleMathOperation.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Threading.Tasks;
using Serilog;
using System.Runtime.CompilerServices;
using System.IO;

namespace Lorbetra
{
    /// <summary>
    /// Provides math operations that can be accessed from JavaScript
    /// </summary>
    public static class MathInterop
    {
        // Flag to determine if we should use real native implementation or managed code
        private static bool useNativeImplementation = false;
        
        // Audio callback handling
        private static AudioDataCallback audioCallback;
        /// <summary>
        /// Assigned by StartSystemAudioCapture and cleared only when a native stop succeeds. While
        /// it is null, OnAudioData drops every chunk the native side delivers.
        /// </summary>
        private static Action<float[], int, int> audioDataAction;
        
        // Audio recording state
        private static bool isRecording = false;
        /// <summary>
        /// Created on the first start and reused for every later start. isRecording is set only
        /// after that recorder's StartRecording completes, and cleared only after StopRecording
        /// completes.
        /// </summary>
        private static AudioRecorder currentRecorder;
        /// <summary>
        /// Lets one start request run at a time, so a second one sees the first one's isRecording.
        /// </summary>
        private static readonly SemaphoreSlim startGate = new SemaphoreSlim(1, 1);
        /// <summary>
        /// The UI thread's context, taken from the page's requests. Results and audio chunks that
        /// are ready on another thread are posted to it, because the WebView is reached from the
        /// UI thread only.
        /// </summary>
        private static SynchronizationContext uiContext;
        
        // Native function - actual C++ implementation when available
        [DllImport("MathLib.dll", EntryPoint = "Add", CallingConvention = CallingConvention.Cdecl)]
        private static extern int AddNativeInternal(int a, int b);
        
        // Native double function
        [DllImport("MathLib.dll", EntryPoint = "AddDouble", CallingConvention = CallingConvention.Cdecl)]
        private static extern double AddDoubleNativeInternal(double a, double b);
        
        // Native system audio capture
        [DllImport("MathLib.dll", EntryPoint = "StartSystemAudioCapture", CallingConvention = CallingConvention.Cdecl)]
        private static extern int StartSystemAudioCaptureNative(
            [MarshalAs(UnmanagedType.LPStr)] string deviceId, 
            int sampleRate, 
            int channels, 
            [MarshalAs(UnmanagedType.FunctionPtr)] AudioDataCallback callback,
            IntPtr userData);
            
        /// <summary>
        /// Returns 0 on success. StopSystemAudioCapture treats any other value as failure and logs
        /// it.
        /// </summary>
        [DllImport("MathLib.dll", EntryPoint = "StopSystemAudioCapture", CallingConvention = CallingConvention.Cdecl)]
        private static extern int StopSystemAudioCaptureNative();
        
        [DllImport("MathLib.dll", EntryPoint = "GetAudioDevices", CallingConvention = CallingConvention.Cdecl)]
        private static extern int GetAudioDevicesNative(IntPtr callback);
        
        /// <summary>
        /// Static constructor to initialize and setup the math library
        /// </summary>
        static MathInterop()
        {
            // Any failure while setting up is caught, so initialization always completes with the
            // managed path selected. The audioCallback delegate is stored in a static field, so
            // the function pointer handed to native code keeps a live target for as long as the
            // class exists.
            try
            {
                LogInfo("Initializing MathInterop");
                
                // Using the platform-specific name for our native library
                string libName = "MathLib.dll";
                
                // Check whether the library file is available
                string dllPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, libName);
                // Only the file's presence is checked; the library is not loaded here. A file that
                // exists but cannot be loaded or lacks an entry point makes the later native calls
                // throw instead. Add and AddDouble catch that and fall back to managed code.
                if (File.Exists(dllPath))
                {
                    useNativeImplementation = true;
                    LogInfo($"Using native implementation with library at: {dllPath}");
                }
                else
                {
                    useNativeImplementation = false;
                    LogInfo("Native library not found, using managed implementation");
                }
                
                // Create the audio callback delegate
                audioCallback = OnAudioData;
            }
            catch (Exception ex)
            {
                LogError($"Error initializing MathInterop: {ex.Message}");
                // Forces the managed path, whichever branch ran before the exception.
                useNativeImplementation = false;
            }
        }
        
        // Managed C# implementation of Add
        private static int ManagedAdd(int a, int b)
        {
            LogInfo($"C# Add: {a} + {b}");
            // In the default unchecked context an overflow wraps instead of throwing: int.MaxValue
            // + 1 gives int.MinValue.
            return a + b;
        }
        
        // Managed C# implementation of AddDouble
        private static double ManagedAddDouble(double a, double b)
        {
            LogInfo($"C# AddDouble: {a} + {b}");
            // Overflow yields infinity rather than an exception, for example double.MaxValue +
            // double.MaxValue.
            return a + b;
        }
        
        /// <summary>
        /// Audio data callback implementation
        /// </summary>
        private static void OnAudioData(IntPtr buffer, IntPtr framesPtr, IntPtr channelsPtr, IntPtr userData)
        {
            // Catches everything, so a failure in the copy or in the forwarded action is only
            // logged. Nothing propagates back into the native code that invoked the callback.
            try
            {
                // Capture may still be delivering data before a start has stored the action or
                // after a stop has cleared it. Those chunks are discarded.
                if (audioDataAction == null)
                    return;
                
                // Extract values
                int frames = framesPtr.ToInt32();
                // The native side passes counts as pointer-sized values. ToInt32 throws on a value
                // beyond int range, and the surrounding catch logs it.
                int channels = channelsPtr.ToInt32();
                // The buffer is read as frames × channels floats. For example, 480 frames of 2
                // channels means 960 floats are copied.
                int totalSamples = frames * channels;
                
                // A zero count, a negative count, or a product that overflowed to a negative
                // number skips the chunk without allocating.
                if (totalSamples <= 0)
                    return;
                    
                // Fast copy of the audio data
                float[] managedBuffer = new float[totalSamples];
                // Copies into a fresh managed array, so the data the action receives stays valid
                // after the native buffer is reused or freed once the callback returns.
                Marshal.Copy(buffer, managedBuffer, 0, totalSamples);
                
                // Forward to the action
                audioDataAction(managedBuffer, frames, channels);
            }
            catch (Exception ex)
            {
                LogError($"Error in audio data callback: {ex.Message}");
            }
        }
        
        /// <summary>
        /// Adds two integers together
        /// </summary>
        /// <param name="a">First integer</param>
        /// <param name="b">Second integer</param>
        /// <returns>The sum of a and b</returns>
        public static int Add(int a, int b)
        {
            try
            {
                // The flag is fixed by the static constructor. A native failure does not reset it,
                // so every call retries the native path first.
                if (useNativeImplementation)
                {
                    LogInfo($"Native Add: {a} + {b}");
                    // Throws if MathLib.dll cannot be loaded or lacks the Add entry point. The
                    // catch below turns that into a managed result.
                    return AddNativeInternal(a, b);
                }
                else
                {
                    return ManagedAdd(a, b);
                }
            }
            catch (Exception ex)
            {
                LogError($"Error in Add function: {ex.Message}");
                // Recomputes in managed code after any exception. The caller still gets a sum, and
                // the failure shows only in the log.
                return ManagedAdd(a, b);
            }
        }
        
        /// <summary>
        /// Adds two double-precision floating-point numbers together
        /// </summary>
        /// <param name="a">First double</param>
        /// <param name="b">Second double</param>
        /// <returns>The sum of a and b</returns>
        public static double AddDouble(double a, double b)
        {
            try
            {
                if (useNativeImplementation)
                {
                    LogInfo($"Native AddDouble: {a} + {b}");
                    // Same native-then-managed pattern as Add, using the AddDouble entry point.
                    return AddDoubleNativeInternal(a, b);
                }
                else
                {
                    return ManagedAddDouble(a, b);
                }
            }
            catch (Exception ex)
            {
                LogError($"Error in AddDouble function: {ex.Message}");
                // Falls back to managed addition after any native failure, so the caller always
                // receives a value.
                return ManagedAddDouble(a, b);
            }
        }
        
        /// <summary>
        /// Start audio recording from microphone and speaker
        /// </summary>
        /// <param name="webView">WebView instance</param>
        /// <param name="micDeviceId">Microphone device ID string</param>
        /// <param name="speakerDeviceId">Speaker device ID string</param>
        /// <returns>True if successfully started, false otherwise</returns>
        public static async Task<bool> StartAudioRecording(CoreWebView2 webView, string micDeviceId, string speakerDeviceId)
        {
            // A start while recording first stops the current session. The result of that stop is
            // not checked, so a failed stop still goes on to the new start.
            if (isRecording)
            {
                LogInfo("Already recording. Stopping current recording first.");
                await StopAudioRecording();
            }
            
            try
            {
                LogInfo($"Starting audio recording with mic={micDeviceId}, speaker={speakerDeviceId}");
                
                // Create recorder if needed
                if (currentRecorder == null)
                {
                    // The callback captures the webView of the call that created the recorder.
                    // Later starts reuse this recorder, so chunks keep going to that first
                    // webView. Send failures are logged inside the callback and never reach the
                    // recorder.
                    currentRecorder = new AudioRecorder(null, (base64Chunk, isMetadata, isMicSource) => {
                        try
                        {
                            // Send directly to the WebView
                            SendAudioRecordingToWebView(webView, base64Chunk, isMetadata);
                        }
                        catch (Exception ex)
                        {
                            LogError($"Error sending audio recording to WebView: {ex.Message}");
                        }
                    });
                }
                
                // Start recording
                await currentRecorder.StartRecording(micDeviceId, speakerDeviceId);
                
                // Reached only if StartRecording completed without throwing. On an exception,
                // false is returned and the flag is not touched here.
                isRecording = true;
                LogInfo("Audio recording started successfully");
                return true;
            }
            catch (Exception ex)
            {
                LogError($"Error starting audio recording: {ex.Message}");
                return false;
            }
        }
        
        /// <summary>
        /// Stop audio recording
        /// </summary>
        /// <returns>True if successfully stopped, false otherwise</returns>
        public static async Task<bool> StopAudioRecording()
        {
            // Returns false both when nothing was started and when no recorder was ever created.
            // The recorder itself is not called in either case.
            if (!isRecording || currentRecorder == null)
            {
                LogInfo("Not recording or recorder is null.");
                return false;
            }
            
            try
            {
                LogInfo($"Stopping audio recording");
                
                await currentRecorder.StopRecording();
                
                // If StopRecording throws, this is skipped and the flag stays true. The next start
                // will therefore attempt another stop first.
                isRecording = false;
                LogInfo("Audio recording stopped successfully");
                return true;
            }
            catch (Exception ex)
            {
                LogError($"Error stopping audio recording: {ex.Message}");
                return false;
            }
        }
        
        /// <summary>
        /// Start capturing system audio from a specific device
        /// </summary>
        /// <param name="deviceId">Device ID string (optional)</param>
        /// <param name="sampleRate">Sample rate in Hz (0 for device default)</param>
        /// <param name="channels">Number of channels (0 for device default)</param>
        /// <param name="onAudioData">Callback for audio data chunks</param>
        /// <returns>True if successfully started, false otherwise</returns>
        public static bool StartSystemAudioCapture(string deviceId, int sampleRate, int channels, 
            Action<float[], int, int> onAudioData)
        {
            // Without the native library this fails immediately, and neither audioDataAction nor
            // the native state is touched.
            if (!useNativeImplementation)
            {
                LogError("System audio capture requires native implementation");
                return false;
            }
            
            try
            {
                LogInfo($"Starting system audio capture: deviceId={deviceId}, sampleRate={sampleRate}, channels={channels}");
                
                // Store the callback
                audioDataAction = onAudioData;
                
                // Start capture with the audio callback
                int result = StartSystemAudioCaptureNative(deviceId, sampleRate, channels, audioCallback, IntPtr.Zero);
                
                // The native start returns 0 for success. Any other code is logged and reported as
                // false to the page.
                if (result == 0)
                {
                    LogInfo("System audio capture started successfully");
                    return true;
                }
                else
                {
                    LogError($"Failed to start system audio capture: {result}");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogError($"Error starting system audio capture: {ex.Message}");
                return false;
            }
        }
        
        /// <summary>
        /// Stop capturing system audio
        /// </summary>
        /// <returns>True if successfully stopped, false otherwise</returns>
        public static bool StopSystemAudioCapture()
        {
            if (!useNativeImplementation)
            {
                LogError("System audio capture requires native implementation");
                return false;
            }
            
            try
            {
                LogInfo("Stopping system audio capture");
                
                int result = StopSystemAudioCaptureNative();
                
                if (result == 0)
                {
                    LogInfo("System audio capture stopped successfully");
                    // Cleared only after a successful native stop. From then on, any late callback
                    // from native code returns early in OnAudioData.
                    audioDataAction = null;
                    return true;
                }
                else
                {
                    LogError($"Failed to stop system audio capture: {result}");
                    return false;
                }
            }
            catch (Exception ex)
            {
                LogError($"Error stopping system audio capture: {ex.Message}");
                return false;
            }
        }
        
        /// <summary>
        /// Log information to Serilog
        /// </summary>
        private static void LogInfo(string message, [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
        {
            // The caller-info parameters are filled in at each call site, so every entry is
            // prefixed with the calling file's name and position, as in "MathInterop.cs:102 - C#
            // Add: 1 + 2".
            var fileName = Path.GetFileName(filePath);
            Log.Information($"{fileName}:{lineNumber} - {message}");
        }
        
        /// <summary>
        /// Log error to Serilog
        /// </summary>
        private static void LogError(string message, [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
        {
            // Same prefix format as LogInfo, written at error level.
            var fileName = Path.GetFileName(filePath);
            Log.Error($"{fileName}:{lineNumber} - {message}");
        }
        
        /// <summary>
        /// Injects JavaScript into the WebView to provide math functions via bridge
        /// </summary>
        /// <param name="webView">The WebView to inject into</param>
        public static async void InjectMathBridge(CoreWebView2 webView)
        {
            // With no WebView there is nothing to inject into, and the method returns without
            // logging.
            if (webView == null)
                return;
                
            // Each bridge function only posts a message and returns true when the WebView2 channel
            // exists; results arrive later as mathResult, systemAudioData or audioRecording
            // document events. Because the defaults use ||, a 0 or missing sampleRate or channels
            // becomes 44100 or 2. isNative embeds the current flag as a literal true or false when
            // the script is built.
            string bridgeScript = @"
                window.mathBridge = {
                    add: function(a, b) {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'add', 
                                a: a, 
                                b: b 
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    addDouble: function(a, b) {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'addDouble', 
                                a: a, 
                                b: b 
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    captureSystemAudio: function(deviceId, sampleRate, channels) {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'captureSystemAudio', 
                                deviceId: deviceId || '',
                                sampleRate: sampleRate || 44100,
                                channels: channels || 2
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    stopSystemAudioCapture: function() {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'stopSystemAudioCapture'
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    startAudioRecording: function(micDeviceId, speakerDeviceId) {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'startAudioRecording', 
                                micDeviceId: micDeviceId || '',
                                speakerDeviceId: speakerDeviceId || ''
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    stopAudioRecording: function() {
                        if (window.chrome && window.chrome.webview) {
                            window.chrome.webview.postMessage({ 
                                type: 'mathOperation', 
                                operation: 'stopAudioRecording'
                            });
                            return true; // Operation sent
                        } else {
                            console.error('WebView2 is not available.');
                            return false;
                        }
                    },
                    
                    isNative: function() {
                        return " + useNativeImplementation.ToString().ToLower() + @";
                    },
                    
                    onResult: function(type, result) {
                        console.log('Math operation result:', type, result);
                        // Dispatch an event that can be listened to
                        const event = new CustomEvent('mathResult', {
                            detail: { type: type, result: result }
                        });
                        document.dispatchEvent(event);
                    },
                    
                    onAudioData: function(audioData) {
                        // Dispatch an event with the audio data
                        const event = new CustomEvent('systemAudioData', {
                            detail: audioData
                        });
                        document.dispatchEvent(event);
                    },
                    
                    onAudioRecording: function(audioData, isMetadata) {
                        // Dispatch an event with the audio recording data
                        const event = new CustomEvent('audioRecording', {
                            detail: { data: audioData, isMetadata: isMetadata }
                        });
                        document.dispatchEvent(event);
                        
                        // Also call the traditional window.onNewRecording function if it exists
                        if (typeof window.onNewRecording === 'function') {
                            window.onNewRecording(audioData, isMetadata);
                        }
                    }
                };
            ";
            
            // The method is async void, so callers cannot await it. The bridge object exists in
            // the page only once this script has run.
            await webView.ExecuteScriptAsync(bridgeScript);
            LogInfo("Math bridge JavaScript injected");
        }

        /// <summary>
        /// Handles math operation requests from JavaScript
        /// </summary>
        /// <param name="webView">The WebView instance</param>
        /// <param name="message">The message from JavaScript</param>
        public static void HandleMathOperation(CoreWebView2 webView, dynamic message)
        {
            // The message handler runs on the UI thread, so its context is remembered for posting
            // results from background threads. A call made without a context keeps the previously
            // captured one.
            uiContext = SynchronizationContext.Current ?? uiContext;
            try
            {
                // The dynamic message is read without a type check. A null or unrecognized
                // operation falls through to the default branch and produces an "Unknown
                // operation" error.
                string operation = message.operation;
                LogInfo($"Handling math operation: {operation}");
                
                switch (operation)
                {
                    case "add":
                        try
                        {
                            // A value that Convert cannot turn into an int makes the conversion
                            // throw. The catch below reports it to the page as an "error" result
                            // rather than "addResult".
                            int a = Convert.ToInt32(message.a);
                            int b = Convert.ToInt32(message.b);
                            int result = Add(a, b);
                            LogInfo($"Add result: {result}");
                            // The page receives onResult('addResult', sum), with the number
                            // serialized as JSON.
                            SendResultToWebView(webView, "addResult", result);
                        }
                        catch (Exception ex)
                        {
                            LogError($"Add operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "Add failed: " + ex.Message);
                        }
                        break;
                        
                    case "addDouble":
                        try
                        {
                            // Same flow as "add", with both operands converted to double and the
                            // answer reported as "addDoubleResult".
                            double a = Convert.ToDouble(message.a);
                            double b = Convert.ToDouble(message.b);
                            double result = AddDouble(a, b);
                            LogInfo($"AddDouble result: {result}");
                            SendResultToWebView(webView, "addDoubleResult", result);
                        }
                        catch (Exception ex)
                        {
                            LogError($"AddDouble operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "AddDouble failed: " + ex.Message);
                        }
                        break;
                        
                    case "captureSystemAudio":
                        try
                        {
                            // A missing or null deviceId becomes an empty string before it is
                            // passed to native capture.
                            string deviceId = message.deviceId?.ToString() ?? "";
                            int sampleRate = Convert.ToInt32(message.sampleRate);
                            int channels = Convert.ToInt32(message.channels);
                            
                            // The lambda becomes audioDataAction, so it runs inside OnAudioData on
                            // whatever thread the native capture calls back on.
                            bool result = StartSystemAudioCapture(deviceId, sampleRate, channels, 
                                (buffer, frames, chans) => 
                                {
                                    try
                                    {
                                        // Convert the samples to bytes and encode them as base64 for transfer
                                        var audioData = new {
                                            firstSamples = Convert.ToBase64String(Array.ConvertAll(buffer, b => (byte)Math.Clamp(b * 127 + 128, 0, 255))),
                                            frames = frames,
                                            channels = chans,
                                            timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()
                                        };
                                        
                                        // The JSON object carries the base64 bytes together with
                                        // the frame count, channel count and a millisecond Unix
                                        // timestamp taken when the chunk arrived.
                                        SendAudioDataToWebView(webView, audioData);
                                    }
                                    catch (Exception ex)
                                    {
                                        LogError($"Error processing audio data: {ex.Message}");
                                    }
                                });
                                
                            // Only the success of starting is reported here. The audio itself
                            // follows in separate onAudioData calls.
                            SendResultToWebView(webView, "captureSystemAudioResult", result);
                        }
                        catch (Exception ex)
                        {
                            LogError($"CaptureSystemAudio operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "CaptureSystemAudio failed: " + ex.Message);
                        }
                        break;
                        
                    // Reports the native stop's success as "stopSystemAudioCaptureResult". After a
                    // successful stop, no further chunks are forwarded.
                    case "stopSystemAudioCapture":
                        try
                        {
                            bool result = StopSystemAudioCapture();
                            SendResultToWebView(webView, "stopSystemAudioCaptureResult", result);
                        }
                        catch (Exception ex)
                        {
                            LogError($"StopSystemAudioCapture operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "StopSystemAudioCapture failed: " + ex.Message);
                        }
                        break;
                        
                    case "startAudioRecording":
                        try
                        {
                            // Missing device ids become empty strings before they reach the
                            // recorder.
                            string micDeviceId = message.micDeviceId?.ToString() ?? "";
                            string speakerDeviceId = message.speakerDeviceId?.ToString() ?? "";
                            
                            // Start the recording in a background task
                            _ = Task.Run(async () => {
                                // startGate admits one start at a time. A second start request
                                // waits, then sees the first one's isRecording, so it stops that
                                // session before starting again.
                                await startGate.WaitAsync();
                                try
                                {
                                    bool result = await StartAudioRecording(webView, micDeviceId, speakerDeviceId);
                                    // This runs on a pool thread without a synchronization
                                    // context, so SendResultToWebView re-posts itself to the
                                    // captured UI context.
                                    SendResultToWebView(webView, "startAudioRecordingResult", result);
                                }
                                finally
                                {
                                    // Released in finally, so an exception inside the start cannot
                                    // leave later start requests waiting forever.
                                    startGate.Release();
                                }
                            });
                        }
                        catch (Exception ex)
                        {
                            LogError($"StartAudioRecording operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "StartAudioRecording failed: " + ex.Message);
                        }
                        break;
                        
                    case "stopAudioRecording":
                        try
                        {
                            // Start the stop process in a background task
                            _ = Task.Run(async () => {
                                // Stops do not wait on startGate, so a stop can run while a start
                                // is still in progress.
                                bool result = await StopAudioRecording();
                                SendResultToWebView(webView, "stopAudioRecordingResult", result);
                            });
                        }
                        catch (Exception ex)
                        {
                            LogError($"StopAudioRecording operation failed: {ex.Message}");
                            SendResultToWebView(webView, "error", "StopAudioRecording failed: " + ex.Message);
                        }
                        break;
                        
                    default:
                        // Any unrecognized operation, including a missing one, is answered with a
                        // generic "error" result.
                        LogError($"Unknown operation: {operation}");
                        SendResultToWebView(webView, "error", "Unknown operation");
                        break;
                }
            }
            catch (Exception ex)
            {
                // Handles failures outside the per-case handlers, such as reading the operation
                // field from the message. The exception text is sent to the page.
                LogError($"Error handling math operation: {ex.Message}");
                SendResultToWebView(webView, "error", ex.Message);
            }
        }

        /// <summary>
        /// Sends a result back to the WebView
        /// </summary>
        private static async void SendResultToWebView(CoreWebView2 webView, string resultType, object result)
        {
            if (webView == null)
                return;
            // When called from a thread with no context after one was captured, the call is
            // re-queued on the UI context. There it sees a non-null context and continues to the
            // send. If no context was ever captured, it proceeds on the current thread.
            if (SynchronizationContext.Current == null && uiContext != null)
            {
                uiContext.Post(_ => SendResultToWebView(webView, resultType, result), null);
                return;
            }
                
            try
            {
                // Serializing makes the value a valid script literal. For example, true becomes
                // true, 5 becomes 5, and an error message becomes a quoted, escaped string.
                // resultType is inserted inside single quotes unescaped, and every caller passes a
                // fixed literal.
                string jsonResult = JsonConvert.SerializeObject(result);
                string script = $"if (window.mathBridge && window.mathBridge.onResult) {{ window.mathBridge.onResult('{resultType}', {jsonResult}); }}";
                
                // The guard inside the script skips the call when the page has no bridge or no
                // onResult. A missing bridge is therefore not an error on this side.
                await webView.ExecuteScriptAsync(script);
                LogInfo($"Result sent to WebView: {resultType}");
            }
            catch (Exception ex)
            {
                LogError($"Error sending result to WebView: {ex.Message}");
            }
        }
        
        /// <summary>
        /// Sends audio data back to the WebView via JavaScript
        /// </summary>
        private static async void SendAudioDataToWebView(CoreWebView2 webView, object audioData)
        {
            if (webView == null)
                return;
                
            try
            {
                // The anonymous object becomes a JSON object literal with firstSamples, frames,
                // channels and timestamp fields, which the page receives as the systemAudioData
                // event detail.
                string jsonData = JsonConvert.SerializeObject(audioData);
                string script = $"if (window.mathBridge && window.mathBridge.onAudioData) {{ window.mathBridge.onAudioData({jsonData}); }}";
                
                await webView.ExecuteScriptAsync(script);
                // Don't log every audio chunk as it could flood the debug output
            }
            catch (Exception ex)
            {
                LogError($"Error sending audio data to WebView: {ex.Message}");
            }
        }
        
        /// <summary>
        /// Sends audio recording data back to the WebView via JavaScript
        /// </summary>
        private static async void SendAudioRecordingToWebView(CoreWebView2 webView, string base64Data, bool isMetadata)
        {
            if (webView == null)
                return;
            // Same re-posting to the UI context as SendResultToWebView. Recorder chunks produced
            // on other threads reach the WebView from the UI thread once a context has been
            // captured.
            if (SynchronizationContext.Current == null && uiContext != null)
            {
                uiContext.Post(_ => SendAudioRecordingToWebView(webView, base64Data, isMetadata), null);
                return;
            }
                
            try
            {
                // The base64 chunk is serialized into a quoted JSON string, so it is a valid
                // script literal; a null chunk becomes null. isMetadata is written as a lowercase
                // script boolean.
                string jsonData = JsonConvert.SerializeObject(base64Data);
                string script = $"if (window.mathBridge && window.mathBridge.onAudioRecording) {{ window.mathBridge.onAudioRecording({jsonData}, {isMetadata.ToString().ToLower()}); }}";
                
                // The page's onAudioRecording raises the audioRecording event and also calls
                // window.onNewRecording when the page defines that function.
                await webView.ExecuteScriptAsync(script);
            }
            catch (Exception ex)
            {
                // Send failures are only logged. The recorder's callback gets no indication that
                // the chunk was not delivered.
                LogError($"Error sending audio recording to WebView: {ex.Message}");
            }
        }
    }
}
