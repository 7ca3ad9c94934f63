/*
 * Runs a time-stepped race simulation for one car. A Track, a SafetyCars model built on it and a
 * Car built on both are created once, then set up again in that order before every run. Each
 * public entry point prepares a starting CarState and stint plan, calls Simulate and reads the
 * car's stint results. Simulate moves a shared clock forward by the smallest step any model asks
 * for, stepping track, safety cars and car in turn. SimulateStrategy may run the whole strategy a
 * second time when the car would finish in the pits, this time with a per-lap fuel target on the
 * last stint.
 */
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Models;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;


namespace BeldeVel.StrategySimulation
{
    public class Simulator
    {
        /// <summary>
        /// Extra time simulated past the race duration so the final lap can complete. The
        /// constructor replaces this default with two base lap times, e.g. 2 × 95 s = 190 s.
        /// </summary>
        private double _raceExtraDuration = 320;

        private Car _car;
        private Track _track;
        private SafetyCars _safetyCars;
        private Traffic _traffic;

        public const double EPSILON = 0.000001;

        /// <summary>
        /// The models hold references to each other: SafetyCars reads the track and Car reads both,
        /// so they must be built in this order. Traffic is not created.
        /// </summary>
        public Simulator(SimulationRaceParameters race, SimulationCarParameters car, List<TrackStatusChange> trackStatusChanges, SimulatorStepMode stepMode, Dictionary<Guid, TyreSpecParameters> aTyreSpecLookUp, Dictionary<Guid, EngineMapParameters> aEngMapLookUp, List<EngineMapDeltaParameters> deltaParameters = null)
        {
            _track = new Track(race, trackStatusChanges);
            _safetyCars = new SafetyCars(race, _track);
            _car = new Car(car, _track, _safetyCars, stepMode, aTyreSpecLookUp, aEngMapLookUp, deltaParameters); 
            _traffic = null;

            _raceExtraDuration = car.BaseLapTime * 2;
        }

