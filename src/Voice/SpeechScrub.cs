/*
 * Prepares reply text for the synthesizer and, separately, cuts text into short speakable pieces.
 * SanitizeForSpeech runs a fixed sequence of precompiled regex passes. It handles thinking and
 * tool blocks, then plugin and compression markers, code ticks, links and addresses, line markup,
 * number-bound glyphs, emphasis and pictographs, and finishes with a whitespace collapse. The
 * order matters, because later patterns assume the earlier markup is already gone. Clauses does
 * not depend on it: it accumulates characters and emits a piece at a terminator once a minimum
 * length is reached.
 */
using System.Text;
using System.Text.RegularExpressions;

namespace Lorbetra.Voice;

/// <summary>
/// Two jobs, kept as thin seams so they are testable without a UI.
///
/// • Scrub: strip markdown, code, tags, and symbol characters that Windows SAPI otherwise reads
///   out loud.
/// • Clauses: cut a buffer into speakable pieces.
/// </summary>
public static class SpeechScrub
{
    private const RegexOptions I = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;

    /// <summary>Clean markup out of text bound for the voice. Safe on empty input.</summary>
    public static string SanitizeForSpeech(string text)
    {
        if (string.IsNullOrEmpty(text)) return "";
        string s = text;

        // Thinking blocks are dropped so a reasoning model does not read its chain of thought out loud.
        s = RxThinkPair.Replace(s, " ");
        // This runs after the paired pass, so only an opening tag with no closing tag is still
        // there to match. A lone tag that neither pass consumed is removed by the stray pattern.
        s = RxThinkOpen.Replace(s, " ");
        s = RxThinkStray.Replace(s, " ");
        // Tool traffic.
        s = RxToolCall.Replace(s, " ");
        // Each tool block runs lazily up to the next tool marker of either kind or the end of the
        // text. A call followed by its result is therefore removed as two separate matches. Both
        // patterns are case-sensitive.
        s = RxToolResult.Replace(s, " ");

        // Compression and plugin-card markers.
        s = RxCompressed.Replace(s, " ");
        s = RxPluginCard.Replace(s, " ");

        // Code, links and addresses.
        s = s.Replace("```", " ").Replace("`", "");
        // A markdown link or image keeps only its bracket text, so "[docs](x)" becomes "docs".
        // This runs before the address pass, so the target goes with the link syntax instead of
        // leaving a stray "(" and ")".
        s = RxMdLink.Replace(s, m => m.Groups[1].Value);
        s = RxUrl.Replace(s, " ");

        // Line markup before emphasis, because "* item" and "**bold**" share the asterisk.
        s = RxHeader.Replace(s, "");
        s = RxQuote.Replace(s, "");
        s = RxBullet.Replace(s, "");

        // Glyphs that only have a meaning around a number.
        s = RxStars.Replace(s, m => m.Groups[1].Value + " stars");
        // Both currency orders end up as number then word: "$ 12.50" becomes "12.50 dollars" and
        // "5 €" becomes "5 euros". The number group must start and end with a digit, so a
        // sentence's trailing dot or comma is not pulled in.
        s = RxCurLead.Replace(s, m => m.Groups[2].Value.Trim() + " " + Word(m.Groups[1].Value));
        s = RxCurTrail.Replace(s, m => m.Groups[1].Value.Trim() + " " + Word(m.Groups[2].Value));
        s = s.Replace("|", " ");

        // Emphasis markers.
        s = RxBold.Replace(s, "");
        s = RxUnderscore.Replace(s, "");
        s = RxStrike.Replace(s, "");

        // Pictographs and the emoji variation selector.
        s = RxEmoji.Replace(s, "");

        // Only spaces and tabs collapse, and newlines are kept, so paragraph breaks survive. Runs
        // of three or more newlines then shrink to one blank line.
        s = RxSpaces.Replace(s, " ");
        s = RxNewlines.Replace(s, "\n\n");
        return s.Trim();
    }

    /// <summary>Spoken form of a currency glyph; an unknown glyph is returned as it is.</summary>
    private static string Word(string symbol) =>
        CurrencyWords.TryGetValue(symbol, out var w) ? w : symbol;

