using System.Reflection;

namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// Reads the attributes put on enum members, e.g. [Display(Name = "...")] for the text a list shows.
/// </summary>
public static class EnumExtensions
{
    /// <summary>
    /// The member's attribute of type T, or null where it has none.
    /// </summary>
    public static T GetAttribute<T>(this Enum value) where T : Attribute
    {
        return value.GetType().GetField(value.ToString())?.GetCustomAttribute<T>();
    }

    /// <summary>
    /// The member's first declared name, or null for a number with no member. A value under
    /// several names (the joins at an enum's end) gives its first, where ToString may give any.
    /// </summary>
    public static string GetFirstName(this Enum value)
    {
        return value.GetType().GetFields(BindingFlags.Public | BindingFlags.Static).FirstOrDefault(f => f.GetValue(null).Equals(value))?.Name;
    }
}
