using System.Text;

namespace BrivoVik.Core.Definitions.Communication.rF2;

/// <summary>
/// Conversions of the game's shared-memory fields.
/// </summary>
public static class rF2Helpers
{
    /// <summary>
    /// The text of a fixed-size, zero-terminated byte field (one byte a character); null gives "".
    /// </summary>
    public static string GetStringFromBytes(byte[] aBytes)
    {
        if (aBytes == null)
            return "";
        var length = Array.IndexOf(aBytes, (byte)0);
        if (length < 0)
            length = aBytes.Length;
        return Encoding.GetEncoding("ISO-8859-1").GetString(aBytes, 0, length);
    }
}
