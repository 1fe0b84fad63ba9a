/*
 * Copies whatever another app shares into its own folder under the inbox root, one folder per
 * share, and records it in a manifest that is written only after every file copy has finished.
 * SaveAsync streams each file in, stops at the file-count and size caps, and returns the share, or
 * null when nothing usable arrived. Pending reads the manifests back, deletes expired or
 * long-unfinished folders, and returns the remaining shares by age. PathOf finds a stored file,
 * and Discard removes a share once it is done. PageJs is page script that rebuilds files from
 * base64 chunks and puts them, with the text, into a new conversation.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading.Tasks;

namespace Lorbetra.Shell;

// Files Lorbetra's share target takes from another app. They are COPIES out
// of the share operation, which only stays open while they are streamed.
// One folder and one manifest per share.
public static class ShareInbox
{
    /// <summary>
    /// Only successful copies count toward this limit, so a failed copy does not use up one of the
    /// ten slots.
    /// </summary>
    public const int MaxFiles = 10;
    /// <summary>
    /// This is a per-file limit of 209,715,200 bytes. It is checked as bytes are read, not against
    /// a reported length, so each file is capped separately and a whole share may hold more than
    /// this.
    /// </summary>
    public const long MaxBytes = 200L * 1024 * 1024;
    /// <summary>
    /// Pending deletes any share whose manifest Created time is older than this, instead of
    /// returning it.
    /// </summary>
    static readonly TimeSpan MaxAge = TimeSpan.FromDays(1);

    /// <summary>
    /// Stored is the file name inside the share folder, and Name is the original name that is
    /// handed to the page.
    /// </summary>
    public sealed record SharedFile(string Name, string Mime, string Stored);
    public sealed record Share(string Id, string Text, List<SharedFile> Files, DateTime Created);

    /// <summary>
    /// Installs window.__lorbetraShare only once per page. The calls are meant to run in this
    /// order: begin, then chunk for each piece of each file index, then file to turn that index
    /// into a File, then finish with the text. finish polls every 250 ms for up to 80 tries (20 s),
    /// waiting for the input box, onFileSelect and the booted flag, which is treated as set after
    /// 12 tries (3 s).
    /// </summary>
    public const string PageJs =
        "(function () {\n" +
        "  if (window.__lorbetraShare) return;\n" +
        "  var parts = {}, files = [];\n" +
        "  window.__lorbetraShare = {\n" +
        "    begin: function () { parts = {}; files = []; },\n" +
        "    chunk: function (i, b64) {\n" +
        "      var s = atob(b64), u = new Uint8Array(s.length);\n" +
        "      for (var k = 0; k < s.length; k++) u[k] = s.charCodeAt(k);\n" +
        "      (parts[i] = parts[i] || []).push(u);\n" +
        "    },\n" +
        "    file: function (i, name, mime) {\n" +
        "      files.push(new File(parts[i] || [], name, { type: mime }));\n" +
        "      delete parts[i];\n" +
        "    },\n" +
        "    finish: function (text) {\n" +
        "      var picked = files; files = [];\n" +
        "      var tries = 0;\n" +
        "      (function go() {\n" +
        "        // After the page has picked its opening conversation (agent\n" +
        "        // sets __lorbetraBooted; older agents: give it 3 s).\n" +
        "        var inp = document.getElementById('msg-input');\n" +
        "        var booted = window.__lorbetraBooted || tries >= 12;\n" +
        "        if (typeof onFileSelect !== 'function' || !inp || !booted) {\n" +
        "          if (++tries < 80) setTimeout(go, 250);\n" +
        "          return;\n" +
        "        }\n" +
        "        // A new conversation, the shared text typed in, files attached.\n" +
        "        try { if (typeof newConversation === 'function') newConversation(); } catch (e) {}\n" +
        "        if (picked.length) onFileSelect({ target: { files: picked } });\n" +
        "        if (text) inp.value = text;\n" +
        "        try { if (typeof _autoResizeInput === 'function') _autoResizeInput(); } catch (e) {}\n" +
        "        try { inp.focus(); inp.setSelectionRange(inp.value.length, inp.value.length); } catch (e) {}\n" +
        "      })();\n" +
        "    }\n" +
        "  };\n" +
        "})();";

    static string Root => Path.Combine(AppPaths.Dir, "ShareInbox");

    /// <summary>
    /// Media is defined only as the opposite of ShareTarget.IsTextFile.
    /// </summary>
    public static bool IsMedia(string path) => !ShareTarget.IsTextFile(path);

    public static async Task<Share?> SaveAsync(
        string text, IEnumerable<(string Path, Func<Task<Stream>> Open)> files)
    {
        // The GUID without dashes names both the folder and the share Id, which PathOf and Discard
        // rely on.
        string id = Guid.NewGuid().ToString("N");
        string dir = Path.Combine(Root, id);
        Directory.CreateDirectory(dir);
        List<SharedFile> saved = new();
        foreach ((string source, Func<Task<Stream>> open) in files)
        {
            if (saved.Count >= MaxFiles) break;
            string name = Path.GetFileName(source);
            if (string.IsNullOrWhiteSpace(name)) name = "file";
            // The index prefix keeps names unique within the folder: two files called a.png become
            // 0-a.png and 1-a.png. A failed copy leaves its index free for the next file.
            string stored = $"{saved.Count}-{name}";
            string dest = Path.Combine(dir, stored);
            try
            {
                await using Stream input = await open();
                // The inner block closes the output before any exception reaches the catch, so the
                // partial file is no longer held open when it is deleted.
                await using (var output = File.Create(dest))
                {
                    var buf = new byte[81920];
                    long total = 0;
                    int n;
                    while ((n = await input.ReadAsync(buf)) > 0)
                    {
                        total += n;
                        // With the 80 KB buffer, the limit trips on the first read that passes 200
                        // MiB, and the catch then deletes the partial copy.
                        if (total > MaxBytes) throw new IOException("too large");
                        await output.WriteAsync(buf.AsMemory(0, n));
                    }
                }
                saved.Add(new SharedFile(name, MimeOf(name), stored));
            }
            catch (Exception ex)
            {
                // A bad file is logged and skipped, and the rest of the share still goes through.
                Log.Info("share inbox copy " + name + ": " + ex.Message);
                try { File.Delete(dest); } catch { }
            }
        }
        // If nothing was kept and there is no text, the empty folder is removed and no share is
        // reported.
        if (saved.Count == 0 && string.IsNullOrWhiteSpace(text)) { Discard(id); return null; }
        var share = new Share(id, text.Trim(), saved, DateTime.UtcNow);
        // The manifest is written last, so a folder without one means SaveAsync was interrupted or
        // has not finished yet, and Pending relies on this.
        await File.WriteAllTextAsync(
            Path.Combine(dir, "manifest.json"), JsonSerializer.Serialize(share));
        return share;
    }

    // The shares still on their way to the page, oldest first.
    public static List<Share> Pending()
    {
        var shares = new List<Share>();
        // If the inbox folder does not exist yet, nothing has been saved.
        if (!Directory.Exists(Root)) return shares;
        foreach (string dir in Directory.GetDirectories(Root))
        {
            string manifest = Path.Combine(dir, "manifest.json");
            Share? share = null;
            try
            {
                if (File.Exists(manifest))
                    share = JsonSerializer.Deserialize<Share>(File.ReadAllText(manifest));
            }
            catch (Exception ex) { Log.Info("share inbox manifest: " + ex.Message); }
            // This covers both a missing manifest and one that failed to parse.
            if (share == null)
            {
                // Half-written by a crash: give the writer a while.
                if (DateTime.UtcNow - Directory.GetCreationTimeUtc(dir) > TimeSpan.FromMinutes(10))
                    TryDelete(dir);
                continue;
            }
            // For example, a share created 25 hours ago exceeds the one-day MaxAge, so its folder
            // is removed.
            if (DateTime.UtcNow - share.Created > MaxAge) { TryDelete(dir); continue; }
            shares.Add(share);
        }
        // The list is sorted by Created because directory order follows the random GUID names.
        return shares.OrderBy(s => s.Created).ToList();
    }

    /// <summary>
    /// The path is rebuilt from Root, so it points at the stored copy only while the share folder
    /// still exists.
    /// </summary>
    public static string PathOf(Share share, SharedFile f) =>
        Path.Combine(Root, share.Id, f.Stored);

    public static void Discard(string id) => TryDelete(Path.Combine(Root, id));

    /// <summary>
    /// Failures are logged and never thrown, so cleanup cannot stop Pending, Discard or SaveAsync.
    /// </summary>
    static void TryDelete(string dir)
    {
        try { if (Directory.Exists(dir)) Directory.Delete(dir, true); }
        catch (Exception ex) { Log.Info("share inbox delete: " + ex.Message); }
    }

    /// <summary>
    /// Matching uses the lower-cased extension, so .JPG maps the same as .jpg. Any other extension,
    /// or none, falls back to application/octet-stream.
    /// </summary>
    static string MimeOf(string name) => Path.GetExtension(name).ToLowerInvariant() switch
    {
        ".jpg" or ".jpeg" => "image/jpeg",
        ".png" => "image/png",
        ".gif" => "image/gif",
        ".webp" => "image/webp",
        ".heic" => "image/heic",
        ".bmp" => "image/bmp",
        ".tif" or ".tiff" => "image/tiff",
        ".mp4" or ".m4v" => "video/mp4",
        ".mov" => "video/quicktime",
        ".webm" => "video/webm",
        ".avi" => "video/x-msvideo",
        ".mkv" => "video/x-matroska",
        ".mp3" => "audio/mpeg",
        ".m4a" => "audio/mp4",
        ".wav" => "audio/wav",
        ".ogg" => "audio/ogg",
        ".pdf" => "application/pdf",
        ".zip" => "application/zip",
        ".doc" => "application/msword",
        ".docx" => "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
        ".xls" => "application/vnd.ms-excel",
        ".xlsx" => "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
        ".ppt" => "application/vnd.ms-powerpoint",
        ".pptx" => "application/vnd.openxmlformats-officedocument.presentationml.presentation",
        ".txt" or ".log" or ".md" => "text/plain",
        ".csv" => "text/csv",
        ".json" => "application/json",
        _ => "application/octet-stream"
    };
}
