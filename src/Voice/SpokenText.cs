/*
 * Turns a model reply into plain text through one ordered pipeline in Clean. Line endings are
 * normalised first. Whole regions — plugin cards, thinking blocks and a trailing sources list —
 * are removed before any markdown handling, so their contents are never reformatted. Markdown is
 * then reduced to its visible text, citations and superscripts go, and star ratings and arrows are
 * put into words. Every text element then passes through Replacement, which turns enclosed digits
 * into numbers and marks pictographs for removal. A final collapse closes the gaps left by
 * removals and normalises spaces and blank lines.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace Lorbetra.Voice;

/// <summary>
/// Turns a reply into plain text: drops thinking blocks, plugin cards, a trailing sources list,
/// markdown, citation markers and pictographs, and says star ratings and arrows in words.
/// </summary>
public static class SpokenText
{
    private const RegexOptions O = RegexOptions.CultureInvariant;
    /// <summary>
    /// One arrow code point, optionally followed by a text or emoji variation selector. It is
    /// shared by the edge and middle arrow passes.
    /// </summary>
    private const string Arrow = "[\\u2190-\\u21FF\\u27F0-\\u27FF\\u2900-\\u297F\\u2B05-\\u2B07\\u2B60-\\u2BFF][\\uFE0E\\uFE0F]?";

    /// <summary>Clean a reply into plain text. Safe on empty input.</summary>
    public static string Clean(string text)
    {
        if (string.IsNullOrEmpty(text)) return "";
        // Every line ending becomes "\n", so the multiline patterns, the sources match and the
        // final split all see a single kind of break.
        string s = text.Replace("\r\n", "\n").Replace("\r", "\n");

        s = PluginCard.Replace(s, "");
        s = Think.Replace(s, " ");
        // The match begins at the newline before the heading, so a newline is put back to keep the
        // preceding line ending intact.
        s = Sources.Replace(s, "\n");

        // A fenced block keeps its body and loses both fences along with the language line after
        // the opening one.
        s = Fence.Replace(s, "$1");
        s = Code.Replace(s, "$1");
        s = Image.Replace(s, "");
        // Only http, https and mailto links keep their text. Images were removed one step earlier,
        // so no "!" is left behind.
        s = Link.Replace(s, "$1");
        // A bare address is removed unless it directly follows a word character or "(".
        s = Url.Replace(s, "");
        s = TableSep.Replace(s, "");
        s = Hr.Replace(s, "");
        s = Header.Replace(s, "");
        s = Quote.Replace(s, "");
        // The captured indent is kept, so nested items keep their leading spaces until the
        // per-line trim at the end.
        s = Bullet.Replace(s, "$1");

        // Nested emphasis needs more than one pass.
        for (int pass = 0; pass < 3; pass++)
        {
            // Each pass strips one level: "**a _b_**" becomes "a _b_" on the first pass and "a b"
            // on the second, and the third pass finds no change and stops. The loop bound caps the
            // work at three levels.
            string next = Emph.Replace(s, "$2");
            if (next == s) break;
            s = next;
        }

        s = Cite.Replace(s, "");
        s = Super.Replace(s, "");
        // One word is chosen for the whole reply. Each French word or accented letter counts as
        // one match, and three or more select "étoiles". "la note est 4★" has two matches, so it
        // becomes "la note est 4 stars".
        string starWord = French.Matches(s).Count >= 3 ? "étoiles" : "stars";
        // An optional "/5" and any run of further filled or empty stars are swallowed, so "4.5/5
        // ★☆" becomes "4.5 stars". The first star must be a filled one.
        s = Stars.Replace(s, "$1 " + starWord);
        // Edge arrows go first, so ArrowMid only meets arrows between text: "A → B" becomes "A —
        // B".
        s = ArrowEdge.Replace(s, "");
        s = ArrowMid.Replace(s, " — ");

        // Each dropped glyph leaves a marker, so words it stood between stay apart.
        var sb = new StringBuilder(s.Length);
        // Text elements keep surrogate pairs and combining sequences such as keycaps and joiner
        // sequences together, so Replacement judges each whole grapheme at once.
        var elements = StringInfo.GetTextElementEnumerator(s);
        while (elements.MoveNext())
            sb.Append(Replacement(elements.GetTextElement()) ?? "\u0001");
        s = sb.ToString();
        // "go🚀now" becomes "go now", while in "done 🎉" the placeholder follows a space rather than
        // a letter, so the next pass removes it together with that space, leaving "done".
        s = Glued.Replace(s, " ");
        s = Removed.Replace(s, "");

        // An emoticon is removed only when it stands at a line start or after spaces and is
        // followed by the end, whitespace or punctuation. ":)" at a line start goes, but "a:)"
        // stays.
        s = Emoticon.Replace(s, "");
        s = Shortcode.Replace(s, "");
        // A line left holding only a dash or dot marker, for example after its emoji content was
        // removed, is emptied.
        s = EmptyBullet.Replace(s, "");
        // Spaces are collapsed and trimmed per line, so removals never leave indents or trailing
        // spaces.
        s = string.Join("\n", s.Split('\n').Select(l => Ws.Replace(l, " ").Trim()));
        s = Blanks.Replace(s, "\n\n");
        return s.Trim();
    }

    /// <summary>
    /// What a text element becomes: keycap and enclosed digits turn into their digits, plain
    /// characters stay, and pictographs, emoji presentation and bare joiners are dropped (null).
    /// </summary>
    private static string? Replacement(string g)
    {
        // Works on code points rather than UTF-16 units, so a pictograph outside the basic plane
        // is a single value.
        int[] c = g.EnumerateRunes().Select(r => r.Value).ToArray();
        if (c.Length == 0) return g;
        int first = c[0];
        // A keycap sequence keeps only a leading ASCII digit, so "3" plus the keycap mark becomes
        // "3". Any other keycap base, such as "#", is dropped.
        if (c.Contains(0x20E3))
        {
            if (first is < 0x30 or > 0x39) return null;
            return ((char)first).ToString();
        }
        // Each run of circled numbers maps by offset from its first code point: 0x2462 gives
        // 0x2462 − 0x2460 + 1 = 3.
        if (first is >= 0x2460 and <= 0x2473)
            return (first - 0x2460 + 1).ToString(CultureInfo.InvariantCulture);
        if (first is >= 0x2776 and <= 0x277F)
            return (first - 0x2776 + 1).ToString(CultureInfo.InvariantCulture);
        if (first is >= 0x2780 and <= 0x2789)
            return (first - 0x2780 + 1).ToString(CultureInfo.InvariantCulture);
        if (first is >= 0x278A and <= 0x2793)
            return (first - 0x278A + 1).ToString(CultureInfo.InvariantCulture);
        // A lone ASCII character returns before the symbol test, so ordinary text is never
        // dropped.
        if (first < 0x80 && c.Length == 1) return g;
        if (c.Any(IsSymbolToDrop)) return null;
        // A non-ASCII element carrying U+FE0F requests emoji presentation and is dropped even when
        // its base lies outside the symbol ranges.
        if (first >= 0x80 && c.Contains(0xFE0F)) return null;
        // Nothing but joiners, variation selectors and tag characters.
        if (c.All(u => u is 0x200D or 0xFE0E or 0xFE0F or (>= 0xE0020 and <= 0xE007F))) return null;
        return g;
    }

    /// <summary>
    /// Several of these ranges overlap the circled and dingbat numbers converted above. Those
    /// return earlier, so only the remaining members of the ranges are dropped.
    /// </summary>
    private static bool IsSymbolToDrop(int u) =>
        u >= 0x1F000 && u <= 0x1FAFF || u >= 0xE0020 && u <= 0xE007F ||
        u >= 0x2300 && u <= 0x23FF || u >= 0x2460 && u <= 0x24FF ||
        u >= 0x2500 && u <= 0x25FF || u >= 0x2600 && u <= 0x27BF ||
        u >= 0x2B00 && u <= 0x2BFF || u is 0x2139 or 0x3030 or 0x303D or 0x3297 or 0x3299 ||
        u >= 0x20DD && u <= 0x20E0;

    // Thinking block, closed or running to the end.
    private static readonly Regex Think = new(
        @"<think(?:ing)?\b[^>]*>[\s\S]*?(?:</think(?:ing)?>|$)",
        RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

    // A "Sources" or "References" heading followed only by list or link rows at the end of a reply.
    private static readonly Regex Sources = new(
        @"(?i)(?:^|\n)[ \t]*(?:\*\*|__|#+[ \t]*)?[ \t]*" +
        @"(?:Sources?|R[ée]f[ée]rences?)[ \t]*:?[ \t]*(?:\*\*|__)?[ \t]*\n" +
        @"(?:[ \t]*(?:[-*•]|\d+[.)]|\[?\d+\]?[.):]|https?://)[^\n]*(?:\n|$))+[ \t\n]*$",
        O);

    private static readonly Regex Fence  = new("```[^\\n]*\\n([\\s\\S]*?)```", O);
    private static readonly Regex Code   = new("`([^`\\n]*)`", O);
    private static readonly Regex Image  = new("!\\[[^\\]]*\\]\\([^)]*\\)", O);
    private static readonly Regex Link   = new("\\[([^\\]\\n]*)\\]\\((?:https?://|mailto:)[^)\\s]*\\)", O);
    private static readonly Regex Url    = new("(?<![\\w(])https?://[^\\s<>\"')\\]]+", O);
    /// <summary>
    /// Removes table separator rows such as "|---|:--:|". Pipes in ordinary rows are left in place.
    /// </summary>
    private static readonly Regex TableSep = new("(?m)^[ \\t]*\\|?[ \\t]*:?-{2,}:?[ \\t]*(?:\\|[ \\t]*:?-{2,}:?[ \\t]*)*\\|?[ \\t]*$", O);
    private static readonly Regex Hr     = new("(?m)^[ \\t]*(?:-{3,}|\\*{3,}|_{3,})[ \\t]*$", O);
    private static readonly Regex Header = new("(?m)^[ \\t]{0,3}#{1,6}[ \\t]+", O);
    private static readonly Regex Quote  = new("(?m)^[ \\t]{0,3}>[ \\t]?", O);
    private static readonly Regex Bullet = new("(?m)^([ \\t]*)[-*+•][ \\t]+", O);
    /// <summary>
    /// The backreference makes the closing marker equal the opening one, and non-space is required
    /// inside each marker, so "2 * 3 * 4" is left alone. A marker with a letter or digit on its
    /// outer side is inside a word, so "snake_case_name" and "2*3*4" are left alone too.
    /// </summary>
    private static readonly Regex Emph   = new("(?<![\\p{L}\\p{N}])(\\*{1,3}|_{1,3}|~~)(?=\\S)(.+?)(?<=\\S)\\1(?![\\p{L}\\p{N}])", O);
    // Footnote markers only.
    private static readonly Regex Cite = new(
        @"[ \t]*(?:\[\^?\d{1,3}(?:[,\s]+\d{1,3})*\]|【[^】]{0,12}】)", O);
    private static readonly Regex Super = new("[\u00B9\u00B2\u00B3\u2070-\u2079]+", O);
    private static readonly Regex Stars = new(
        @"(\d(?:[.,]\d+)?)\s*(?:/\s*5\s*)?[\u2605\u2B50]\uFE0F?(?:[ \t]*[\u2605\u2606\u2B50]\uFE0F?)*",
        O);

    // ── arrows ───────────────────────────────────────────────────
    // An arrow at the start or end of a line is dropped; one between words becomes a dash.
    private static readonly Regex ArrowEdge = new(
        "(?m)^[ \\t]*" + Arrow + "[ \\t]*|[ \\t]*" + Arrow + "[ \\t]*$",
        O);
    private static readonly Regex ArrowMid = new(
        "[ \\t]*" + Arrow + "[ \\t]*", O);

    // ── collapse ─────────────────────────────────────────────────
    // A dropped glyph between two words becomes a space; anywhere else it goes with the
    // spaces before it.
    private static readonly Regex Glued = new(@"(?<=[\p{L}\p{N}])\u0001+(?=[\p{L}\p{N}])", O);
    private static readonly Regex Removed = new(@"[ \t]*\u0001+", O);

    // ── emoticons and leftovers ──────────────────────────────────
    private static readonly Regex Emoticon = new(
        @"(?m)(?:^|[ \t]+)(?:[:;=][\-o*']?[)\](\[dDpPoO/\\|3]|<3+|</3|\^_*\^|[xX]D|o_O|O_o|-_-)(?=$|[\s.,!?;])", O);
    private static readonly Regex Shortcode = new(@"(?m)(?:^|[ \t]+):[a-z0-9_+\-]{2,32}:(?![\w:])", O);
    private static readonly Regex EmptyBullet = new(@"(?m)^[ \t]*[-–—•·][ \t]*$", O);
    private static readonly Regex Ws = new(@"[ \t]+", O);
    private static readonly Regex Blanks = new(@"\n{3,}", O);
    private static readonly Regex French = new(@"(?i)\b(?:le|la|les|des|est|une|pour|avec|vous|sur|dans|qui|pas)\b|[éèàçùêâô]", O);

    // A plugin card line.
    private static readonly Regex PluginCard = new(
        @"(?m)^[ \t]*\[plugin_card\][^\n]*$", O);
}
