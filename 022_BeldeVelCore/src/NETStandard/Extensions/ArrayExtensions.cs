namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// Helpers on plain arrays.
/// </summary>
public static class ArrayExtensions
{
    /// <summary>
    /// Sets every element of the array to the value (e.g. -1 for "no value recorded").
    /// </summary>
    public static void Populate<T>(this T[] anArray, T aValue)
    {
        for (var i = 0; i < anArray.Length; i++)
            anArray[i] = aValue;
    }
}
