/*
 * Runs HttpFileSync against a small HttpListener that imitates an S3 bucket listing and file
 * downloads, and checks which files land in the target folder. The sync reads the listing at the
 * base URL, fetches keys from the same base URL, and reports success and a download count. Files
 * already equal locally stay untouched, and a listing that cannot be read leaves the folder empty.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using BeldeVel.Core.NETStandard.FileSyncing;
using Xunit;

namespace BeldeVel.Core.NETStandard.FileSyncing.Tests;

public class HttpFileSyncTests
{
    private static int FreePort()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        // The listener is stopped and its port handed out, either for the HTTP server or, in the
        // failure test, for a URL with nothing behind it.
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    /// <summary>
    /// Lowercase hex MD5 of the content, the form the served listing puts in each ETag.
    /// </summary>
    private static string Md5(byte[] aData) =>
        BitConverter.ToString(MD5.Create().ComputeHash(aData)).Replace("-", "").ToLowerInvariant();

    /// <summary>
    /// Serves a bucket listing at /Maps/ and the files under /Maps/ on 127.0.0.1 until disposed.
    /// </summary>
    private static HttpListener Serve(int aPort, Dictionary<string, byte[]> aFiles)
    {
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{aPort}/");
        listener.Start();
        Task.Run(() =>
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                // GetContext throws once the listener is stopped or disposed, and that ends the
                // serving task.
                try { context = listener.GetContext(); } catch { return; }
                string path = context.Request.Url.AbsolutePath;
                byte[] body;
                if (path == "/Maps/")
                {
                    var xml = new StringBuilder("<ListBucketResult xmlns=\"http://s3.amazonaws.com/doc/2006-03-01/\">");
                    // A key ending in "/" stands for a folder, not a file; the expected count of
                    // two downloads shows it is not fetched as one.
                    xml.Append("<Contents><Key>Circuits/</Key><ETag>\"d41d8cd98f00b204e9800998ecf8427e\"</ETag></Contents>");
                    foreach (var file in aFiles)
                        xml.Append($"<Contents><Key>{file.Key}</Key><ETag>\"{Md5(file.Value)}\"</ETag></Contents>");
                    body = Encoding.UTF8.GetBytes(xml.Append("</ListBucketResult>").ToString());
                }
                else if (!aFiles.TryGetValue(path.Substring("/Maps/".Length), out body))
                {
                    context.Response.StatusCode = 404;
                    body = new byte[0];
                }
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        });
        return listener;
    }

    private static string NewFolder()
    {
        string folder = Path.Combine(Path.GetTempPath(), "HttpFileSyncTests_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        return folder;
    }

    [Fact]
    public void SyncAllFolders_DownloadsMissingAndChangedFilesAndKeepsEqualOnes()
    {
        var files = new Dictionary<string, byte[]>
        {
            ["Circuits/Spa.xml"] = Encoding.UTF8.GetBytes("<track>Spa</track>"),
            ["Monza.xml"] = Encoding.UTF8.GetBytes("<track>Monza</track>"),
            ["Imola.xml"] = Encoding.UTF8.GetBytes("<track>Imola new</track>"),
        };
        string target = NewFolder();
        // Monza matches the served bytes, while Imola differs but has the same length, so only the
        // content can tell them apart.
        File.WriteAllBytes(Path.Combine(target, "Monza.xml"), files["Monza.xml"]);
        File.WriteAllText(Path.Combine(target, "Imola.xml"), "<track>Imola old</track>");
        int port = FreePort();

        using (HttpListener server = Serve(port, files))
        {
            SyncAllFoldersResult result = new HttpFileSync($"http://127.0.0.1:{port}/Maps", target).SyncAllFolders().Result;

            Assert.True(result.Success);
            // Two downloads: Spa, which is missing, and Imola, which changed; Monza is kept.
            Assert.Equal(2, result.NumberOfFilesDownloaded);
            // The key's folder part becomes a subfolder under the target.
            Assert.Equal("<track>Spa</track>", File.ReadAllText(Path.Combine(target, "Circuits", "Spa.xml")));
            Assert.Equal("<track>Imola new</track>", File.ReadAllText(Path.Combine(target, "Imola.xml")));
        }
    }

    [Fact]
    public void SyncAllFolders_FailsWithoutDownloadsWhenTheListingCannotBeRead()
    {
        string target = NewFolder();

        // Nothing listens on the fresh port, so the listing request fails.
        SyncAllFoldersResult result = new HttpFileSync($"http://127.0.0.1:{FreePort()}/Maps", target).SyncAllFolders().Result;

        Assert.False(result.Success);
        Assert.Equal(0, result.NumberOfFilesDownloaded);
        // The target must remain empty, not even gaining the Circuits folder.
        Assert.Empty(Directory.GetFileSystemEntries(target));
    }
}
