namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>An event of a championship and its sessions.</summary>
    public class ApiEventModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public List<ApiSessionModel> Sessions { get; set; } = new List<ApiSessionModel>();
    }
}
