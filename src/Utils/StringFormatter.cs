/*
 * Shortens text for display through a lazily created single instance that holds no state.
 */
using System;

namespace Lorbetra.Utils;

public sealed class StringFormatter
{
    private static readonly Lazy<StringFormatter> _instance = 
        new Lazy<StringFormatter>(() => new StringFormatter());
    
    public static StringFormatter Instance => _instance.Value;
    
    private StringFormatter()
    {
    }
    
    /// <summary>
    /// Null or empty input returns "None"; longer text keeps maxLength - 3 characters plus "...",
    /// so "abcdefgh" with maxLength 6 gives "abc...".
    /// </summary>
    public string EllipsizeString(string str, int maxLength)
    {
        if (string.IsNullOrEmpty(str))
            return "None";
            
        if (str.Length <= maxLength)
            return str;
            
        return str.Substring(0, maxLength - 3) + "...";
    }
}
