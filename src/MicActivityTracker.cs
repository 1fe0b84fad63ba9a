/*
 * Watches microphone use by polling the Windows audio session managers of the active capture
 * endpoints once a second, and reports through OnMicActivityChanged which processes start or stop
 * holding an active capture session. Start initializes COM and collects a session manager for each
 * capture device that can supply one. It then starts a timer whose callback, PollSessions, builds
 * a fresh snapshot keyed by process id and name and compares it with activeSessions under
 * lockObject. Stop halts the timer, releases the COM objects, clears the tracked sessions and
 * uninitializes COM when Start initialized it; Dispose and the finalizer both go through Stop.
 */
using System.Runtime.InteropServices;
using System.Diagnostics;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Lorbetra
{
    /// <summary>
    /// Runs on the caller's thread and on timer threads at the same time; lockObject guards
    /// disposed, isMonitoring and activeSessions, while the COM fields are set in Start and
    /// released in Stop outside the lock.
    /// </summary>
    public class MicActivityTracker : IDisposable
    {
        private IMMDeviceEnumerator? deviceEnumerator;
        private IMMDevice? defaultDevice;
        private IAudioSessionManager2? sessionManager;
        private System.Threading.Timer? pollingTimer;
        private bool isMonitoring;
        private bool disposed;
        private bool comInitialized;
        /// <summary>
        /// Sessions reported as new and not yet reported inactive, keyed like "4120_recorder"; it
        /// persists across polls so each process yields one new_session event per stretch of
        /// activity.
        /// </summary>
        private readonly Dictionary<string, MicActivityEvent> activeSessions = new();
        private readonly object lockObject = new object();
        /// <summary>
        /// Keeps each device alive next to the session manager activated from it; Start fills it,
        /// PollSessions reads it without the lock, Stop releases both members and clears it.
        /// </summary>
        private readonly List<(IMMDevice device, IAudioSessionManager2 sessionManager)> captureDevices = new List<(IMMDevice, IAudioSessionManager2)>();

        /// <summary>
        /// Raised synchronously on whichever thread calls SendEvent: the Start caller for
        /// monitoring_started, a timer thread for the other events.
        /// </summary>
        public event Action<MicActivityEvent>? OnMicActivityChanged;

        public bool IsMonitoring => isMonitoring;

        /// <summary>
        /// Returns false when already disposed or monitoring, or when any setup step throws; in
        /// that case Stop releases whatever was acquired. There is no await, so it completes
        /// synchronously on the caller's thread.
        /// </summary>
        public async Task<bool> Start()
        {
            try
            {
                lock (lockObject)
                {
                    if (disposed || isMonitoring)
                        return false;
                }

                // A result of 0 means this call initialized COM on the thread and must be balanced
                // by CoUninitialize in Stop; 1 means COM was already initialized, so
                // comInitialized stays false and Stop leaves it alone; anything else aborts Start.
                int hr = WindowsAudioAPI.CoInitializeEx(IntPtr.Zero, 2u);
                if (hr == 0)
                {
                    comInitialized = true;
                }
                else if (hr == 1)
                {
                    comInitialized = false;
                }
                else
                {
                    throw new Exception($"COM initialization failed: 0x{hr:X8}");
                }

                var enumeratorClsid = WindowsAudioAPI.CLSID_MMDeviceEnumerator;
                var enumeratorIid = WindowsAudioAPI.IID_IMMDeviceEnumerator;
                hr = WindowsAudioAPI.CoCreateInstance(ref enumeratorClsid, null, 23u, 
                    ref enumeratorIid, out object? enumeratorObj);
                if (hr != 0)
                {
                    throw new Exception($"Failed to create device enumerator: 0x{hr:X8}");
                }
                deviceEnumerator = (IMMDeviceEnumerator)enumeratorObj;

                // Only endpoints in the active state are listed, so disabled or unplugged
                // microphones are never polled.
                hr = deviceEnumerator.EnumAudioEndpoints(
                    WindowsAudioDataFlow.eCapture,
                    WindowsAudioDeviceState.DEVICE_STATE_ACTIVE,
                    out IMMDeviceCollection? deviceCollection);
                
                if (hr != 0)
                {
                    throw new Exception($"Failed to enumerate capture devices: 0x{hr:X8}");
                }

                hr = deviceCollection.GetCount(out uint deviceCount);
                if (hr != 0)
                {
                    throw new Exception($"Failed to get device count: 0x{hr:X8}");
                }

                // A device that cannot be fetched or activated is skipped rather than failing
                // Start; Start only needs at least one manager.
                for (uint i = 0; i < deviceCount; i++)
                {
                    try
                    {
                        hr = deviceCollection.Item(i, out IMMDevice? device);
                        if (hr != 0) continue;

                        var iid = WindowsAudioAPI.IID_IAudioSessionManager2;
                        hr = device.Activate(
                            ref iid,
                            23,
                            IntPtr.Zero,
                            out object? sessionManagerObj);

                        // On success the device reference is kept in captureDevices for Stop to
                        // release; on failure it is released here because nothing else holds it.
                        if (hr == 0)
                        {
                            captureDevices.Add((device, (IAudioSessionManager2)sessionManagerObj));
                        }
                        else if (device != null && Marshal.IsComObject(device))
                        {
                            Marshal.ReleaseComObject(device);
                        }
                    }
                    catch (Exception)
                    {}
                }

                // The collection is only used to pick out devices, so it is released after the
                // loop while the chosen devices stay in captureDevices.
                if (Marshal.IsComObject(deviceCollection))
                {
                    Marshal.ReleaseComObject(deviceCollection);
                }

                // Throwing lands in the catch below, which calls Stop and returns false.
                if (captureDevices.Count == 0)
                {
                    throw new Exception("No capture devices found");
                }

                // First poll fires one second after Start and then every second; a callback that
                // ran before isMonitoring is set would just return.
                pollingTimer = new System.Threading.Timer(PollSessions, null, 1000, 1000);
                
                lock (lockObject)
                {
                    isMonitoring = true;
                }
                
                // No sessionId is passed, so this event gets ProcessName "System" and a random
                // GUID as SessionId.
                SendEvent("monitoring_started", "System");

                return true;
            }
            catch (Exception)
            {
                Stop();
                return false;
            }
        }

        /// <summary>
        /// For each stored session manager it lists the sessions, records every active one whose
        /// process id and name resolve, reports untracked ones as new_session, then reports tracked
        /// sessions missing from this poll as session_inactive. Every session and enumerator
        /// obtained goes into the two lists so the finally block releases it on any exit path.
        /// </summary>
        private void PollSessions(object? state)
        {
            var currentSessions = new List<IAudioSessionControl>();
            var enumerators = new List<IAudioSessionEnumerator>();

            try
            {
                lock (lockObject)
                {
                    if (disposed || !isMonitoring || captureDevices.Count == 0)
                    {
                        return;
                    }
                }

                // This poll's snapshot; a process with several active sessions, or active on
                // several devices, collapses to a single key.
                var allSessions = new Dictionary<string, MicActivityEvent>();

                foreach (var (_, sessionManager) in captureDevices)
                {
                    IAudioSessionEnumerator? sessionEnumerator = null;
                    
                    try
                    {
                        // A failure on one device skips only that device; its own catch keeps one
                        // bad device from ending the poll.
                        if (sessionManager.GetSessionEnumerator(out sessionEnumerator) != 0)
                            continue;

                        // Added before GetCount so the enumerator is released even when counting
                        // fails.
                        enumerators.Add(sessionEnumerator);

                        if (sessionEnumerator.GetCount(out int sessionCount) != 0)
                            continue;

                        for (int i = 0; i < sessionCount; i++)
                        {
                            IAudioSessionControl? session = null;
                            
                            try
                            {
                                if (sessionEnumerator.GetSession(i, out session) != 0 || session == null)
                                    continue;

                                // Recorded as soon as it is obtained so the finally block releases
                                // it whether or not it turns out active.
                                currentSessions.Add(session);

                                try
                                {
                                    if (session.GetState(out AudioSessionState sessionState) != 0)
                                        continue;

                                    // Inactive and expired sessions stay out of allSessions, so a
                                    // tracked process whose session goes idle is reported as
                                    // session_inactive below.
                                    if (sessionState == AudioSessionState.AudioSessionStateActive)
                                    {

                                        uint? processId = GetProcessIdFromSessionSafely(session);
                                        
                                        
                                        // The helper already turns an id of 0 into null, so only
                                        // sessions with a real process id reach tracking.
                                        if (processId.HasValue && processId.Value > 0)
                                        {
                                            string processName = GetProcessNameSafely(processId.Value);
                                            
                                            // A process that has exited or cannot be opened gives
                                            // a null name and its session is skipped for this
                                            // poll.
                                            if (!string.IsNullOrEmpty(processName))
                                            {
                                                // Process 4120 named recorder gives "4120_recorder";
                                                // a reused id under a different name counts as a
                                                // different session.
                                                string sessionId = $"{processId}_{processName}";
                                                
                                                var eventInfo = new MicActivityEvent
                                                {
                                                    Type = "session_active",
                                                    ProcessName = processName,
                                                    ProcessId = processId,
                                                    DeviceId = null,
                                                    SessionId = sessionId,
                                                    Timestamp = DateTime.Now
                                                };

                                                allSessions[sessionId] = eventInfo;

                                                // Check and insert share the lock so the tracked set
                                                // and the new_session event stay paired; the event
                                                // handler runs while the lock is held.
                                                lock (lockObject)
                                                {
                                                    if (!activeSessions.ContainsKey(sessionId))
                                                    {
                                                        activeSessions[sessionId] = eventInfo;
                                                        SendEvent("new_session", processName, processId, null, sessionId);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                catch (COMException)
                                {
                                }
                                catch (AccessViolationException)
                                {
                                }
                            }
                            catch (Exception)
                            {
                                
                            }
                        }
                    }
                    catch (Exception)
                    {}
                }

                // The comparison runs after every device has been scanned, so a process still
                // active on any device stays tracked.
                var sessionsToRemove = new List<string>();
                lock (lockObject)
                {
                    foreach (var existingSession in activeSessions)
                    {
                        if (!allSessions.ContainsKey(existingSession.Key))
                        {
                            sessionsToRemove.Add(existingSession.Key);
                        }
                    }

                    // Removal is a second pass because a Dictionary cannot be modified while it is
                    // being enumerated.
                    foreach (var sessionId in sessionsToRemove)
                    {
                        if (activeSessions.TryGetValue(sessionId, out var oldSession))
                        {
                            activeSessions.Remove(sessionId);
                            
                            SendEvent("session_inactive", oldSession.ProcessName, oldSession.ProcessId, oldSession.DeviceId, sessionId);
                        }
                    }
                }
            }
            catch (COMException)
            {
            }
            catch (AccessViolationException)
            {
                // Stop runs on a separate task so this callback can return and reach its finally
                // block without waiting on Stop.
                Task.Run(() => Stop());
            }
            catch (Exception)
            {}
            finally
            {
                
                // Release comes after the comparison so session objects stay valid for the whole
                // scan; sessions go before the enumerators that produced them.
                foreach (var session in currentSessions)
                {
                    try
                    {
                        if (session != null && Marshal.IsComObject(session))
                        {
                            Marshal.ReleaseComObject(session);
                        }
                    }
                    catch (Exception)
                    {}
                }

                
                foreach (var enumerator in enumerators)
                {
                    try
                    {
                        if (enumerator != null && Marshal.IsComObject(enumerator))
                        {
                            Marshal.ReleaseComObject(enumerator);
                        }
                    }
                    catch (Exception)
                    {}
                }
            }
        }

        /// <summary>
        /// Process ids are only available through IAudioSessionControl2, reached by a COM cast; an
        /// unsupported interface, a failed call or an id of 0 all give null.
        /// </summary>
        private uint? GetProcessIdFromSessionSafely(IAudioSessionControl session)
        {
            try
            {
                if (session is IAudioSessionControl2 control2)
                {
                    try
                    {
                        uint processId;
                        if (control2.GetProcessId(out processId) == 0)
                        {
                            return processId > 0 ? processId : null;
                        }
                    }
                    catch (COMException)
                    {
                        
                    }
                    catch (AccessViolationException)
                    {
                        
                    }
                }
            }
            catch (Exception)
            {}

            return null;
        }

        /// <summary>
        /// Returns null when the id no longer maps to a running process, where GetProcessById
        /// throws ArgumentException, or when the name cannot be read; the Process object is
        /// disposed after its name is read.
        /// </summary>
        private string? GetProcessNameSafely(uint processId)
        {
            try
            {
                using (var process = Process.GetProcessById((int)processId))
                {
                    return process.ProcessName;
                }
            }
            catch (ArgumentException)
            {
                
                return null;
            }
            catch (Exception)
            {}
            return null;
        }

        /// <summary>
        /// Builds and raises one event; without a sessionId a new GUID string fills SessionId so it
        /// is never empty. Exceptions from subscribers are swallowed so polling continues.
        /// </summary>
        private void SendEvent(string eventType, string processName, uint? processId = null, string? deviceId = null, string? sessionId = null)
        {
            try
            {
                var evt = new MicActivityEvent
                {
                    Type = eventType,
                    ProcessName = processName,
                    ProcessId = processId,
                    DeviceId = deviceId,
                    SessionId = sessionId ?? Guid.NewGuid().ToString(),
                    Timestamp = DateTime.Now
                };

                OnMicActivityChanged?.Invoke(evt);
            }
            catch (Exception)
            {}
        }

        /// <summary>
        /// Clears isMonitoring so pending callbacks return early, stops the timer, releases each
        /// session manager and device and then the enumerator, forgets tracked sessions and
        /// uninitializes COM if Start initialized it. It does nothing once disposed, each step
        /// swallows its own errors so later releases still run, and it raises no events.
        /// </summary>
        public void Stop()
        {
            try
            {
                lock (lockObject)
                {
                    if (disposed)
                        return;

                    isMonitoring = false;
                }

                if (pollingTimer != null)
                {
                    // Changing to Infinite stops further callbacks from being scheduled before
                    // Dispose; the 200 ms sleep leaves a window for a callback already running to
                    // finish with captureDevices before they are released.
                    pollingTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
                    pollingTimer.Dispose();
                    pollingTimer = null;
                    System.Threading.Thread.Sleep(200);
                }

                foreach (var (device, sessionManager) in captureDevices)
                {
                    try
                    {
                        if (sessionManager != null && Marshal.IsComObject(sessionManager))
                        {
                            Marshal.ReleaseComObject(sessionManager);
                        }
                    }
                    catch (Exception)
                    {}

                    try
                    {
                        if (device != null && Marshal.IsComObject(device))
                        {
                            Marshal.ReleaseComObject(device);
                        }
                    }
                    catch (Exception)
                    {}
                }
                // Cleared so a later Start begins with an empty list instead of released objects.
                captureDevices.Clear();

                if (deviceEnumerator != null)
                {
                    try
                    {
                        if (Marshal.IsComObject(deviceEnumerator))
                        {
                            Marshal.ReleaseComObject(deviceEnumerator);
                        }
                    }
                    catch (Exception)
                    {}
                    deviceEnumerator = null;
                }

                lock (lockObject)
                {
                    // After this, a new Start reports every still-active process as new_session
                    // again.
                    activeSessions.Clear();
                }

                // Balanced only when Start got 0 from CoInitializeEx; resetting the flag keeps a
                // second Stop from uninitializing again.
                if (comInitialized)
                {
                    try
                    {
                        WindowsAudioAPI.CoUninitialize();
                        comInitialized = false;
                    }
                    catch (Exception)
                    {}
                }
            }
            catch (Exception)
            {}
        }

        public void Dispose()
        {
            // Stop runs first: it does nothing after disposed is set, so called afterwards it
            // would release nothing. A second Dispose finds nothing left to stop.
            Stop();

            lock (lockObject)
            {
                if (disposed)
                    return;

                disposed = true;
            }

            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs only when Dispose was never called, since Dispose suppresses finalization; errors
        /// are swallowed because an exception escaping a finalizer ends the process.
        /// </summary>
        ~MicActivityTracker()
        {
            try
            {
                Dispose();
            }
            catch
            {}
        }
    }

    /// <summary>
    /// Payload of OnMicActivityChanged; raised events have Type monitoring_started, new_session or
    /// session_inactive and a null DeviceId, while session_active appears only on entries stored in
    /// activeSessions.
    /// </summary>
    public class MicActivityEvent
    {
        public string Type { get; set; } = string.Empty;
        public string ProcessName { get; set; } = string.Empty;
        public uint? ProcessId { get; set; }
        public string? DeviceId { get; set; }
        /// <summary>
        /// For tracked sessions this holds the processId_processName key; for monitoring_started it
        /// is a GUID.
        /// </summary>
        public string SessionId { get; set; } = string.Empty;
        public DateTime Timestamp { get; set; }
    }
}
