/*
 * Holds race and track settings for the simulation: yellow flag and safety car timing, formation
 * laps, race length, pit lane time and track ratios at pit out and pit in, per-corner tyre usage
 * ratios, pit stop rule limits, expected full course yellow and safety car durations, and a tyre
 * count limit. Every property has a short JsonProperty key for Newtonsoft.Json. These keys must
 * stay stable for stored or sent JSON to load. The full constructor takes its twenty-five
 * arguments in the same order as the properties are declared.
 */
using Newtonsoft.Json;

namespace BeldeVel.StrategySimulation
{
    public class SimulationRaceParameters
    {
        [JsonProperty("ctrf")]
        public bool CanChangeTyresDuringRefuel { get; set; }
        [JsonProperty("fcylt")]
        public double FullCourseYellowLapTime { get; set; }
        [JsonProperty("fcys")]
        public double FullCourseYellowSpeed { get; set; }
        /// <summary>
        /// This is an integer count, like SafetyCarLapsUntilPitOpens, ExpectedSafetyCarDuration and
        /// MaximumTotalTyresUsed; the other numeric settings are doubles.
        /// </summary>
        [JsonProperty("fl")]
        public int FormationLaps { get; set; }
        /// <summary>
        /// ReducedInputForLambda carries its own RaceDuration next to this object, and nothing here
        /// keeps the two equal.
        /// </summary>
        [JsonProperty("rd")]
        public double RaceDuration { get; set; }
        [JsonProperty("sclt")]
        public double SafetyCarLapTime { get; set; }
        /// <summary>
        /// SimulationCarParameters has a property of the same name under the key csct, and each
        /// object keeps its own value.
        /// </summary>
        [JsonProperty("cscf")]
        public double CatchingSafetyCarFactor { get; set; }
        [JsonProperty("sclpo")]
        public int SafetyCarLapsUntilPitOpens { get; set; }
        [JsonProperty("tfpl")]
        public double TimeForPitLane { get; set; }
        [JsonProperty("tl")]
        public double TrackLength { get; set; }
        [JsonProperty("trpo")]
        public double TrackRatioAtPitOut { get; set; }
        [JsonProperty("trpi")]
        public double TrackRatioAtPitIn { get; set; }
        [JsonProperty("poltr")]
        public double PitOutLapTimeRatio { get; set; }
        [JsonProperty("piltr")]
        public double PitInLapTimeRatio { get; set; }
        /// <summary>
        /// There is one ratio per wheel, and FL, FR, RL, RR follow the same order in the properties
        /// and the constructor.
        /// </summary>
        [JsonProperty("tufl")]
        public double TyreUsageRatioFL { get; set; }
        [JsonProperty("tufr")]
        public double TyreUsageRatioFR { get; set; }
        [JsonProperty("turl")]
        public double TyreUsageRatioRL { get; set; }
        [JsonProperty("turr")]
        public double TyreUsageRatioRR { get; set; }
        [JsonProperty("bppo")]
        public bool BlancpainPitStopRules { get; set; }
        [JsonProperty("maxpo")]
        public double MaximumShortPitStop { get; set; }
        [JsonProperty("minpo")]
        public double MinimumLongPitStop { get; set; }
        [JsonProperty("maxst")]
        public double MaximumStintDuration { get; set; }
        /// <summary>
        /// The full course yellow duration is a double, while the safety car duration below is an
        /// int.
        /// </summary>
        [JsonProperty("efcyd")]
        public double ExpectedFullCourseYellowDuration { get; set; }
        [JsonProperty("escd")]
        public int ExpectedSafetyCarDuration { get; set; }
        [JsonProperty("mttu")]
        public int MaximumTotalTyresUsed { get; set; }
        /// <summary>
        /// Leaves all settings at zero or false, for deserialization or for assigning values later.
        /// </summary>
        public SimulationRaceParameters()
        {

        }

#pragma warning disable S107 // Methods should not have too many parameters
        /// <summary>
        /// Argument order matches the property declaration order exactly, so a positional call
        /// lines up field for field.
        /// </summary>
        public SimulationRaceParameters(bool canChangeTyresDuringRefuel, double fullCourseYellowLapTime, double fullCourseYellowSpeed, int formationLaps, double raceDuration, double safetyCarLapTime, double catchingSafetyCarFactor, int safetyCarLapsUntilPitOpens, double timeForPitLane, double trackLength, double trackRatioAtPitOut, double trackRatioAtPitIn, double pitOutLapTimeRatio, double pitInLapTimeRatio, double tyreUsageRatioFL, double tyreUsageRatioFR, double tyreUsageRatioRL, double tyreUsageRatioRR, bool blancpainPitStopRules, double maximumShortPitStop, double minimumLongPitStop, double maximumStintDuration, double expectedFullCourseYellowDuration, int expectedSafetyCarDuration, int maximumTotalTyresUsed)
#pragma warning restore S107 // Methods should not have too many parameters
        {
            this.CanChangeTyresDuringRefuel = canChangeTyresDuringRefuel;
            this.FullCourseYellowLapTime = fullCourseYellowLapTime;
            this.FullCourseYellowSpeed = fullCourseYellowSpeed;
            this.FormationLaps = formationLaps;
            this.RaceDuration = raceDuration;
            this.SafetyCarLapTime = safetyCarLapTime;
            this.CatchingSafetyCarFactor = catchingSafetyCarFactor;
            this.SafetyCarLapsUntilPitOpens = safetyCarLapsUntilPitOpens;
            this.TimeForPitLane = timeForPitLane;
            this.TrackLength = trackLength;
            this.TrackRatioAtPitOut = trackRatioAtPitOut;
            this.TrackRatioAtPitIn = trackRatioAtPitIn;
            this.PitOutLapTimeRatio = pitOutLapTimeRatio;
            this.PitInLapTimeRatio = pitInLapTimeRatio;
            this.TyreUsageRatioFL = tyreUsageRatioFL;
            this.TyreUsageRatioFR = tyreUsageRatioFR;
            this.TyreUsageRatioRL = tyreUsageRatioRL;
            this.TyreUsageRatioRR = tyreUsageRatioRR;
            this.BlancpainPitStopRules = blancpainPitStopRules;
            this.MaximumShortPitStop = maximumShortPitStop;
            this.MinimumLongPitStop = minimumLongPitStop;
            this.MaximumStintDuration = maximumStintDuration;
            this.ExpectedFullCourseYellowDuration = expectedFullCourseYellowDuration;
            this.ExpectedSafetyCarDuration = expectedSafetyCarDuration;
            this.MaximumTotalTyresUsed = maximumTotalTyresUsed;
        }
    }
}
