namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Questions about value types that the report evaluators ask.
/// </summary>
public static class TypeHelpers
{
    /// <summary>
    /// True for the built-in integer and floating point types (and their nullable forms).
    /// </summary>
    public static bool IsNumericType(Type aType)
    {
        if (aType == null)
            return false;
        aType = Nullable.GetUnderlyingType(aType) ?? aType;
        if (aType.IsEnum)
            return false;
        switch (Type.GetTypeCode(aType))
        {
            case TypeCode.Byte:
            case TypeCode.SByte:
            case TypeCode.Int16:
            case TypeCode.UInt16:
            case TypeCode.Int32:
            case TypeCode.UInt32:
            case TypeCode.Int64:
            case TypeCode.UInt64:
            case TypeCode.Single:
            case TypeCode.Double:
            case TypeCode.Decimal:
                return true;
            default:
                return false;
        }
    }
}
