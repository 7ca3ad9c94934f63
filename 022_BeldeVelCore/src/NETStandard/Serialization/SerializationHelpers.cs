using System.IO;
using System.IO.Compression;
using System.Text;
using Newtonsoft.Json;

namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// Newtonsoft JSON packed as gzip in Base64, for one-line headers in exported message files.
/// </summary>
public static class SerializationHelpers
{
    public static string SerializeToJsonGzipBase64(object anObject, JsonSerializerSettings settings)
    {
        return GzipToBase64(JsonConvert.SerializeObject(anObject, settings));
    }

    /// <summary>
    /// Without a target type Newtonsoft gives back its own JSON objects (JObject, JArray, ...).
    /// </summary>
    public static object DeSerializeFromBase64GzipJson(string aBase64String, JsonSerializerSettings settings)
    {
        return JsonConvert.DeserializeObject(GunzipFromBase64(aBase64String), settings);
    }

    internal static string GzipToBase64(string text)
    {
        byte[] raw = Encoding.UTF8.GetBytes(text);
        using (var output = new MemoryStream())
        {
            using (var gzip = new GZipStream(output, CompressionMode.Compress))
            {
                gzip.Write(raw, 0, raw.Length);
            }
            return Convert.ToBase64String(output.ToArray());
        }
    }

    internal static string GunzipFromBase64(string base64)
    {
        using (var input = new MemoryStream(Convert.FromBase64String(base64)))
        using (var gzip = new GZipStream(input, CompressionMode.Decompress))
        using (var reader = new StreamReader(gzip, Encoding.UTF8))
        {
            return reader.ReadToEnd();
        }
    }
}
