namespace BeldeVel.DataManagement.Client.Authentication
{
    /// <summary>How the data management API client identifies itself.</summary>
    public enum eAuthenticationMode
    {
        ApiKey,
    }
}
