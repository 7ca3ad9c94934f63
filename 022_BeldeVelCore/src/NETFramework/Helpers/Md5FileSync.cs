using System.IO;
using System.Security.Cryptography;

namespace BeldeVel.Core.NETFramework.Helpers;

public static class Md5FileSync
{
    /// <summary>
    /// MD5 of the file's bytes as lower-case hex, read with shared read access.
    /// </summary>
    public static string GetMd5HashOfFile(string aFilePath)
    {
        using (MD5 md5 = MD5.Create())
        using (FileStream stream = new FileStream(aFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {
            return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
        }
    }
}
