using System.Text.Json;

namespace BrivoVik.WinFormsControls.Export.Helpers;

/// <summary>
/// Helper class for configuring JSON serialization options for session export.
/// </summary>
public static class ExportJsonSerializerConfig
{
    /// <summary>
    /// Built on first access and reused after that, so every export shares one options instance.
    /// </summary>
    private static JsonSerializerOptions _options;

    /// <summary>
    /// Gets the configured JSON serializer options for export operations.
    /// </summary>
    public static JsonSerializerOptions Options
    {
        get
        {
            if (_options == null)
            {
                // Named literals let NaN and Infinity values be written and read as the strings
                // "NaN" and "Infinity" instead of failing.
                _options = new JsonSerializerOptions
                {
                    WriteIndented = true,
                    NumberHandling = System.Text.Json.Serialization.JsonNumberHandling.AllowNamedFloatingPointLiterals,
                    Converters = { new InvalidNullableDoubleToNullConverter(), new InvalidDoubleToNullConverter() }
                };
            }
            return _options;
        }
    }
}
