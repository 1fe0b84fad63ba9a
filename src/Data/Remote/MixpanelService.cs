/*
 * Sends analytics events to Mixpanel through one lazily created instance. Device, screen, OS,
 * version and BIOS hardware properties are gathered once when that instance is built and kept as
 * defaults. Each TrackEventAsync call copies the defaults, overlays the signed-in user read from
 * saved settings, refreshes the timestamp and adds the caller's own properties before sending.
 * Failures are written to the console instead of being thrown to the caller.
 */
using System.Reflection;
using Microsoft.Win32;
using Lorbetra.Data.Models;
using Lorbetra.Utils;
using Mixpanel;
using Newtonsoft.Json;

namespace Lorbetra.Data.Remote;

public sealed class MixpanelService
{
    private readonly MixpanelClient _client;

    /// <summary>
    /// Built once in the constructor and never changed afterwards; every per-event dictionary
    /// starts as a copy of it.
    /// </summary>
    private readonly Dictionary<string, object> _defaultProperties;
    private static readonly Lazy<MixpanelService> _instance = new(() => new MixpanelService());

    public static MixpanelService Instance => _instance.Value;

    private MixpanelService()
    {
        _client = new MixpanelClient("YOUR_MIXPANEL_TOKEN");
        _defaultProperties = BuildDefaultProperties();
    }

    public async Task TrackEventAsync(string eventName, object? customProperties = null)
    {
        try
        {
            var properties = BuildEventProperties(customProperties);
            await _client.TrackAsync(eventName, properties);
        }
        catch (Exception ex)
        {
            Console.WriteLine("Failed to track event '" + eventName + "': " + ex.Message);
        }
    }

    private Dictionary<string, object> BuildDefaultProperties()
    {
        var properties = new Dictionary<string, object>();

        try
        {
            // The device ID is only the fallback identity; BuildEventProperties replaces it with
            // the user ID whenever saved user data deserializes.
            properties["distinct_id"] = DeviceUtils.GetDeviceId();
            properties["$os"] = "Windows";
            properties["$os_version"] = Environment.OSVersion.VersionString;
            
            var primaryScreen = System.Windows.Forms.Screen.PrimaryScreen;
            properties["$screen_width"] = primaryScreen?.Bounds.Width ?? 1920;
            properties["$screen_height"] = primaryScreen?.Bounds.Height ?? 1080;
            
            properties["mp_lib"] = "mixpanel-csharp";
            properties["Application Version"] = Constants.AppVersion;
            properties["Device Type"] = "Windows";
            properties["$timezone"] = TimeZoneInfo.Local.Id;
            
            CollectHardwareInfo(properties);
            
            properties["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            properties["$user_agent"] = $"Windows/{Environment.OSVersion.Version} ({System.Windows.Forms.Application.ProductName ?? "App"}/{Constants.AppVersion})";
        }
        catch (Exception ex)
        {
            // If a step throws, keys added before it are kept and the remaining ones are absent
            // from every event.
            Console.WriteLine($"Error building default properties: {ex.Message}");
        }

        return properties;
    }

    private object BuildEventProperties(object? customProperties = null)
    {
        // Copying keeps per-event user and custom values out of the shared defaults.
        var properties = new Dictionary<string, object>(_defaultProperties);

        // User data is re-read from settings on each event, so a sign-in or sign-out applies
        // without rebuilding the defaults.
        var userData = GetUserData();
        if (userData != null)
        {
            properties["Email"] = userData.UserEmail;
            properties["Organization ID"] = userData.OrganizationId;
            properties["Organization Name"] = userData.OrganizationName;
            properties["User ID"] = userData.UserId;
            properties["distinct_id"] = userData.UserId;
        }

        properties["time"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds();

        if (customProperties != null)
        {
            // Each public property becomes a key by name and overrides any default of that name;
            // e.g. new { Source = "tray" } adds Source = "tray".
            var props = customProperties.GetType().GetProperties();
            foreach (var prop in props)
            {
                properties[prop.Name] = prop.GetValue(customProperties)!;
            }
        }

        return properties;
    }

    private static void CollectHardwareInfo(Dictionary<string, object> properties)
    {
        try
        {
            // Missing BIOS values fall back to "PC" and the machine name, the same fallbacks used
            // when the registry read throws.
            using var key = Registry.LocalMachine.OpenSubKey(@"HARDWARE\DESCRIPTION\System\BIOS");
            properties["$manufacturer"] = key?.GetValue("SystemManufacturer")?.ToString() ?? "PC";
            properties["$model"] = key?.GetValue("SystemProductName")?.ToString() ?? Environment.MachineName;
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Error getting hardware info: {ex.Message}");
            properties["$manufacturer"] = "PC";
            properties["$model"] = Environment.MachineName;
        }
    }

    private UserData? GetUserData()
    {
        try
        {
            var userDataJson = global::Lorbetra.Properties.Settings.Default.UserData;
            // An empty setting means no signed-in user, and malformed JSON is also treated as no
            // user.
            if (string.IsNullOrEmpty(userDataJson)) return null;
            
            return JsonConvert.DeserializeObject<UserData>(userDataJson);
        }
        catch (Exception ex)
        {
            Console.WriteLine($"Error parsing user data: {ex.Message}");
            return null;
        }
    }
}
