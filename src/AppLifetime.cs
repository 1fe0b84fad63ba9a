/*
 * Provides the app's data folder under local application data, created on first use. It also holds
 * two helpers the stores use: whole-file writes that go to a uniquely named temp file beside the
 * target and are renamed over it, and a size-capped text log. On a failed write the temp file is
 * deleted and the error rethrown.
 */
using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;

namespace Lorbetra;

public static class AppPaths
{
    public static readonly string Dir = Init();

    private static string Init()
    {
        var d = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Lorbetra");
        Directory.CreateDirectory(d);
        return d;
    }
}

/// <summary>Writes to a temporary file inside the target folder and moves it into place.
/// One process going from running to gone must never leave a half-written file: the next
/// one reads these, and a truncated file looks exactly like a first run.</summary>
public static class AtomicFile
{
    public static void WriteAllBytes(string path, byte[] data)
    {
        // Eight hex digits of a new GUID keep concurrent writers from sharing a temp file.
        string tmp = path + "." + Guid.NewGuid().ToString("N")[..8] + ".tmp";
        try
        {
            File.WriteAllBytes(tmp, data);
            File.Move(tmp, path, true);
        }
        catch
        {
            try { File.Delete(tmp); } catch { }
            throw;
        }
    }

    public static void WriteAllText(string path, string text) =>
        WriteAllBytes(path, System.Text.Encoding.UTF8.GetBytes(text));
}

public static class Log
{
    private static readonly string Path = System.IO.Path.Combine(AppPaths.Dir, "lorbetra.log");
    private static readonly object Lock = new();

    public static void Info(string line)
    {
        try
        {
            lock (Lock)
            {
                File.AppendAllText(Path, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {line}\n");
                // Checked after each append. Once the log passes 2,000,000 bytes it is emptied,
                // and any logging error is swallowed.
                if (new FileInfo(Path).Length > 2000000L) File.WriteAllText(Path, "");
            }
        }
        catch { }
    }
}
