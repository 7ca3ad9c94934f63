namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// One shared Random for the whole program, so timers and aliases created in quick succession
/// do not get the same seed.
/// </summary>
public static class RandomNumberGenerator
{
    public static readonly Random GLOBAL_RANDOM_OBJECT = new Random();

    /// <summary>
    /// A non-negative random integer.
    /// </summary>
    public static int GetRandomNumber()
    {
        lock (GLOBAL_RANDOM_OBJECT)
        {
            return GLOBAL_RANDOM_OBJECT.Next();
        }
    }

    /// <summary>
    /// A random integer from aMinValue (inclusive) to aMaxValue (exclusive).
    /// </summary>
    public static int GetRandomNumber(int aMinValue, int aMaxValue)
    {
        lock (GLOBAL_RANDOM_OBJECT)
        {
            return GLOBAL_RANDOM_OBJECT.Next(aMinValue, aMaxValue);
        }
    }
}
