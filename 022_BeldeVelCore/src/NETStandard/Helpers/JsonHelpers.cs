using Newtonsoft.Json.Linq;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Checks on JSON objects read from timing feeds.
/// </summary>
public static class JsonHelpers
{
    /// <summary>
    /// True when the object holds every named field with a value that is not JSON null; a parser
    /// skips a message that lacks one.
    /// </summary>
    public static bool MessageHasRequiredFields(JObject anObject, params string[] aFields)
    {
        if (anObject == null)
            return false;
        foreach (var field in aFields)
        {
            var token = anObject[field];
            if (token == null || token.Type == JTokenType.Null)
                return false;
        }
        return true;
    }
}
