/*
 * Describes one saved agent as it is kept in the agent list. Only the six settable properties are
 * serialized; the JsonIgnore members are recomputed from them each time they are read.
 */
using System;
using System.Linq;
using System.Text.Json.Serialization;

namespace Lorbetra;

public sealed class SavedAgent
{
    public string Id { get; set; } = Guid.NewGuid().ToString("N");
    public string Name { get; set; } = "Lorbetra";
    public string NumericId { get; set; } = "";
    public string RendezvousUrl { get; set; } = "";
    public string DirectUrl { get; set; } = "";
    public DateTime? LastUsed { get; set; }

    /// <summary>
    /// Counts digits anywhere in the string, so for ids the store has reduced to digits it agrees
    /// with the nine-character test in PrettyId.
    /// </summary>
    [JsonIgnore] public bool HasConnectionId => NumericId.Count(char.IsDigit) == 9;
    /// <summary>The address to reach this agent at, or <c>null</c> if it is not one.</summary>
    [JsonIgnore] public Uri DirectUri => ParseDirect(DirectUrl) is { } s ? new Uri(s) : null;

    /// <summary>How the id is written.</summary>
    /// <returns>Nine digits grouped as in 384 794 512, otherwise what was typed.</returns>
    [JsonIgnore] public string PrettyId
    {
        get
        {
            if (NumericId.Length != 9)
            {
                return NumericId.Length > 0 ? NumericId : (DirectUrl.Length > 0 ? DirectUrl : "—");
            }
            return NumericId.Substring(0, 3) + " " + NumericId.Substring(3, 3) + " " + NumericId.Substring(6);
        }
    }

    /// <summary>Turns what somebody typed into an address.</summary>
    /// <param name="raw">An address, with or without the scheme, with or without a path.</param>
    /// <returns>Without trailing slashes, or <c>null</c> if it is not one.</returns>
    public static string ParseDirect(string raw)
    {
        string a = raw.Trim();
        if (a.Length == 0)
        {
            return null;
        }
        if (!a.Contains("://"))
        {
            a = "https://" + a;
        }
        if (!Uri.TryCreate(a, UriKind.Absolute, out var u))
        {
            return null;
        }
        string s = u.Scheme;
        bool webScheme = s == "https" || s == "http";
        if (!webScheme || u.Host.Length == 0)
        {
            return null;
        }
        // Returns the checked string with any added scheme, not the Uri's normalized form;
        // trailing slashes are cut so an address with or without them is stored the same.
        return a.TrimEnd('/');
    }
}
