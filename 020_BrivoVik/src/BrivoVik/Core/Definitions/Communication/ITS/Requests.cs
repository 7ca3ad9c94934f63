/*
 * Request bodies for the ITS interface, built as a chain of classes: each subclass adds one field,
 * so a data request also carries every passing-request and base field.
 */
using System.Text.Json.Serialization;

namespace BrivoVik.Core.Definitions.Communication.ITS
{
    
    public class ItsRequestObject
    {
        public string? api_key { get; set; }
        public string? championship { get; set; }
        public string? season { get; set; }
        public string? @event { get; set; }
        public int session_id { get; set; }
    }

    public class ItsPassingRequestObject : ItsRequestObject
    {
        public int lastLoadedDataId { get; set; }
    }

    public class ItsDataRequestObject : ItsPassingRequestObject
    {
        public string? dataType { get; set;}
    }



}
