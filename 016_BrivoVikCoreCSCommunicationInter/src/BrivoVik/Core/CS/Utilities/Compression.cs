/*
 * Converts text to and from gzip-compressed UTF-8 bytes carried as Base64. On decode, input that
 * is not valid Base64 or not valid gzip comes back unchanged, and empty input gives an empty
 * string.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace BrivoVik.Core.CS.Utilities;

public static class Compression
{
    public static string GetGzippedString(string anInputString)
    {
        if (string.IsNullOrEmpty(anInputString))
        {
            return "";
        }
        using (var result = new MemoryStream())
        {
            // leaveOpen is true so the memory stream can still be read after the gzip stream is
            // disposed. Disposing it first writes the gzip trailer, so ToArray must come after
            // this block.
            using (var compressionStream = new GZipStream(result, CompressionMode.Compress, true))
            {
                var bytes = System.Text.Encoding.UTF8.GetBytes(anInputString);
                compressionStream.Write(bytes, 0, bytes.Length);
            }
            return System.Convert.ToBase64String(result.ToArray());
        }
    }

    public static string GetUnGzippedString(string aGzipString)
    {
        if (string.IsNullOrEmpty(aGzipString))
        {
            return "";
        }
        byte[] gzipArray;
        try
        {
            gzipArray = System.Convert.FromBase64String(aGzipString);
        }
        catch (Exception)
        {
            // Text that is not Base64 is treated as never compressed and passed through as is.
            return aGzipString;
        }
        using (var inputStream = new MemoryStream(gzipArray))
        {
            using (var outstream = new MemoryStream())
            {

                try
                {
                    using (var zip = new GZipStream(inputStream, CompressionMode.Decompress))
                    {
                        zip.CopyTo(outstream);
                        // If decompression yields zero bytes, control falls through to the final
                        // return of an empty string.
                        if (outstream.Length > 0)
                        {
                            return System.Text.Encoding.UTF8.GetString(outstream.ToArray());
                        }
                    }
                }
                catch (Exception)
                {
                    // Valid Base64 that is not valid gzip data is also returned unchanged.
                    return aGzipString;
                }
            }
        }
        return "";
    }
}
