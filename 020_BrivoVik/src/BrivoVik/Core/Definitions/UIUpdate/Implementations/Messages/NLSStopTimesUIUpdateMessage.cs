/*
 * Broadcasts a set of NLS pit stop times, addressed to item "All" rather than to one car. Json.NET
 * writes the definition under the key "nlsStopTime". Clone rebuilds the message through the
 * one-argument constructor, which again addresses "All".
 */
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class NLSStopTimesUIUpdateMessage : BaseUIUpdateMessage
    {
        #region Constructors
        public NLSStopTimesUIUpdateMessage() : base("")
        {
            
        }

        public NLSStopTimesUIUpdateMessage(NLSPitStopTimesDefinition nLSPitStopTimesDefinition) : base("All")
        {
            NLSPitStopTimesDefinition = nLSPitStopTimesDefinition;
        }

#endregion

#region Public Properties
        [JsonProperty(PropertyName = "nlsStopTime")]
        public NLSPitStopTimesDefinition NLSPitStopTimesDefinition { get; set; }
#endregion

        public override IUIUpdateMessage Clone()
        {
            return new NLSStopTimesUIUpdateMessage(NLSPitStopTimesDefinition);
        }
    }
}
