/*
 * Shapes of the scheduled-notifications response; NotificationService deserializes into them with
 * snake_case, case-insensitive names, so notification_id fills NotificationId.
 */
namespace Lorbetra.Data.Remote;

public class NotificationData
{
    public string? NotificationId { get; set; }
    public string? ScheduledTime { get; set; }
    public int MeetingId { get; set; }
    public string? MeetingTitle { get; set; }
    public string? MeetingStartTime { get; set; }
    public int TimeOffsetMinutes { get; set; }
    public string? DeviceId { get; set; }
    public string? NotificationType { get; set; }
    public string? ExpiryTime { get; set; }
}

public class NotificationsResponse
{
    public List<NotificationData>? Notifications { get; set; }
    /// <summary>
    /// Notifications are processed only when TotalCount is above zero.
    /// </summary>
    public int TotalCount { get; set; }
}
