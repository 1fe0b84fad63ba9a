/*
 * Wraps the backend REST calls behind one shared instance and one static HttpClient with a
 * 30-second timeout. Every request carries a bearer token and the same User-Agent, and the GET
 * calls also send the machine's time zone as an IANA ID in x-timezone. No method throws to its
 * caller: GET methods return the raw response body on success and null otherwise, POST methods
 * return whether the status was a success, and failures are logged with Serilog.
 * NotificationService polls GetScheduledNotificationsAsync to fill its five-minute reminder
 * window.
 */
using System.Net;
using System.Text;
using System.Text.Json;
using Lorbetra.Utils;
using Serilog;

namespace Lorbetra.Data.Remote;

public sealed class NetworkService
{
    private static readonly Lazy<NetworkService> _instance = new(() => new NetworkService());
    
    public static NetworkService Instance => _instance.Value;
    
    /// <summary>
    /// Shared by all calls so connections are reused; a request running past 30 seconds surfaces as
    /// TaskCanceledException, which each method catches.
    /// </summary>
    private static readonly HttpClient _httpClient = new HttpClient
    {
        Timeout = TimeSpan.FromSeconds(30)
    };

    /// <summary>
    /// Private constructor; Instance is the only way to obtain the service.
    /// </summary>
    private NetworkService()
    {
    }

    /// <summary>
    /// Returns today's meetings as raw JSON text for the caller to parse; limit=1000 asks for up to
    /// 1000 meetings in a single response, with no paging here.
    /// </summary>
    public async Task<string?> GetTodayMeetingsAsync(string accessToken, bool hidePersonalMeetings = false, bool hideSingleParticipantMeetings = false)
    {
        try
        {
            string timezone = GetIanaTimezone();

            // Interpolated bools render as "True" or "False" here, unlike the lowercased values
            // GetScheduledNotificationsAsync sends.
            using var request = new HttpRequestMessage(HttpMethod.Get, 
                $"{Constants.BackendBaseUrl}/api/1.0/advisor/meeting/list-v3?meeting_status=ALL&shared_type=MY&section=TODAY&limit=1000" +
                $"&hide_personal_meetings={hidePersonalMeetings}" +
                $"&hide_single_participant_meetings={hideSingleParticipantMeetings}");
        
            request.Headers.Add("Authorization", $"Bearer {accessToken}");
            request.Headers.Add("x-timezone", timezone);
            request.Headers.Add("User-Agent", "Lorbetra-Desktop-App");
        
            // The response is disposed when the method ends, so its content has to be read before
            // returning.
            using var response = await _httpClient.SendAsync(request);
        
            if (response.IsSuccessStatusCode)
            {
                return await response.Content.ReadAsStringAsync();
            }
            else
            {
                // The error body is read only for the log; callers just see null and cannot tell a
                // failed status from a network error.
                var errorContent = await response.Content.ReadAsStringAsync();
                Log.Warning("API request failed with status: {StatusCode} - {ReasonPhrase}. Response: {ErrorContent}", 
                    response.StatusCode, response.ReasonPhrase, errorContent);
    
                return null;
            }
        }
        catch (HttpRequestException httpEx)
        {
            Log.Error(httpEx, "HTTP request exception occurred");
            return null;
        }
        catch (TaskCanceledException tcEx)
        {
            // Timeouts from the 30-second HttpClient limit arrive as TaskCanceledException; no
            // cancellation token is passed to SendAsync.
            Log.Error(tcEx, "Request timed out");
            return null;
        }
        catch (Exception ex)
        {
            // Any other exception, such as an invalid URI built from BackendBaseUrl, also yields
            // null instead of propagating.
            Log.Error(ex, "Unexpected error occurred");
            return null;
        }
    }
    
