namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>Where an attached file can be downloaded: a signed, time-limited URL.</summary>
    public class ApiAttachmentInfoModel
    {
        public string Id { get; set; }
        public string FileName { get; set; }
        public string SignedURL { get; set; }
    }
}
