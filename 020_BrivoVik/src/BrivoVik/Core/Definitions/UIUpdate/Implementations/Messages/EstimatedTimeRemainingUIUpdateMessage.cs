/*
 * Models a car's race-finish estimate for the UI. EstimatedTimeRemainingUIUpdateMessage carries
 * headline figures plus two EstimatedRace plans. Each EstimatedRace holds an ordered list of
 * EstimatedStint, each stint holds EstimatedLap entries, and the race derives its totals from the
 * stint list when constructed. FullFieldEstimatedTimeRemainingUIUpdateMessage bundles one such
 * message per car under the item ID "All". Clone on the race, stint and lap classes copies the
 * whole tree, but the per-car message's Clone passes the same race objects along.
 */
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Core.Definitions.UIUpdate;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
{
    /// <summary>
    /// Per-car estimate sent to a UI control. Its headline counts are stored beside the two race
    /// plans and are passed in separately from them, so they need not match the plans' own derived
    /// values.
    /// </summary>
    public class EstimatedTimeRemainingUIUpdateMessage:BaseUIUpdateMessage
    {
        public double AvgLapTime { get; set; }
        public int NumberOfGreenLaps { get; set; }
        public int NumberOfYellowLaps { get; set; }
        public double AveragePitStopTime { get; set; }
        public int EstimatedNumberOfPitStopsRemaining { get; set; }

        public int EstimatedNumberOfLapsInCurrentStint { get; set; }
        public int EstimatedNumberOfLapsInFinalStint { get; set; }

        public double EstimatedRaceFinishTime { get; set; }
        public double EstimatedLapTimeRequiredToDoOneLessLap { get; set; }
        public int EstimatedFinishingPosition { get; set; }
        public int EstimatedNumberOfTotalLaps { get; set; }
        public double EstimatedGapToLeader { get; set; }
        public int EstimatedNumberOfLapsInMaxStint { get; set; }
        public double EstimatedLapTimeInMaxStint { get; set; }

        /// <summary>
        /// Null when built with the parameterless constructor, as is AlternateEstimatedRace.
        /// </summary>
        public EstimatedRace CurrentEstimatedRace { get; set; }
        public EstimatedRace AlternateEstimatedRace { get; set; }

        public eRaceFinishMode UserRequestedFinishMode { get; set; }
        public eRaceLengthMode UserRequestedRaceLengthMode { get; set; }
        /// <summary>
        /// The nullable flag allows a third, unset state besides true and false.
        /// </summary>
        public bool? AddOneLapInTheFinalStint { get; set; }

        public eStintLengthLimit StintLengthLimit { get; set; }

        public EstimatedTimeRemainingUIUpdateMessage(): base("")
        {
            
        }

        /// <summary>
        /// Parameter order differs from property order: the current race comes before the max-stint
        /// figures, and the alternate race comes after them. Clone depends on this order.
        /// </summary>
        public EstimatedTimeRemainingUIUpdateMessage(string anItemID, Guid aTargetControlID, double anAvgLapTime, int aNumberOfGreenLaps, int aNumberOfYellowLaps, double anAvgPitStopTime, int anEstimatedNumberOfPitstopsRemaining, int anEstimatedNumberOfLapsInCurrentStint, int anEstimatedNumberOfLapsInFinalStint, double anEstimatedRaceFinishTime, double anEstimatedLapTimeRequiredToDoOneLessLap, int anEstimatedFinishingPosition, int anEstimatedNumberOfTotalLaps, double anEstimatedGapToLeader, EstimatedRace aCurrentEstimatedRace, int anEstimatedNumberOfLapsInMaxStint, double anEstimatedLapTimeInMaxStint, EstimatedRace anAlternateEstimatedRace, eRaceFinishMode userRequestedFinishMode, eRaceLengthMode userRequestedRaceLengthMode, bool? anAddOneLapInTheFinalStint, eStintLengthLimit aStintLengthLimit):base(anItemID, aTargetControlID, Guid.Empty)
        {
            AvgLapTime = anAvgLapTime;
            NumberOfGreenLaps = aNumberOfGreenLaps;
            NumberOfYellowLaps = aNumberOfYellowLaps;
            AveragePitStopTime = anAvgPitStopTime;
            EstimatedNumberOfPitStopsRemaining = anEstimatedNumberOfPitstopsRemaining;

            EstimatedNumberOfLapsInCurrentStint = anEstimatedNumberOfLapsInCurrentStint;
            EstimatedNumberOfLapsInFinalStint = anEstimatedNumberOfLapsInFinalStint;

            EstimatedRaceFinishTime = anEstimatedRaceFinishTime;
            EstimatedLapTimeRequiredToDoOneLessLap = anEstimatedLapTimeRequiredToDoOneLessLap;
            EstimatedFinishingPosition = anEstimatedFinishingPosition;
            EstimatedNumberOfTotalLaps = anEstimatedNumberOfTotalLaps;
            EstimatedGapToLeader = anEstimatedGapToLeader;

            CurrentEstimatedRace = aCurrentEstimatedRace;

            EstimatedNumberOfLapsInMaxStint = anEstimatedNumberOfLapsInMaxStint;
            EstimatedLapTimeInMaxStint = anEstimatedLapTimeInMaxStint;

            AlternateEstimatedRace = anAlternateEstimatedRace;

            UserRequestedFinishMode = userRequestedFinishMode;
            UserRequestedRaceLengthMode = userRequestedRaceLengthMode;
            AddOneLapInTheFinalStint = anAddOneLapInTheFinalStint;

            StintLengthLimit = aStintLengthLimit;
        }

        public override IUIUpdateMessage Clone()
        {
            // The two EstimatedRace objects are passed by reference, not cloned, so the copy and
            // the original share them and any change to their stints shows in both.
            return new EstimatedTimeRemainingUIUpdateMessage(myItemID, myTargetControlID, AvgLapTime, NumberOfGreenLaps,
                NumberOfYellowLaps, AveragePitStopTime, EstimatedNumberOfPitStopsRemaining,
                EstimatedNumberOfLapsInCurrentStint, EstimatedNumberOfLapsInFinalStint, EstimatedRaceFinishTime,
                EstimatedLapTimeRequiredToDoOneLessLap, EstimatedFinishingPosition, EstimatedNumberOfTotalLaps,
                EstimatedGapToLeader, CurrentEstimatedRace, EstimatedNumberOfLapsInMaxStint, EstimatedLapTimeInMaxStint, AlternateEstimatedRace, UserRequestedFinishMode, UserRequestedRaceLengthMode, AddOneLapInTheFinalStint, StintLengthLimit);
        }
    }


    /// <summary>
    /// Ordered plan of the stints left in the race. The constructor stores its inputs and then
    /// derives pit stops, current and final stint laps, finish time, laps remaining and total laps
    /// from the stint list. None of these is recomputed if EstimatedStints is replaced later.
    /// </summary>
    public class EstimatedRace
    {
        public List<EstimatedStint> EstimatedStints { get; set; }

        /// <summary>
        /// int.MaxValue and double.MaxValue serve as the no-estimate marker. They remain when the
        /// parameterless constructor is used or, for most derived values, when the stint list is
        /// null or empty.
        /// </summary>
        public int EstimatedNumberOfPitStopsRemaining { get; set; } = int.MaxValue;

        public int EstimatedNumberOfLapsInCurrentStint { get; set; } = int.MaxValue;

        public int EstimatedNumberOfLapsInFinalStint { get; set; } = int.MaxValue;

        public double EstimatedRaceFinishTime { get; set; } = double.MaxValue;

        public int NumberOfLapsAlreadyCompleted { get; set; } = int.MaxValue;

        /// <summary>
        /// Get-only, so it can be set only during construction; the parameterless constructor
        /// leaves it at int.MaxValue.
        /// </summary>
        public int EstimatedNumberOfLapsInACompleteStint { get; } = int.MaxValue;

        public int EstimatedTotalNumberOfLapsCompleted { get; set; } = int.MaxValue;

        public int EstimatedNumberOfLapsRemaining { get; set; } = int.MaxValue;

        public double EstimatedLapTime { get; set; } = double.MaxValue;
        public eRaceEndMode RaceEndMode { get; set; }

        public bool AddOneLapInFinalStint { get; set; }

        public EstimatedRace() { }

        public EstimatedRace(List<EstimatedStint> aListOfEstimatedStints, int aNumberOfLapsAlreadyCompleted, int anEstimatedNumberOfLapsInACompleteStint,
            double anEstimatedLapTime, eRaceEndMode aRaceEndMode, bool anAddOneLapInFinalStint)
        {
            EstimatedStints = aListOfEstimatedStints;
            NumberOfLapsAlreadyCompleted = aNumberOfLapsAlreadyCompleted;
            EstimatedNumberOfLapsInACompleteStint = anEstimatedNumberOfLapsInACompleteStint;
            EstimatedLapTime = anEstimatedLapTime;
            RaceEndMode = aRaceEndMode;
            AddOneLapInFinalStint = anAddOneLapInFinalStint;

            // Order matters here. EstimatedNumberOfLapsInFinalStint must be set before
            // GetEstimatedTotalNumberOfLapsCompleted runs, because that method reads it to decide
            // whether a plan exists.
            EstimatedNumberOfPitStopsRemaining = GetNumberOfPitStopsRemaining();
            EstimatedNumberOfLapsInCurrentStint = GetNumberOfLapsLeftInCurrentStint();
            EstimatedNumberOfLapsInFinalStint = GetNumberOfLapsInFinalStint();
            EstimatedRaceFinishTime = GetEstimatedRaceFinishTime();

            EstimatedNumberOfLapsRemaining = GetEstimatedNumberOfLapsRemaining();
            EstimatedTotalNumberOfLapsCompleted = GetEstimatedTotalNumberOfLapsCompleted();
        }
        /// <summary>
        /// Sums laps over all stints; for example, stints of 20, 25 and 15 laps give 60.
        /// </summary>
        private int GetEstimatedNumberOfLapsRemaining()
        {
            if (EstimatedStints == null || EstimatedStints.Count==0)
            {
                return int.MaxValue;
            }
            else
            {
                return EstimatedStints.Sum(x => x.NumberOfLaps);
            }
        }
        /// <summary>
        /// Adds the laps already completed to the planned laps: 40 done plus stints of 20, 25 and
        /// 15 gives 100. Returns int.MaxValue when the final-stint laps hold the marker, which
        /// covers a null or empty list.
        /// </summary>
        private int GetEstimatedTotalNumberOfLapsCompleted()
        {
            if(EstimatedNumberOfLapsInFinalStint == int.MaxValue)
            {
                return int.MaxValue;
            }
            else
            {
                return NumberOfLapsAlreadyCompleted + ((EstimatedStints != null) ? EstimatedStints.Sum(x => x.NumberOfLaps) : 0);
            }
        }
        /// <summary>
        /// Counts one stop between each pair of stints, so three stints mean two stops; a null list
        /// gives 0.
        /// </summary>
        private int GetNumberOfPitStopsRemaining()
        {
            if (EstimatedStints == null) return 0;
            else return EstimatedStints.Count - 1;
        }

        /// <summary>
        /// The first stint in the list is taken as the current one.
        /// </summary>
        private int GetNumberOfLapsLeftInCurrentStint()
        {
            if (EstimatedStints == null || EstimatedStints.Count == 0) { return int.MaxValue; }
            else { return EstimatedStints.First().NumberOfLaps; }
        }

        private int GetNumberOfLapsInFinalStint()
        {
            if (EstimatedStints==null || EstimatedStints.Count == 0) { return int.MaxValue; }
            else { return EstimatedStints.Last().NumberOfLaps; }
        }

        /// <summary>
        /// The finish time is the end time of the last stint.
        /// </summary>
        private double GetEstimatedRaceFinishTime()
        {
            if (EstimatedStints == null || EstimatedStints.Count == 0) { return double.MaxValue; }
            else {return EstimatedStints.Last().EndTime; }
        }

        /// <summary>
        /// Lists each stint on its own line under a "Full Stints" header, and returns an empty
        /// string when there are no stints.
        /// </summary>
        public string ToString()
        {
            var raceString = "";

            if (EstimatedStints != null && EstimatedStints.Count > 0)
            {
                raceString += "Full Stints \n";
                foreach (var anEstimatedStint in EstimatedStints)
                {
                    raceString += anEstimatedStint.ToString() + "\n";
                }
            }


            return raceString;
        }

        /// <summary>
        /// Deep copy: stints and their laps are cloned, and the constructor recomputes the derived
        /// values from the copied list. EstimatedStints must not be null here, since Select is
        /// called on it.
        /// </summary>
        public EstimatedRace Clone()
        {
            return new EstimatedRace(EstimatedStints.Select(x => x.Clone()).ToList(), NumberOfLapsAlreadyCompleted,
                EstimatedNumberOfLapsInACompleteStint, EstimatedLapTime, RaceEndMode, AddOneLapInFinalStint);
        }
    }

    

    /// <summary>
    /// One planned stint with start and end times, a lap count and its laps. NumberOfLaps is passed
    /// in and is not checked against the length of EstimatedLaps.
    /// </summary>
    public class EstimatedStint
    {
        public int StartingLapNumber { get; set; }
        public double StartTime { get; set; }
        public double EndTime { get; set; }
        public int NumberOfLaps { get; set; }
        public List<EstimatedLap> EstimatedLaps { get; set; }

        public EstimatedStint(double aStartTime, double anEndTime, int aNumberOfLaps, List<EstimatedLap> anEstimatedLaps)
        {
            StartTime = aStartTime;
            EndTime = anEndTime;
            NumberOfLaps = aNumberOfLaps;
            EstimatedLaps = anEstimatedLaps;

            // StartingLapNumber comes from the first lap and stays 0 for an empty list; a null
            // list fails at this check.
            if(EstimatedLaps.Count > 0)
            {
                StartingLapNumber = EstimatedLaps.First().LapNumber;
            }
        }

        public string ToString()
        {
            // A header line followed by one line per lap.
            string Estring = "Start: " + this.StartTime + " End: " + this.EndTime + " Laps: " + this.NumberOfLaps + ": ";
            foreach(var lap in EstimatedLaps)
            {
                Estring = Estring + "\n" + lap.ToString();
            }
            return Estring;
        }

        public EstimatedStint Clone()
        {
            // Copies every lap; the constructor recomputes StartingLapNumber.
            return new EstimatedStint(StartTime, EndTime, NumberOfLaps, EstimatedLaps.Select(x=> x.Clone()).ToList());
        }
    }

    /// <summary>
    /// One planned lap: overall lap number, number within its stint, elapsed time and lap time.
    /// </summary>
    public class EstimatedLap
    {
        public EstimatedLap(int aLapNumber, int aStintLapNumber, double anElapsedTime, double aLapTime)
        {
            LapNumber = aLapNumber;
            ElapsedTime = anElapsedTime;
            LapTime = aLapTime;
            StintLapNumber = aStintLapNumber;
        }

        public int LapNumber { get; set; }

        public int StintLapNumber { get; set; }
        public double ElapsedTime { get; set; }
        public double LapTime { get; set; }

        public override string ToString()
        {
            // Space-separated, with times to three decimals. For example, lap 12, stint lap 3,
            // 4567.8912 and 98.7654 print as "12 3 4567.891 98.765". The decimal separator follows
            // the current culture.
            return LapNumber.ToString() + " " + StintLapNumber.ToString() + " " + ElapsedTime.ToString("0.000") + " " + LapTime.ToString("0.000");
        }

        public EstimatedLap Clone()
        {
            return new EstimatedLap(LapNumber, StintLapNumber, ElapsedTime, LapTime);
        }
    }

    /// <summary>
    /// Bundles one estimate message per car into a single update for a control, using the item ID
    /// "All".
    /// </summary>
    public class FullFieldEstimatedTimeRemainingUIUpdateMessage : BaseUIUpdateMessage
    {
        public List<EstimatedTimeRemainingUIUpdateMessage> CarEstimatedTimingRemainingMessages { get; set; }
        public FullFieldEstimatedTimeRemainingUIUpdateMessage()
            :base("")
        {

        }

        /// <summary>
        /// Unlike the per-car messages, this one keeps the sender ID passed in.
        /// </summary>
        public FullFieldEstimatedTimeRemainingUIUpdateMessage(List<EstimatedTimeRemainingUIUpdateMessage> aCarEstimatedTimingRemainingMessages, Guid aTargetControlID, Guid aSenderID)
            : base("All", aTargetControlID, aSenderID)
        {
            CarEstimatedTimingRemainingMessages = aCarEstimatedTimingRemainingMessages;
        }

        public override IUIUpdateMessage Clone()
        {
            // Each car message is copied through its own Clone, and the list itself must not be
            // null. The cast holds because EstimatedTimeRemainingUIUpdateMessage.Clone builds that
            // type.
            List<EstimatedTimeRemainingUIUpdateMessage> clonedMessages = new List<EstimatedTimeRemainingUIUpdateMessage>();
            foreach(var anUpdateMessage in CarEstimatedTimingRemainingMessages)
            {
                clonedMessages.Add((EstimatedTimeRemainingUIUpdateMessage)anUpdateMessage.Clone());
            }
            return new FullFieldEstimatedTimeRemainingUIUpdateMessage(clonedMessages, TargetControlID, SenderID);
        }
    }
}
