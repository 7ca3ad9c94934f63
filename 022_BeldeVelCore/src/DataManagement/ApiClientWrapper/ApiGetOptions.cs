namespace BeldeVel.DataManagement.ApiClientWrapper
{
    /// <summary>Which parameters and collections a read returns ("Events.Sessions.Replays.*").</summary>
    public class ApiGetOptions
    {
        public List<string> ParametersToInclude { get; set; } = new List<string>();
    }
}
