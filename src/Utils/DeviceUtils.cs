/*
 * Returns the machine's MachineGuid from the local-machine Cryptography registry key as a device
 * identifier, and falls back to "unknown" when the key or value is absent or the read throws.
 */
using System;
using Microsoft.Win32;
using Serilog;

namespace Lorbetra.Utils;

public class DeviceUtils
{
    public DeviceUtils()
    {
    }

    public static string GetDeviceId()
    {
        try
        {
            using var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Cryptography");
            return key?.GetValue("MachineGuid")?.ToString() ?? "unknown"; // Retrieves unique machine GUID
        }
        catch (Exception ex)
        {
            Log.Warning(ex, "Error getting device ID from registry");
            return "unknown";
        }
    }
}
