using BeldeVel.Core.NETStandard.Helpers;

namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// Lists an enum type's members for a combo box: Key is the member, Value its EnumDescription text
/// (or its name where it has none), in declaration order.
/// </summary>
public static class TypeExtensions
{
    public static List<KeyValuePair<Enum, string>> ToList(this Type enumType)
    {
        var list = new List<KeyValuePair<Enum, string>>();
        foreach (Enum value in Enum.GetValues(enumType))
        {
            list.Add(new KeyValuePair<Enum, string>(value, value.GetAttribute<EnumDescriptionAttribute>()?.Description ?? value.ToString()));
        }
        return list;
    }
}
