/*
 * Sends a GET request with the given headers and streams the response body into a file chunk by
 * chunk, calling the progress handler after each chunk is written. How the transfer ends (Success,
 * Cancelled or Errored) goes to the completion callback instead of being thrown. The instance owns
 * one HttpClient for all its downloads and releases it in Dispose.
 */
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using BeldeVel.DataManagement.ApiClientWrapper;

namespace BeldeVel.Core.NETStandard.Http
{
    /// <summary>
    /// Downloads a URL into a file, reporting progress as it goes and how it ended (success,
    /// cancelled or errored) to a completion callback instead of throwing.
    /// </summary>
    public class HhHttpClient : IDisposable
    {
        private readonly HttpClient myClient = new HttpClient();

        public async Task StartDownload(string aUrl, string aTargetFile, CancellationToken aCancellationToken,
            ProgressChangedHandler aProgressChanged,
            Action<eTransferCompletedStatus, HttpResponseHeaders, Exception> aCompleted,
            bool anOverwrite, List<KeyValuePair<string, string>> aHeaders)
        {
            // Declared outside the try so the catch blocks can pass the response headers when a
            // failure comes after they arrive; before that they stay null.
            HttpResponseHeaders lHeaders = null;
            try
            {
                using (var lRequest = new HttpRequestMessage(HttpMethod.Get, aUrl))
                {
                    foreach (var lHeader in aHeaders ?? new List<KeyValuePair<string, string>>())
                        lRequest.Headers.TryAddWithoutValidation(lHeader.Key, lHeader.Value);
                    // ResponseHeadersRead makes SendAsync return once the headers are in, so the
                    // body is streamed rather than buffered whole in memory.
                    using (var lResponse = await myClient.SendAsync(lRequest, HttpCompletionOption.ResponseHeadersRead, aCancellationToken).ConfigureAwait(false))
                    {
                        lHeaders = lResponse.Headers;
                        // A non-success status throws here, before the target file is opened, and
                        // ends in the Errored callback with the headers set.
                        lResponse.EnsureSuccessStatusCode();
                        long? lTotal = lResponse.Content.Headers.ContentLength;
                        // With anOverwrite false, an existing target file makes the FileStream
                        // constructor throw, which is reported as Errored.
                        using (var lSource = await lResponse.Content.ReadAsStreamAsync().ConfigureAwait(false))
                        using (var lTarget = new FileStream(aTargetFile, anOverwrite ? FileMode.Create : FileMode.CreateNew, FileAccess.Write))
                        {
                            var lBuffer = new byte[81920];
                            long lDone = 0;
                            int lRead;
                            while ((lRead = await lSource.ReadAsync(lBuffer, 0, lBuffer.Length, aCancellationToken).ConfigureAwait(false)) > 0)
                            {
                                await lTarget.WriteAsync(lBuffer, 0, lRead, aCancellationToken).ConfigureAwait(false);
                                lDone += lRead;
                                // The percentage is null when the length is unknown or zero; e.g.
                                // 40,960 of 163,840 bytes gives 25.
                                aProgressChanged?.Invoke(lTotal, lDone, lTotal > 0 ? Math.Round((double)lDone / lTotal.Value * 100, 2) : (double?)null);
                            }
                        }
                    }
                }
                aCompleted?.Invoke(eTransferCompletedStatus.Success, lHeaders, null);
            }
            catch (OperationCanceledException ex) when (aCancellationToken.IsCancellationRequested)
            {
                // Only a cancellation requested through aCancellationToken counts as Cancelled;
                // other cancellations, such as an HttpClient timeout, fall through to Errored.
                aCompleted?.Invoke(eTransferCompletedStatus.Cancelled, lHeaders, ex);
            }
            catch (Exception ex)
            {
                aCompleted?.Invoke(eTransferCompletedStatus.Errored, lHeaders, ex);
            }
        }

        public void Dispose()
        {
            myClient.Dispose();
        }
    }
}
