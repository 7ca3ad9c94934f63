/*
 * Holds per-car constants for the simulation: base lap time, fuel tank capacity, margin and
 * consumption factors, tyre warm-up, refuelling rate and hose time, and pit times for each tyre
 * change pattern. It has no logic of its own. The first twenty-one properties use short JSON keys
 * for Newtonsoft.Json. Name, TimeForThreeTyreChange, FuelInL and StartingFuel have no key
 * attribute and are written under their full names. The parameterless constructor leaves every
 * number at zero, Name null and FuelInL false.
 */
using Newtonsoft.Json;

namespace BeldeVel.StrategySimulation
{
    public class SimulationCarParameters
    {
        [JsonProperty("blt")]
        public double BaseLapTime { get; set; }
        [JsonProperty("ft")]
        public double FuelTankCapacity { get; set; }
        [JsonProperty("fm")]
        public double FuelMargin { get; set; }
        [JsonProperty("yfc")]
        public double YellowFuelConsumptionFactor { get; set; }
        [JsonProperty("flc")]
        public double FormationLapFuelConsumptionFactor { get; set; }
        [JsonProperty("fe")]
        public double FuelEffect { get; set; }
        [JsonProperty("twg")]
        public double TyreWarmupGradient { get; set; }
        /// <summary>
        /// This is a whole number of laps, the only integer among the JSON-mapped values.
        /// </summary>
        [JsonProperty("twl")]
        public int TyreWarmupNumberOfLaps { get; set; }
        [JsonProperty("ffr")]
        public double FuelFlowRate { get; set; }
        [JsonProperty("fhct")]
        public double FuelHoseConnectionTime { get; set; }
        /// <summary>
        /// Its key, csct, differs from the cscf key that SimulationRaceParameters uses for its own
        /// CatchingSafetyCarFactor, so the two values are stored separately.
        /// </summary>
        [JsonProperty("csct")]
        public double CatchingSafetyCarFactor { get; set; }
        [JsonProperty("tft")]
        public double TimeForFourTyreChange { get; set; }
        [JsonProperty("ttlt")]
        public double TimeForTwoLeftSideTyreChange { get; set; }
        [JsonProperty("ttrt")]
        public double TimeForTwoRightSideTyreChange { get; set; }
        [JsonProperty("tolt")]
        public double TimeForOneLeftSideTyreChange { get; set; }
        [JsonProperty("tort")]
        public double TimeForOneRightSideTyreChange { get; set; }
        [JsonProperty("tftt")]
        public double TimeForFrontTyreChange { get; set; }
        [JsonProperty("trt")]
        public double TimeForRearTyreChange { get; set; }
        [JsonProperty("wfc")]
        public double WarmupFuelConsumption { get; set; }
        [JsonProperty("gtfc")]
        public double GoToGridFuelConsumptionFactor { get; set; }
        [JsonProperty("wgtfc")]
        public double WarmupAndGoToGridFuelConsumption { get; set; }

        /// <summary>
        /// These four have no JsonProperty attribute, so renaming them changes their JSON names.
        /// </summary>
        public string Name { get; set; }
        public double TimeForThreeTyreChange { get; set; }
        public bool FuelInL { get; set; }
        public double StartingFuel { get; set; }

        /// <summary>
        /// Parameter order differs from property order: timeThreeTyres comes right after
        /// timeFourTyres, before the side and axle times. Callers passing arguments by position
        /// must follow this list, not the property list.
        /// </summary>
        public SimulationCarParameters(double baseLT, double fuelTCapacity, double fuelMargin, double yellowfuelconsumptionFactor, double formationLapFC, double fuelEffect, double tyreWarmupGradient, int tyreWarmupNL, double fuelFlowRate, double fuelHoseConnectionTime, double catchingSCFactor, double timeFourTyres, double timeThreeTyres, double timeTyresLeft, double timeTyresRight, double timeOneTyreLeft, double timeOneTyreRight, double timeFrontTyres, double timeRearTyres, double warmupFuelC, double gotogridFuelC, double warmupGoToGridFuelC, string name, bool fuelInL, double startingFuel)
        {
            this.BaseLapTime = baseLT;
            this.FuelTankCapacity = fuelTCapacity;
            this.FuelMargin = fuelMargin;
            this.YellowFuelConsumptionFactor = yellowfuelconsumptionFactor;
            this.FormationLapFuelConsumptionFactor = formationLapFC;
            this.FuelEffect = fuelEffect;
            this.TyreWarmupGradient = tyreWarmupGradient;
            this.TyreWarmupNumberOfLaps = tyreWarmupNL;
            this.FuelFlowRate = fuelFlowRate;
            this.FuelHoseConnectionTime = fuelHoseConnectionTime;
            this.CatchingSafetyCarFactor = catchingSCFactor;
            this.TimeForFourTyreChange = timeFourTyres;
            this.TimeForTwoLeftSideTyreChange = timeTyresLeft;
            this.TimeForTwoRightSideTyreChange = timeTyresRight;
            this.TimeForOneLeftSideTyreChange = timeOneTyreLeft;
            this.TimeForOneRightSideTyreChange = timeOneTyreRight;
            this.TimeForFrontTyreChange = timeFrontTyres;
            this.TimeForRearTyreChange = timeRearTyres;
            // Assigned here even though it is the thirteenth parameter, which is easy to misplace
            // when adding parameters.
            this.TimeForThreeTyreChange = timeThreeTyres;
            this.WarmupFuelConsumption = warmupFuelC;
            this.GoToGridFuelConsumptionFactor = gotogridFuelC;
            this.WarmupAndGoToGridFuelConsumption = warmupGoToGridFuelC;
            this.Name = name;
            this.FuelInL = fuelInL;
            this.StartingFuel = startingFuel;
        }

        /// <summary>
        /// Lets an object be created empty and filled property by property, as Json.NET does.
        /// </summary>
        public SimulationCarParameters()
        {
        }
    }
}
