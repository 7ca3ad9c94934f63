namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>
    /// One stored item of the data management API (a series, a protocol, a collection item, an
    /// attached file): its parameters by name and the files attached to it.
    /// </summary>
    public class ApiPartModel
    {
        public string Id { get; set; }
        public string Name { get; set; }
        [Newtonsoft.Json.JsonConverter(typeof(ApiParametersConverter))]
        public Dictionary<string, object> Parameters { get; set; } = new Dictionary<string, object>();
        public List<ApiPartModel> AttachedFiles { get; set; } = new List<ApiPartModel>();

        public override string ToString() => Name;
    }
}
