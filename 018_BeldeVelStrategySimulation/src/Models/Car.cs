/*
 * Simulates one car running a strategy plan through a race in variable time steps, tracking
 * distance in laps, fuel, tyre age, a lap-time model, pit stops, and lap and stint results. Setup
 * with a plan fills the reusable tyre pools and calls the per-stint Setup, which loads a CarState
 * and computes the first pit-in target and NextStep. The caller then calls Step repeatedly with a
 * step no larger than NextStep. Step routes to StepOnTrack or StepInPit, and both refresh
 * performance, the pit-in distance and NextStep. Lap time changes linearly per lap, which
 * TimeToDistance and DistanceToTime convert between seconds and laps. A NextStep of
 * double.MaxValue marks the car as finished or halted, and CleanResults must run afterwards to
 * fill StintResults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.State;
using BeldeVel.StrategySimulation.Strategy;

namespace BeldeVel.StrategySimulation.Models;

public class Car
{
    private SimulatorStepMode _stepMode;
    public SimulationCarParameters Parameters;
    private SafetyCars _safetyCars;
    private Track _Track;

    /// <summary>
    /// Lap by which the first stint must pit. int.MaxValue leaves it unbounded, and GetLapToPit
    /// only passes it on while the plan's first stint is current.
    /// </summary>
    private int _lapToPit = int.MaxValue;
    // Strategy pointers
    private StrategyPlan _strategy;
    private StrategyPlanStint _stint;
    private eStrategyPlanType _strategyType;
	/// <summary>
	/// One slot per stint, filled in order by RecordStintResult at index _stintCount. Setup sizes
	/// it to the plan's stint count, or to one slot with no plan.
	/// </summary>
	private StrategyResultStint[] _stintResultsArray;

    // Model variables
    private int _stintCount;
    private List<StrategyResultLap> _lapResults;
    /// <summary>
    /// Whole lap where the last lap result was taken. In normal step mode a new result is written
    /// once Distance is at least 1.0 past it.
    /// </summary>
    private int _lastLapResult;

    private Dictionary<Guid, TyreSpecParameters> _tyreSpecsLookUp;
    private Dictionary<Guid, EngineMapParameters> _engMapLookUp;

    public bool FinishedInPits;

    private List<EngineMapDeltaParameters> _deltaParameters;

    // Calculated variables
    public List<TyreState> ReusableFrontTyres { get; } = new List<TyreState>();
    public List<TyreState> ReusableRearTyres { get; } = new List<TyreState>();

    // Private working variables
    private bool _inFirstStint;
    /// <summary>
    /// Fuel cap per stop when the track's pit-stop rules flag is set, from
    /// CalculateMaximimumLimitedFuel. double.MaxValue means no cap.
    /// </summary>
    private double _maximumLimitedFuel = double.MaxValue;
    /// <summary>
    /// Set during a timed fill when the fuel to the finish fits in one tank. While it is true, the
    /// green in-lap slowdown is skipped.
    /// </summary>
    private bool _isLastStop;

    // Updated variables
    private TyreSet<TyreState> _tyres;
    private TyreSet<string> _tyresNames;
    private TyreSet<TyreSpecParameters> _tyreSpecParameters;
    private List<string> _tyresBlackList;
    private double _currentGreenConsumption;
    private double _engineLapTimeDelta;
    /// <summary>
    /// Number of tyres the current stint changes, refreshed only by CalculateMaximimumLimitedFuel.
    /// Above one, it triggers the minimum long stop in UpdatePitOutTime.
    /// </summary>
    private int _stintTyresChanged = 4;
    private bool _shouldUseWarmup;

    /// <summary>
    /// Lap-time penalty per remaining warm-up lap, weighted by the usage ratios of the tyres the
    /// stint changes.
    /// </summary>
    private double _warmup;

    public Car(SimulationCarParameters parameters, Track track, SafetyCars safetyCars, SimulatorStepMode stepMode, Dictionary<Guid, TyreSpecParameters> aTyreSpecLookUp, Dictionary<Guid, EngineMapParameters> aEngineMapLookUp, List<EngineMapDeltaParameters> deltaParameters)
    {
        this._stepMode = stepMode;
        this.Parameters = parameters;
        this._Track = track;
        this._safetyCars = safetyCars;
        this.StintResults = new List<StrategyResultStint>();
        this._lapResults = new List<StrategyResultLap>();

        this._tyreSpecsLookUp = aTyreSpecLookUp;
        this._engMapLookUp = aEngineMapLookUp;
        
        // Sorted ascending by Target once here, before any fuel-saving interpolation reads them. A
        // null list stays null.
        this._deltaParameters = deltaParameters?.OrderBy(x => x.Target).ToList();
    }

    public bool InPit { get; protected set; }
    public double PlannedPitInDistance { get; protected set; }
    public double PitInDistance { get; protected set; }
    public double CorrectedPitInDistance { get; protected set; }
    public double PitOutTime { get; protected set; }
    public double FuelToAdd { get; protected set; }
    public double Distance { get; protected set; }
    public double StintDistance { get; protected set; }
    public int StintCount { get; protected set; }
    public double FuelRemaining { get; protected set; }
    public double StintStartFuel { get; protected set; }
    public int StintStartLaps { get; protected set; }
    public double StintStartTime { get; protected set; }
    public double LapStartTime { get; protected set; }
    public double GreenLapTime { get; protected set; }
    public double GreenLapTimeChangePerLap { get; protected set; }
    public double ExpectedLapTime { get; protected set; }
    public double CurrentLapTime { get; protected set; }
    public double CurrentLapTimeChangePerLap { get; protected set; }
    public double CurrentFuelConsumption { get; protected set; }
    public bool CaughtSafetyCar { get; protected set; }
    public double FuelTime { get; protected set; }
    public double PitStopTime { get; protected set; }
    public double NextStep { get; protected set; }

    public List<StrategyResultStint> StintResults { get; private set; }

    /// <summary>
    /// Stores the plan and its type, then adds the given reusable tyres minus blacklisted names to
    /// the pools. It records the first-stint lap cap and runs the per-stint Setup on the plan's
    /// first stint. The pools are appended to, not cleared.
    /// </summary>
    public void Setup(StrategyPlan strategy,
        CarState state,
        double currentTime, 
        List<TyreState> reusableFronts,
        List<TyreState> reusableRears,
        int lapToPit,
        List<string> tyresBlackList)
	{
		this._strategy = strategy;

        if (this._strategy != null)
        {
            this._strategyType = this._strategy.PlanType;
		}

		this.FinishedInPits = false;

        // Setup the reusable tyres from the stint usage
        if (reusableFronts != null)
        {
            foreach (var tyre in reusableFronts)
            {
                if (!tyresBlackList.Contains(tyre.Name))
                {
                    this.ReusableFrontTyres.Add(new TyreState(tyre));
                }
            }
        }

        if (reusableRears != null)
        {
            foreach (var tyre in reusableRears)
            {
                if (!tyresBlackList.Contains(tyre.Name))
                {
                    this.ReusableRearTyres.Add(new TyreState(tyre));
                }
            }
        }

        this._lapToPit = lapToPit;
        this.Setup(strategy.Stints.First(), state, currentTime, tyresBlackList, false);
	}

    /// <summary>
    /// Loads a CarState for the given stint and derives tyres, green consumption, start fuel, fuel
    /// saving, the lap-time model, the pit-in target and NextStep. It then resets recorded results.
    /// Tyres come from the state only when on track or when resetTyres is true.
    /// </summary>
    public void Setup(StrategyPlanStint stint,
        CarState state,
        double currentTime,
        List<string> tyresBlackList,
        bool resetTyres = false)
    {
        this._stint = stint;

        this.UpdateWarmUpValues();

        this._inFirstStint = false;
        this._isLastStop = false;

        // The fuel cap depends on which tyres this stint changes, so it is recomputed after _stint
        // is set.
        if (this._Track.Parameters.BlancpainPitStopRules)
        {
            this._maximumLimitedFuel = this.CalculateMaximimumLimitedFuel();
        }

        this.InPit = state.InPit;
        this.Distance = state.Distance < 0.0 ? 0.0 : state.Distance;
        this.StintDistance = state.StintDistance < 0.0 ? 0.0 : state.StintDistance;
        this.StintCount = state.StintCount;
        this.StintStartTime = state.StintStartTime;
        this.LapStartTime = state.LapStartTime;

        this._tyresBlackList = tyresBlackList;

        // If we are not in the pit then we need to set up the tyres from the state, except if tyres need resetting (Nortavel and new race)
        if (!this.InPit || resetTyres)
        {
	        // Defaults for any corner the state leaves null: zero-age tyres of the stint's spec,
	        // named "1-1" to "1-4" for FL, FR, RL, RR.
	        TyreState fl = new TyreState("1-1", stint.TyreSpecIds[0], 0, 0, 0);
	        TyreState fr = new TyreState("1-2", stint.TyreSpecIds[1], 0, 0, 0);
	        TyreState rl = new TyreState("1-3", stint.TyreSpecIds[2], 0, 0, 0);
	        TyreState rr = new TyreState("1-4", stint.TyreSpecIds[3], 0, 0, 0);

	        if (state.Tyres.FL != null)
	        {
		        fl = new TyreState(state.Tyres.FL);
	        }

	        if (state.Tyres.FR != null)
	        {
		        fr = new TyreState(state.Tyres.FR);
	        }

	        if (state.Tyres.RL != null)
	        {
		        rl = new TyreState(state.Tyres.RL);
	        }

	        if (state.Tyres.RR != null)
	        {
		        rr = new TyreState(state.Tyres.RR);
	        }
	        
	        this._tyres = new TyreSet<TyreState>(fl, fr, rl, rr);

	        this._tyresNames = new TyreSet<string>(this._tyres.FL.Name, this._tyres.FR.Name, this._tyres.RL.Name, this._tyres.RR.Name);
	        this._tyreSpecParameters = new TyreSet<TyreSpecParameters>(
		        this._tyreSpecsLookUp[this._tyres.FL.SpecId],
		        this._tyreSpecsLookUp[this._tyres.FR.SpecId],
		        this._tyreSpecsLookUp[this._tyres.RL.SpecId],
		        this._tyreSpecsLookUp[this._tyres.RR.SpecId]);
        }

        // Consumption from the state's engine map reduced by the stint's saving percent; e.g. 3.0
        // per lap at 5% gives 2.85. UpdateStintFuelSaving below may replace it.
        this._currentGreenConsumption =
            this._engMapLookUp[state.EngineMapId].GreenFuelConsumption * (1.0 - this._stint.FuelSaving / 100.0);
        this._engineLapTimeDelta = this._engMapLookUp[state.EngineMapId].LapTimeDelta;
        this.FuelRemaining = this.StintStartFuel = state.FuelRemaining;
        
        // If stint is the first stint, handle variable fuel loads
        if (currentTime <= 0.0)
        {
            // A current time at or before zero marks the race start, where the configured starting
            // fuel replaces the state's fuel.
            var stintStartFuel = this.Parameters.StartingFuel;

            // Account for if Starting fuel isnt set to a usabable value, fallback to previous logic
            if (stintStartFuel == 0.0 || stintStartFuel > this.Parameters.FuelTankCapacity)
            {
                // Fallback: tank less warm-up/grid fuel and formation-lap fuel. E.g. tank 100,
                // warm-up 2, factor 0.5, 3.0 per lap and 1 formation lap give 100 - 2 - 1.5 =
                // 96.5.
                stintStartFuel = this.Parameters.FuelTankCapacity -
                                 this.Parameters.WarmupAndGoToGridFuelConsumption -
                                 this.Parameters.FormationLapFuelConsumptionFactor *
                                 this._currentGreenConsumption *
                                 this._Track.Parameters.FormationLaps;
            }

            this.FuelRemaining = this.StintStartFuel = stintStartFuel;

            // Update _inFirstStint
            this._inFirstStint = true;
        }

        // Handle dynamic stint fuel saving
        this.UpdateStintFuelSaving();

        if (!this.InPit)
        {
            // A car joining mid-race with no distance is placed at the pit exit point of lap zero,
            // and its stint and lap clocks start now.
            if (currentTime > 0 && this.Distance == 0)
            {
                this.StintStartTime = this.LapStartTime = currentTime;
                this.Distance = this.StintDistance = this._Track.Parameters.TrackRatioAtPitOut;
            }

            this.UpdateGreenPerformance(true);
            // Under green the stint ends on a lap boundary, otherwise at the pit-in point. E.g.
            // Distance 3.4, 20 laps and ratio 0.9 under yellow give 3 + 20 - 0.1 = 22.9.
            var ratioAtPit = this._Track.Status == TrackStatus.Green
                ? 1.0
                : this._Track.Parameters.TrackRatioAtPitIn;
            this.PlannedPitInDistance = Math.Floor(this.Distance) + this._stint.NumberOfLaps - (1.0 - ratioAtPit);
            // UpdatePitInDistance bounds the planned target by fuel, the lap cap and stint time.
            // It must run before UpdateNextStep, which reads PitInDistance.
            this.UpdatePitInDistance(currentTime, this._lapToPit);
            this.UpdateNextStep(currentTime);
        }
        else
        {
            // Starting in the pit always fills to capacity, and the car waits until PitOutTime.
            this.FuelToAdd = this.Parameters.FuelTankCapacity - this.FuelRemaining;
            this.UpdatePitOutTime(currentTime);
            this.NextStep = this.PitOutTime;
            this.NextStep = this.PitOutTime - currentTime;
        }

        this.StintResults.Clear();

        this._stintCount = 0;
        if (this._strategy != null)
        {
            this._stintResultsArray = new StrategyResultStint[this._strategy.Stints.Count];
        }
        else
        {
            this._stintResultsArray = new StrategyResultStint[1];
        }

        this._lapResults = new List<StrategyResultLap>();
        this._lastLapResult = (int)Math.Floor(this.Distance);
    }

    /// <summary>
    /// Advances the car by step seconds. A step above NextStep throws, and NaN or infinite steps
    /// return without changing anything.
    /// </summary>
    public void Step(double step, double currentTime)
    {
        if (double.IsNaN(step) || double.IsInfinity(step))
        {
            return;
        }
        
        if (step > this.NextStep)
        {
            throw new ArgumentOutOfRangeException(nameof(step), step, $"Step exceeds the current maximum step of {this.NextStep} s.");
        }

        if (this.InPit)
        {
            this.StepInPit(step, currentTime);
        }
        else
        {
            this.StepOnTrack(step, currentTime);
        }
    }

    /// <summary>
    /// Returns the stint after currentStint, or null with no plan, for a stint not in the plan
    /// (IndexOf gives -1, so the index is 0), or after the last stint.
    /// </summary>
    private StrategyPlanStint GetNextStint(StrategyPlanStint currentStint)
    {
        if (this._strategy == null)
        {
	        return null;
        }
        var stintIndex = this._strategy.Stints.IndexOf(currentStint) + 1;

        if (stintIndex == 0 || stintIndex == this._strategy.Stints.Count)
        {
	        return null;
        }

        this._inFirstStint = false;

        return this._strategy.Stints[stintIndex];
    }

    /// <summary>
    /// Moves the car by the distance the current model gives for step seconds, burns fuel and ages
    /// tyres. It then either continues the stint or, at CorrectedPitInDistance, enters the pit and
    /// prepares the next stint.
    /// </summary>
    private void StepOnTrack(double step, double currentTime)
    {
	    var distanceCovered = this.TimeToDistance(step);
	    this.Distance += distanceCovered;
	    this.StintDistance += distanceCovered;

	    this.FuelRemaining -= distanceCovered * this.CurrentFuelConsumption;
	    // Running dry closes the stint with what was recorded and halts the car by making NextStep
	    // unreachable.
	    if (this.FuelRemaining < 0.0)
	    {
		    this.RecordStintResult(currentTime);
		    this.NextStep = double.MaxValue;
		    return;
	    }

        // Tyres wear only when the previous status was green or while chasing an uncaught safety
        // car. Age grows by distance times the corner's usage ratio; e.g. 0.5 laps at ratio 1.2
        // adds 0.6.
        if (this._Track.PreviousStatus == TrackStatus.Green ||
            (this._Track.Status == TrackStatus.SafetyCar && !this.CaughtSafetyCar))
        {
            for (var tyreIndex = 0; tyreIndex < 4; tyreIndex++)
            {
                var currentTyre = this._tyres[tyreIndex];
                var ageAdjustment = distanceCovered * this._Track.TyreUsageRatios[tyreIndex];
                currentTyre.Age += ageAdjustment;
                currentTyre.StintAge += ageAdjustment;

                var maxEnergy = this._tyreSpecParameters[tyreIndex].MaxEnergy;
                // A tyre past a positive MaxEnergy halts the car without recording a stint. A
                // MaxEnergy of zero or below disables the check.
                if (maxEnergy > 0 && currentTyre.Age > maxEnergy)
                {
                    this.NextStep = double.MaxValue; // stop simulation to free up cpu cycles
                    return;
                }
            }
        }
        
        // Past the race duration this branch runs even at the pit point, so race end takes
        // priority over pitting.
        if (this.Distance < this.CorrectedPitInDistance || currentTime > this._Track.RaceDuration)
        {
            this.CaughtSafetyCar = false;
            if (this._Track.Status == TrackStatus.SafetyCar && !this.CaughtSafetyCar &&
                this._safetyCars.CaughtSafetyCar(this.Distance - Math.Floor(this.Distance)))
            {
                this.CaughtSafetyCar = true;
            }

            // Just after turning green, the model is rebuilt from fuel and tyres. Otherwise
            // GreenLapTime drifts by distance times the per-lap change, e.g. 0.25 laps at +0.08 s
            // adds 0.02 s.
            if (this._Track.StatusChanged && this._Track.Status == TrackStatus.Green)
            {
                this.UpdateGreenPerformance(false);
            }
            else
            {
                this.GreenLapTime += distanceCovered * this.CurrentLapTimeChangePerLap;
            }

            // After the race duration the final lap (normal mode only) and the stint are recorded
            // and the car stops.
            if (currentTime > this._Track.RaceDuration)
            {
                // Add final lap result if normal step mode
                if (this._stepMode == SimulatorStepMode.NormalStep)
                {
                    this.RecordLapResult(LapType.Normal, currentTime);
                }

                this.RecordStintResult(currentTime);
                this.NextStep = double.MaxValue;
                
                return;
            }

            if (this._stepMode == SimulatorStepMode.NormalStep && this.Distance - this._lastLapResult >= 1.0)
            {
                // The first lap completed after leaving the pit is labelled as a pit-out lap:
                // stint distance up to 1.5, outside the race's opening laps.
                if (this.StintDistance <= 1.5 && this.Distance > 1.5)
                {
                    this.RecordLapResult(LapType.PitOut, currentTime);
                }
                else
                {
                    this.RecordLapResult(LapType.Normal, currentTime);
                }
            }

            this.UpdateCurrentPerformance();
            this.UpdatePitInDistance(currentTime, this.GetLapToPit());
            this.UpdateNextStep(currentTime);

            return;
        }
        
        // ON PIT IN
        if (this._safetyCars.PitOpen)
        {
            // The in lap and stint are recorded before _stint is replaced, so the result holds the
            // finished stint's data.
            this.InPit = true;

            if (this._stepMode == SimulatorStepMode.NormalStep)
            {
                this.RecordLapResult(LapType.PitIn, currentTime);
            }

            this.RecordStintResult(currentTime);

            var nextStint = this.GetNextStint(this._stint);
            // With no next stint the car stays in the pit, halted with both NextStep and
            // PitOutTime at double.MaxValue.
            if (nextStint != null)
            {
                var oldStint = this._stint;
                this._stint = nextStint;
                if (this._engMapLookUp.ContainsKey(this._stint.EngineMapId))
                {
                    this._engineLapTimeDelta = this._engMapLookUp[this._stint.EngineMapId].LapTimeDelta;
                }


                // Warm-up weighting and the fuel cap depend on which tyres the new stint changes,
                // so both are recomputed now.
                this.UpdateWarmUpValues();
                
                if (this._Track.Parameters.BlancpainPitStopRules)
                {
                    this._maximumLimitedFuel = this.CalculateMaximimumLimitedFuel();
                }

                // Change tyres
                for (var tyreIndex = 0; tyreIndex < 4; tyreIndex++)
                {
                    // Corners are indexed 0 to 3 as FL, FR, RL, RR. Every tyre's stint age
                    // restarts at the stop.
                    var tyre = this._tyres[tyreIndex];
                    tyre.StintAge = 0;

                    TyreState newTyre;
                    // For a changed corner, a copy of the outgoing tyre is taken for the pool
                    // first. The corner then gets a new tyre or the pool's least-aged tyre.
                    if (this._stint.TyresChanged[tyreIndex])
                    {
                        // Move old tyre to reusable tyres if not too old and full energy
                        newTyre = new TyreState(tyre);

                        if (!this._stint.TyresReused[tyreIndex])
                        {
                            tyre.SpecId = this._stint.TyreSpecIds[tyreIndex];
                            tyre.Age = 0;
                            tyre.StintCount = 0;
                            // New tyres are named by the coming stint and corner; e.g. StintCount
                            // 2 on the front right gives "3-2".
                            tyre.Name = this.StintCount + 1 + "-" + (tyreIndex + 1);
                        }
                        else
                        {
                            // Corners 0 and 1 draw from the front pool, 2 and 3 from the rear. An
                            // empty pool halts the car because the plan cannot be fitted.
                            if (tyreIndex == 0 || tyreIndex == 1)
                            {
                                if (this.ReusableFrontTyres.Count() == 0)
                                {
                                    // Can't change tyres as no tyres available
                                    this.NextStep = double.MaxValue; // stop simulation to save cpu cycles
                                    return;
                                }
                                
                                var tyreToReuse = this.ReusableFrontTyres.OrderBy(t => t.Age).First();
                                this.ReusableFrontTyres.Remove(tyreToReuse);
                                tyre = tyreToReuse;
                            }
                            else
                            {
                                if (this.ReusableRearTyres.Count() == 0)
                                {
                                    this.NextStep = double.MaxValue;
                                    return;
                                }
                                
                                var tyreToReuse = this.ReusableRearTyres.OrderBy(t => t.Age).First();
                                this.ReusableRearTyres.Remove(tyreToReuse);
                                tyre = tyreToReuse;
                            }

                            tyre.StintCount++;
                            this._tyres[tyreIndex] = tyre;
                        }
                        
                        
                        // The outgoing tyre returns to its axle's pool only if it ran at most one
                        // stint, was not itself taken from the pool last stint, and is not
                        // blacklisted.
                        if (newTyre.StintCount <= 1 && !oldStint.TyresReused[tyreIndex])
                        {
                            // Only add to reusable tyres if it hasnt been used in a previous stint, or same stint as the back to back tyre
                            if (tyreIndex == 0 || tyreIndex == 1)
                            {
                                if (!this._tyresBlackList.Contains(newTyre.Name))
                                {
                                    this.ReusableFrontTyres.Add(newTyre);
                                }
                            }
                            else
                            {
                                if (!this._tyresBlackList.Contains(newTyre.Name))
                                {
                                    this.ReusableRearTyres.Add(newTyre);
                                }
                            }
                        }

                        this._tyresNames[tyreIndex] = tyre.Name;
                        this._tyreSpecParameters[tyreIndex] = this._tyreSpecsLookUp[tyre.SpecId];
                    }
                    else
                    {
                        // A kept tyre with a blacklisted name halts the car. Otherwise it carries
                        // over with its stint count raised.
                        if (this._tyresBlackList.Contains(tyre.Name))
                        {
                            this.NextStep = double.MaxValue;
                            return;
                        }

                        tyre.StintCount++;
                    }
                }

                // A positive stint consumption overrides the engine map's. Either one is reduced
                // by the stint's saving percent.
                if (this._stint.GreenFuelConsumption > 0.0)
                {
                    this._currentGreenConsumption = this._stint.GreenFuelConsumption * (1.0 - this._stint.FuelSaving / 100.0);
                }
                else
                {
                    this._currentGreenConsumption =
                        this._engMapLookUp[this._stint.EngineMapId].GreenFuelConsumption *
                        (1.0 - this._stint.FuelSaving / 100.0);
                }

                this.UpdateGreenPerformance(false);

                // Add fuel
                if (!this._stint.TimedFill)
                {
                    this.FuelToAdd = this.Parameters.FuelTankCapacity - this.FuelRemaining;
                }
                else
                {
                    // Timed fill: estimate the fuel needed to the finish or the stint's limit,
                    // then top up only that plus the margin.
                    var fuelToEnd = this.Parameters.FuelTankCapacity;
                    double timeRemaining = this._Track.RaceDuration - currentTime;
                    var distanceRemaining = TimeToDistance(Math.Max(timeRemaining, 0d), this.Parameters.BaseLapTime, this.GreenLapTimeChangePerLap);
                    // Laps to the finish rounded up to a whole lap, times consumption, plus
                    // margin. E.g. Distance 40.2 and 19.7 laps left give 60 - 40.2 = 19.8 laps; at
                    // 3.0 per lap with margin 2 that is 61.4.
                    var fuelToLastStop = (Math.Ceiling(Math.Round(this.Distance + distanceRemaining, 1)) - this.Distance) * this._currentGreenConsumption + this.Parameters.FuelMargin;

                    this._isLastStop = fuelToLastStop <= this.Parameters.FuelTankCapacity;

                    // A non-maximising stint carries only enough for its planned laps or the
                    // finish, whichever is less, capped at the tank.
                    if (!this._stint.Maximize && !this._stint.UseFullTank)
                    {
	                    fuelToEnd = Math.Min(this._stint.NumberOfLaps * this._currentGreenConsumption, fuelToEnd);
	                    fuelToEnd = Math.Min(fuelToEnd, fuelToLastStop);
                    }
                    else if (this._Track.Parameters.MaximumStintDuration > 0.0 && this._Track.Parameters.BlancpainPitStopRules)
                    {
	                    // Under a stint time limit, a maximising stint carries fuel for the laps
	                    // it can drive in MaximumStintDuration minutes.
	                    fuelToEnd = Math.Min(TimeToDistance(this._Track.Parameters.MaximumStintDuration * 60.0, this.GreenLapTime, this.GreenLapTimeChangePerLap) * this._currentGreenConsumption, fuelToEnd);
                    }
                    // Auto one more lap if cannot achieve same lap time before end while saving fuel
                    else if (8.0 * this.GreenLapTimeChangePerLap * timeRemaining + Math.Pow(this.GreenLapTimeChangePerLap - 2.0 * this.GreenLapTime, 2.0) < 0.0)
                    {
                        // Reached when 8bt + (b - 2a)² < 0, with a the green lap time, b its
                        // per-lap change and t the time left, i.e. when TimeToDistance has no real
                        // root. The 1.2-tank request is cut back to a full tank below.
                        fuelToEnd = this.Parameters.FuelTankCapacity * 1.2;
                    }
                    else
                    {
	                    fuelToEnd = fuelToLastStop;
                    }

                    // The top-up is the target plus margin less the fuel left, never negative. It
                    // is clipped to exactly fill the tank if it would overfill, or set to fill it
                    // when the stint forces a full tank.
                    this.FuelToAdd = Math.Max(fuelToEnd + this.Parameters.FuelMargin - this.FuelRemaining, 0.0);
                    if (this.FuelRemaining + this.FuelToAdd > this.Parameters.FuelTankCapacity || this._stint.ForceFullTank)
                    {
	                    this.FuelToAdd = this.Parameters.FuelTankCapacity - this.FuelRemaining;
                    }

                    // A short fill time removes that many seconds of flow from the top-up. A
                    // negative result halts the car.
                    if (!this._stint.UseFullTank && this._stint.ShortFillTime > 0.0)
                    {
	                    this.FuelToAdd -= this._stint.ShortFillTime * this.Parameters.FuelFlowRate;
	                    if (this.FuelToAdd < 0.0)
	                    {
		                    this.NextStep = double.MaxValue;
		                    return;
	                    }
                    }
                }

                if (this._Track.Parameters.BlancpainPitStopRules)
                {
                    this.FuelToAdd = Math.Min(this.FuelToAdd, this._maximumLimitedFuel);
                }

                // Update pit out time
                this.UpdatePitOutTime(currentTime);
                this.NextStep = this.PitOutTime - currentTime;
                
                return;
            }

            // If last stop, just stop the driver at that stop
            this.NextStep = this.PitOutTime = double.MaxValue;
            
            return;
        }
        
        // Force to go to the next lap
        this.PlannedPitInDistance += 1.0;
        this.PitInDistance += 1.0;
    }

    /// <summary>
    /// Picks the stint's saving percent in priority order: system-calculated, ignored (zero),
    /// spread over ExtraLaps for a maximising stint, or cancelled when SaveOneStop is false. It
    /// then sets DeltaLapTime from the delta table and recomputes green consumption.
    /// </summary>
    private void UpdateStintFuelSaving()
    {
	    var greenConsumption = this._stint.GreenFuelConsumption;
	    if (this._stint.GreenFuelConsumption == 0.0)
	    {
		    greenConsumption = this._engMapLookUp[this._stint.EngineMapId].GreenFuelConsumption;
	    }

	    if (this._stint.UseSystemCalculatedFuelSaving)
	    {
		    this._stint.UpdateFuelSaving(false, this._stint.SystemCalculatedFuelSaving);
	    }
	    else if (this._stint.IgnoreFuelSaving)
	    {
		    this._stint.UpdateFuelSaving(true, 0.0);
	    }
	    else if (this._stint.ExtraLaps > 0 && this._stint.Maximize && greenConsumption > 0.0)
	    {
		    var fuelRemaining = this.Parameters.FuelTankCapacity;
		    if (this._inFirstStint)
		    {
			    // Started first stint
			    fuelRemaining = this.StintStartFuel;
		    }

		    // Spreads usable fuel over the whole laps it covers plus ExtraLaps. E.g. fuel 100,
		    // margin 2, 3.0 per lap, 2 extra laps: 98 / (2 + 32) ≈ 2.882 per lap, a saving of
		    // about 3.922%.
		    var averageFuel = (fuelRemaining - this.Parameters.FuelMargin) / (this._stint.ExtraLaps + (int)((fuelRemaining - this.Parameters.FuelMargin) / greenConsumption));
		    // Get to closes fuel save to save fuel load
		    this._stint.UpdateFuelSaving(false, -Math.Round((averageFuel / greenConsumption - 1.0) * 100.0, 3));
	    }
	    else if (this._strategy?.SaveOneStop == false)
	    {
		    // Cancel save one stop
		    this._stint.UpdateFuelSaving(true, 0.0);
	    }

	    this._stint.DeltaLapTime = StrategyStintHelpers.InterpolateLapTimeFromFuelSaving(this._stint.FuelSaving, this._deltaParameters);

	    this._currentGreenConsumption = greenConsumption * (1.0 - this._stint.FuelSaving / 100.0);
    }

    /// <summary>
    /// Forces a chosen consumption on a stint as a saving percent relative to the current green
    /// consumption (zero when reset), applies it, and sets the stint's lap-time delta.
    /// </summary>
    public void UpdateSingleStintFuelSaving(StrategyPlanStint stint, double newFuelCons, bool reset = false)
    {
	    if (reset)
	    {
		    stint.ForceUserControlledFuelSaving(0);
	    }
	    else
	    {
		    // E.g. current 3.0 and requested 2.7 give -round((0.9 - 1)·100, 3) = 10%.
		    stint.ForceUserControlledFuelSaving(-Math.Round((newFuelCons / this._currentGreenConsumption - 1.0) * 100.0, 3));
	    }

	    // Keep this last as it requires the extra laps & delta lap time set before
	    stint.UpdateFuelSaving(true, 0.0);

	    stint.DeltaLapTime = StrategyStintHelpers.InterpolateLapTimeFromFuelSaving(stint.FuelSaving, this._deltaParameters);
    }

    /// <summary>
    /// Same conversion without reset or UpdateFuelSaving. A requested consumption above the current
    /// one is ignored.
    /// </summary>
    public void UpdateSingleStintFuelSaving(StrategyPlanStint stint, double newFuelCons)
    {
	    if (newFuelCons > this._currentGreenConsumption)
	    {
		    return;
	    }

	    stint.ForceUserControlledFuelSaving(-Math.Round((newFuelCons / this._currentGreenConsumption - 1.0) * 100.0, 3));

	    stint.DeltaLapTime = StrategyStintHelpers.InterpolateLapTimeFromFuelSaving(stint.FuelSaving, this._deltaParameters);
    }

    /// <summary>
    /// With the track's pit-stop rules flag set, a stop changing fewer than two tyres limits fuel
    /// to what flows in the short-stop time. That time is reduced by the hose connection and, if
    /// tyres cannot change during refuelling, the tyre change. Other cases give double.MaxValue.
    /// </summary>
    private double CalculateMaximimumLimitedFuel()
    {
	    if (!this._Track.Parameters.BlancpainPitStopRules)
	    {
		    return double.MaxValue;
	    }

	    if (this._stint.TyresChanged == null)
	    {
		    this._stintTyresChanged = 4;
		    return double.MaxValue;
	    }

	    this._stintTyresChanged = this._stint.TyresChanged.Where(x => x).ToList().Count;

	    if (this._stintTyresChanged < 2)
	    {
		    var time = this._Track.Parameters.MaximumShortPitStop;
		    var changeTime = 0d;
		    if (!this._Track.Parameters.CanChangeTyresDuringRefuel)
		    {
			    changeTime = this.TimeToChangeTyres(this._stint.TyresChanged, this.Parameters);
		    }

		    // E.g. a 30 s limit, 2 s hose time, no tyre time and 1.5 per second allow (30 - 2)·1.5
		    // = 42.
		    return (time - this.Parameters.FuelHoseConnectionTime - changeTime) * this.Parameters.FuelFlowRate;
	    }

	    return double.MaxValue;
    }

    /// <summary>
    /// The lap cap from Setup applies only while the plan's first stint runs. Other stints, or no
    /// plan, get int.MaxValue.
    /// </summary>
    private int GetLapToPit()
    {
        var lapToPit = int.MaxValue;

        if (this._strategy == null)
        {
            return int.MaxValue;
        }

        if (this._strategy.Stints.IndexOf(this._stint) == 0)
        {
            lapToPit = this._lapToPit;
        }

        return lapToPit;
    }

    /// <summary>
    /// In the pit the car just waits for PitOutTime. On the first step at or after it, fuel is
    /// added and the new stint starts on track with fresh targets.
    /// </summary>
    private void StepInPit(double step, double currentTime)
    {
        // Check if the pit action has ended
        if (currentTime >= this.PitOutTime)
        {
            this.StintCount++;
            this.FuelRemaining += this.FuelToAdd;
            this.StintStartFuel = this.FuelRemaining;

            // A stint leaving with less than a full tank minus margin has its fuel saving ignored,
            // and UpdateStintFuelSaving applies that choice.
            if (this.StintStartFuel < this.Parameters.FuelTankCapacity - this.Parameters.FuelMargin)
            {
                this._stint.IgnoreFuelSaving = true;
            }
            else
            {
                this._stint.IgnoreFuelSaving = false;
            }

            this.InPit = false;

            this.UpdateStintFuelSaving();

            this.StintDistance = 0.0;

            // Off green, the car rejoins at the pit exit point of the nearest whole lap. Under
            // green, Distance is left unchanged.
            if (this._Track.Status != TrackStatus.Green)
            {
                this.Distance = Math.Round(this.Distance) + this._Track.Parameters.TrackRatioAtPitOut;
                this.StintDistance = this._Track.Parameters.TrackRatioAtPitOut;
            }

            this.StintStartLaps = (int) Math.Round(this.Distance);
            this.StintStartTime = this.LapStartTime = currentTime;
            this.CaughtSafetyCar = false;

            this.UpdateGreenPerformance(true);
            // Maximising stints have no planned lap and pit when fuel or other limits set the
            // pit-in point.
            if (!this._stint.Maximize)
            {
                var ratioAtPit = this._Track.Status == TrackStatus.Green
                    ? 1.0
                    : this._Track.Parameters.TrackRatioAtPitIn;
                this.PlannedPitInDistance = Math.Round(this.Distance) + this._stint.NumberOfLaps - (1.0 - ratioAtPit);
            }
            else
            {
                this.PlannedPitInDistance = double.MaxValue;
            }
            
            // Leaving after the race duration marks the car as finishing in the pits and halts it.
            if (currentTime > this._Track.RaceDuration)
            {
                this.FinishedInPits = true;
                this.NextStep = double.MaxValue;
                return;
            }

            this.UpdatePitInDistance(currentTime, this.GetLapToPit());
            this.UpdateNextStep(currentTime);

            return;
        }

        this.NextStep = this.PitOutTime - currentTime;
    }

    public double TimeToDistance(double time)
    {
        return TimeToDistance(time, this.CurrentLapTime, this.CurrentLapTimeChangePerLap);
    }

    public double DistanceToTime(double distance)
    {
        return DistanceToTime(distance, this.CurrentLapTime, this.CurrentLapTimeChangePerLap);
    }

    /// <summary>
    /// Inverts DistanceToTime by taking the positive root of (b/2)d² + (a - b/2)d = t; with b zero
    /// it is t/a. E.g. a = 100, b = 2, t = 202: (-198 + √42436) / 4 = (-198 + 206) / 4 = 2 laps. A
    /// negative time throws.
    /// </summary>
    public static double TimeToDistance(double time, double lapTime, double lapTimeChangePerLap)
    {
        if (time < 0.0)
        {
            throw new ArgumentOutOfRangeException(nameof(time), time, "Time to drive must be greater than 0.");
        }

        if (lapTimeChangePerLap == 0.0)
        {
            return time / lapTime;
        }

        return ((lapTimeChangePerLap - 2.0 * lapTime) + Math.Sqrt(8.0 * lapTimeChangePerLap * time + Math.Pow(lapTimeChangePerLap - 2.0 * lapTime, 2.0))) / (2.0 * lapTimeChangePerLap);
    }

    /// <summary>
    /// The first lap takes a and each later lap changes by b, giving t = (b/2)d² + (a - b/2)d. E.g.
    /// a = 100, b = 2: 100 s for one lap, 202 s for two. A negative distance throws.
    /// </summary>
    public static double DistanceToTime(double distance, double lapTime, double lapTimeChangePerLap)
    {
        if (distance < 0.0)
        {
            throw new ArgumentOutOfRangeException(nameof(distance), distance, "Distance to cover must be greater than 0.");
        }

        var a = lapTime;
        var b = lapTimeChangePerLap;
        return b / 2.0 * Math.Pow(distance, 2.0) + (a - b / 2.0) * distance;
    }

    /// <summary>
    /// Sets NextStep to the time to the next point where the model must be recomputed. In warm-up,
    /// on the pit-out lap or in normal mode, that is the next whole lap, or the pit-in point if it
    /// is closer than the pit-in ratio. Otherwise the step jumps toward the pit-in point. EPSILON
    /// puts the step just past the target.
    /// </summary>
    private void UpdateNextStep(double currentTime)
    {
        double nextStop;

        if (this.StintDistance < this.Parameters.TyreWarmupNumberOfLaps ||
            (this.StintDistance < 1.0 && this.Distance > 1.0) ||
            (this._stepMode == SimulatorStepMode.NormalStep))
        {
            var lapToGo = Math.Ceiling(this.Distance);
            if (lapToGo == this.Distance)
            {
                lapToGo += 1.0;
            }

            nextStop = this.DistanceToTime(lapToGo - this.Distance);
            // The pit-in point replaces the lap end only when it is that close and the step stays
            // within the race.
            if (this.PitInDistance - this.Distance < this._Track.Parameters.TrackRatioAtPitIn && currentTime + nextStop < this._Track.RaceDuration)
            {
                nextStop = this.DistanceToTime(this.PitInDistance - this.Distance);
            }
        }
        else
        {
            // A pit-in point already passed moves one lap on. Under green, with more than a lap to
            // go, the jump stops a lap short so in-lap pace can apply.
            if (this.PitInDistance < this.Distance)
            {
                this.PitInDistance += 1.0;
            }

            var distanceToGo = this.PitInDistance - this.Distance;

            if (this._Track.Status == TrackStatus.Green && distanceToGo > 1.0)
            {
                distanceToGo -= 1.0;
            }

            nextStop = this.DistanceToTime(distanceToGo);

            // A jump past the finish is cut to the end of the lap in progress at the finish, using
            // at least one second of remaining time.
            if (currentTime + nextStop > this._Track.RaceDuration)
            {
                var adjustedEndDistance = Math.Ceiling(
	                this.Distance + this.TimeToDistance(Math.Max(this._Track.RaceDuration - currentTime, 1.0)));
                nextStop = this.DistanceToTime(adjustedEndDistance - this.Distance);
            }
        }

        // The step is cut so that catching an uncaught safety car is detected on the next step.
        if (this._Track.Status == TrackStatus.SafetyCar && !this.CaughtSafetyCar)
        {
            var stepCatch = this._safetyCars.TimeToCatchNextSafetyCar(this.Distance, this.CurrentLapTime, this.CurrentLapTimeChangePerLap);

            if (stepCatch < nextStop)
            {
                nextStop = stepCatch;
            }
        }

        this.NextStep = nextStop + Simulator.EPSILON;
    }

    /// <summary>
    /// Warm-up weight is the gradient times usage ratio, summed over changed tyres; e.g. gradient
    /// 0.5 with both fronts at ratio 1.1 gives 1.1. With no TyresChanged array the full gradient is
    /// used and _shouldUseWarmup keeps its value.
    /// </summary>
    private void UpdateWarmUpValues()
    {
	    this._warmup = this.Parameters.TyreWarmupGradient;

	    if (this._stint.TyresChanged != null)
	    {
		    this._warmup = 0;
		    this._shouldUseWarmup = false;
		    for (var i = 0; i < 4; i++)
		    {
			    if (this._stint.TyresChanged[i])
			    {
				    this._warmup += this.Parameters.TyreWarmupGradient * this._Track.TyreUsageRatios[i];
				    this._shouldUseWarmup = true;
			    }
		    }
	    }
    }

    /// <summary>
    /// Sets the current lap time, per-lap change and consumption for the track status. Green uses
    /// the green model with out-lap, in-lap and warm-up changes. Yellow uses a fixed lap time, and
    /// the safety car uses its lap time once caught, a catching pace before. Any other status
    /// leaves the values unchanged.
    /// </summary>
    private void UpdateCurrentPerformance()
    {
        switch (this._Track.Status)
        {
            case TrackStatus.Green:
                // Green performance
                this.CurrentLapTime = this.GreenLapTime;
                this.CurrentLapTimeChangePerLap = this.GreenLapTimeChangePerLap;
                this.CurrentFuelConsumption = this._currentGreenConsumption;

                // These adjustments skip the race's opening lap. Out-lap pace applies for the
                // first lap after pit exit.
                if (this.Distance > 1.0)
                {
                    if (this.StintDistance < 1.0)
                    {
                        this.CurrentLapTime = this.GreenLapTime * this._Track.Parameters.PitOutLapTimeRatio;
                    }
                    else if (this.PitInDistance > this.Distance && Math.Floor(this.PitInDistance + 0.5) - this.Distance <= 1.0 && !this._isLastStop)
                    {
                        // In-lap pace applies within a lap of a pit-in point ahead, unless this is
                        // the last stop.
                        this.CurrentLapTime = this.GreenLapTime * this._Track.Parameters.PitInLapTimeRatio;
                    }
                }

                if (this._shouldUseWarmup && this.StintDistance < this.Parameters.TyreWarmupNumberOfLaps)
                {
	                // The penalty drops per completed stint lap; e.g. 3 warm-up laps and weight
	                // 0.4 give 1.2 s at stint distance 0.5 and 0.4 s at 2.3.
	                var bonus = (this.Parameters.TyreWarmupNumberOfLaps - Math.Floor(this.StintDistance)) * this._warmup;
                    this.CurrentLapTime += bonus;
                }

                return;
            case TrackStatus.FullCourseYellow:
                this.CurrentLapTime = this._Track.Parameters.FullCourseYellowLapTime;
                this.CurrentLapTimeChangePerLap = 0.0;
                this.CurrentFuelConsumption = this._currentGreenConsumption * this.Parameters.YellowFuelConsumptionFactor;

                return;
            case TrackStatus.SafetyCar:
                if (this.CaughtSafetyCar)
                {
                    this.CurrentLapTime = this._Track.Parameters.SafetyCarLapTime;
                    this.CurrentFuelConsumption = this._currentGreenConsumption * this.Parameters.YellowFuelConsumptionFactor;
                }
                else
                {
                    // Chasing the safety car multiplies lap time and divides consumption by the
                    // same factor; e.g. 0.8 gives 80% lap time and 125% consumption.
                    this.CurrentLapTime = this.GreenLapTime * this.Parameters.CatchingSafetyCarFactor;
                    this.CurrentFuelConsumption = this._currentGreenConsumption / this.Parameters.CatchingSafetyCarFactor;
                    // This penalty uses the full gradient rather than the per-tyre weighting used
                    // under green.
                    if (this.StintDistance < this.Parameters.TyreWarmupNumberOfLaps)
                    {
                        var bonus = (this.Parameters.TyreWarmupNumberOfLaps -
                                     Math.Floor(this.StintDistance)) * this.Parameters.TyreWarmupGradient;
                        this.CurrentLapTime += bonus;
                    }
                }

                this.CurrentLapTimeChangePerLap = 0.0;

                return;
        }
    }

    /// <summary>
    /// Rebuilds the green lap time and its per-lap change from base time, engine delta, fuel load,
    /// stint delta and each tyre's spec and age. Burning fuel lowers the per-lap change, and
    /// degradation raises it.
    /// </summary>
    private void UpdateGreenPerformance(bool updateCurrentPerformance)
    {
	    // Each unit below a full tank makes the lap FuelEffect faster; e.g. 0.03 with 40 units
	    // used gives -1.2 s.
	    var greenLapTime = this.Parameters.BaseLapTime + this._engineLapTimeDelta - this.Parameters.FuelEffect * (this.Parameters.FuelTankCapacity - this.FuelRemaining) + this._stint.DeltaLapTime;
	    var greenLapTimeChangePerLap = -this._currentGreenConsumption * this.Parameters.FuelEffect;

        for (var tyreIndex = 0; tyreIndex < 4; tyreIndex++)
        {
            var currentTyre = this._tyres[tyreIndex];
            var tyreRatio = this._Track.TyreUsageRatios[tyreIndex];
            var tyreParameters = this._tyreSpecParameters[tyreIndex];
            greenLapTime += tyreParameters.LapTimeDelta * tyreRatio;
            // Age already includes the usage ratio from StepOnTrack, so it is multiplied by
            // degradation alone here.
            greenLapTime += currentTyre.Age * tyreParameters.Degradation;
            greenLapTimeChangePerLap += tyreParameters.Degradation * tyreRatio;
        }

        this.GreenLapTime = greenLapTime;
        this.GreenLapTimeChangePerLap = greenLapTimeChangePerLap;

        if (updateCurrentPerformance)
        {
            this.UpdateCurrentPerformance();
        }
    }

    /// <summary>
    /// Computes the next pit-in point from fuel range, the first-stint lap cap, the planned
    /// distance and the stint time limit. The result is snapped to the track's pit-in point and
    /// never lies behind the car. CorrectedPitInDistance, which StepOnTrack tests, is set last.
    /// </summary>
    private void UpdatePitInDistance(double currentTime, int lapToPit)
    {
        double maxUsageDistance;
        if (this._currentGreenConsumption > 0)
        {
            // Fuel range in laps; e.g. Distance 10.3, fuel 50, margin 2 and 3.0 per lap give 26.3.
            maxUsageDistance = this.Distance + (this.FuelRemaining - this.Parameters.FuelMargin) / this._currentGreenConsumption;
            
            // Negative ExtraLaps on a maximising stint shortens the range, but never below lap 1.
            if (this._stint.ExtraLaps < 0 && this._stint.Maximize)
            {
                maxUsageDistance += this._stint.ExtraLaps;
                
                if (maxUsageDistance < 1.0)
                {
                    maxUsageDistance = 1.0;
                }
            }
        }
        else
        {
            maxUsageDistance = double.MaxValue;
        }

        // A lap cap within range pulls the range back by whole laps; a range of 26.3 with a cap of
        // 20 becomes 20.3.
        if (lapToPit > this.Distance && lapToPit < maxUsageDistance)
        {
            var extraLaps = Math.Floor(maxUsageDistance - lapToPit);
            maxUsageDistance -= extraLaps;
        }

        // Snaps to that lap's pit-in point, one lap earlier if it lies beyond the range; with 20.3
        // and ratio 0.9, 20.9 becomes 19.9.
        var pitInDistance = Math.Floor(maxUsageDistance) + this._Track.Parameters.TrackRatioAtPitIn;
        if (pitInDistance > maxUsageDistance) // ADJUSTMENT
        {
            pitInDistance--;
        }

        this.PitInDistance = pitInDistance;

        // A non-maximising stint pits at its planned distance when that comes first.
        if (!this._stint.Maximize && this.PlannedPitInDistance < pitInDistance)
        {
            this.PitInDistance = this.PlannedPitInDistance;
            this.CorrectedPitInDistance = this.PitInDistance;
        }

        // The distance reachable in the minutes left of MaximumStintDuration, snapped the same
        // way, caps the pit-in point.
        if (this._Track.Parameters.BlancpainPitStopRules && this._Track.Parameters.MaximumStintDuration > 0.0)
        {
            var maxDistance = double.MaxValue;
            var maxTimeLeft = this._Track.Parameters.MaximumStintDuration * 60.0 - (currentTime - this.StintStartTime);
            var distanceSoFar = this.Distance + this.TimeToDistance(maxTimeLeft);
            maxDistance = Math.Floor(distanceSoFar) + this._Track.Parameters.TrackRatioAtPitIn;
            if (maxDistance > distanceSoFar) // ADJUSTMENT
            {
                maxDistance--;
            }

            this.PitInDistance = Math.Min(this.PitInDistance, maxDistance);
        }

        if (this.PitInDistance < this.Distance) // ADJUSTMENT
        {
            this.PitInDistance += 1.0;
        }

        this.CorrectedPitInDistance = this.PitInDistance;

        // Off green, with a pit-in ratio above 1, the trigger distance is one lap less than
        // PitInDistance.
        if (this._Track.Status != TrackStatus.Green && this._Track.Parameters.TrackRatioAtPitIn > 1.0)
        {
            this.CorrectedPitInDistance -= 1.0;
        }
    }

    /// <summary>
    /// PitOutTime is now plus pit-lane time plus stationary time. Refuelling and tyre changes run
    /// in parallel or in sequence depending on the track. PitStopTime keeps the unenforced
    /// stationary time, and an enforced pit time can lengthen the stop and trim FuelToAdd.
    /// </summary>
    private void UpdatePitOutTime(double currentTime)
    {
	    var pitInTime = this._Track.Parameters.TimeForPitLane;
        var tyreChangeTime = this.TimeToChangeTyres(this._stint.TyresChanged, this.Parameters);
        this.FuelTime = 0.0;
        if (this.FuelToAdd > 0.0)
        {
            this.FuelTime += this.Parameters.FuelHoseConnectionTime + this.FuelToAdd / this.Parameters.FuelFlowRate;
        }

        var stopTime = 0.0;
        if (this._Track.Parameters.CanChangeTyresDuringRefuel)
        {
            stopTime += Math.Max(this.FuelTime, tyreChangeTime);
        }
        else
        {
            stopTime += this.FuelTime + tyreChangeTime;
        }

        this.PitStopTime = stopTime;

        if (this._stint.EnforcePitTime)
        {
            stopTime = Math.Max(stopTime, this._stint.EnforcedPitTime);

            // Fuel must fit in the enforced time left after tyres; e.g. enforced 20 s, tyres 10 s
            // and hose 2 s leave 8 s, or 12 units at 1.5 per second.
            var stopAdjust = this._stint.EnforcedPitTime - tyreChangeTime;

            if (stopAdjust < this.FuelTime)
            {
                this.FuelToAdd = (stopAdjust - this.Parameters.FuelHoseConnectionTime) * this.Parameters.FuelFlowRate;
                this.FuelToAdd = Math.Max(0.0, this.FuelToAdd);
            }
        }

        pitInTime += stopTime;

        // With the rules flag set, stops changing more than one tyre last at least
        // MinimumLongPitStop, lane time included.
        if (this._Track.Parameters.BlancpainPitStopRules && this._stintTyresChanged > 1)
        {
            pitInTime = Math.Max(this._Track.Parameters.MinimumLongPitStop, pitInTime);
        }

        this.PitOutTime = currentTime + pitInTime;
    }

    /// <summary>
    /// Picks a time from the changed corners (0 FL, 1 FR, 2 RL, 3 RR). It checks all four, then a
    /// full side plus another tyre as three, then side pairs, axle pairs and single sides. A
    /// diagonal pair such as FL and RR gets the single-left-side time, and no change gives 0.
    /// </summary>
    private double TimeToChangeTyres(TyreSet<bool> tyresToChange, SimulationCarParameters aParameters)
    {
	    var FL = tyresToChange[0];
	    var FR = tyresToChange[1];
	    var RL = tyresToChange[2];
	    var RR = tyresToChange[3];

	    if (FL & FR & RL & RR)
	    {
		    return aParameters.TimeForFourTyreChange;
	    }

	    if (FL & RL)
	    {
		    if (FR | RR)
		    {
			    return aParameters.TimeForThreeTyreChange;
		    }

		    return aParameters.TimeForTwoLeftSideTyreChange;
	    }

	    if (FR & RR)
	    {
		    if (FL | RL)
		    {
			    return aParameters.TimeForThreeTyreChange;
		    }

		    return aParameters.TimeForTwoRightSideTyreChange;
	    }

	    if (FL & FR)
	    {
		    return aParameters.TimeForFrontTyreChange;
	    }

	    if (RL & RR)
	    {
		    return aParameters.TimeForRearTyreChange;
	    }

	    if (FL | RL)
	    {
		    return aParameters.TimeForOneLeftSideTyreChange;
	    }

	    if (FR | RR)
	    {
		    return aParameters.TimeForOneRightSideTyreChange;
	    }

	    return 0.0;
    }

	/// <summary>
	/// Stores the stint summary at the next slot, with laps as StintDistance rounded half up and
	/// the collected lap results, then starts a new lap list.
	/// </summary>
	private void RecordStintResult(double currentTime)
    {
	    this._stintResultsArray[this._stintCount] = new StrategyResultStint(
            this._stint,
            (int) Math.Floor(this.StintDistance + 0.5),
            this._lapResults,
            this._stint.Maximize,
            this.StintStartTime,
            currentTime,
            this.StintStartFuel,
            this.FuelRemaining,
            this._stint.TimedFill,
            this._tyresNames.CloneSet(),
            this._stint.TyresChanged,
            this._stint.TyreSpecIds,
            this._stint.EngineMapId,
            this._stint.TyresReused,
            this._currentGreenConsumption,
            this.FuelTime,
            this.PitStopTime,
            this._strategyType);

        this._stintCount++;
        
        this._lapResults = new List<StrategyResultLap>();
    }

    /// <summary>
    /// Copies the filled stint slots, in order, into StintResults. Step only fills the array, so
    /// this must run after the simulation.
    /// </summary>
    public void CleanResults()
    {
        this.StintResults.AddRange(this._stintResultsArray.Where(x => x != null));
    }

    /// <summary>
    /// Records one lap with its rounded race and stint lap numbers, start and end time and
    /// remaining fuel, then starts the next lap's clock.
    /// </summary>
    private void RecordLapResult(LapType type, double currentTime)
    {
        var newLap = new StrategyResultLap(
            type,
            (int) Math.Round(this.Distance),
            (int) Math.Round(this.StintDistance),
            this.LapStartTime,
            currentTime,
            this.ExpectedLapTime,
            this.FuelRemaining);

        this._lapResults.Add(newLap);

        this._lastLapResult = (int) Math.Round(this.Distance);
        this.LapStartTime = currentTime;
    }
}
