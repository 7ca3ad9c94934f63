using System.Text.Json;

namespace BrivoVik.Core.CS.Utilities;

/// <summary>
/// Reads JSON text into an object with System.Text.Json's default options, so the types' own
/// JsonPropertyName attributes name the fields.
/// </summary>
public static class JsonStringExtensions
{
    public static T Deserialize<T>(this string aJsonString)
    {
        return JsonSerializer.Deserialize<T>(aJsonString);
    }
}
