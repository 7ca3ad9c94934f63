using System.IO;
using System.Net.Http;
using System.Xml.Linq;
using BeldeVel.Core.NETFramework.Helpers;

namespace BeldeVel.Core.NETStandard.FileSyncing;

/// <summary>
/// Mirrors the files under an S3-style HTTP folder into a local folder. The folder's URL answers
/// with a bucket listing (ListBucketResult: Contents with Key and ETag); keys ending in "/" are
/// folders. A file is downloaded when it is missing locally or its MD5 differs from the ETag.
/// </summary>
public class HttpFileSync
{
    private readonly string myUrl;
    private readonly string myTargetDir;

    public HttpFileSync(string aUrl, string aTargetDir)
    {
        myUrl = aUrl.TrimEnd('/');
        myTargetDir = aTargetDir;
    }

    public async Task<SyncAllFoldersResult> SyncAllFolders()
    {
        var result = new SyncAllFoldersResult { Success = true };
        try
        {
            using (var client = new HttpClient())
            {
                XDocument listing = XDocument.Parse(await client.GetStringAsync(myUrl + "/").ConfigureAwait(false));
                foreach (XElement contents in listing.Descendants().Where(e => e.Name.LocalName == "Contents"))
                {
                    string key = contents.Elements().FirstOrDefault(e => e.Name.LocalName == "Key")?.Value;
                    if (string.IsNullOrEmpty(key))
                    {
                        continue;
                    }

                    string localPath = Path.Combine(myTargetDir, key.Replace('/', Path.DirectorySeparatorChar));
                    if (key.EndsWith("/"))
                    {
                        Directory.CreateDirectory(localPath);
                        continue;
                    }

                    string eTag = (contents.Elements().FirstOrDefault(e => e.Name.LocalName == "ETag")?.Value ?? "").Trim('"').ToLowerInvariant();
                    if (File.Exists(localPath) && Md5FileSync.GetMd5HashOfFile(localPath) == eTag)
                    {
                        continue;
                    }

                    try
                    {
                        byte[] data = await client.GetByteArrayAsync(myUrl + "/" + key).ConfigureAwait(false);
                        Directory.CreateDirectory(Path.GetDirectoryName(localPath));
                        File.WriteAllBytes(localPath, data);
                        result.NumberOfFilesDownloaded++;
                    }
                    catch (Exception)
                    {
                        result.Success = false;
                    }
                }
            }
        }
        catch (Exception)
        {
            result.Success = false;
        }

        return result;
    }
}
