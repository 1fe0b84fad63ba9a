/*
 * Wraps a microphone activity tracker and turns its events into overlay expansions. StartAsync
 * creates and starts the tracker and subscribes OnMicActivityDetected, which forwards each event
 * to this class's own subscribers. For "new_session" and "session_active" events that pass
 * ShouldShowNotification, it expands the persistent overlay, on the main form's UI thread when
 * needed. The filter keeps per-process cooldown timestamps in lastNotificationTime, which Stop
 * clears. A separate helper fetches today's upcoming meetings using an access token and two stored
 * preferences, reading both through the UI thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows.Forms;
using Lorbetra.src.Forms;
using Lorbetra.Data.Remote;
using Lorbetra.Utils;
using Serilog;

namespace Lorbetra
{
    public class BackgroundMicService : IDisposable
    {
        /// <summary>
        /// Holds a tracker only while running; it is null before StartAsync, after a failed start
        /// and after Stop.
        /// </summary>
        private MicActivityTracker micTracker;
        /// <summary>
        /// Set true only once the tracker's Start reports success, so StartAsync and Stop each run
        /// their work once per start/stop cycle.
        /// </summary>
        private bool isRunning = false;
        private Form1 mainForm;
        private PersistentOverlay persistentOverlay;

        // Mic activity properties
        public event Action<MicActivityEvent> OnMicActivityChanged;

        // Track notification timing to avoid spam
        private readonly Dictionary<string, DateTime> lastNotificationTime = new();
        /// <summary>
        /// Applies to lastNotificationTime entries: a key accepted at second 0 is rejected at
        /// second 20 (20 &lt; 30) and accepted again at second 31.
        /// </summary>
        private readonly TimeSpan notificationCooldown = TimeSpan.FromSeconds(30);

        public bool IsRunning => isRunning;

        // Map processes to friendly names
        private readonly Dictionary<string, string> processMapping = new()
        {
            { "chrome", "Google Chrome" },
            { "firefox", "Mozilla Firefox" },
            { "zoom", "Zoom" },
            { "slack", "Slack" },
            { "arc", "Arc Browser" },
            { "webex", "Cisco Webex" },
            { "teams", "Microsoft Teams" },
            { "safari", "Safari" },
            { "whatsapp", "WhatsApp" },
            { "aircall", "Aircall" },
            { "aircall workspace", "Aircall Workspace" },
            { "msedge", "Microsoft Edge" },
            { "discord", "Discord" },
            { "telegram", "Telegram" },
            { "opera", "Opera" },
            { "brave", "Brave" },
        };

        /// <summary>
        /// The handlers reach both references through null checks, so the service can run with
        /// either one missing.
        /// </summary>
        public BackgroundMicService(Form1 mainForm, PersistentOverlay persistentOverlay)
        {
            this.mainForm = mainForm;
            this.persistentOverlay = persistentOverlay;
        }

        public async Task<bool> StartAsync()
        {
            // A repeat call while running returns true without creating a second tracker or
            // subscribing twice.
            if (isRunning) return true;

            try
            {
                micTracker = new MicActivityTracker();
                // Subscribing before Start means the handler is already attached by the time the
                // tracker can raise events.
                micTracker.OnMicActivityChanged += OnMicActivityDetected;

                // A false result or an exception falls through to the cleanup below, and the
                // method returns false.
                if (await micTracker.Start())
                {
                    isRunning = true;
                    return true;
                }
            }
            catch (Exception)
            {
            }

            // A tracker that did not start is released, so a retry does not leak it.
            if (micTracker != null)
            {
                micTracker.OnMicActivityChanged -= OnMicActivityDetected;
                micTracker.Dispose();
                micTracker = null;
            }
            return false;
        }

        public void Stop()
        {
            // Does nothing when not running, including after a failed StartAsync, which has
            // already released its tracker.
            if (!isRunning) return;

            try
            {
                // The flag is cleared first, so the service counts as stopped even if stopping or
                // disposing the tracker throws.
                isRunning = false;
                micTracker?.Stop();
                micTracker?.Dispose();
                micTracker = null;
                // After a restart, the first qualifying event for any process can expand the
                // overlay at once.
                lastNotificationTime.Clear();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// An async void event handler; every step sits inside the try, so no exception reaches the
        /// tracker that raised the event.
        /// </summary>
        private async void OnMicActivityDetected(MicActivityEvent eventData)
        {
            try
            {
                // Forward the event
                OnMicActivityChanged?.Invoke(eventData);

                // Handle notification for mic activity
                if (eventData.Type == "new_session" || eventData.Type == "session_active")
                {
                    // Check if we should show notification
                    if (ShouldShowNotification(eventData))
                    {
                        // Expand overlay to detection state
                        if (mainForm?.InvokeRequired == true)
                        {
                            // BeginInvoke queues the work without waiting for it. The lambda has
                            // its own try because it runs later on the UI thread, outside the
                            // outer catch.
                            mainForm.BeginInvoke(new Action(async () =>
                            {
                                try
                                {
                                    await persistentOverlay?.ExpandOnMicDetection();
                                }
                                catch (Exception)
                                {
                                }
                            }));
                        }
                        else
                        {
                            // Reached when already on the UI thread or when there is no main form
                            // to marshal through.
                            await persistentOverlay?.ExpandOnMicDetection();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private bool ShouldShowNotification(MicActivityEvent eventData)
        {
            try
            {
                // Check if this is an application we care about
                var exeName = Path.GetFileName(eventData.ProcessName?.ToLowerInvariant() ?? "");
                // Mic use by this application itself never expands the overlay.
                if (exeName == "lorbetra.exe" || exeName == "lorbetra")
                {
                    return false;
                }

                // While the main form reports a meeting status of resume or pause, no expansion
                // happens.
                if (mainForm?.CurrentMeetingStatus == "resume" || mainForm?.CurrentMeetingStatus == "pause")
                {
                    return false;
                }

                // The name must equal a key exactly after lowercasing and dropping any directory,
                // so "C:\Apps\Zoom" gives "zoom", which matches.
                if (!processMapping.ContainsKey(exeName))
                {
                    return false; // Not a target application
                }

                // Check if app is focused (don't show if already visible)
                if (mainForm != null && mainForm.WindowState == FormWindowState.Normal && mainForm.Visible)
                {
                    // A main form that is visible and in the Normal window state suppresses the
                    // expansion.
                    return false;
                }

                // Check cooldown to avoid spamming notifications
                var notificationKey = $"{eventData.ProcessId}_{eventData.ProcessName}";
                // The key combines process id and name, so two running instances of the same app
                // keep separate cooldowns.
                if (lastNotificationTime.TryGetValue(notificationKey, out var lastTime))
                {
                    if (DateTime.Now - lastTime < notificationCooldown)
                    {
                        return false; // Still in cooldown period
                    }
                }

                // Update last notification time
                lastNotificationTime[notificationKey] = DateTime.Now;
                // The timestamp is updated only for accepted events, so rejected events do not
                // extend the cooldown; a later failed expansion still counts.
                return true;
            }
            catch (Exception)
            {
                // Any failure while checking means no expansion.
                return false;
            }
        }

        /// <summary>
        /// Empty input gives "Unknown Application"; a mapped name such as "C:\Apps\Slack" gives
        /// "Slack"; an unmapped "notepad.exe" comes back lowercased as "notepad.exe".
        /// </summary>
        private string GetFriendlyAppName(string processPath)
        {
            if (string.IsNullOrEmpty(processPath))
                return "Unknown Application";

            var exeName = Path.GetFileName(processPath).ToLowerInvariant();

            if (processMapping.TryGetValue(exeName, out var friendlyName))
                return friendlyName;

            return exeName;
        }

        /// <summary>
        /// Returns an empty list when there is no form, no token or no meeting data, and when any
        /// step throws (after logging the message).
        /// </summary>
        private async Task<List<UpcomingMeeting>> GetUpcomingMeetingsAsync()
        {
            if (mainForm == null)
                return new List<UpcomingMeeting>();

            try
            {
                string accessToken;
                // Off the UI thread, the token request is marshaled onto it through
                // GetTokenWithInvokeAsync.
                if (mainForm.InvokeRequired)
                {
                    accessToken = await GetTokenWithInvokeAsync();
                }
                else
                {
                    accessToken = await mainForm.GetAccessTokenAsync();
                }
                if (string.IsNullOrEmpty(accessToken))
                    return new List<UpcomingMeeting>();

                // Get preferences
                var hidePersonalMeetingsStr = await mainForm.UIThreadInvokeAsync(async () =>
                {
                    return await mainForm.GetLocalStorageResponse("hide_personal_meetings") ?? "";
                });
                var hideSingleParticipantMeetingStr = await mainForm.UIThreadInvokeAsync(async () =>
                {
                    return await mainForm.GetLocalStorageResponse("hide_single_participant_meetings") ?? "";
                });

                bool hidePersonalMeetings = false;
                bool hideSingleParticipantMeeting = false;

                if (!string.IsNullOrWhiteSpace(hidePersonalMeetingsStr))
                {
                    try
                    {
                        // The stored text is parsed as a JSON string, so only the quoted value
                        // "true" sets the flag; malformed text or a non-string token throws
                        // JsonException and leaves it false.
                        hidePersonalMeetings = JsonSerializer.Deserialize<string>(hidePersonalMeetingsStr) == "true";
                    }
                    catch (JsonException)
                    {
                        hidePersonalMeetings = false;
                    }
                }

                if (!string.IsNullOrWhiteSpace(hideSingleParticipantMeetingStr))
                {
                    try
                    {
                        hideSingleParticipantMeeting = JsonSerializer.Deserialize<string>(hideSingleParticipantMeetingStr) == "true";
                    }
                    catch (JsonException)
                    {
                        hideSingleParticipantMeeting = false;
                    }
                }

                // Get meetings from today
                var meetingsJson = await NetworkService.Instance.GetTodayMeetingsAsync(accessToken, hidePersonalMeetings, hideSingleParticipantMeeting);

                if (string.IsNullOrEmpty(meetingsJson))
                    return new List<UpcomingMeeting>();

                // Get closest upcoming meetings
                return MeetingDetectionUtils.Instance.GetThreeClosestUpcomingMeetings(meetingsJson);
            }
            catch (Exception ex)
            {
                LogInfo($"Error getting upcoming meetings: {ex.Message}");
                return new List<UpcomingMeeting>();
            }
        }

        /// <summary>
        /// Invoke runs the async lambda on the UI thread but returns at its first incomplete await,
        /// so the token arrives through the TaskCompletionSource instead.
        /// </summary>
        private async Task<string> GetTokenWithInvokeAsync()
        {
            var tcs = new TaskCompletionSource<string>();

            mainForm.Invoke(new Func<Task>(async () =>
            {
                try
                {
                    var token = await mainForm.GetAccessTokenAsync();
                    tcs.SetResult(token);
                }
                catch (Exception ex)
                {
                    // Routing the exception into the task makes it surface at the await below,
                    // where the caller's catch turns it into an empty list.
                    tcs.SetException(ex);
                }
            }));

            return await tcs.Task;
        }

        // Logging methods
        private void LogInfo(string message, [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
        {
            // Each entry is prefixed with the caller's file name and line, which the compiler
            // fills in through the caller attributes.
            var fileName = Path.GetFileName(filePath);
            Log.Information($"{fileName}:{lineNumber} - {message}");
        }

        private void LogError(string message, [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
        {
            var fileName = Path.GetFileName(filePath);
            Log.Error($"{fileName}:{lineNumber} - {message}");
        }

        public void Dispose()
        {
            // Disposal only stops the service; once it is stopped, further calls return early in
            // Stop.
            Stop();
        }
    }
}
