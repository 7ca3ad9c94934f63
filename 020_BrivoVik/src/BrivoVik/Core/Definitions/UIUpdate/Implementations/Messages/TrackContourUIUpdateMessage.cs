/*
 * Sends track map shape data to all items. The first class sends it as point and sector lists, the
 * second as a single TrackMapDefinition. In both, Clone builds a new message around the same
 * objects, so the lists or the definition are shared, not copied. The clone's target and sender
 * come from the one-argument base constructor, not from the instance being cloned.
 */
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackContourUIUpdateMessage : BaseUIUpdateMessage
    {
        /// <summary>
        /// Serialized under the short names "pnts", and "si" for the sector list below.
        /// </summary>
        [JsonProperty(PropertyName="pnts")]
        public List<FullTrackMapDataPoint> ListOfPoints { get; set; }

        [JsonProperty(PropertyName="si")]
        public List<FullTrackMapSectorInfo> SectorInformation { get; set; }


        public TrackContourUIUpdateMessage() : base("")
        {
        }
        
        public TrackContourUIUpdateMessage(List<FullTrackMapDataPoint> aListOfPoints, List<FullTrackMapSectorInfo> aSectorInfo) : base("All")
        {
            this.ListOfPoints = aListOfPoints;
            SectorInformation = aSectorInfo;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TrackContourUIUpdateMessage(this.ListOfPoints, this.SectorInformation);
        }
    }

    public class TrackContourUIUpdateMessage2 : BaseUIUpdateMessage
    {
        public TrackMapDefinition Definition { get; set; }

        public TrackContourUIUpdateMessage2() : base("")
        {
        }

        public TrackContourUIUpdateMessage2(TrackMapDefinition aDefinition) : base("All")
        {
            Definition = aDefinition;
        }

        public override IUIUpdateMessage Clone()
        {
            return new TrackContourUIUpdateMessage2(this.Definition);
        }
    }
}
