using System.Configuration;

namespace BeldeVel.DataManagement.ApiClientWrapper
{
    /// <summary>
    /// Where the data management API is. The application setting "DataManagementApiEndpoint"
    /// (app.config appSettings) points the client at another server than the one the program names.
    /// </summary>
    public class ApiClientConfig
    {
        public const string EndpointSetting = "DataManagementApiEndpoint";

        public ApiClientConfig(string anEndpoint)
        {
            string lSetting = ConfigurationManager.AppSettings[EndpointSetting];
            Endpoint = string.IsNullOrEmpty(lSetting) ? anEndpoint : lSetting;
            if (!Endpoint.EndsWith("/")) Endpoint += "/";
        }

        public string Endpoint { get; }
    }
}
