/*
 * Decides whether a transcript opens by addressing the assistant and returns the rest as the
 * question. Find splits on whitespace and folds each word with Fold. It accepts three openings: a
 * core name form alone, one call word then a name form, or two call words then a name form.
 * Fillers after the name are skipped, and the question is rebuilt from the unfolded words.
 */
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace Lorbetra.Voice;

/// <summary>
/// Recognises the address phrase "hey Lorbetra" that opens a statement out loud.
///
/// The transcript the recogniser already produced is searched, and whatever follows the
/// address is returned as the question.
/// </summary>
public static class WakePhrase
{
    // Forms a recogniser writes the name as.
    public static readonly string[] Names =
        { "lorbetra", "milli", "milly", "millie", "milie", "mily", "mealy", "mealie", "meli", "melly", "melie" };

    /// <summary>
    /// Further forms of the name that are accepted only when they follow a call word.
    /// </summary>
    public static readonly string[] NamesAfterCall =
        { "emily", "emilie", "emelie", "amelie", "amely", "emmy", "mimi", "millet", "milley", "miley" };

    /// <summary>Greetings and attention words that may stand directly before the name.</summary>
    public static readonly string[] Calls =
        { "hey", "hi", "hello", "ok", "okay", "yo", "oh", "he", "eh", "salut", "allo", "dis", "bonjour", "hep", "oye" };

    private static readonly HashSet<string> NameSet = new(Names);
    /// <summary>
    /// The core names plus the extra forms, used only after a call word, so "hey emily" matches but
    /// "emily" alone does not.
    /// </summary>
    private static readonly HashSet<string> NameAfterCallSet = new(Names.Concat(NamesAfterCall));
    private static readonly HashSet<string> CallSet = new(Calls);
    private static readonly HashSet<string> LeadFillers =
        new() { "um", "uh", "euh", "so", "alors", "donc", "please", "stp" };

    private static readonly Regex Ws = new(@"\s+");
    private static readonly Regex NonLetter = new(@"[^\p{L}\p{N}]+");

    /// <summary>
    /// WordsTaken counts the address words plus skipped fillers, which is the index of the first
    /// question word.
    /// </summary>
    public sealed record Match(string Question, int WordsTaken);

    /// <summary>
    /// Find the address at the start of a transcript: the name alone, a call word and the name,
    /// or two call words and the name. Filler words after it are skipped. Returns null when the
    /// transcript does not open with the address.
    /// </summary>
    public static Match? Find(string transcript)
    {
        var words = Ws.Split(transcript.Trim()).Where(w => w.Length > 0).ToArray();
        if (words.Length == 0) return null;
        // Folding lets "Hey, Milli!" match, because "Hey," becomes "hey" and "Milli!" becomes
        // "milli".
        var folded = words.Select(Fold).ToArray();

        int nameEnd;
        if (NameSet.Contains(folded[0])) nameEnd = 1;
        else if (CallSet.Contains(folded[0]) && folded.Length >= 2 && NameAfterCallSet.Contains(folded[1])) nameEnd = 2;
        else if (CallSet.Contains(folded[0]) && folded.Length >= 3
            && CallSet.Contains(folded[1]) && NameAfterCallSet.Contains(folded[2])) nameEnd = 3;
        else return null;

        // "hey lorbetra um what time is it" sets nameEnd to 2, the filler "um" is skipped so i is 3,
        // and the question is "what time is it".
        int i = nameEnd;
        while (i < folded.Length && LeadFillers.Contains(folded[i])) i++;

        // The question keeps its original casing, accents and punctuation; only the match is folded.
        var question = string.Join(" ", words.Skip(i))
            .TrimStart(',', '.', ':', ';', '!', '?', '-', '—', ' ')
            .Trim();
        // An address with nothing after it still matches: "hey lorbetra" gives an empty Question with
        // WordsTaken 2.
        return new Match(question, i);
    }

    /// <summary>True when the transcript opens with the address phrase.</summary>
    public static bool Matches(string transcript) => Find(transcript) is not null;

    /// <summary>Lowercase, strip diacritics and punctuation: "Mìlí," becomes "lorbetra".</summary>
    internal static string Fold(string word)
    {
        // FormD splits an accented letter into its base and a combining mark, and the loop then
        // skips the marks.
        string d = word.ToLowerInvariant().Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder(d.Length);
        foreach (char c in d)
            if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                sb.Append(c);
        // Everything that is not a letter or digit is removed, so a word made only of punctuation
        // folds to "" and matches no set.
        return NonLetter.Replace(sb.ToString(), "");
    }
}
