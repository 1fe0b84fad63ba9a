/*
 * Turns JSON text from a meetings response into typed lists for display: up to three upcoming
 * meetings with formatted local time ranges, and meeting templates. A lazily created single
 * instance holds no state, so its results depend only on the input text and the current clock.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using System.Linq;

namespace Lorbetra.Utils;

/// <summary>
/// Singleton class responsible for handling meeting detection and scheduling
/// </summary>
public sealed class MeetingDetectionUtils
{
    private static readonly Lazy<MeetingDetectionUtils> _instance = 
        new Lazy<MeetingDetectionUtils>(() => new MeetingDetectionUtils());
    
    public static MeetingDetectionUtils Instance => _instance.Value;
    
    // Private constructor to enforce singleton pattern
    private MeetingDetectionUtils()
    {
    }

    public List<UpcomingMeeting> GetThreeClosestUpcomingMeetings(string jsonResponse)
    {
        var response = JObject.Parse(jsonResponse);
        var currentTime = DateTime.UtcNow;
        // Keeps meetings that end after now, have status NOT_STARTED in any case, are not flagged
        // cancelled or instant, and whose latest_call_record is absent or null; a missing meetings
        // array yields an empty list.
        return response["meetings"]
                ?.Where(m =>
                {
                    // end_time must be present, since a missing key makes ToString throw here and
                    // this method does not catch it; a missing meeting_status excludes the
                    // meeting.
                    return DateTime.Parse(m["end_time"].ToString()) > currentTime &&
                        m["meeting_status"]?.ToString().ToUpper() == "NOT_STARTED" &&
                        m["show_cancelled"]?.ToObject<bool>() != true &&
                        m["is_instant_meeting"]?.ToObject<bool>() != true &&
                        m["latest_call_record"]?.ToObject<object>() == null;
                })
            .OrderBy(m => DateTime.Parse(m["start_time"].ToString()))
            .Take(3)
            .Select(m => new UpcomingMeeting()
            {
                MeetingId = (int)m["id"],
                Title = m["title"]?.ToString(),
                Time = GetMeetingStartEndTime(m["start_time"].ToString(), m["end_time"].ToString()),
                StartTime = DateTime.Parse(m["start_time"].ToString()),
                EndTime = DateTime.Parse(m["end_time"].ToString())
            })
            .ToList() ?? new List<UpcomingMeeting>();
    }

    /// <summary>
    /// Converts both times to local time and formats them in 12-hour lower case, so a local 21:05
    /// to 22:00 gives "09:05 pm - 10:00 pm" in an AM/PM culture; any parse failure returns an empty
    /// string.
    /// </summary>
    public string GetMeetingStartEndTime(string startTime, string endTime)
    {
        try
        {
            var start = DateTime.Parse(startTime).ToLocalTime();
            var end = DateTime.Parse(endTime).ToLocalTime();
            
            var startTimeString = start.ToString("hh:mm tt").ToLower();
            var endTimeString = end.ToString("hh:mm tt").ToLower();
            
            return $"{startTimeString} - {endTimeString}";
        }
        catch
        {
            return "";
        }
    }

    /// <summary>
    /// Maps each meeting_types entry to its id and display_name; the int cast throws when id is
    /// missing or not numeric, and a missing array gives an empty list.
    /// </summary>
    public List<MeetingTemplate> GetMeetingTemplateFromResponse(string jsonResponse)
    {
        return JObject.Parse(jsonResponse)["meeting_types"]
            ?.Select(mt => new MeetingTemplate
            {
                id = (int)mt["id"],
                display_name = mt["display_name"]?.ToString()
            })
            .ToList() ?? new List<MeetingTemplate>();
    }
}
