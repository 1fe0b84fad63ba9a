/*
 * Polls the backend every five minutes for scheduled notifications and turns meeting reminders
 * into on-screen alerts. Initialize must receive the main form before a poll does anything;
 * StartNotificationService runs one poll at once, then a PeriodicTimer loop until
 * StopNotificationService cancels it. Each poll checks connectivity, fetches the access token and
 * two hide flags from the form on its UI thread, calls NetworkService and deserializes the result.
 * Unexpired meeting_reminder items are shown at once or delayed until their scheduled time, then
 * displayed in the overlay when one was supplied and as a form notification otherwise.
 */
using System.Text.Json;
using Lorbetra.Data.Remote;
using Lorbetra.Forms;
using Lorbetra.src.Forms;
using Lorbetra.Utils;
using Serilog;

namespace Lorbetra.Data.Remote;

public sealed class NotificationService
{
    /// <summary>
    /// Set by Initialize; every poll returns early while it is null, and it is the UI-thread target
    /// for token and local storage reads.
    /// </summary>
    private Form1? _mainForm;
    /// <summary>
    /// Optional; when set, reminders expand this overlay instead of showing a form notification.
    /// </summary>
    private PersistentOverlay? persistentOverlay;
    private PeriodicTimer? _periodicTimer;
    private CancellationTokenSource? _pollingCts;
    private static readonly Lazy<NotificationService> _instance = new(() => new NotificationService());
    public static NotificationService Instance => _instance.Value;
    /// <summary>
    /// Guards start and stop so concurrent calls cannot create two timers or dispose one twice.
    /// </summary>
    private readonly object _timerLock = new();
    
    private NotificationService()
    {
        
    }

    public void Initialize(Form1 mainForm)
    {
        _mainForm = mainForm;
        
        Log.Information("NotificationService initialized with Form1 reference.");
    }

    public void InitializeOverlay(PersistentOverlay overlay)
    {
        persistentOverlay = overlay;
    }

    /// <summary>
    /// A second call while running only logs and returns; once StopNotificationService clears the
    /// fields, the service can start again.
    /// </summary>
    public void StartNotificationService()
    {
        lock (_timerLock)
        {
            if (_periodicTimer != null)
            {
                Log.Information("Notification polling service is already running.");
                return;
            }

            Log.Information("Starting notification polling service...");

            _pollingCts = new CancellationTokenSource();
            // 300000 ms is 5 minutes, matching the 5-minute window GetScheduledNotificationsAsync
            // requests.
            _periodicTimer = new PeriodicTimer(TimeSpan.FromMilliseconds(300000));

            // Fire-and-forget: initial poll, then the periodic polling loop
            _ = PollNotificationsAsync();
            // PeriodicTimer's first tick arrives only after a full period, which is why a poll is
            // started separately before the loop.
            _ = RunPollingLoopAsync(_pollingCts.Token);
        }
    }

    /// <summary>
    /// Drives the periodic poll loop until it is cancelled.
    /// </summary>
    private async Task RunPollingLoopAsync(CancellationToken ct)
    {
        try
        {
            // Cancelling the token throws OperationCanceledException and disposing the timer
            // returns false, so either ends the loop; each poll is awaited, so loop polls never
            // overlap.
            while (await _periodicTimer!.WaitForNextTickAsync(ct))
            {
                await PollNotificationsAsync();
            }
        }
        catch (OperationCanceledException)
        {
            Log.Debug("Polling loop cancelled.");
        }
    }

    public void StopNotificationService()
    {
        lock (_timerLock)
        {
            if (_periodicTimer != null)
            {
                // Cancelling before disposing makes the loop leave through the cancellation path;
                // both fields are nulled so a later start builds fresh ones.
                _pollingCts?.Cancel();
                _periodicTimer.Dispose();
                _periodicTimer = null;
                _pollingCts?.Dispose();
                _pollingCts = null;
                Log.Information("Notification polling service stopped.");
            }
        }
    }

