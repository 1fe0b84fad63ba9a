/*
 * Asks Windows once, at type initialisation, whether the process has package identity, and caches
 * the answer in IsPackaged.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Lorbetra.Shell;

// Whether this process has package identity.
public static class Packaging
{
    [DllImport("kernel32.dll",
        CharSet = CharSet.Unicode)]
    static extern int GetCurrentPackageFullName(
        ref int length, StringBuilder fullName);

    const int AppModelErrorNoPackage = 15700;

    static bool Detect()
    {
        try
        {
            int length = 0;
            // A zero length with a null buffer is only a probe: any result except the no-package
            // error counts as packaged.
            return GetCurrentPackageFullName(ref length, null)
                != AppModelErrorNoPackage;
        }
        catch
        {
            // If the call itself throws, the process is treated as unpackaged.
            return false;
        }
    }

    public static bool IsPackaged { get; } = Detect();
}
