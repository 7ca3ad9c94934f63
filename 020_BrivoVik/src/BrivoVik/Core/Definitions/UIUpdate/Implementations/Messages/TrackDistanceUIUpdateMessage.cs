/*
 * Carries a car's distance along the track and whether that car is the safety car, serialized
 * under "dst" and "sc". It uses the one-argument base constructor, so no target control or sender
 * is set here. Clone does the same with the item id and both values.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackDistanceUIUpdateMessage : BaseUIUpdateMessage
    {
        [JsonProperty(PropertyName="dst")]
        public double TrackDistance { get; set; }

        [JsonProperty(PropertyName="sc")]
        public bool IsSafetyCar { get; set; }
        
        public TrackDistanceUIUpdateMessage() : base("")
        {
        }
        
        public TrackDistanceUIUpdateMessage(string aCarID, double trackDistance, bool anIsSafetyCar) : base(aCarID)
        {
            TrackDistance = trackDistance;
            IsSafetyCar = anIsSafetyCar;
        }
        
        public override IUIUpdateMessage Clone()
        {
            return new TrackDistanceUIUpdateMessage(this.ItemID, this.TrackDistance, this.IsSafetyCar);
        }
    }
}
