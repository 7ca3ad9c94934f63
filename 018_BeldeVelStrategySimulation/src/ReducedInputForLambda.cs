/*
 * Gathers the inputs of a strategy simulation run into one object for Newtonsoft.Json: car state,
 * plans, session time, race length, car and race parameters, track status changes, step mode,
 * reusable tyres, and tyre spec and engine map lookups keyed by id. Most members carry short
 * JsonProperty keys, so renaming a key breaks reading JSON written with the old one. The
 * parameterless constructor lets the deserializer create the object and fill its members
 * afterwards.
 */
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BeldeVel.StrategySimulation
{
    public class ReducedInputForLambda
    {
        [JsonProperty("s")]
        public CarState State;

        [JsonProperty("p")]
        public List<StrategyPlan> Plans;

        [JsonProperty("st")]
        public double SessionTime;

        [JsonProperty("d")]
        public double RaceDuration;

        [JsonProperty("c")]
        public SimulationCarParameters CarParameters;

        [JsonProperty("r")]
        public SimulationRaceParameters RaceParameters;

        [JsonProperty("t")]
        public List<TrackStatusChange> TrackStatusChanges;

        [JsonProperty("sm")]
        public SimulatorStepMode StepMode;

        [JsonProperty("rf")]
        public List<TyreState> ReusableFront;

        [JsonProperty("rr")]
        public List<TyreState> ReusableRear;

        /// <summary>
        /// Both lookups are keyed by Guid, and Json.NET writes those keys as Guid strings in the
        /// JSON object.
        /// </summary>
        [JsonProperty("td")]
        public Dictionary<Guid, TyreSpecParameters> TyreSpecLookUp;

        [JsonProperty("ed")]
        public Dictionary<Guid, EngineMapParameters> EngMapLookUp;

        /// <summary>
        /// This field has no JsonProperty attribute, so Json.NET writes it, and TyresBlackList,
        /// under their own member names.
        /// </summary>
        public ResultType ResultType;
        public List<string> TyresBlackList { get; set; }

        /// <summary>
        /// Stores the given references directly. The lists and dictionaries stay shared with the
        /// caller, so later changes made through the caller's references show up here.
        /// </summary>
        public ReducedInputForLambda(CarState state, List<StrategyPlan> plans, double sessionTime, double raceDuration, SimulationCarParameters carParameters, SimulationRaceParameters raceParameters, List<TrackStatusChange> trackStatusChanges, SimulatorStepMode stepMode, List<TyreState> reusableFront, List<TyreState> reusableRear, Dictionary<Guid, TyreSpecParameters> tyreSpecLookUp, Dictionary<Guid, EngineMapParameters> engMapLookUp, ResultType resultType, List<string> tyresBlackList)
        {
            this.State = state;
            this.Plans = plans;
            this.SessionTime = sessionTime;
            this.RaceDuration = raceDuration;
            this.CarParameters = carParameters;
            this.RaceParameters = raceParameters;
            this.TrackStatusChanges = trackStatusChanges;
            this.StepMode = stepMode;
            this.ReusableFront = reusableFront;
            this.ReusableRear = reusableRear;
            this.TyreSpecLookUp = tyreSpecLookUp;
            this.EngMapLookUp = engMapLookUp;
            ResultType = resultType;
            TyresBlackList = tyresBlackList;
        }

        public ReducedInputForLambda()
        {
        }
    }
}
