namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Reads members by name at run time.
/// </summary>
public static class ReflectionHelpers
{
    /// <summary>
    /// The value of the public property aPropName of aSource, or null where it has none.
    /// </summary>
    public static object GetPropValue(object aSource, string aPropName)
    {
        return aSource.GetType().GetProperty(aPropName)?.GetValue(aSource, null);
    }
}
