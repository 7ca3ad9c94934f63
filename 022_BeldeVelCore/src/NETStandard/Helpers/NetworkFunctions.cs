using System.ComponentModel;
using System.Net;

namespace BeldeVel.Core.NETStandard.Helpers;

/// <summary>
/// Network helpers.
/// </summary>
public static class NetworkFunctions
{
    /// <summary>
    /// Starts downloading aUrl to aFilePath in the background; progress and completion (with its
    /// error or cancellation) reach the handlers given, and aUserToken comes back in their
    /// arguments.
    /// </summary>
    public static void DownloadFileWithProgress(string aUrl, string aFilePath, DownloadProgressChangedEventHandler aProgressChanged, AsyncCompletedEventHandler aCompleted, object aUserToken)
    {
        var client = new WebClient();
        if (aProgressChanged != null)
        {
            client.DownloadProgressChanged += aProgressChanged;
        }

        client.DownloadFileCompleted += (sender, e) =>
        {
            client.Dispose();
            aCompleted?.Invoke(sender, e);
        };
        client.DownloadFileAsync(new Uri(aUrl), aFilePath, aUserToken);
    }
}
