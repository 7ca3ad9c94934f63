/*
 * Keeps per-car track-map state and turns timing messages into a progress ratio between 0 and 1
 * through the car's current sector. UpdateCurrentSectorValues records each sector crossing and
 * stores the reported average in a table indexed by track status and sector. The
 * CalculateCurrentSectorRatio overloads divide the time elapsed since a crossing by an average
 * time. That average comes from the stored table, from sector length divided by a caution speed,
 * or from fallbacks chosen in GetSectorAverageTime. Other members hold loop crossings, safety-car
 * ordering and pit flags, which UI messages set and ClearPitCommit resets, while drawing is left
 * to subclasses through Draw.
 */
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.ElementConfiguration;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap
{
    public abstract class BaseTrackMapCar : BaseUICar
    {
        public int? CurrentPowerMode { get; set; }
        public int NumberOfLapsInCurrentStint { get; set; }
        /// <summary>
        /// Every CalculateCurrentSectorRatio overload writes only values from 0 to 1 here: 0 when
        /// no time has passed or no positive average exists, and capped at 1 once the car overruns
        /// the average.
        /// </summary>
        protected double myCurrentSectorRatio = 0;
        /// <summary>
        /// Session-clock time of the last crossing, used as the start of elapsed time by the
        /// overload that takes aTimeOfDay.
        /// </summary>
        protected double myTimeOfLastSectorCrossing = 0;
        protected double myTimeSpentInCurrentSector = 0;
        protected int myCurrentSectorIndex = 0;
        protected double myCurrentSectorAverageTime = 0;
        protected string myDisplayString;
        /// <summary>
        /// Wall-clock time at which the last crossing was processed, so the DateTime overloads can
        /// measure elapsed time without a session clock; until the first crossing it holds the
        /// construction time.
        /// </summary>
        public DateTime LastComputerTimeOfSectorCrossingLocal { get; private set; } = DateTime.Now;
        /// <summary>
        /// Stays -1 until UpdateSafetyCarValues copies an order from a sector message.
        /// </summary>
        protected int mySafetyCarCrossingOrder = -1;
        protected bool mySafetyCarWaveByAllowed = false;
        public int SafetyCarCrossingOrder { get { return mySafetyCarCrossingOrder; } }
        public bool SafetyCarWaveByAllowed { get { return mySafetyCarWaveByAllowed; } }
        protected string myCarsToPitForWaveBy = "";
        public string CarsToPitForWaveBy { get { return myCarsToPitForWaveBy; } }
        protected double myLastTimeOfLoopCrossing = 0;
        /// <summary>
        /// Used as the expected loop time until the first HandleLoopMessage replaces it.
        /// </summary>
        protected double myLoopSectorExpectedTime = 20;
        public double LastTimeOfLoopCrossing { get { return myLastTimeOfLoopCrossing; } }
        public double LoopSectorExpectedTime { get { return myLoopSectorExpectedTime; } }

        /// <summary>
        /// The outer index is the track status as an int and the inner index is the sector;
        /// unfilled slots hold 0.0, which HasValidDataForStatus treats as missing.
        /// </summary>
        protected List<List<double>> myAverageSectorTimes = new List<List<double>>();
        public List<BaseTrackMapDriver> Drivers { get; set; } = new List<BaseTrackMapDriver>();
        public string CurrentDriverID { get; set; } = "";
        public string CurrentDriverCategorisation { get; set; } = "";
        public double EnergyRefillTime { get; set; } = double.MaxValue;
        public abstract void Draw(System.Drawing.Graphics aGraphics, Color aColour, Color borderColour, Color categoryColour, Boolean aIsBlackBackground, bool anIsHighlighted, bool isGhost, double aTrackMapScaleValue, bool highlightLeaders);

        public BaseTrackMapCar(string aCarID, string aDisplayString, Color aCarColour, string aCategoryID, string aTyreManufacturerID) : base(aCarID, aDisplayString, aCarColour, aCategoryID, aTyreManufacturerID)
        {
            myDisplayString = aDisplayString;

            Drivers = new List<BaseTrackMapDriver>();
        }
        /// <summary>
        /// Updates the current sector details using a sector message. 
        /// </summary>
        protected void UpdateCurrentSectorValues(double aTimeOfCrossing, double anAverageTime, int aSectorIndex, int aTrackStatus)
        {
            // Both the session time and the wall-clock time are recorded, so either family of
            // ratio overloads can measure from this crossing.
            myTimeOfLastSectorCrossing = aTimeOfCrossing;
            LastComputerTimeOfSectorCrossingLocal = DateTime.Now;
            myCurrentSectorAverageTime = anAverageTime;
            // aTrackStatus must use the same numbering as the eTrackStatus values cast in
            // GetSectorAverageTime, because both index the same outer list.
            myCurrentSectorIndex = aSectorIndex;

            // Ensure outer list is large enough
            while (myAverageSectorTimes.Count <= aTrackStatus)
            {
                // Example: status 2 and sector 3 on an empty table add three empty rows, then pad
                // row 2 with four zeros before slot 3 is written; a negative index skips both
                // loops and the assignment throws ArgumentOutOfRangeException.
                myAverageSectorTimes.Add(new List<double>());
            }

            // Ensure inner list is large enough
            while (myAverageSectorTimes[aTrackStatus].Count <= aSectorIndex)
            {
                myAverageSectorTimes[aTrackStatus].Add(0.0);
            }

            // Now safe to assign
            myAverageSectorTimes[aTrackStatus][aSectorIndex] = anAverageTime;
        }
        /// <summary>
        /// Falls back in order: a positive stored average for this status and sector, then sector
        /// Length divided by the status's target speed, then the last reported average, then a
        /// fixed 20. Example: with no stored data, Track_Virtual_Safety_Car and a sector Length of
        /// 500 give 500 / 22.2222 ≈ 22.5.
        /// </summary>
        protected double GetSectorAverageTime(int sectorIndex, eTrackStatus aTrackStatus, List<ProcessedTrackMapSector> aFullTrackMapSectorList)
        {
            int trackStatusIndex = (int)aTrackStatus;

            // Check if valid data exists and is non-zero
            if (HasValidDataForStatus(trackStatusIndex, sectorIndex))
            {
                return myAverageSectorTimes[trackStatusIndex][sectorIndex];
            }

            // Statuses with no target speed return null here, which skips the length-based
            // estimate.
            double? targetSpeed = GetTargetSpeedForStatus(aTrackStatus);

            if (targetSpeed.HasValue && aFullTrackMapSectorList != null &&
                sectorIndex >= 0 && sectorIndex < aFullTrackMapSectorList.Count)
            {
                return aFullTrackMapSectorList[sectorIndex].Length / targetSpeed.Value;
            }

            // The most recent reported average is used whatever the track status is.
            if (myCurrentSectorAverageTime > 0)
                return myCurrentSectorAverageTime;

            return 20;
        }

        /// <summary>
        /// Bounds-checks both indexes so the lookup never throws, and counts a stored zero as
        /// absent.
        /// </summary>
        private bool HasValidDataForStatus(int statusIndex, int sectorIndex)
        {
            return statusIndex >= 0 &&
                   sectorIndex >= 0 &&
                   myAverageSectorTimes.Count > statusIndex &&
                   myAverageSectorTimes[statusIndex].Count > sectorIndex &&
                   myAverageSectorTimes[statusIndex][sectorIndex] > 0;
        }
        /// <summary>
        /// Only the three caution statuses map to a speed; every other status yields null.
        /// </summary>
        protected double? GetTargetSpeedForStatus(eTrackStatus status)
        {
            return status switch
            {
                eTrackStatus.Track_Safety_Car => 27.7777, //use full caution speed
                eTrackStatus.Track_Virtual_Safety_Car => 22.2222, //hard code something less than 80 km/hr
                eTrackStatus.Track_Meatball => 22.2222, //use caution speed
                _ => null
            };
        }

        /// <summary>
        /// Elapsed time is aTimeOfDay minus the last crossing on the session clock. Example: 10 s
        /// elapsed against an average of 40 gives 0.25, and 50 s gives 1.25, which is capped to 1.
        /// A null container or contour passes a null sector list, so the length-based fallback is
        /// skipped.
        /// </summary>
        public virtual void CalculateCurrentSectorRatio(double aTimeOfDay, eTrackStatus aTrackStatus, TrackMapDefinitionContainer aTrackMapDefinitionContainer)
        {
            double averageTime = GetSectorAverageTime(myCurrentSectorIndex, aTrackStatus, aTrackMapDefinitionContainer?.MainTrackContourContainer?.SectorsPP);
            myTimeSpentInCurrentSector = aTimeOfDay - myTimeOfLastSectorCrossing;

            if (myTimeSpentInCurrentSector <= 0)
            {
                myCurrentSectorRatio = 0;
            }
            else if (averageTime <= 0)
                myCurrentSectorRatio = 0;
            else
            {
                myCurrentSectorRatio = myTimeSpentInCurrentSector / averageTime;
                if (myCurrentSectorRatio > 1)
                    myCurrentSectorRatio = 1;
            }
        }
        /// <summary>
        /// Measures wall-clock seconds from the given timestamp to DateTime.Now, so a timestamp in
        /// the future yields 0; LastComputerTimeOfSectorCrossingLocal can be passed as the
        /// timestamp.
        /// </summary>
        public virtual void CalculateCurrentSectorRatio(DateTime timeLastCrossingComputerTime, eTrackStatus aTrackStatus, TrackMapDefinitionContainer aTrackMapDefinitionContainer)
        {
            double averageTime = GetSectorAverageTime(myCurrentSectorIndex, aTrackStatus, aTrackMapDefinitionContainer?.MainTrackContourContainer?.SectorsPP);

            myTimeSpentInCurrentSector = (DateTime.Now - timeLastCrossingComputerTime).TotalSeconds;
            if (myTimeSpentInCurrentSector <= 0)
            {
                myCurrentSectorRatio = 0;
            }
            else if (averageTime <= 0)
                myCurrentSectorRatio = 0;
            else
            {
                myCurrentSectorRatio = myTimeSpentInCurrentSector / averageTime;
                if (myCurrentSectorRatio > 1)
                    myCurrentSectorRatio = 1;
            }
        }

        /// <summary>
        /// The caller supplies both times and the average, so the stored table and its fallbacks
        /// are bypassed.
        /// </summary>
        public virtual void CalculateCurrentSectorRatio(double currentSessionTime, double timeLastCrossingSessionTime, double averageTime)
        {

            myTimeSpentInCurrentSector = currentSessionTime - timeLastCrossingSessionTime;
            if (myTimeSpentInCurrentSector <= 0)
            {
                myCurrentSectorRatio = 0;
            }
            else if (averageTime <= 0)
                myCurrentSectorRatio = 0;
            else
            {
                myCurrentSectorRatio = myTimeSpentInCurrentSector / averageTime;
                if (myCurrentSectorRatio > 1)
                    myCurrentSectorRatio = 1;
            }
        }
        /// <summary>
        /// Wall-clock variant that takes the average directly rather than looking it up.
        /// </summary>
        public virtual void CalculateCurrentSectorRatio(DateTime timeLastCrossingComputerTime, double averageTime)
        {
            myTimeSpentInCurrentSector = (DateTime.Now - timeLastCrossingComputerTime).TotalSeconds;
            if (myTimeSpentInCurrentSector <= 0)
            {
                myCurrentSectorRatio = 0;
            }
            else if (averageTime <= 0)
                myCurrentSectorRatio = 0;
            else
            {
                myCurrentSectorRatio = myTimeSpentInCurrentSector / averageTime;
                if(myCurrentSectorRatio > 1)
                    myCurrentSectorRatio = 1;
            }
        }

        /// <summary>
        /// Records the loop crossing time and the expected time of the given contour sector for
        /// this car's category, and exposes both through read-only properties.
        /// </summary>
        public virtual void HandleLoopMessage(int contourIndex, ProcessedTrackMapSector contourSector, double loopCrossingTime)
        {
            myLastTimeOfLoopCrossing = loopCrossingTime;
            myLoopSectorExpectedTime = contourSector.GetExpectedSectorTime(CategoryID);
        }

        public bool IsInPits { get; private set; }
        public bool IsPitInCommit { get; private set; }
        public bool IsPitOutBlend { get; private set; }

        /// <summary>
        /// Entering the pits clears a pending pit-in commit, while IsPitOutBlend is left as it was.
        /// </summary>
        public void SetPitIn()
        {
            IsInPits = true;
            IsPitInCommit = false;
        }

        /// <summary>
        /// Only IsInPits changes here; the commit flags stay until a message or ClearPitCommit
        /// resets them.
        /// </summary>
        public void SetPitOut()
        {
            IsInPits = false;
        }

        public string DisplayString
        {
            get { return myDisplayString; }
            set
            {
                if (value == myDisplayString)
                {
                    return;
                }

                myDisplayString = value;
            }
        }
        public eCarStatus CarStatus { get; set; }

        /// <summary>
        /// Each action sets a single flag, and CommitPitOutViaBlend clears the flag set by
        /// CommitPitOutBlend; any other action changes nothing.
        /// </summary>
        public void HandlePitCommitBlendUIUpdateMessage(PitCommitBlendUIUpdateMessage pitCommitBlendUIUpdateMessage)
        {
            switch (pitCommitBlendUIUpdateMessage.PitCommitAction)
            {
                case ePitCommitAction.CommitPitIn:
                    IsPitInCommit = true;
                    break;
                case ePitCommitAction.CommitPitOutBlend:
                    IsPitOutBlend = true;
                    break;
                case ePitCommitAction.CommitPitOutViaBlend:
                    IsPitOutBlend = false;
                    break;
            }
        }
        /// <summary>
        /// All three values are replaced from the message on every call, with no merging with
        /// earlier values.
        /// </summary>
        public void UpdateSafetyCarValues(SectorUIUpdateMessage aMessage)
        {
            mySafetyCarCrossingOrder = aMessage.SafetyCarCrossingOrder;
            mySafetyCarWaveByAllowed = aMessage.IsSafetyCarWaveByAllowed;
            myCarsToPitForWaveBy = aMessage.CarsToPitForWaveBy;
        }

        /// <summary>
        /// Returns true if either flag was set before both are cleared, so a caller can tell
        /// whether anything changed.
        /// </summary>
        public bool ClearPitCommit()
        {
            bool anyCommit = false;
            if (IsPitInCommit || IsPitOutBlend)
            {
                anyCommit = true;
            }
            IsPitInCommit = false;
            IsPitOutBlend = false;
            return anyCommit;
        }
    }
}
