/*
 * Returns the French text when the current UI culture's two-letter language code is fr, and the
 * English text in every other case.
 */
using System.Globalization;

namespace Lorbetra;

/// <summary>English or French, following the user interface language.</summary>
public static class Strings
{
    public static bool French => CultureInfo.CurrentUICulture.TwoLetterISOLanguageName == "fr";

    public static string T(string en, string fr) => French ? fr : en;
}
