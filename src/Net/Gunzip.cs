/*
 * Inflates a gzip byte array into memory, reading 16 KiB at a time, and throws
 * InvalidDataException once the output grows past max (4 MiB by default). An empty input returns
 * an empty array without being parsed.
 */
using System.IO.Compression;

namespace Lorbetra.Net;

/// <summary>
/// Gzip inflate with a cap on the inflated size, so one crafted pack can't exhaust
/// the heap.
/// </summary>
public static class Gunzip
{
    /// <param name="packed">The gzip container.</param>
    /// <param name="max">A ceiling on the inflated size — not the expected size.</param>
    public static byte[] Inflate(byte[] packed, int max = 4 * 1024 * 1024)
    {
        if (packed.Length == 0)
            return [];
        using var src = new MemoryStream(packed, writable: false);
        using var gz = new GZipStream(src, CompressionMode.Decompress);
        // The starting capacity is only a hint: four times the packed size, capped at max. For
        // example, 100 KB packed starts at 400 KB, and the stream grows as needed.
        using var dst = new MemoryStream(Math.Min(max, packed.Length * 4));
        var buf = new byte[16 * 1024];
        int n;
        while ((n = gz.Read(buf, 0, buf.Length)) > 0)
        {
            dst.Write(buf, 0, n);
            // The check runs after each write. Exactly max bytes is allowed, and the buffer may
            // briefly hold up to max plus one read before the throw.
            if (dst.Length > max)
                throw new InvalidDataException("gzip frame too large");
        }
        return dst.ToArray();
    }
}
