/*
 * Describes a track layout under message code "TI": ordered lists of on-track, pit, top-speed and
 * non-track sectors, speed traps and loops, plus name, length, corner count, pit start/finish
 * strip and an override flag. The full constructor stores everything, builds a TrackDefinition
 * from it with CreateTrackInfo, and then appends that definition's hash to the track name. As a
 * result, two layouts sharing a name end up with different names whenever their hashes differ. The
 * parameterless constructor, which System.Text.Json uses, skips that step and keeps the name
 * exactly as received.
 */
using System;
using System.Collections.Generic;
using BrivoVik.Core.Definitions.DataContainers;
using System.Text.Json.Serialization;

namespace GalveZa.Core.Definitions.Communication.Messages
{
    [TimingMessage("TI")]
    public class AdvTrackInformationMessage : BaseTimingMessage
    {
        #region Variables
        private string myTrackName;
        private double myTrackLength;
        private int myNumberOfCorners;
        /// <summary>
        /// Starts as an empty string rather than null, so a message built by the parameterless
        /// constructor still passes a non-null strip to TrackDefinition.
        /// </summary>
        private string myPitStartFinishTimeStripe = "";
        #endregion

        #region Properties
        [JsonPropertyName("olos")]
        public List<SectorInfo> OrderedListOfOnTrackSectors { get; set; }

        [JsonPropertyName("olis")]
        public List<SectorInfo> OrderedListOfInPitSectors { get; set; }

        [JsonPropertyName("olts")]
        public List<SectorInfo> OrderedListOfTopSpeedSectors { get; set; }

        [JsonPropertyName("olst")]
        public List<SpeedTrapInfo> OrderedListOfSpeedTraps { get; set; }

        [JsonPropertyName("lonts")]
        public List<SectorInfo> ListOfNonTrackSectors { get; set; }

        [JsonPropertyName("otl")]
        public List<LoopInfo> OnTrackLoops { get; set; }

        [JsonPropertyName("tn")]
        public string TrackName
        {
            get { return myTrackName; }
            set { myTrackName = value; }
        }

        [JsonPropertyName("tl")]
        public double TrackLength
        {
            get { return myTrackLength; }
            set { myTrackLength = value; }
        }

        [JsonPropertyName("noc")]
        public int NumberOfCorners
        {
            get { return myNumberOfCorners; }
            set { myNumberOfCorners = value; }
        }

        [JsonPropertyName("psfts")]
        public string PitStartFinishTimeStrip
        {
            get { return myPitStartFinishTimeStripe; }
            set { myPitStartFinishTimeStripe = value; }
        }

        [JsonPropertyName("otc")]
        public bool IsOverridden { get; set; }
        #endregion

        #region Constructors
        public AdvTrackInformationMessage()
        {

        }

        /// <summary>
        /// Delegates to the full constructor with a new, empty loop list, so OnTrackLoops is not
        /// null on this path and the hash suffix is still added.
        /// </summary>
        public AdvTrackInformationMessage(List<SectorInfo> listOfTrackSectors, List<SectorInfo> listOfPitSectors, List<SectorInfo> listOfSpeedSectors, List<SpeedTrapInfo> listOfSpeedTraps, List<SectorInfo> alistOfNonTrackSectors, string aTrackName, double aTrackLength, int aNumberOfCorners, string aPitStartFinish, bool isOverridden = false) : this(listOfTrackSectors, listOfPitSectors, listOfSpeedSectors, listOfSpeedTraps, alistOfNonTrackSectors, new List<LoopInfo>(), aTrackName, aTrackLength, aNumberOfCorners, aPitStartFinish, isOverridden)
        {
        }

        /// <summary>
        /// Every field must be assigned before CreateTrackInfo runs, since that method reads them.
        /// The lists are stored by reference, so the properties point at the very list objects the
        /// caller passed in.
        /// </summary>
        public AdvTrackInformationMessage(List<SectorInfo> listOfTrackSectors, List<SectorInfo> listOfPitSectors, List<SectorInfo> listOfSpeedSectors, 
            List<SpeedTrapInfo> listOfSpeedTraps, List<SectorInfo> alistOfNonTrackSectors, List<LoopInfo> onTrackLoops, string aTrackName, double aTrackLength, int aNumberOfCorners, string aPitStartFinish, bool isOverridden = false)
        {
            this.IsOverridden = isOverridden;
            OrderedListOfInPitSectors = listOfPitSectors;
            OrderedListOfOnTrackSectors = listOfTrackSectors;
            OrderedListOfTopSpeedSectors = listOfSpeedSectors;
            OrderedListOfSpeedTraps = listOfSpeedTraps;
            ListOfNonTrackSectors = alistOfNonTrackSectors;
            OnTrackLoops = onTrackLoops;
            myTrackName = aTrackName;
            myTrackLength = aTrackLength;
            myNumberOfCorners = aNumberOfCorners;
            myPitStartFinishTimeStripe = aPitStartFinish;

            // now we have all our data, go ahead and add the hash code for the track we created into the name
            TrackDefinition td = CreateTrackInfo();

            // The hash comes from a definition built with the name before its suffix: for name N
            // and hash H the stored name becomes N_H. Any later CreateTrackInfo call is therefore
            // built from N_H rather than N.
            string lHashCode = td.GetTrackDefinitionHashCode();

            myTrackName = myTrackName + "_" + lHashCode;
        }
        #endregion

        /// <summary>
        /// Builds a new TrackDefinition from the current state on each call. Any null list is
        /// swapped for a new empty one, so a partly deserialized message still yields a definition,
        /// and myTrackName is read as it stands at that moment.
        /// </summary>
        public TrackDefinition CreateTrackInfo()
        {
            return new TrackDefinition(OrderedListOfOnTrackSectors ?? new List<SectorInfo>(), OrderedListOfInPitSectors ?? new List<SectorInfo>(), OrderedListOfTopSpeedSectors ?? new List<SectorInfo>(), 
                OrderedListOfSpeedTraps ?? new List<SpeedTrapInfo>(), ListOfNonTrackSectors ?? new List<SectorInfo>(), OnTrackLoops ?? new List<LoopInfo>(), myTrackName, myTrackLength,
                myNumberOfCorners, myPitStartFinishTimeStripe, IsOverridden);
        }

        #region BaseItemImplementation
        public override string SerializeMessage()
        {
            throw new NotImplementedException();
        }

        public override bool DeserializeMessage(string[] messageParams)
        {
            throw new NotImplementedException();
        }
        #endregion
    }
}
