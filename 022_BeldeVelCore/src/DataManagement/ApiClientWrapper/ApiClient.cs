/*
 * Both public reads build a relative URL with every caller-supplied segment escaped and hand it to
 * the private Get. Get sends an authenticated GET to the configured endpoint through one
 * HttpClient and wraps the status and the JSON body in an ApiResult.
 */
using System.Net.Http;
using System.Threading.Tasks;
using BeldeVel.DataManagement.Api.Models;
using BeldeVel.DataManagement.Client.Authentication;
using Newtonsoft.Json;

namespace BeldeVel.DataManagement.ApiClientWrapper
{
    /// <summary>
    /// Reads an account's championships and the attachments of session collection items from the
    /// data management API over HTTP (JSON). A failed call gives an unsuccessful result with the
    /// reason, never an exception.
    /// </summary>
    public class ApiClient
    {
        private readonly AuthenticationManager myAuthentication;
        private readonly ApiClientConfig myConfig;
        /// <summary>
        /// One HttpClient per ApiClient, used by every call it makes.
        /// </summary>
        private readonly HttpClient myClient = new HttpClient();

        public ApiClient(AuthenticationManager anAuthentication, ApiClientConfig aConfig)
        {
            myAuthentication = anAuthentication;
            myConfig = aConfig;
        }

        public Task<ApiResult<List<ApiChampionshipModel>>> GetAllChampionships(string anAccountId, ApiGetOptions anOptions)
        {
            // Null options or an empty list add no query; otherwise the names are joined with
            // commas and escaped as one value, so ["A","B.C"] gives ?include=A%2CB.C.
            string lQuery = anOptions == null || anOptions.ParametersToInclude.Count == 0 ? ""
                : "?include=" + Uri.EscapeDataString(string.Join(",", anOptions.ParametersToInclude));
            return Get<List<ApiChampionshipModel>>($"accounts/{Uri.EscapeDataString(anAccountId)}/championships{lQuery}");
        }

        public Task<ApiResult<List<ApiAttachmentInfoModel>>> GetSessionCollectionItemAttachmentsById(string anAccountId, string aSessionId, string aCollectionName, string anItemId, string[] anAttachmentIds)
        {
            // Each ID is escaped on its own and then joined, so the commas stay plain separators;
            // a null array gives an empty ids= value.
            string lIds = string.Join(",", (anAttachmentIds ?? new string[0]).Select(Uri.EscapeDataString));
            return Get<List<ApiAttachmentInfoModel>>($"accounts/{Uri.EscapeDataString(anAccountId)}/sessions/{Uri.EscapeDataString(aSessionId)}/collections/{Uri.EscapeDataString(aCollectionName)}/items/{Uri.EscapeDataString(anItemId)}/attachments?ids={lIds}");
        }

        private async Task<ApiResult<T>> Get<T>(string aRelativeUrl)
        {
            try
            {
                // Endpoint always ends with a slash, because ApiClientConfig adds one, so the
                // relative URL is appended directly.
                using (var lRequest = new HttpRequestMessage(HttpMethod.Get, myConfig.Endpoint + aRelativeUrl))
                {
                    // Without an authentication manager the request goes out unauthenticated.
                    myAuthentication?.Authenticate(lRequest);
                    using (var lResponse = await myClient.SendAsync(lRequest).ConfigureAwait(false))
                    {
                        string lBody = await lResponse.Content.ReadAsStringAsync().ConfigureAwait(false);
                        // A non-success status gives its code and reason, for example "404 Not
                        // Found", and the body is not parsed.
                        if (!lResponse.IsSuccessStatusCode)
                            return new ApiResult<T> { Success = false, Message = $"{(int)lResponse.StatusCode} {lResponse.ReasonPhrase}" };
                        return new ApiResult<T> { Success = true, ReturnValue = JsonConvert.DeserializeObject<T>(lBody) };
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as a transport failure, a timeout or malformed JSON, becomes
                // an unsuccessful result carrying its message.
                return new ApiResult<T> { Success = false, Message = ex.Message };
            }
        }
    }
}