    /// <summary>
    /// Fetches the meeting-type list as raw JSON text, or null on any failure; the request has no
    /// query parameters.
    /// </summary>
    public async Task<string?> GetMeetingTemplates(string accessToken)
    {
        try
        {
            string timezone = GetIanaTimezone();

            using var request = new HttpRequestMessage(HttpMethod.Get,
                Constants.BackendBaseUrl + "/api/1.0/advisor/meeting-type/list");
            
            request.Headers.Add("Authorization", $"Bearer {accessToken}");
            request.Headers.Add("x-timezone", timezone);
            request.Headers.Add("User-Agent", "Lorbetra-Desktop-App");
        
            using var response = await _httpClient.SendAsync(request);
        
            if (response.IsSuccessStatusCode)
            {
                return await response.Content.ReadAsStringAsync();
            }
            else
            {
                var errorContent = await response.Content.ReadAsStringAsync();
                Log.Warning("API request failed with status: {StatusCode} - {ReasonPhrase}. Response: {ErrorContent}", 
                    response.StatusCode, response.ReasonPhrase, errorContent);
    
                return null;
            }
        }
        catch (HttpRequestException httpEx)
        {
            Log.Error(httpEx, "HTTP request exception occurred");
            return null;
        }
        catch (TaskCanceledException tcEx)
        {
            Log.Error(tcEx, "Request timed out");
            return null;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Unexpected error occurred");
            return null;
        }
    }
    
    /// <summary>
    /// Posts {"template_id": templateId} to the meeting's update endpoint and reports only whether
    /// the status was a success; the response body is never read.
    /// </summary>
    public async Task<bool> UpdateCalenderMeetingTemplate(string accessToken, string meetingId, string templateId)
    {
        try
        {
            string timezone = GetIanaTimezone();
            
            var requestBody = new { template_id = templateId };
            // System.Text.Json keeps the anonymous property name as written, so the key goes out
            // as template_id.
            var json = JsonSerializer.Serialize(requestBody);

            using var request = new HttpRequestMessage(HttpMethod.Post,
                Constants.BackendBaseUrl + $"/api/1.0/advisor/meeting/{meetingId}/update");
            
            request.Headers.Add("Authorization", $"Bearer {accessToken}");
            request.Headers.Add("User-Agent", "Lorbetra-Desktop-App");
            request.Content = new StringContent(json, Encoding.UTF8, "application/json");
        
            Log.Information("Updating meeting {MeetingId} with template {TemplateId}", meetingId, templateId);
            
            // A failed status is not logged here; only exceptions are.
            using var response = await _httpClient.SendAsync(request);
        
            // Just check if endpoint was called successfully - don't care about response body
            return response.IsSuccessStatusCode;
        }
        catch (HttpRequestException httpEx)
        {
            // Exception logs include both IDs so a failed template change can be traced to its
            // meeting.
            Log.Error(httpEx, "HTTP request exception occurred for meeting {MeetingId} with template {TemplateId}", meetingId, templateId);
            return false;
        }
        catch (TaskCanceledException tcEx)
        {
            Log.Error(tcEx, "Request timed out for meeting {MeetingId} with template {TemplateId}", meetingId, templateId);
            return false;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Unexpected error occurred for meeting {MeetingId} with template {TemplateId}", meetingId, templateId);
            return false;
        }
    }
    
    /// <summary>
    /// Reports this device's installed version; e.g. deviceId "abc" and appVersion "1.2.0" send
    /// {"platform":"Windows","device_id":"abc","app_version":"1.2.0"}.
    /// </summary>
    public async Task<bool> SendDeviceAppVersionAsync(string accessToken, string deviceId, string appVersion)
    {
        try
        {
            // Only Authorization and User-Agent are sent; this call carries no x-timezone header.
            using var request = new HttpRequestMessage(HttpMethod.Post,
                Constants.BackendBaseUrl + "/api/1.0/advisor/device-app-version");
            
            request.Headers.Add("Authorization", $"Bearer {accessToken}");
            request.Headers.Add("User-Agent", "Lorbetra-Desktop-App");
            
            var requestBody = new
            {
                platform = "Windows",
                device_id = deviceId,
                app_version = appVersion
            };
            
            var jsonBody = JsonSerializer.Serialize(requestBody);
            request.Content = new StringContent(jsonBody, Encoding.UTF8, "application/json");
            
            Log.Information("Sending device app version: device_id={DeviceId}, app_version={AppVersion}", 
                deviceId, appVersion);
            
            using var response = await _httpClient.SendAsync(request);
            
            if (response.IsSuccessStatusCode)
            {
                Log.Information("Device app version sent successfully");
                return true;
            }
            else
            {
                // The body is read only for the warning log; the caller receives false either way.
                var errorContent = await response.Content.ReadAsStringAsync();
                Log.Warning("Device app version API request failed with status: {StatusCode} - {ReasonPhrase}. Response: {ErrorContent}", 
                    response.StatusCode, response.ReasonPhrase, errorContent);
                return false;
            }
        }
        catch (HttpRequestException httpEx)
        {
            Log.Error(httpEx, "HTTP request exception occurred while sending device app version");
            return false;
        }
        catch (TaskCanceledException tcEx)
        {
            Log.Error(tcEx, "Request timed out while sending device app version");
            return false;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Unexpected error occurred while sending device app version");
            return false;
        }
    }