    /// <summary>
    /// Cut a string into speakable pieces: cut after a sentence terminator, comma or line end
    /// only once at least <paramref name="minChars"/> have accumulated.
    /// </summary>
    public static List<string> Clauses(string text, int minChars = 24)
    {
        // A comma and a line end count as terminators too, so a long sentence is split at its
        // commas once the minimum is met.
        var terms = new HashSet<char> { '.', '!', '?', ';', ',', '\n' };
        var outList = new List<string>();
        var sb = new StringBuilder();
        foreach (char c in text)
        {
            sb.Append(c);
            if (terms.Contains(c) && sb.Length >= minChars)
            {
                string clause = sb.ToString().Trim();
                // A long enough piece can still trim to nothing when it held only whitespace and a
                // terminator. Such pieces are dropped.
                if (clause.Length > 0) outList.Add(clause);
                sb.Clear();
            }
        }
        // Whatever follows the last cut becomes the final piece, however short. An empty input
        // yields an empty list.
        string tail = sb.ToString().Trim();
        if (tail.Length > 0) outList.Add(tail);
        return outList;
    }

    // ── spoken forms of currency glyphs ─────────────────────────
    private static readonly Dictionary<string, string> CurrencyWords = new()
    {
        ["$"] = "dollars", ["€"] = "euros", ["£"] = "pounds",
    };

    // ── compiled once ───────────────────────────────────────────
    // Closed thinking block, dropped whole.
    private static readonly Regex RxThinkPair =
        new("<think(?:ing)?\\b[^>]*>[\\s\\S]*?</think(?:ing)?>", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
    // Unterminated block: dropped to the end so a cut-off reply cannot leak the rest of the reasoning.
    private static readonly Regex RxThinkOpen =
        new("<think(?:ing)?\\b[^>]*>[\\s\\S]*$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
    private static readonly Regex RxThinkStray = new("</?think(?:ing)?\\b[^>]*>", I);
    private static readonly Regex RxToolCall =
        new(@"\[tool_call\][\s\S]*?(?=\[tool_call\]|\[tool_result\]|$)", RegexOptions.None);
    private static readonly Regex RxToolResult =
        new(@"\[tool_result\][\s\S]*?(?=\[tool_result\]|\[tool_call\]|$)", RegexOptions.None);
    /// <summary>
    /// Removes the marker and the rest of its line but not the newline, so the following line stays
    /// separate.
    /// </summary>
    private static readonly Regex RxCompressed = new(@"\[compressed\][^\n]*", RegexOptions.None);
    private static readonly Regex RxPluginCard = new(@"\[plugin_card\][^\n]*", RegexOptions.None);
    private static readonly Regex RxMdLink    = new(@"!?\[([^\]]*)\]\([^)]*\)");
    private static readonly Regex RxUrl       = new(@"https?://\S+|www\.\S+", I);
    /// <summary>
    /// Multiline makes ^ match at every line start. Up to three leading spaces are allowed before
    /// the hashes.
    /// </summary>
    private static readonly Regex RxHeader    = new(@"^\s{0,3}#{1,6}\s+", RegexOptions.Multiline);
    private static readonly Regex RxQuote     = new(@"^\s{0,3}>\s?", RegexOptions.Multiline);
    /// <summary>
    /// Strips bullet glyphs and numbered items of up to three digits, so "12) step" becomes "step".
    /// Whitespace must follow the marker, so "**bold**" at a line start is not taken for a bullet.
    /// </summary>
    private static readonly Regex RxBullet    = new(@"^\s{0,6}(?:[-*+•▪◦]|\d{1,3}[.)])\s+", RegexOptions.Multiline);
    private static readonly Regex RxStars     = new(@"(\d(?:[.,]\d)?)\s*[★☆]");
    private static readonly Regex RxCurLead   = new(@"([$€£])\s*(\d[\d\s,.]*\d|\d)");
    private static readonly Regex RxCurTrail  = new(@"(\d[\d\s,.]*\d|\d)\s*([$€£])");
    /// <summary>
    /// Removes every run of one to three asterisks, paired or not, after the bullet and star-rating
    /// passes have used theirs.
    /// </summary>
    private static readonly Regex RxBold      = new(@"\*{1,3}");
    // A single underscore inside a word or URL is left; only runs at word edges are stripped.
    private static readonly Regex RxUnderscore = new(@"(?:^|(?<=\s))_{1,3}|_{1,3}(?=\s|$)");
    private static readonly Regex RxStrike     = new(@"~~");
    private static readonly Regex RxEmoji     = new(
        @"(?:\uD83C[\uDC00-\uDFFF]|\uD83D[\uDC00-\uDFFF]|\uD83E[\uDC00-\uDEFF]|[\u2700-\u27BF\u2B00-\u2BFF\u2600-\u26FF\uFE0F])");
    private static readonly Regex RxSpaces   = new(@"[ \t]+");
    private static readonly Regex RxNewlines = new(@"\n{3,}");
}
