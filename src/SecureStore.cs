/*
 * Keeps named secrets as one JSON dictionary in one file, encrypted with Windows data protection
 * for the current user plus a fixed entropy. Get and Set each load the whole file inside
 * Exclusive. Exclusive holds an in-process lock and, when it can get it within three seconds, a
 * named system mutex shared by the app's processes. Set writes the whole dictionary back through
 * AtomicFile, and a null value deletes the key.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Threading;

namespace Lorbetra;

/// <summary>Secrets kept in one file, sealed to the current Windows account. Every process
/// of the app goes through one named lock before reading or writing it.</summary>
public static class SecureStore
{
    private const string MutexName = "net.fenvebex.lorbetra.windows.securestore";

    private static readonly string FilePath = System.IO.Path.Combine(AppPaths.Dir, "secure.json");
    private static readonly object Lock = new();
    private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("net.fenvebex.lorbetra.windows.v1");

    /// <summary>
    /// Internal and writable, so code in the same assembly can replace sealing and opening. Both
    /// defaults use CurrentUser scope with the same entropy, so a file sealed under another account
    /// fails to open.
    /// </summary>
    internal static Func<byte[], byte[]> Seal = b => ProtectedData.Protect(b, Entropy, DataProtectionScope.CurrentUser);
    internal static Func<byte[], byte[]> Open = b => ProtectedData.Unprotect(b, Entropy, DataProtectionScope.CurrentUser);

    /// <summary>
    /// Marks a file that exists but could not be read in five tries, keeping it apart from a
    /// damaged one, which is discarded.
    /// </summary>
    private sealed class Unreadable : Exception
    {
        public Unreadable(Exception inner) : base(inner.Message, inner)
        {
        }
    }

    private static Dictionary<string, string> Load()
    {
        if (!File.Exists(FilePath))
        {
            return new Dictionary<string, string>();
        }
        Exception last = null;
        for (int i = 0; i < 5; i++)
        {
            byte[] sealedBytes;
            try
            {
                sealedBytes = File.ReadAllBytes(FilePath);
            }
            catch (FileNotFoundException)
            {
                return new Dictionary<string, string>();
            }
            catch (Exception e)
            {
                // Another process may be moving its new copy into place.
                last = e;
                Thread.Sleep(40);
                continue;
            }
            try
            {
                return JsonSerializer.Deserialize<Dictionary<string, string>>(Encoding.UTF8.GetString(Open(sealedBytes)))
                    ?? new Dictionary<string, string>();
            }
            catch (Exception e) when (e is CryptographicException || e is JsonException || e is DecoderFallbackException)
            {
                Log.Info("secure store unusable, set aside: " + e.GetType().Name);
                try { File.Move(FilePath, FilePath + ".bad", true); } catch { }
                return new Dictionary<string, string>();
            }
        }
        // Only reached after five read errors. Get and Set catch it, so on this path an unreadable
        // file is never overwritten with a near-empty dictionary.
        throw new Unreadable(last ?? new IOException("unreadable"));
    }

    private static void Save(Dictionary<string, string> d)
    {
        AtomicFile.WriteAllBytes(FilePath, Seal(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(d))));
    }

    private static T Exclusive<T>(Func<T> work)
    {
        lock (Lock)
        {
            Mutex m = null;
            bool held = false;
            try
            {
                try
                {
                    m = new Mutex(false, MutexName);
                    try
                    {
                        // Waits at most three seconds. On timeout held stays false, the mutex is
                        // not released, and the work still runs under the in-process lock only.
                        held = m.WaitOne(3000);
                    }
                    catch (AbandonedMutexException)
                    {
                        // The thread owns an abandoned mutex once this exception is thrown, so it
                        // must still be released.
                        held = true;
                    }
                }
                catch (Exception e)
                {
                    Log.Info("secure store lock: " + e.Message);
                }
                return work();
            }
            finally
            {
                if (held)
                {
                    try { m.ReleaseMutex(); } catch { }
                }
                m?.Dispose();
            }
        }
    }

    public static string Get(string account) => Exclusive(() =>
    {
        try
        {
            return Load().TryGetValue(account, out var v) ? v : null;
        }
        catch (Unreadable e)
        {
            Log.Info("secure store not readable: " + e.Message);
            return null;
        }
    });

    public static void Set(string account, string value) => Exclusive(() =>
    {
        try
        {
            var d = Load();
            if (value == null)
            {
                d.Remove(account);
            }
            else
            {
                d[account] = value;
            }
            Save(d);
        }
        catch (Unreadable e)
        {
            Log.Info("secure store not readable, change not saved: " + e.Message);
        }
        catch (Exception e)
        {
            Log.Info("secure store: " + e.Message);
        }
        // Exclusive needs a result type; the zero is discarded.
        return 0;
    });
}