    /// <summary>
    /// Maps the Windows zone ID to IANA, e.g. "Pacific Standard Time" to "America/Los_Angeles", and
    /// falls back to "UTC" when no mapping exists.
    /// </summary>
    public static string GetIanaTimezone()
    {
        return !TimeZoneInfo.TryConvertWindowsIdToIanaId(TimeZoneInfo.Local.Id, out var ianaTimezone)
            ? "UTC"
            : ianaTimezone;
    }

    /// <summary>
    /// Calls GET /api/1.0/notifications/scheduled/ for the window from the current time to 5 minutes later
    /// and the given hide_personal_meetings / hide_single_participant_meetings values.
    /// </summary>
    public async Task<string?> GetScheduledNotificationsAsync(
        string accessToken,
        bool hidePersonalMeetings = false,
        bool hideSingleParticipantMeetings = false)
    {
        try
        {
            string timezone = GetIanaTimezone();

            // UTC ISO-8601 timestamps as required by the endpoint
            string timeStart = DateTime.UtcNow.ToString("o");
            // 300000 ms is 5 minutes, the same as the polling period in NotificationService, so
            // each poll asks for the span up to roughly the next poll.
            string timeEnd = DateTime.UtcNow.AddMilliseconds(300000).ToString("o");
            
            Log.Debug("GetScheduledNotifications - timeStart: {TimeStart}, timeEnd: {TimeEnd}", timeStart, timeEnd);
                
            // EscapeDataString percent-encodes the colons in the round-trip timestamps, and the
            // bools are lowercased to true or false.
            string url = $"{Constants.BackendBaseUrl}/api/1.0/notifications/scheduled/" +
                         $"?time_start={Uri.EscapeDataString(timeStart)}" +
                         $"&time_end={Uri.EscapeDataString(timeEnd)}" +
                         $"&hide_single_participant_meetings={hideSingleParticipantMeetings.ToString().ToLower()}" +
                         $"&hide_personal_meetings={hidePersonalMeetings.ToString().ToLower()}";

            using var request = new HttpRequestMessage(HttpMethod.Get, url);
            request.Headers.Add("Authorization", $"Bearer {accessToken}");
            request.Headers.Add("x-timezone", timezone);
            request.Headers.Add("User-Agent", "Lorbetra-Desktop-App");

            using var response = await _httpClient.SendAsync(request);

            // Success returns the raw JSON for NotificationService to deserialize; any other
            // status is logged with its body and yields null.
            if (response.IsSuccessStatusCode)
            {
                return await response.Content.ReadAsStringAsync();
            }

            var errorContent = await response.Content.ReadAsStringAsync();
            Log.Warning("GetScheduledNotifications failed with status: {StatusCode} - {ReasonPhrase}. Response: {ErrorContent}",
                response.StatusCode, response.ReasonPhrase, errorContent);
            return null;
        }
        catch (HttpRequestException httpEx)
        {
            Log.Error(httpEx, "HTTP request exception in GetScheduledNotifications");
            return null;
        }
        catch (TaskCanceledException tcEx)
        {
            Log.Error(tcEx, "Request timed out in GetScheduledNotifications");
            return null;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Unexpected error in GetScheduledNotifications");
            return null;
        }
    }
}
