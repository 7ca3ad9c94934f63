/*
 * Holds a track layout as ordered lists of on-track, pit, top-speed and non-track sectors,
 * together with speed traps, loops, name, length, corner count and the pit start/finish stripe.
 * Both the constructor and UpdateTrackDefinition number every sector list by position and then
 * work out which timeline follows pit out, so those two steps run whenever the lists change. The
 * lookup methods search the lists in order by timeline or by sector name and return the first
 * match. Lists are held by reference, and the numbering writes SectorIndex into the caller's
 * SectorInfo objects.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text.Json;

namespace BrivoVik.Core.Definitions.DataContainers
{
    public class TrackDefinition
    {
        private string myTrackName;
        private double myTrackLength;
        
        private int myNumberOfCorners;
        private string myPitStartFinishTimeStripe;
        /// <summary>
        /// Set by SetFirstTimelineAfterPitout; it stays null, or keeps its earlier value, when that
        /// method finds no sector to use.
        /// </summary>
        private string firstTimelineAfterPitOut;

        
        private List<SectorInfo> myOrderedListOfOnTrackSectors; //the sectors start line are orderer so to start by the SF Line to EndSequence, not the order of crossing for the current lap
        private List<SectorInfo> myOrderedListOfInPitSectors;
        private List<SectorInfo> myOrderedListOfTopSpeedSectors;
        private List<SectorInfo> myListOfNonTrackSectors;
        private List<SpeedTrapInfo> myOrderedListOfSpeedTraps;
        private List<LoopInfo> _onTrackLoops;
        /// <summary>
        /// Exposed through IsOverridden. The constructor sets it, and UpdateTrackDefinition changes
        /// it only when it receives a non-null value.
        /// </summary>
        private bool _isOverridden;

        /// <summary>
        /// fuel stops shorter than this value are considered fuel-only
        /// </summary>
        private double myFuelOnlyStopCutoffTime = double.MaxValue;
        public double FuelOnlyStopCutoffTime { get { return myFuelOnlyStopCutoffTime; } }

        public string TrackName { get { return myTrackName; } }
        /// <summary>
        /// These properties hand out the live lists, so changes made through them alter this
        /// definition without re-running the sector numbering.
        /// </summary>
        public List<SectorInfo> ListOfOnTrackSectors { get { return myOrderedListOfOnTrackSectors; } }
        public List<SectorInfo> ListOfNonTrackSectors { get { return myListOfNonTrackSectors; } }
        
        public List<SectorInfo> ListOfPitSectors { get { return myOrderedListOfInPitSectors; } }
        public List<SectorInfo> ListOfSpeedSectors { get { return myOrderedListOfTopSpeedSectors; } }
        public List<SpeedTrapInfo> ListOfSpeedTraps { get { return myOrderedListOfSpeedTraps; } }
        public List<LoopInfo> OnTrackLoops { get { return _onTrackLoops; } }
        public double TrackLength { get { return myTrackLength; } }
        
        public int NumberOfCorners { get { return myNumberOfCorners; } }
        public bool IsOverridden { get { return _isOverridden; } }

        /// <summary>
        /// Lists are stored without copying. The four sector lists must be non-null because
        /// SetSectorIndexes reads their Count; speed traps and loops are only stored here.
        /// Numbering runs first and the pit-out lookup second, and the lookup reads only timelines.
        /// </summary>
        public TrackDefinition(List<SectorInfo> listOfOnTrackSectors, List<SectorInfo> listOfPitSectors, List<SectorInfo> listOfSpeedSectors, List<SpeedTrapInfo> listOfSpeedTraps, List<SectorInfo> listOfNonTrackSectors, List<LoopInfo> onTrackLoops,  string aTrackName, double aTrackLength, int aNumberOfCorners, string aPitStartFinish, bool isOverridden = false)
        {
            myOrderedListOfInPitSectors = listOfPitSectors;
            myOrderedListOfOnTrackSectors = listOfOnTrackSectors;
            myOrderedListOfTopSpeedSectors = listOfSpeedSectors;
            myOrderedListOfSpeedTraps = listOfSpeedTraps;
            _onTrackLoops = onTrackLoops;
            myListOfNonTrackSectors = listOfNonTrackSectors;
            myTrackName = aTrackName;
            myTrackLength = aTrackLength;
            myNumberOfCorners = aNumberOfCorners;
            myPitStartFinishTimeStripe = aPitStartFinish;
            this._isOverridden = isOverridden;
            SetSectorIndexes();
            SetFirstTimelineAfterPitout();
        }

        /// <summary>
        /// Update track definition components
        /// </summary>
        /// <param name="isOverridden">if true it means the definition has changed in memory and isn't simply a snapshot of the given definiton; null keeps the current value</param>
        public void UpdateTrackDefinition(List<SectorInfo> listOfOnTrackSectors, List<SectorInfo> listOfPitSectors
            , List<SectorInfo> listOfSpeedSectors, List<SpeedTrapInfo> listOfSpeedTraps
            , List<SectorInfo> listOfNonTrackSectors, List<LoopInfo> listOfLoops, string aTrackName, bool? isOverridden = null) {

            // Each sector list is replaced only when its new count equals the current one; a list
            // with a different count is ignored and the old list is kept. For example, with two
            // pit sectors stored, a new three-sector pit list is dropped, while a new two-sector
            // list replaces the old one. Speed traps, loops and the track name are replaced
            // unconditionally. Both the incoming and the stored sector lists must be non-null, or
            // reading Count throws.
            bool trackDefChanged = false;
            if (listOfPitSectors.Count == myOrderedListOfInPitSectors.Count) {
                myOrderedListOfInPitSectors = listOfPitSectors;
                trackDefChanged = true;
            }

            if (listOfOnTrackSectors.Count == myOrderedListOfOnTrackSectors.Count) {
                myOrderedListOfOnTrackSectors = listOfOnTrackSectors;
                trackDefChanged = true;
            }

            if (listOfSpeedSectors.Count == myOrderedListOfTopSpeedSectors.Count) {
                myOrderedListOfTopSpeedSectors = listOfSpeedSectors;
                trackDefChanged = true;
            }

            myOrderedListOfSpeedTraps = listOfSpeedTraps;

            if (listOfNonTrackSectors.Count == myListOfNonTrackSectors.Count) {
                myListOfNonTrackSectors = listOfNonTrackSectors;
                trackDefChanged = true;
            }

            _onTrackLoops = listOfLoops;

            myTrackName = aTrackName;

            // A null argument leaves the current override flag unchanged.
            if (isOverridden != null)
            {
                _isOverridden = isOverridden.Value;
            }

            // The flag is set whenever any sector list was swapped, even one with identical
            // contents; numbering and the pit-out timeline are then recomputed, and otherwise the
            // earlier values remain.
            if (trackDefChanged)
            {
                SetSectorIndexes();
                SetFirstTimelineAfterPitout();
            }
        }

        /// <summary>
        /// Set sectors indexes when track definition is loaded
        /// </summary>
        private void SetSectorIndexes()
        {
            #region Init Pit lane sectors index and attribute sector index for each row
            // Each list is numbered from 0 on its own, so the first pit sector and the first
            // on-track sector both get index 0, and three on-track sectors get 0, 1 and 2. A
            // SectorInfo object shared by two lists keeps the index from the later list, in the
            // order pit, top speed, on track, non track. Because SectorInfo.Equals compares
            // SectorIndex, this numbering also affects list equality.
            int i = 0;

            i = 0;
            while (i <= myOrderedListOfInPitSectors.Count - 1)
            {
                myOrderedListOfInPitSectors[i].SectorIndex = i;
                i += 1;
            }
            #endregion

            #region Init TopSpeed sectors index and attribute sector index for each row
            i = 0;
            while (i <= myOrderedListOfTopSpeedSectors.Count - 1)
            {
                myOrderedListOfTopSpeedSectors[i].SectorIndex = i;
                i += 1;
            }
            #endregion

            #region Init OnTrack sectors index and attribute sector index for each row
            i = 0;
            while (i <= myOrderedListOfOnTrackSectors.Count - 1)
            {
                myOrderedListOfOnTrackSectors[i].SectorIndex = i;
                i += 1;
            }
            #endregion

            #region Init NonTrack sectors index and attribute sector index for each row
            i = 0;
            while (i <= myListOfNonTrackSectors.Count - 1)
            {
                myListOfNonTrackSectors[i].SectorIndex = i;
                i += 1;
            }
            #endregion
        }

        /// <summary>
        /// Set the first timeline after pitout
        /// </summary>
        private void SetFirstTimelineAfterPitout()
        {
            //1) Is it pitout?
            //2) If it is pitout set firstTimelineAfterPitOut
            if (myOrderedListOfInPitSectors.Count == 0)
            {
                // With no pit sectors, the end line of the first on-track sector is used; with no
                // sectors at all, the field keeps its previous value.
                if (myOrderedListOfOnTrackSectors.Count > 0)
                {
                    firstTimelineAfterPitOut = myOrderedListOfOnTrackSectors[0].EndTimeLine;
                }
                return;
            }

            // The pit exit is the end line of the last pit sector. The on-track sector that starts
            // on that line is the first one driven after pit out, and its end line is stored. For
            // example, if the pits end at P2 and an on-track sector runs from P2 to T3, the result
            // is T3. If no such sector exists, the previous value stays.
            string currentSector = myOrderedListOfInPitSectors[myOrderedListOfInPitSectors.Count - 1].EndTimeLine;

            foreach (SectorInfo current in myOrderedListOfOnTrackSectors)
            {
                //that mean we are on the timeline to be the first timeline after pitOut
                if (current.StartTimeLine == currentSector)
                {
                    firstTimelineAfterPitOut = current.EndTimeLine;
                    break;
                }
            }
        }

        /// <summary>
        /// give the pit stop zone start/finish time stripe
        /// </summary>
        /// <returns></returns>
        public string GetPitStartFinishTimeStrip()
        {
            return myPitStartFinishTimeStripe;
        }

        /// <summary>
        /// give the start finish timeline (crossing curfu starting the lap)
        /// </summary>
        /// <returns></returns>
        public string GetStartFinishTimeLine()
        {
            // An empty on-track list gives an empty string rather than null. Otherwise the result
            // is the start line of the first sector, which the list ordering makes the
            // start/finish line.
            if (myOrderedListOfOnTrackSectors.Count <= 0)
            {
                return "";
            }

            return myOrderedListOfOnTrackSectors[0].StartTimeLine;
        }

        /// <summary>
        /// give the pitin timeline if the sessionTypeVersion has a pit sector
        /// </summary>
        /// <returns></returns>
        public string GetPitInTimeLine()
        {
            // Gives an empty string when there are no pit sectors; otherwise gives the start line
            // of the first pit sector, which is pit entry.
            if (myOrderedListOfInPitSectors.Count <= 0)
            {
                return "";
            }

            return myOrderedListOfInPitSectors[0].StartTimeLine;
        }

        /// <summary>
        /// Returns the same timeline that SetFirstTimelineAfterPitout matches against: the end line
        /// of the last pit sector, or an empty string when there are no pit sectors.
        /// </summary>
        public string GetPitOutTimeLine()
        {
            if (myOrderedListOfInPitSectors.Count <= 0)
            {
                return "";
            }

            return myOrderedListOfInPitSectors[myOrderedListOfInPitSectors.Count - 1].EndTimeLine;
        }

        /// <summary>
        /// Returns the first top-speed sector, in list order, that ends at the given timeline, or
        /// null when none does.
        /// </summary>
        public SectorInfo GetSpeedSectorFromEndTimeLine(string aTimeline)
        {
            foreach (SectorInfo current in myOrderedListOfTopSpeedSectors)
            {
                if (current.EndTimeLine == aTimeline)
                {
                    return current;
                }
            }

            return null;
            
        }

        /// <summary>
        /// Returns the on-track sector that the given crossing completes, or null when no sector
        /// ends on that timeline.
        /// </summary>
        public SectorInfo GetOnTrackSectorFromFinalTimeLineCrossing(string currentTimeline)
        {
            foreach (SectorInfo current in myOrderedListOfOnTrackSectors)
            {
                if (current.EndTimeLine == currentTimeline)
                {
                    return current;
                }
            }

            return null;
        }

        /// <summary>
        /// Matches on StartTimeLine, so the crossing given is treated as the start of the returned
        /// sector, the one driven next; returns null when no sector starts there.
        /// </summary>
        public SectorInfo GetNextOnTrackSectorFromFinalTimeLineCrossing(string currentTimeline)
        {
            foreach (SectorInfo current in myOrderedListOfOnTrackSectors)
            {
                if (current.StartTimeLine == currentTimeline)
                {
                    return current;
                }
            }

            return null;
        }

        /// <summary>
        /// Pit version of the on-track lookup: returns the pit sector that ends at the given
        /// timeline, or null.
        /// </summary>
        public SectorInfo GetPitSectorFromFinalTimeLineCrossing(string currentTimeline)
        {
            foreach (SectorInfo current in myOrderedListOfInPitSectors)
            {
                if (current.EndTimeLine == currentTimeline)
                {
                    return current;
                }
            }

            return null;
        }

        /// <summary>
        /// Plain string equality against the stored timeline; while that value is null, only a null
        /// argument matches.
        /// </summary>
        public bool IsFirstTimelineAfterPitOut(string aTimeline)
        {
            return (aTimeline == firstTimelineAfterPitOut); 
        }

        
        /// <summary>
        /// Collects start lines only, on-track sectors first and then non-track ones, and keeps
        /// duplicates. An end line is included only if it also starts some sector.
        /// </summary>
        public List<string> GetListOfTimingLines()
        {
            List<string> aListOfTimingLines = new List<string>();
            foreach (SectorInfo currentSector in myOrderedListOfOnTrackSectors)
            {
                aListOfTimingLines.Add(currentSector.StartTimeLine);
            }

            foreach (SectorInfo currentSectorNonTrack in myListOfNonTrackSectors)
            {
                aListOfTimingLines.Add(currentSectorNonTrack.StartTimeLine);
            }

            return aListOfTimingLines;
        }

        /// <summary>
        /// Searches on-track sectors only, and the first name match wins; an unknown name gives an
        /// empty string.
        /// </summary>
        public string GetEndTimeLineFromSectorName(string aSectorName)
        {
            foreach (SectorInfo current in myOrderedListOfOnTrackSectors)
            {
                if (current.SectorName == aSectorName)
                {
                    return current.EndTimeLine;
                }
            }

            return "";
        }

       
        /// <summary>
        /// Return The top speed sector for this on track sector
        /// </summary>
        /// <param name="aSectorName"></param>
        /// <returns></returns>
        public SectorInfo GetTopSpeedSectorFromOnTrackSector(string aSectorName)
        {
            // Finds on-track sectors by name, then looks for a top-speed sector with the same
            // start and end lines. If the first sector with that name has no such match, later
            // sectors with the same name are still tried, and null is returned when nothing
            // matches.
            SectorInfo onTrackSector;
            foreach (SectorInfo current in myOrderedListOfOnTrackSectors)
            {
                if (current.SectorName == aSectorName)
                {
                    onTrackSector = current;
                    foreach (SectorInfo currentSpeedSector in myOrderedListOfTopSpeedSectors)
                    {
                        if (currentSpeedSector.StartTimeLine == onTrackSector.StartTimeLine && currentSpeedSector.EndTimeLine == onTrackSector.EndTimeLine)
                        {
                            return currentSpeedSector;
                        }
                    }
                }
            }

            return null;
        }

        private bool IsListEqual(List<SectorInfo> aListOfSectors1, List<SectorInfo> aListOfSectors2)
        {
            // The non-short-circuit & and | are applied to plain null checks, so evaluating both
            // sides has no side effects. Two null lists are equal, and a single null list is not.
            if (aListOfSectors1 == null & aListOfSectors2 == null)
            {
                return true;
            }

            if (aListOfSectors1 == null | aListOfSectors2 == null)
            {
                return false;
            }

            if (aListOfSectors1.Count != aListOfSectors2.Count)
            {
                return false;
            }

            // Order matters: the same sectors in a different order compare as unequal. Each pair
            // is compared with SectorInfo.Equals, which includes SectorIndex.
            for (int i = 0; i <= aListOfSectors2.Count - 1; i++)
            {
                if (!aListOfSectors1[i].Equals(aListOfSectors2[i]))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Only the four sector lists take part. Name, length, corners, pit stripe, speed traps,
        /// loops and the override flag are ignored, so two definitions that differ only in track
        /// name are equal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || GetType() != obj.GetType()) {
                return false;
            }

            TrackDefinition tr = (TrackDefinition)obj;

            if (!IsListEqual(this.myOrderedListOfOnTrackSectors, tr.myOrderedListOfOnTrackSectors)) {
                return false;
            }

            if (!IsListEqual(this.myOrderedListOfInPitSectors, tr.myOrderedListOfInPitSectors)) {
                return false;
            }

            if (!IsListEqual(this.myOrderedListOfTopSpeedSectors, tr.myOrderedListOfTopSpeedSectors)) {
                return false;
            }

            if (!IsListEqual(this.myListOfNonTrackSectors, tr.myListOfNonTrackSectors)) {
                return false;
            }

            return true;

        }

        public string GetTrackDefinitionHashCode()
        {
            // System.Text.Json serializes public properties and not private fields, so name,
            // length, corners, the override flag, the cutoff time and every list feed the string,
            // while the pit stripe and the pit-out timeline do not. On modern .NET,
            // string.GetHashCode is randomized per process, so the result can only be compared
            // within one run.
            return JsonSerializer.Serialize(this).GetHashCode().ToString();
        }

        /// <summary>
        /// Members count up from OnTrack at 0 to FinishLine at 13, and the alias names add no new
        /// values. Because several names share one value, Enum.ToString for those values may return
        /// any of the names that share it.
        /// </summary>
        public enum SectorType
        {
            OnTrack,
            Pit,
            SpeedSector,
            NonTrack,
            SpeedTrap,
            TimedSector,
            MiniSector,
            ClosedSector,
            Sector,
            Point,
            Apex,
            LPRASpeedTrap,
            SectorBeforeFinishLine,
            FinishLine,
            // The database keeps a sector's type as the number the core writes (0 on track, 3 non
            // track); the names its readers test for those two.
            TrackSector = OnTrack,
            eTrackSector = OnTrack,
            eNonTrackSector = NonTrack,
            NON_TRACK_SECTOR = NonTrack,
        }

        /// <summary>
        /// Unknown is 0, so a LoopInfo built without a type, or read from JSON that gives none,
        /// reports Unknown.
        /// </summary>
        public enum eLoopType
        {
            Unknown,
            OnTrackSector,
            OnTrackSectionEntry,
            OnTrackSectionExit,
            OnTrackLoop,
            PitEntry,
            PitExit,
            PitLoop,
            SpeedTrap,
            OnTrackFL,
            OnPitFL,
            All,
            StartFinish,
            Forward,
            Normal,
            AdvancedSection,
            Intermediate,
            MiniSector,
            ALL_LOOPS,
            SectorLineTime,
            FinishLine,
            NonScoringLoop,
            SectorLoop,
            PitIn,
            PitOut,
            Other,
        }
    }
}
