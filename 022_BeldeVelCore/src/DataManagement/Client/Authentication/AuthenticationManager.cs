/*
 * Attaches the account's key to an outgoing HTTP request as a header, depending on the
 * authentication mode fixed at construction.
 */
using System.Net.Http;

namespace BeldeVel.DataManagement.Client.Authentication
{
    /// <summary>Adds the account's credentials to each request of the data management API.</summary>
    public class AuthenticationManager
    {
        public const string ApiKeyHeader = "X-Api-Key";

        public AuthenticationManager(eAuthenticationMode aMode, string aKey)
        {
            Mode = aMode;
            Key = aKey;
        }

        public eAuthenticationMode Mode { get; }
        public string Key { get; }

        public void Authenticate(HttpRequestMessage aRequest)
        {
            // A mode other than ApiKey leaves the request without any added header.
            if (Mode == eAuthenticationMode.ApiKey)
                aRequest.Headers.Add(ApiKeyHeader, Key);
        }
    }
}