        /// <summary>
        /// Starts a full strategy from the green flag with a full tank, fresh tyres of the first
        /// stint's specs labelled 0-1 to 0-4, and the first stint's engine map. Returns null for a
        /// plan with no stints.
        /// </summary>
        public StrategyResult SimulateStrategy(StrategyPlan strategy, bool isPlanner)
        {
            if (strategy.Stints.Count == 0)
                return null;

            var stint = strategy.Stints.First();

            var state = new CarState(false, 0.0, 0.0, 1, _car.Parameters.FuelTankCapacity, new TyreSet<TyreState>(
                new TyreState("0-1", stint.TyreSpecIds.FL, 0.0, 0.0, 0),
                new TyreState("0-2", stint.TyreSpecIds.FR, 0.0, 0.0, 0),
                new TyreState("0-3", stint.TyreSpecIds.RL, 0.0, 0.0, 0),
                new TyreState("0-4", stint.TyreSpecIds.RR, 0.0, 0.0, 0)), stint.EngineMapId, 0.0, 0.0);

            // Session time is 0, with the track's race duration, no reusable tyres, no forced pit
            // lap and an empty blacklist. useLaps is false on this path.
            return SimulateStrategy(strategy, state, 0.0, _track.Parameters.RaceDuration, null, null, ResultType.Unknown, false,int.MaxValue,new List<string>(), isPlanner);
        }
        /// <summary>
        /// Resumes a strategy from a given state and time. useLaps is true, there is no forced pit
        /// lap and isPlanner stays false.
        /// </summary>
        public StrategyResult SimulateStrategy(StrategyPlan strategy, CarState state, double sessionTime, double raceDuration,List<TyreState> reusableFronts, List<TyreState> reusableRears,ResultType aResultType,List<string> tyreBlackList)
        {
            return SimulateStrategy(strategy, state, sessionTime, raceDuration, reusableFronts, reusableRears, aResultType, true, int.MaxValue, tyreBlackList);
        }
        public StrategyResult SimulateStrategy(StrategyPlan strategy, CarState state, double sessionTime, double raceDuration, List<TyreState> reusableFronts, List<TyreState> reusableRears, ResultType aResultType, bool useLaps,int lapToPit,List<string> tyresBlackList,bool isPlanner = false)
        {
            bool isForceStop = false;
            // Each Setup resets a model for the same session time, in the order track, safety
            // cars, then car.
            _track.Setup(sessionTime, raceDuration);
            _safetyCars.Setup();
            _car.Setup(strategy, state, sessionTime, reusableFronts, reusableRears, lapToPit, tyresBlackList);

            Simulate(sessionTime, _track.Parameters.RaceDuration + _raceExtraDuration);

            // Kept so the first run's results can be returned if the re-run below gains no lap.
            var results = _car.StintResults;
            

            var lastStint = _car.StintResults.LastOrDefault();
            // A null last stint makes the lifted comparison false. If the last stint ends less
            // than one green lap before race end, the car counts as finishing in the pits unless
            // planning. For example, race 3600 s, stint end 3550 s and green lap 90 s give a gap
            // of 50 < 90.
            if (lastStint?.EndTime < _track.Parameters.RaceDuration)
            {
                //simulate one more to compute the fuel
                if ((_track.Parameters.RaceDuration - lastStint?.EndTime) < _car.GreenLapTime && !isPlanner)
                {
                    _car.FinishedInPits = true;
                }
                
            }

            // FinishedInPits can also have been set by the car during Simulate.
            if (_car.FinishedInPits)
            {
                isForceStop = true;

                var actS = lastStint.NumberOfLaps + 1;
                var last = _car.StintResults.Count() - 1;
                // Spreads the usable fuel over one more lap than the last stint ran. For example,
                // capacity 110, margin 2 and 26 laps give 108 / 27 = 4.0 per lap. The plan stint
                // is chosen by the index of the last result, so result stints and plan stints are
                // expected to line up.
                var fuelStepRaw = (_car.Parameters.FuelTankCapacity-_car.Parameters.FuelMargin) / actS;
                _car.UpdateSingleStintFuelSaving(strategy.Stints[last], fuelStepRaw);

                // The whole race is simulated again from the same inputs, with the fuel target
                // applied to that stint.
                _track.Setup(sessionTime, raceDuration);
                _safetyCars.Setup();
                _car.Setup(strategy, state, sessionTime, reusableFronts, reusableRears, lapToPit, tyresBlackList);

                Simulate(sessionTime, _track.Parameters.RaceDuration + _raceExtraDuration);
                strategy.Stints[last].GreenFuelConsumption = 0;
                var lastStintOneMore = _car.StintResults;

                // If no extra lap was gained, the fuel saving is reverted and the first run's
                // results are returned with the final flag true. Otherwise the re-run's results
                // replace them.
                if ((actS - 1) == lastStintOneMore.LastOrDefault().NumberOfLaps)
                {
                    _car.UpdateSingleStintFuelSaving(strategy.Stints[last], 0, true);
                    return new StrategyResult(strategy, results, aResultType, useLaps, isForceStop,true);
                }
                results = lastStintOneMore;
            }

            return new StrategyResult(strategy, results, aResultType, useLaps, isForceStop,false);
        }
        /// <summary>
        /// Simulates one stint from startTime, keeping the current race duration, and returns its
        /// result or null if none was recorded.
        /// </summary>
        public StrategyResultStint SimulateStint(double startTime,StrategyPlanStint stint,CarState state)
        {
            _track.Setup(startTime, _track.Parameters.RaceDuration);
            _safetyCars.Setup();
            _car.Setup(stint, state, startTime, new List<string>(), false);

            Simulate(startTime, _track.Parameters.RaceDuration + _raceExtraDuration);

            return _car.StintResults.FirstOrDefault();
        }
        /// <summary>
        /// Simulates a single stint on the given tyre specs and engine map from time 0 with a full
        /// tank, all four tyres marked as changed, and returns the first stint result or null.
        /// </summary>
        public StrategyResultStint MaximumStint(TyreSet<string> tyreSpecNames, TyreSet<Guid> tyreSpecId, Guid engineMapId)
        {
            var stint = new StrategyPlanStint(0, true, false, TyreSet<bool>.All(true), tyreSpecId, engineMapId, TyreSet<bool>.All(false), 0.0, 0.0, false, "", 0,false,0,0,false);

            var state = new CarState(false, 0.0, 0.0, 0, _car.Parameters.FuelTankCapacity, new TyreSet<TyreState>(
                new TyreState(tyreSpecNames.FL, tyreSpecId.FL, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.FR, tyreSpecId.FR, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.RL, tyreSpecId.RL, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.RR, tyreSpecId.RR, 0.0, 0.0,0)), engineMapId, 0.0, 0.0);

            _track.Setup(0, _track.Parameters.RaceDuration);
            _safetyCars.Setup();
            _car.Setup(stint, state, 0.0, new List<string>(), false);

            Simulate(0, _track.Parameters.RaceDuration + _raceExtraDuration);

            return _car.StintResults.FirstOrDefault();
        }
        /// <summary>
        /// Like the overload above, but starts at startTime with startFuel. The state's first flag
        /// is set when startTime is positive, the track is still set up from time 0, and the car's
        /// Setup gets true where the other overload passes false.
        /// </summary>
        public StrategyResultStint MaximumStint(double startTime, double startFuel, TyreSet<bool> tyresChanged, TyreSet<string> tyreSpecNames, TyreSet<Guid> tyreSpecId, Guid engineMapId)
        {
            var stint = new StrategyPlanStint(0, true, false, TyreSet<bool>.All(true), tyreSpecId, engineMapId, TyreSet<bool>.All(false), 0.0,0.0,false,"", 0,false,0,0,false);
            
            var state = new CarState(startTime > 0,0.0, 0.0,0, startFuel, new TyreSet<TyreState>(
                new TyreState(tyreSpecNames.FL, tyreSpecId.FL, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.FR, tyreSpecId.FR, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.RL, tyreSpecId.RL, 0.0, 0.0,0),
                new TyreState(tyreSpecNames.RR, tyreSpecId.RR, 0.0, 0.0,0)), engineMapId, 0.0, 0.0);

            _track.Setup(0, _track.Parameters.RaceDuration);
            _safetyCars.Setup();
            _car.Setup(stint, state, startTime, new List<string>(), true);

            Simulate(startTime, _track.Parameters.RaceDuration + _raceExtraDuration);

            return _car.StintResults.FirstOrDefault();
        }
        /// <summary>
        /// Each pass takes the smallest of the time left, the track's next step and the car's next
        /// step. For example, time 100, end 3800, track step 5 and car step 2.3 give a step of 2.3
        /// and a new time of 102.3. A car step of double.MaxValue ends the loop early, and
        /// CleanResults runs after the loop in every case.
        /// </summary>
        protected void Simulate(double startTime, double endTime)
        {
            double time = startTime;
         
            while (time < endTime)
            {               
                double timeStepForStint = endTime-time;
                double timeStepForTrack = _track.NextStep;
                double timeStepForCar = _car.NextStep;
                
                if (timeStepForCar == double.MaxValue)
                    break;
                
                timeStepForStint = Math.Min(timeStepForStint, timeStepForTrack);
                timeStepForStint = Math.Min(timeStepForStint, timeStepForCar);

                // Clamps the final step so time lands exactly on endTime.
                if (time + timeStepForStint > endTime || timeStepForStint == double.MaxValue)
                    timeStepForStint = endTime - time;

                time += timeStepForStint;

                // All three models get the same step and the new absolute time, in the order
                // track, safety cars, then car.
                _track.Step(timeStepForStint, time);
                _safetyCars.Step(timeStepForStint, time);                
                _car.Step(timeStepForStint, time);
            }

            _car.CleanResults();
        }
    }
}
