/*
 * Reports whether the current user's Windows microphone consent allows access by reading the
 * "Value" entry in two per-user registry keys: the general microphone consent key and its
 * NonPackaged subkey. A lazily created single instance offers two checks. The combined check is
 * true only when both keys read "Allow" in any letter case. The detailed check returns each result
 * separately. Every call reads the registry again, so no result is cached between calls.
 */
using System;
using Microsoft.Win32;

namespace Lorbetra.UserPreferenceMonitor
{
    public class MicrophoneSettingsMonitor
    {
        private readonly string micRegPath = @"Software\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone";
        /// <summary>
        /// Subkey of the path above; its own Value entry is checked separately from the parent's.
        /// </summary>
        private readonly string desktopAppMicRegPath = @"Software\Microsoft\Windows\CurrentVersion\CapabilityAccessManager\ConsentStore\microphone\NonPackaged";
        
        private MicrophoneSettingsMonitor() { }
        
        /// <summary>
        /// Lazy defers construction until Instance is first read, and its default mode makes that
        /// creation thread-safe.
        /// </summary>
        private static readonly Lazy<MicrophoneSettingsMonitor> _instance = 
            new Lazy<MicrophoneSettingsMonitor>(() => new MicrophoneSettingsMonitor());
        
        public static MicrophoneSettingsMonitor Instance => _instance.Value;
        
        public bool IsMicrophoneEnabledInSettings()
        {
            bool generalAccess = IsGeneralMicrophoneAccessEnabled();
            // Both reads always run, because the && below only combines results that are already
            // computed.
            bool desktopAppAccess = IsDesktopAppMicrophoneAccessEnabled();

            return generalAccess && desktopAppAccess;
        }

        private bool IsGeneralMicrophoneAccessEnabled()
        {
            using (var key = Registry.CurrentUser.OpenSubKey(micRegPath))
            {
                if (key != null)
                {
                    var value = key.GetValue("Value");
                    if (value != null)
                    {
                        return value.ToString().Equals("Allow", StringComparison.OrdinalIgnoreCase);
                    }
                }
            }
            // A missing key, a missing Value entry, or any other text such as "Deny" all end here
            // as false.
            return false;
        }

        private bool IsDesktopAppMicrophoneAccessEnabled()
        {
            using (var key = Registry.CurrentUser.OpenSubKey(desktopAppMicRegPath))
            {
                if (key != null)
                {
                    var value = key.GetValue("Value");
                    if (value != null)
                    {
                        return value.ToString().Equals("Allow", StringComparison.OrdinalIgnoreCase);
                    }
                }
            }
            return false;
        }
        
        public (bool generalAccess, bool desktopAppAccess) GetDetailedMicrophoneStatus()
        {
            return (IsGeneralMicrophoneAccessEnabled(), IsDesktopAppMicrophoneAccessEnabled());
        }
    }
}