    /// <summary>
    /// Polls the backend for scheduled notifications and performs actions.
    /// </summary>
    private async Task PollNotificationsAsync()
    {
        try
        {
            Log.Debug("Polling notifications...");

            if (_mainForm == null)
            {
                Log.Warning("NotificationService not initialized. Call Initialize(mainForm) first.");
                return;
            }

            // Check if there is an internet connection
            if (!InternetAvailabilityUtil.Instance.IsInternetAvailable())
            {
                Log.Warning("No internet connection available for notification polling.");
                return;
            }

            // Retrieve access token from Form1 (marshal to UI thread if needed)
            string? accessToken;
            // InvokeRequired is true when the poll runs off the form's thread; the token is then
            // read on the form's thread through GetTokenWithInvokeAsync.
            if (_mainForm.InvokeRequired)
            {
                accessToken = await GetTokenWithInvokeAsync();
            }
            else
            {
                accessToken = await _mainForm.GetAccessTokenAsync();
            }

            if (string.IsNullOrEmpty(accessToken))
            {
                Log.Warning("No access token available for notification polling.");
                return;
            }
            
            // Read both hide values from local storage on the UI thread
            string? hidePersonalMeetingsStr = await _mainForm.UIThreadInvokeAsync(async () =>
                await _mainForm.GetLocalStorageResponse("hide_personal_meetings") ?? "");
            
            // A null stored value becomes an empty string via the ??, which leaves its flag at the
            // default false below.
            string? hideSingleParticipantMeetingsStr = await _mainForm.UIThreadInvokeAsync(async () =>
                await _mainForm.GetLocalStorageResponse("hide_single_participant_meetings") ?? "");

            // Parse the string values to boolean
            bool hidePersonalMeetings = false;
            bool hideSingleParticipantMeetings = false;
            
            if (!string.IsNullOrWhiteSpace(hidePersonalMeetingsStr))
            {
                try
                {
                    // The stored value must be a JSON string literal: "\"true\"" yields true,
                    // while "\"false\"", null, or a bare true (which Deserialize<string> rejects
                    // with JsonException) all yield false.
                    hidePersonalMeetings = JsonSerializer.Deserialize<string>(hidePersonalMeetingsStr) == "true";
                }
                catch (JsonException)
                {
                    hidePersonalMeetings = false;
                }
            }
            
            if (!string.IsNullOrWhiteSpace(hideSingleParticipantMeetingsStr))
            {
                try
                {
                    hideSingleParticipantMeetings = JsonSerializer.Deserialize<string>(hideSingleParticipantMeetingsStr) == "true";
                }
                catch (JsonException)
                {
                    hideSingleParticipantMeetings = false;
                }
            }

            string? response = await NetworkService.Instance.GetScheduledNotificationsAsync(accessToken, hidePersonalMeetings, hideSingleParticipantMeetings);
            if (string.IsNullOrEmpty(response))
            {
                Log.Debug("No notifications response received.");
                return;
            }

            // Deserialize the response
            var options = new JsonSerializerOptions
            {
                PropertyNameCaseInsensitive = true,
                PropertyNamingPolicy = JsonNamingPolicy.SnakeCaseLower
            };

            // With these options a key such as meeting_start_time fills MeetingStartTime;
            // malformed JSON throws and is logged by the outer catch.
            var notificationsResponse = JsonSerializer.Deserialize<NotificationsResponse>(response, options);

            Log.Debug("Notifications response: {Response}", response);

            if (notificationsResponse?.TotalCount > 0 && notificationsResponse.Notifications != null)
            {
                PerformNotificationActions(notificationsResponse.Notifications);
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Error polling notifications");
        }
    }

    /// <summary>
    /// Performs actions based on the received notifications.
    /// Skips expired notifications before acting.
    /// </summary>
    /// <param name="notifications">List of notifications to process</param>
    private void PerformNotificationActions(List<NotificationData> notifications)
    {
        Log.Debug("Performing notification actions for {Count} notifications...", notifications.Count);

        // Each item is handled on its own; only meeting_reminder leads to an alert, while other
        // recognized types and unknown strings are only logged.
        foreach (var notification in notifications)
        {
            // Skip expired notifications
            if (IsNotificationExpired(notification.ExpiryTime))
            {
                Log.Debug("Notification {NotificationId} expired, skipping...", notification.NotificationId);
                continue;
            }

            // Perform action based on notification type
            switch (ParseNotificationType(notification.NotificationType))
            {
                case NotificationType.MeetingReminder:
                    HandleMeetingReminder(notification);
                    break;

                case NotificationType.ScheduledMeeting:
                case NotificationType.MeetingSummaryReady:
                case NotificationType.TaskDueSoon:
                case NotificationType.NoteGenerated:
                    Log.Debug("Notification type '{Type}' not yet implemented.", notification.NotificationType);
                    break;

                default:
                    Log.Debug("Unknown notification type: {Type}", notification.NotificationType);
                    break;
            }
        }
    }

    private void HandleMeetingReminder(NotificationData notification)
    {
        Log.Debug("Processing meeting reminder notification for meeting: {MeetingId} - {Title}",
            notification.MeetingId,
            notification.MeetingTitle);

        // A scheduled time defers the alert until then; if it cannot be parsed or has passed, the
        // callback gets true and the reminder is dropped. Without a scheduled time it shows right
        // away.
        if (!string.IsNullOrEmpty(notification.ScheduledTime))
        {
                ScheduleAtTime(notification.ScheduledTime, (isPassed) =>
                {
                    if (!isPassed)
                    {
                        ShowScheduledMeetingNotification(notification);
                    }
                });
        }
        else
        {
            ShowScheduledMeetingNotification(notification);
        }
    }

    private void ShowScheduledMeetingNotification(NotificationData notification)
    {
        Log.Information("Showing scheduled meeting notification for meeting: {MeetingId} - {Title}",
            notification.MeetingId,
            notification.MeetingTitle);

        // Invoke blocks until the overlay update runs on the form's thread, which matters because
        // this can be reached from a thread-pool thread after a scheduled delay.
        if (persistentOverlay != null)
        {
            _mainForm?.Invoke(new Action(() =>
            {
                persistentOverlay!.ExpandOnScheduledNotification(notification.MeetingTitle ?? "Upcoming meeting", notification.MeetingId);
            }));
            return;
        }

        // Fallback alert shown for 15 seconds; clicking it navigates the app to the
        // meeting-details page for this MeetingId.
        _mainForm?.ShowNotification(
            notification.MeetingTitle ?? "Ongoing meeting",
            notification.MeetingStartTime == null ? "Starting soon" : MeetingDetectionUtils.Instance.GetMeetingStartEndTime(notification.MeetingStartTime, notification.MeetingStartTime),
            ToolTipIcon.None,
            () =>
            {
                string url = $"{Constants.FrontendBaseUrl}" +
                             $"/meeting-details/{notification.MeetingId}";
                _mainForm?.SetNavigationUrl(url);
            },
            duration: 15000); // 15 seconds
    }

    /// <summary>
    /// Maps the backend's snake_case type strings to NotificationType; null or unrecognized strings
    /// give null, which falls to the default branch.
    /// </summary>
    private static NotificationType? ParseNotificationType(string? typeString)
    {
        return typeString switch
        {
            "scheduled_meeting" => NotificationType.ScheduledMeeting,
            "meeting_reminder" => NotificationType.MeetingReminder,
            "meeting_summary_ready" => NotificationType.MeetingSummaryReady,
            "task_due_soon" => NotificationType.TaskDueSoon,
            "note_generated" => NotificationType.NoteGenerated,
            _ => null
        };
    }

    private static bool IsNotificationExpired(string? expiryTime)
    {
        // A missing or unparseable expiry counts as not expired, so such notifications are still
        // processed.
        if (string.IsNullOrEmpty(expiryTime))
            return false;

        // TryParse turns a string with Z or an offset into local time and treats one without as
        // local, so ToUniversalTime normalizes both; e.g. expiry 10:00Z checked at 10:01Z is
        // expired.
        if (!DateTime.TryParse(expiryTime, out var expiryDate))
            return false;

        // Convert expiry date to UTC
        expiryDate = expiryDate.ToUniversalTime();
        
        // Current UTC time for comparison
        DateTime currentDate = DateTime.UtcNow;

        Log.Debug("Expiry date: {ExpiryDate}, Current date: {CurrentDate}", expiryDate, currentDate);

        if (expiryDate < currentDate) return true;
        
        return false;
    }

    /// <summary>
    /// Calls back with true when the time cannot be parsed or has passed, and with false after
    /// waiting; e.g. target 10:03:00Z at 10:00:30Z waits 2.5 minutes.
    /// </summary>
    private static void ScheduleAtTime(string time, Action<bool> callback)
    {
        // Parse the target time from the notification
        if (!DateTime.TryParse(time, out DateTime targetTimeOffset))
        {
            Log.Warning("Could not parse scheduled time: {Time}", time);
            callback(true);
            return;
        }

        DateTime targetTime = targetTimeOffset.ToUniversalTime();
        DateTime now = DateTime.UtcNow;
        TimeSpan delay = targetTime - now;

        if (delay <= TimeSpan.Zero)
        {
            Log.Debug("Skipping: target time {Time} already passed.", time);
            callback(true);
            return;
        }
        
        Log.Debug("Will trigger in {Minutes:F2} minutes (at {ScheduledTime})", delay.TotalMinutes, targetTime.ToString("o"));
        
        // Wait until the target time, then invoke the callback
        Task.Delay(delay).ContinueWith(_ =>
        {
            // This continuation runs on a thread-pool thread via TaskScheduler.Default; the delay
            // takes no cancellation token, so it still fires after StopNotificationService.
            Log.Debug("Triggering scheduled callback at {CurrentTime}", DateTime.UtcNow.ToString("o"));
            callback(false);
        }, TaskScheduler.Default);
    }

    /// <summary>
    /// Marshals to the UI thread to retrieve the current access token.
    /// </summary>
    private async Task<string?> GetTokenWithInvokeAsync()
    {
        // RunContinuationsAsynchronously stops the awaiting poll from continuing inline on the UI
        // thread when SetResult is called there.
        var tcs = new TaskCompletionSource<string?>(TaskCreationOptions.RunContinuationsAsynchronously);
        // BeginInvoke queues the async lambda without blocking; exceptions from
        // GetAccessTokenAsync are moved into the task so they reach the poll's catch.
        _mainForm!.BeginInvoke(async () =>
        {
            try
            {
                var token = await _mainForm.GetAccessTokenAsync();
                tcs.SetResult(token);
            }
            catch (Exception ex)
            {
                tcs.SetException(ex);
            }
        });
        return await tcs.Task;
    }
}
