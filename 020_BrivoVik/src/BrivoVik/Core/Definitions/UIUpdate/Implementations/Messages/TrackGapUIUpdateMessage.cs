/*
 * Carries, for one car and target control, the list of gaps to the cars behind it, with flags for
 * safety car and start/finish. Unlike the other messages here, Clone deep-copies: it clones each
 * GapInformationItem into a new list, so editing the clone's gaps leaves the original untouched.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using Newtonsoft.Json;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    public class TrackGapUIUpdateMessage : BaseUIUpdateMessage
    {
        [JsonProperty(PropertyName="lgb")]
        public List<GapInformationItem> ListOfGapsBehind { get; set; }

        public bool IsSafetyCar { get; set; }
        
        public bool IsStartFinish { get; set; }

        public TrackGapUIUpdateMessage() : base("")
        {
        }
        
        /// <summary>
        /// Shorthand that always sets IsSafetyCar to false.
        /// </summary>
        public TrackGapUIUpdateMessage(string aCarID, Guid aControlID, List<GapInformationItem> aListOfGapsBehind, bool isStartFinish) : this(aCarID, aControlID, aListOfGapsBehind, false, isStartFinish)
        {
        }
        
        public TrackGapUIUpdateMessage(string aCarID, Guid aControlID, List<GapInformationItem> aListOfGapsBehind, bool anIsSafetyCar, bool isStartFinish) : base(aCarID, aControlID, Guid.Empty)
        {
            this.ListOfGapsBehind = aListOfGapsBehind;
            this.IsSafetyCar = anIsSafetyCar;
            IsStartFinish = isStartFinish;
        }

        public override IUIUpdateMessage Clone()
        {
            var newList = new List<GapInformationItem>();
            // Throws NullReferenceException if ListOfGapsBehind is null, as it is after the
            // parameterless constructor if no list has been assigned.
            foreach(var item in this.ListOfGapsBehind)
            {
                newList.Add(item.Clone());
            }
            return new TrackGapUIUpdateMessage(this.myItemID, this.myTargetControlID, newList, this.IsSafetyCar, this.IsStartFinish);
        }
    }
}
