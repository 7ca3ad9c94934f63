namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>
    /// A championship of an account: its parameters ("Series" is a part with a Name, "Year" a
    /// value) and its events.
    /// </summary>
    public class ApiChampionshipModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [Newtonsoft.Json.JsonConverter(typeof(ApiParametersConverter))]
        public Dictionary<string, object> Parameters { get; set; } = new Dictionary<string, object>();
        public List<ApiEventModel> Events { get; set; } = new List<ApiEventModel>();
    }
}
