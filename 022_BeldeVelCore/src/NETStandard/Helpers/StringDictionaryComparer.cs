namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Compares string maps (e.g. the tyre specification colours of a display with those of the
/// user options) key by key.
/// </summary>
public static class StringDictionaryComparer
{
    /// <summary>
    /// True when both maps hold the same keys with the same strings (two missing maps count as
    /// equal).
    /// </summary>
    public static bool Compare(IDictionary<string, string> a, IDictionary<string, string> b)
    {
        if (a == null || b == null)
            return a == b;
        if (a.Count != b.Count)
            return false;
        foreach (var pair in a)
        {
            if (!b.TryGetValue(pair.Key, out var other) || !string.Equals(pair.Value, other, StringComparison.Ordinal))
                return false;
        }
        return true;
    }
}
