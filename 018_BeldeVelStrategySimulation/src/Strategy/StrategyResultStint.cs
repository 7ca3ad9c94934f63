/*
 * Records the outcome of one simulated stint: timing, fuel, tyres changed at the stop, engine map
 * and the laps driven. Constructors derive Time and FuelConsumed from the start and end values.
 * Computed properties summarise tyre changes and the average lap time, and these are left out of
 * JSON.
 */
using Newtonsoft.Json;

using System;
using System.Collections.Generic;
using System.Linq;

using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.State;

namespace BeldeVel.StrategySimulation.Strategy
{
    /// <summary>
    /// A stint entry in the StrategyResult
    /// </summary>
    [JsonObject]
    public class StrategyResultStint
    {
        /// <summary>
        /// Defaults to true; only the four-argument constructor overrides it, so the long
        /// constructor and Clone keep true.
        /// </summary>
        public bool TextCentered { get; set; } = true;

        /// <summary>
        /// Default Constructor
        /// </summary>
        public StrategyResultStint()
        {
        }

        /// <summary>
        /// Builds a bare timing entry with no laps, fuel or tyre data; Time is endTime minus
        /// startTime, so 100 to 160 gives 60. ToString copes with the null Laps this leaves.
        /// </summary>
        public StrategyResultStint(int numberOfLaps, double startTime, double endTime, bool textCentered)
        {
            this.NumberOfLaps = numberOfLaps;
            this.StartTime = startTime;
            this.EndTime = endTime;
            this.Time = endTime - startTime;
            this.TextCentered = textCentered;
        }

        /// <summary>
        /// Time and FuelConsumed are derived here rather than passed in: startFuel 80 and endFuel
        /// 12.5 give FuelConsumed 67.5. aGreenFC lands in FuelConsumption. CarState, StartLap,
        /// EndLap, LapsGreenSaving, TargetFuelConsumptionSaving, IsFCYStint and IsFuelStint are not
        /// set and must be assigned afterwards if needed.
        /// </summary>
        public StrategyResultStint(StrategyPlanStint planStint, int numberOfLaps, List<StrategyResultLap> laps, bool maximized, double startTime, double endTime, double startFuel, double endFuel, bool timedFill, Collections.TyreSet<string> tyreIds, Collections.TyreSet<bool> tyresChanged, Collections.TyreSet<System.Guid> tyreSpecsID, System.Guid engineMapId, Collections.TyreSet<bool> tyresReused, double aGreenFC, double fuelTime, double pitStopTime, eStrategyPlanType planType)
        {
            this.NumberOfLaps = numberOfLaps;
            this.Laps = laps;
            this.Maximized = maximized;
            this.StartTime = startTime;
            this.EndTime = endTime;
            this.Time = endTime - startTime;
            this.StartFuel = startFuel;
            this.EndFuel = endFuel;
            this.FuelConsumed = startFuel - endFuel;
            this.TimedFill = timedFill;
            this.TyreIds = tyreIds;
            this.TyresChanged = tyresChanged;
            this.TyreSpecsId = tyreSpecsID;
            this.EngineMapId = engineMapId;
            this.TyresReused = tyresReused;
            this.FuelConsumption = aGreenFC;
            this.FuelTime = fuelTime;
            this.PlanStint = planStint;
            this.PlanType = planType;
            this.PitStopTime = pitStopTime;
        }

        public CarState CarState { get; set; }
        public int NumberOfLaps { get; set; }
        public List<StrategyResultLap> Laps { get; set; }
        public bool Maximized { get; set; }
        public double StartTime { get; set; }
        public double EndTime { get; set; }
        public double Time { get; set; }
        public double StartFuel { get; set; }
        public double EndFuel { get; set; }
        public double FuelConsumed { get; set; }
        public bool TimedFill { get; set; }
        public Collections.TyreSet<string> TyreIds { get; set; }
        public Collections.TyreSet<bool> TyresChanged { get; set; }
        public Collections.TyreSet<System.Guid> TyreSpecsId { get; set; }
        public Guid EngineMapId { get; set; }
        public Collections.TyreSet<bool> TyresReused { get; set; }
        public int LapsGreenSaving { get; set; }
        public double TargetFuelConsumptionSaving { get; set; }
        public double FuelConsumption { get; set; }
        public bool IsFCYStint { get; set; }
        public bool IsFuelStint { get; set; }

        /// <summary>
        /// True when TyresChanged has no true entry, as with a TyreChangeSetConstraint.None
        /// pattern.
        /// </summary>
        [JsonIgnore]
        public bool IsSplash => !this.TyresChanged.Any(x => x);

        /// <summary>
        /// Counts the true entries, so a Lefts pattern gives 2.
        /// </summary>
        [JsonIgnore]
        public int NumberOfTyresChanged => TyresChanged.Where(x => x).Count();

        public double FuelTime { get; set; }

        public StrategyPlanStint PlanStint { get; set; }
        public eStrategyPlanType PlanType { get; set; }

        public double PitStopTime { get; set; }

        public int StartLap { get; set; }
        public int EndLap { get; set; }

        [JsonIgnore]
        public double AvgLapTime
        {
            get
            {
                // Averages only Normal laps and skips the first lap in the list: Normal laps of
                // 95, 90 and 92 s give 91. When no lap is left, 0 is returned instead of calling
                // Average on an empty sequence, which would throw.
                IEnumerable<double> helper = from x in this.Laps
                                             where x.LapType == LapType.Normal && x != this.Laps.FirstOrDefault()
                                             select x.Time;
                if (helper.Count() > 0)
                    return helper.Average();
                return 0;
            }
        }

        /// <summary>
        /// Shallow copy through the long constructor: Laps, the tyre sets and PlanStint are shared
        /// with the source, and Time and FuelConsumed are recomputed. CarState, StartLap, EndLap,
        /// the saving fields and the FCY and fuel flags return to their defaults.
        /// </summary>
        public StrategyResultStint Clone()
        {
            return new StrategyResultStint(this.PlanStint, this.NumberOfLaps, this.Laps, this.Maximized, this.StartTime, this.EndTime, this.StartFuel, this.EndFuel, this.TimedFill, this.TyreIds, this.TyresChanged, this.TyreSpecsId, this.EngineMapId, this.TyresReused,
                this.FuelConsumption, this.FuelTime, this.PitStopTime, this.PlanType);
        }

        public override string ToString()
        {
            // A header line with times, lap count and fuel, then one line per lap, all joined with
            // CRLF.
            return $"{StartTime} to {EndTime} ({Time} s) - {NumberOfLaps} laps - {FuelConsumed} L\r\n{string.Join("\r\n", Laps ?? new List<StrategyResultLap>())}";
        }
    }
}
