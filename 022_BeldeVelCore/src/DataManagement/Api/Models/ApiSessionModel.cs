namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>A session of an event, with its collections (e.g. "Replays") by name.</summary>
    public class ApiSessionModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public Dictionary<string, List<ApiPartModel>> Collections { get; set; }
    }
}
