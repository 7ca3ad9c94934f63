/*
 * Holds every setting a race-strategy simulation needs: race length, track layout, caution
 * periods, pit-stop rules, fuel, tyres, engine maps and tyre-spec lists, plus a few display
 * options. The attributes let a property grid show and group the editable values, and JsonIgnore
 * keeps the derived and display-only members out of JSON output. All persistence goes through
 * SaveToXML and LoadFromXML: Save, Load, Clone and CopyFrom only wrap them around a file or an
 * in-memory stream. Tyre-spec set constraints refer to tyre specs by Id, so the specs must be
 * written, and so also read, before the constraints. GetSimulationCarParameters and
 * GetSimulationRaceParameters copy the current values into the objects the simulation consumes,
 * and the events fire only when a caller raises them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Xml;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Strategy;
using BrivoVik.StrategySimulation.Planner;
using Newtonsoft.Json;

namespace BrivoVik.StrategySimulation.Parameters
{
    /// <summary>
    /// Implements ISaveableToXML so that it can be nested inside larger XML documents. It also
    /// serves as the root element of its own files through Save and Load.
    /// </summary>
    public class StrategyToolsParameterSet : ISaveableToXML
    {
        /// <summary>
        /// Raised only by RaiseParametersChangedEvent. None of the property setters raise it, so
        /// code that edits values must call that method itself to notify listeners.
        /// </summary>
        public event EventHandler ParametersChanged;

        #region generalland
        /// <summary>
        /// Hours-based view of RaceDuration for the grid. RaceDuration itself stays in seconds and
        /// is the value that gets saved and passed to the simulation.
        /// </summary>
        [DisplayName("Race duration [h]")]
        [Category("Race")]
        public double RaceDurationHours
        {
            // Converts seconds to hours, for example the default 21600 s gives 6 h.
            get { return RaceDuration / 3600; }
            set
            {
                // Setting 2.5 h stores 9000 s, then notifies RaceDurationChanged listeners.
                // Assigning RaceDuration directly, as LoadFromXML does, raises nothing.
                RaceDuration = value * 3600;
                RaceDurationChanged?.Invoke(this, new EventArgs());
            }
        }

        /// <summary>
        /// The default of 22.2222 m/s is about 80 km/h. It is the divisor in
        /// FullCourseYellowLapTime.
        /// </summary>
        [DisplayName("Speed under FCY [m/s]")]
        [Category("Regulations")]
        public double FullCourseYellowSpeed { get; set; } = 22.2222;

        /// <summary>
        /// Derived on each read and never stored. With the defaults, 5000 m / 22.2222 m/s is about
        /// 225 s. A speed of 0 gives positive infinity, because this is double division.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public double FullCourseYellowLapTime => TrackLength / FullCourseYellowSpeed;

        [DisplayName("Formation Laps [#]")]
        [Category("Race")]
        public int FormationLaps { get; set; } = 2;

        /// <summary>
        /// Race length in seconds, hidden from the grid. The default is 6 * 3600 = 21600 s, and it
        /// is the value written to XML and handed to SimulationRaceParameters.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public double RaceDuration { get; set; } = 6 * 3600;

        /// <summary>
        /// Saved to and loaded from XML. GetSimulationRaceParameters passes RaceDuration, not this
        /// value.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public int RaceDurationLaps { get; set; } = 0;

        /// <summary>
        /// Seconds for one lap behind the safety car, passed unchanged to the race parameters.
        /// </summary>
        [DisplayName("Safety car lap time [s]")]
        [Category("Race")]
        public double SafetyCarLapTime { get; set; } = 240;

        /// <summary>
        /// A multiplier, default 1.05. It goes into both SimulationCarParameters and
        /// SimulationRaceParameters, so it must be kept consistent in both constructors' argument
        /// lists.
        /// </summary>
        [DisplayName("Catching safety car lap time factor [x]")]
        [Category("Race")]
        public double CatchingSafetyCarFactor { get; set; } = 1.05;

        /// <summary>
        /// Has no initializer, so it starts at 0 unless loaded or edited.
        /// </summary>
        [DisplayName("Safety car laps until pit opens]")]
        [Category("Regulations")]
        public int SafetyCarLapsUntilPitOpens { get; set; }

        #endregion

        #region track
        /// <summary>
        /// In metres. Besides being passed to the race parameters, it is the numerator of
        /// FullCourseYellowLapTime, so changing it also changes that derived lap time.
        /// </summary>
        [DisplayName("Track length [m]")]
        [Category("Track")]
        public double TrackLength { get; set; } = 5000;

        /// <summary>
        /// Backing field for the pit-lane time in seconds. The setter only assigns when the value
        /// differs, and it raises no event.
        /// </summary>
        double _timeForPitLane = 50;
        [DisplayName("Pit stop and go time [s]")]
        [Category("Track")]
        public double TimeForPitLane
        {
            get { return _timeForPitLane; }
            set
            {
                if (value != _timeForPitLane) _timeForPitLane = value;
            }
        }

        /// <summary>
        /// Fraction of the lap, from 0 at the line to 1, where the pit exit rejoins the track. The
        /// default is 0.05 and the pit-in default is 0.95.
        /// </summary>
        double _trackRatioPitOut = 0.05;
        [DisplayName("Track ratio at pit out")]
        [Category("Track")]
        public double TrackRatioAtPitOut
        {
            get { return _trackRatioPitOut; }
            set
            {
                if (_trackRatioPitOut != value) _trackRatioPitOut = value;
            }
        }

        private double _trackRatioPitIn = 0.95;
        [DisplayName("Track ratio at pit in")]
        [Category("Track")]
        public double TrackRatioAtPitIn
        {
            get { return _trackRatioPitIn; }
            set
            {
                if (_trackRatioPitIn != value) _trackRatioPitIn = value;
            }
        }

        /// <summary>
        /// Multiplier on the lap time for the lap after a stop. The default of 1 leaves the lap
        /// unchanged.
        /// </summary>
        double _pitOutLapTimeRatio = 1;
        [DisplayName("Pit out lap time ratio")]
        [Category("Track")]
        public double PitOutLapTimeRatio
        {
            get { return _pitOutLapTimeRatio; }
            set
            {
                if (_pitOutLapTimeRatio != value) _pitOutLapTimeRatio = value;
            }
        }

        double _pitInLapTimeRatio = 1;
        [DisplayName("Pit in lap time ratio")]
        [Category("Track")]
        public double PitInLapTimeRatio
        {
            get { return _pitInLapTimeRatio; }
            set
            {
                if (_pitInLapTimeRatio != value) _pitInLapTimeRatio = value;
            }
        }

        /// <summary>
        /// One array per instance, indexed FL=0, FR=1, RL=2, RR=3. The four default shares of 0.25
        /// add up to 1.
        /// </summary>
        double[] _tyreUsageRatios = [0.25, 0.25, 0.25, 0.25];
        [Browsable(false)]
        [JsonIgnore]
        public double[] TyreUsageRatios
        {
            // Returns the live array rather than a copy, so a caller writing an element changes
            // the matching TyreUsageRatio property as well.
            get { return _tyreUsageRatios; }
        }

        /// <summary>
        /// Reads and writes index 0 of _tyreUsageRatios. The FR, RL and RR properties below use
        /// indexes 1, 2 and 3 in the same way.
        /// </summary>
        [DisplayName("Front left tyre usage ratio")]
        [Category("Tyre Usage")]
        public double TyreUsageRatioFL
        {
            get { return _tyreUsageRatios[0]; }
            set { _tyreUsageRatios[0] = value; }
        }

        [DisplayName("Front right tyre usage ratio")]
        [Category("Tyre Usage")]
        public double TyreUsageRatioFR
        {
            get { return _tyreUsageRatios[1]; }
            set { _tyreUsageRatios[1] = value; }
        }

        [DisplayName("Rear left tyre usage ratio")]
        [Category("Tyre Usage")]
        public double TyreUsageRatioRL
        {
            get { return _tyreUsageRatios[2]; }
            set { _tyreUsageRatios[2] = value; }
        }

        [DisplayName("Rear right tyre usage ratio")]
        [Category("Tyre Usage")]
        public double TyreUsageRatioRR
        {
            get { return _tyreUsageRatios[3]; }
            set { _tyreUsageRatios[3] = value; }
        }
        #endregion

        #region regulations
        /// <summary>
        /// Passed as the first race-parameter argument. It defaults to false, since it has no
        /// initializer.
        /// </summary>
        [DisplayName("Tyres changed during refueling")]
        [Category("Regulations")]
        public bool CanChangeTyresDuringRefuel { get; set; }

        /// <summary>
        /// Switches on the short and long pit-stop limits below. Both limits default to 0 until
        /// they are set.
        /// </summary>
        [DisplayName("Blancpain pit stop rules")]
        [Category("Regulations")]
        public bool BlancpainPitStopRules { get; set; }

        [DisplayName("Blancpain pit stop - maximum short [s]")]
        [Category("Regulations")]
        public double MaximumShortPitStop { get; set; }

        [DisplayName("Blancpain pit stop - minimum long [s]")]
        [Category("Regulations")]
        public double MinimumLongPitStop { get; set; }

        /// <summary>
        /// Defaults to 0. It is saved, loaded and passed to the race parameters with no range check
        /// here.
        /// </summary>
        [DisplayName("Maximum stint duration")]
        [Category("Regulations")]
        public double MaximumStintDuration { get; set; }
        #endregion

        #region fcy and race
        [DisplayName("Expected FCY duration [s]")]
        [Category("Race")]
        public double ExpectedFullCourseYellowDuration { get; set; } = 300;

        [DisplayName("Expected SC duration [lap]")]
        [Category("Race")]
        public int ExpectedSafetyCarDuration { get; set; } = 5;

        /// <summary>
        /// Kept as raw text and saved verbatim. Nothing in this class parses the
        /// semicolon-separated numbers, including the trailing empty entry.
        /// </summary>
        [DisplayName("Safety car expected gap string")]
        [Category("Race")]
        public string SafetyCarGaps { get; set; } = "30;40;45;";
        #endregion

        #region car specific
        /// <summary>
        /// Car identifier as text, default "1". It is also passed as the name argument of
        /// SimulationCarParameters.
        /// </summary>
        [DisplayName("Car number")]
        [Category("Basic")]
        public string Name { get; set; } = "1";

        /// <summary>
        /// Hidden from JSON but saved to XML as an ARGB integer. After a reload, the default
        /// Color.Red becomes an unnamed Color built with FromArgb, so it no longer compares equal
        /// to Color.Red, even though the channels match.
        /// </summary>
        [DisplayName("Car colour")]
        [Category("Basic")]
        [JsonIgnore]
        public Color Colour { get; set; } = Color.Red;

        double _baseLapTime = 140;
        [DisplayName("Base lap time [s]")]
        [Category("Lap Time")]
        public double BaseLapTime
        {
            get { return _baseLapTime; }
            set
            {
                // Returns early on equal values so that an unchanged value skips the assignment.
                if (value == _baseLapTime) return;

                _baseLapTime = value;
            }
        }

        /// <summary>
        /// Capacity in the same fuel unit that FuelinLiters selects. The default is 100.
        /// </summary>
        [DisplayName("Fuel capacity")]
        [Category("Fuel")]
        public double FuelTankCapacity { get; set; } = 100;

        [DisplayName("Pit in fuel margin")]
        [Category("Fuel")]
        public double FuelMargin { get; set; } = 2;

        /// <summary>
        /// Backing field for the fuel-unit flag, true by default. It is passed to
        /// SimulationCarParameters next to the fuel values it qualifies.
        /// </summary>
        bool _fuelinL = true;

        [DisplayName("Fuel in L")]
        [Category("Fuel")]
        public bool FuelinLiters
        {
            get { return _fuelinL; }
            set
            {
                if (value == _fuelinL) return;

                _fuelinL = value;
            }
        }

        /// <summary>
        /// Has no initializer, so it is 0 unless loaded or edited. It is passed last to
        /// SimulationCarParameters.
        /// </summary>
        [DisplayName("Starting Fuel")]
        [Category("Fuel")]
        public double StartingFuel { get; set; }

        [DisplayName("Yellow consumption factor [x]")]
        [Category("Fuel")]
        public double YellowFuelConsumptionFactor { get; set; } = 0.5;

        /// <summary>
        /// Fixed warm-up fuel amount. It is the constant term in WarmupAndGoToGridFuelConsumption.
        /// </summary>
        [DisplayName("Warmup consumption")]
        [Category("Fuel")]
        public double WarmupFuelConsumption { get; set; } = 5;

        /// <summary>
        /// Adds warm-up fuel to the go-to-grid share of one green-flag consumption. With a map
        /// whose GreenFuelConsumption is 3.1 and the default factors, the result is 5 + 0.1 * 3.1 =
        /// 5.31.
        /// </summary>
        [Browsable(false)]
        public double WarmupAndGoToGridFuelConsumption(EngineMapParameters engineMap)
        {
            // When no engine map is given, 2.0 stands in for the green consumption. The defaults
            // then give 5 + 0.1 * 2.0 = 5.2.
            if (engineMap == null)
                return WarmupFuelConsumption + GoToGridFuelConsumptionFactor * 2.0;
            else
                return (WarmupFuelConsumption + GoToGridFuelConsumptionFactor * engineMap.GreenFuelConsumption);
        }

        [DisplayName("Go-to-grid consumption factor [x]")]
        [Category("Fuel")]
        public double GoToGridFuelConsumptionFactor { get; set; } = 0.1;

        [DisplayName("Formation lap consumption factor [x]")]
        [Category("Fuel")]
        public double FormationLapFuelConsumptionFactor { get; set; } = 0.5;

        /// <summary>
        /// Seconds of lap time per unit of fuel carried, default 0.0125. A full 100-unit tank
        /// therefore adds 1.25 s.
        /// </summary>
        [DisplayName("Fuel effect [s/fuel unit]")]
        [Category("Fuel")]
        public double FuelEffect { get; set; } = 1.25 / 100.0;

        [DisplayName("Warmup effect [s/lap]")]
        [Category("Tyres")]
        public double TyreWarmupGradient { get; set; }

        [DisplayName("Warmup laps [lap]")]
        [Category("Tyres")]
        public int TyreWarmupNumberOfLaps { get; set; }

        /// <summary>
        /// Returns 0 for every lap count. TyreWarmupGradient and TyreWarmupNumberOfLaps reach the
        /// simulation through GetSimulationCarParameters.
        /// </summary>
        public double GetTyreWarmUpEffect(int laps)
        {
            return 0;
        }
        #endregion

        #region maker specific
        /// <summary>
        /// Fuel units per second. The default of 5 moves 100 units in 20 s, before the separate
        /// hose connection time.
        /// </summary>
        [DisplayName("Fuel flow rate [fuel unit/s]")]
        [Category("Pit Stop")]
        public double FuelFlowRate { get; set; } = 5;

        [DisplayName("Fuel hose connection time [s]")]
        [Category("Pit Stop")]
        public double FuelHoseConnectionTime { get; set; } = 2.8;

        /// <summary>
        /// One time per combination of tyres changed, all in seconds. Each one is saved, loaded and
        /// passed to SimulationCarParameters in the fixed order used there.
        /// </summary>
        [DisplayName("Tyre change time - all four [s]")]
        [Category("Pit Stop")]
        public double TimeForFourTyreChange { get; set; } = 20;

        [DisplayName("Tyre change time - both lefts [s]")]
        [Category("Pit Stop")]
        public double TimeForTwoLeftSideTyreChange { get; set; } = 12;

        [DisplayName("Tyre change time - both rights [s]")]
        [Category("Pit Stop")]
        public double TimeForTwoRightSideTyreChange { get; set; } = 8;

        [DisplayName("Tyre change time - one left [s]")]
        [Category("Pit Stop")]
        public double TimeForOneLeftSideTyreChange { get; set; } = 6;

        [DisplayName("Tyre change time - one right [s]")]
        [Category("Pit Stop")]
        public double TimeForOneRightSideTyreChange { get; set; } = 3;

        [DisplayName("Tyre change time - both fronts [s]")]
        [Category("Pit Stop")]
        public double TimeForFrontTyreChange { get; set; } = 12;

        [DisplayName("Tyre change time - both rears [s]")]
        [Category("Pit Stop")]
        public double TimeForRearTyreChange { get; set; } = 12;

        [DisplayName("Tyre change time - three tyres [s]")]
        [Category("Pit Stop")]
        public double TimeForThreeTyreChange { get; set; } = 12;

        /// <summary>
        /// Saved and loaded like the other values. It is not among the arguments of either
        /// simulation parameter object built below.
        /// </summary>
        [DisplayName("Safety car time from pit in to out [s]")]
        [Category("Race")]
        public double SafetyCarPitInPitOut { get; set; }
        #endregion

        #region configs
        /// <summary>
        /// Engine maps available to the car. Valid requires at least one, and
        /// GetSimulationCarParameters looks them up by Id.
        /// </summary>
        [Browsable(false)]
        public BindingList<EngineMapParameters> EngineMapsBindable { get; set; } = new BindingList<EngineMapParameters>();
        /// <summary>
        /// Tyre specs. These must already be populated before tyre-spec set constraints are loaded,
        /// because the constraints resolve their Ids against this list.
        /// </summary>
        [Browsable(false)]
        public BindingList<TyreSpecParameters> TyreSpecsBindable { get; set; } = new BindingList<TyreSpecParameters>();
        /// <summary>
        /// Defaults to 18. It is saved after the TyreSpecs element and passed as the last
        /// race-parameter argument.
        /// </summary>
        [Browsable(false)]
        public int MaximumTotalTyresUsed { get; set; } = 18;

        /// <summary>
        /// Kept as text, default "00:00:00". It is saved under the element name "RaceStart" and is
        /// not parsed here.
        /// </summary>
        string _raceStartTime = "00:00:00";
        [DisplayName("Race Start Time")]
        [Category("Race")]
        public string RaceStartTime
        {
            get { return _raceStartTime; }
            set
            {
                if (_raceStartTime == value) return;
                _raceStartTime = value;
            }
        }

        /// <summary>
        /// JsonIgnore keeps this list out of JSON, but SaveToXML writes it, so it still survives
        /// Save, Clone and CopyFrom.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public BindingList<TyreSpecSetConstraint> TyreSpecSetConstraintsBindable { get; set; } = new BindingList<TyreSpecSetConstraint>();
        [Browsable(false)]
        [JsonIgnore]
        public List<TyreSpecSetConstraint> TyreSpecSetConstraints
        {
            get
            {
                // ToList returns a new list, so adding to or removing from the result leaves the
                // bindable list unchanged.
                return TyreSpecSetConstraintsBindable.ToList();
            }
        }

        [Browsable(false)]
        [JsonIgnore]
        public BindingList<TyreChangeSetConstraint> TyreChangeSetConstraintsBindable { get; set; } = new BindingList<TyreChangeSetConstraint>();
        [Browsable(false)]
        [JsonIgnore]
        public List<TyreChangeSetConstraint> TyreChangeSetConstraints
        {
            get
            {
                return TyreChangeSetConstraintsBindable.ToList();
            }
        }
        #endregion

        #region tool specific from here on
        /// <summary>
        /// Raised by the RaceDurationHours setter and by RaiseRaceDurationChangedEvent.
        /// </summary>
        public event EventHandler RaceDurationChanged;

        /// <summary>
        /// Constant false. It has no setter and is not stored.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public bool SimplifiedPitStopOptions { get { return false; } }

        /// <summary>
        /// Display layout settings. They have no DisplayName, are ignored by JSON and are not
        /// written by SaveToXML, so Clone and CopyFrom leave them at their defaults on the target.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public float AdditionalWidthToShowAtRight { get; set; } = 200;

        [Browsable(false)]
        [JsonIgnore]
        public bool BlackBackground { get; set; } = true;

        [Browsable(false)]
        [JsonIgnore]
        public int ElementsXOffset { get; set; } = 80;

        [Browsable(false)]
        [JsonIgnore]
        public int HeightForRow { get; set; } = 60;

        [Browsable(false)]
        [JsonIgnore]
        public double SecondsPerWidthUnit { get; set; } = 30;

        [Browsable(false)]
        [JsonIgnore]
        public int SpacingBetweenElementOwners { get; set; } = 4;

        [Browsable(false)]
        [JsonIgnore]
        public bool HighlightSelectedElements { get; set; } = true;

        /// <summary>
        /// Constant true. It has no setter and is not stored.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public bool ShowSendStrategyButton { get { return true; } }

        /// <summary>
        /// Saved as the last-but-one XML value. It is not part of either simulation parameter
        /// object.
        /// </summary>
        [DisplayName("Read fuel remaining from telemetry")]
        [Category("Fuel")]
        public bool ReadFuelRemainingFromTelemetry { get; set; }

        /// <summary>
        /// A fresh Guid is created per instance and is never written to XML, so a Clone always
        /// carries a different Guid from its source.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public Guid Guid { get; set; } = Guid.NewGuid();

        /// <summary>
        /// Builds a new empty list on each read. Items added to it are not kept.
        /// </summary>
        [Browsable(false)]
        [JsonIgnore]
        public IList<IStrategyPlannerCarParameters> CarParameters
        {
            get
            {
                return new List<IStrategyPlannerCarParameters>();
            }
        }

        /// <summary>
        /// Delegates to Clone, so it has the same XML round-trip semantics and gives a fresh Guid.
        /// </summary>
        public StrategyToolsParameterSet CloneStrategyPlannerOptions()
        {
            return Clone();
        }
        #endregion

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Writes each scalar as a child of element, using the tag names LoadFromXML switches on,
        /// followed by the nested lists. Numbers use the invariant culture, so the text reads back
        /// the same whatever the machine's locale.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            // Invariant formatting writes 21600.5 with a dot. A locale using a comma would
            // otherwise produce text that double.Parse in LoadFromXML, also invariant, cannot
            // read.
            XMLHelperFunctions.WriteToXML("RaceDuration", RaceDuration.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("RaceDurationLaps", RaceDurationLaps.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MaximumStintDuration", MaximumStintDuration.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TrackLength", TrackLength.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TrackRatioAtPitOut", TrackRatioAtPitOut.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TrackRatioAtPitIn", TrackRatioAtPitIn.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("PitOutLapTimeRatio", PitOutLapTimeRatio.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("PitInLapTimeRatio", PitInLapTimeRatio.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreUsageRatioFL", TyreUsageRatioFL.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreUsageRatioFR", TyreUsageRatioFR.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreUsageRatioRL", TyreUsageRatioRL.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreUsageRatioRR", TyreUsageRatioRR.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForPitLane", TimeForPitLane.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("CanChangeTyresDuringRefuel", CanChangeTyresDuringRefuel.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FullCourseYellowSpeed", FullCourseYellowSpeed.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("SafetyCarLapTime", SafetyCarLapTime.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("CatchingSafetyCarFactor", CatchingSafetyCarFactor.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("SafetyCarLapsUntilPitOpens", SafetyCarLapsUntilPitOpens.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FormationLaps", FormationLaps.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("BlancpainPitStopRules", BlancpainPitStopRules.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MaximumShortPitStop", MaximumShortPitStop.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("MinimumLongPitStop", MinimumLongPitStop.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("ExpectedFullCourseYellowDuration", ExpectedFullCourseYellowDuration.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("ExpectedSafetyCarDuration", ExpectedSafetyCarDuration.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            // The tag is "RaceStart", not the property name. LoadFromXML matches the same tag.
            XMLHelperFunctions.WriteToXML("RaceStart", RaceStartTime, element);
            XMLHelperFunctions.WriteToXML("Name", Name, element);
            // Stored as the signed 32-bit ARGB value. Opaque colours therefore come out negative,
            // and int.Parse on load accepts that.
            XMLHelperFunctions.WriteToXML("Colour", Colour.ToArgb().ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            // bool.ToString gives "True" or "False", which bool.Parse reads back
            // case-insensitively.
            XMLHelperFunctions.WriteToXML("FuelinLiters", FuelinLiters.ToString(), element);
            XMLHelperFunctions.WriteToXML("FuelTankCapacity", FuelTankCapacity.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FuelMargin", FuelMargin.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("StartingFuel", StartingFuel.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("YellowFuelConsumptionFactor", YellowFuelConsumptionFactor.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("WarmupFuelConsumption", WarmupFuelConsumption.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("GoToGridFuelConsumptionFactor", GoToGridFuelConsumptionFactor.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FormationLapFuelConsumptionFactor", FormationLapFuelConsumptionFactor.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FuelEffect", FuelEffect.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreWarmupGradient", TyreWarmupGradient.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TyreWarmupNumberOfLaps", TyreWarmupNumberOfLaps.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FuelFlowRate", FuelFlowRate.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("FuelHoseConnectionTime", FuelHoseConnectionTime.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForFourTyreChange", TimeForFourTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForThreeTyreChange", TimeForThreeTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForTwoLeftSideTyreChange", TimeForTwoLeftSideTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForTwoRightSideTyreChange", TimeForTwoRightSideTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForOneLeftSideTyreChange", TimeForOneLeftSideTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForOneRightSideTyreChange", TimeForOneRightSideTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForFrontTyreChange", TimeForFrontTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("TimeForRearTyreChange", TimeForRearTyreChange.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            XMLHelperFunctions.WriteToXML("SafetyCarGaps", SafetyCarGaps, element);
            XMLHelperFunctions.WriteToXML("SafetyCarPitInPitOut", SafetyCarPitInPitOut.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            // Each list gets a wrapper element appended to element, and the items are written
            // under a per-item tag. The tags "EngineMap" and "TyreSpec" must match the ones
            // LoadFromXML passes to LoadISaveableList.
            XmlElement maps = element.OwnerDocument.CreateElement("EngineMaps");
            element.AppendChild(maps);
            XMLHelperFunctions.SaveISaveableList(EngineMapsBindable.Cast<ISaveableToXML>().ToList(), maps, "EngineMap");
            XmlElement tyres = element.OwnerDocument.CreateElement("TyreSpecs");
            element.AppendChild(tyres);
            XMLHelperFunctions.SaveISaveableList(TyreSpecsBindable.Cast<ISaveableToXML>().ToList(), tyres, "TyreSpec");
            XMLHelperFunctions.WriteToXML("MaximumTotalTyresUsed", MaximumTotalTyresUsed.ToString(System.Globalization.CultureInfo.InvariantCulture), element);

            // Written after TyreSpecs on purpose. LoadFromXML walks children in document order and
            // resolves each constraint's tyre Ids against TyreSpecsBindable, which must already be
            // filled at that point.
            XmlElement tscEle = element.OwnerDocument.CreateElement("TyreSpecSetConstraints");
            element.AppendChild(tscEle);
            XMLHelperFunctions.SaveISaveableList(TyreSpecSetConstraintsBindable.Cast<ISaveableToXML>().ToList(), tscEle, "SpecSet");
            // Change-set constraints hold only four booleans and refer to nothing else, so their
            // position in the output does not matter.
            XmlElement tPitchEle = element.OwnerDocument.CreateElement("TyreChangeSetConstraints");
            element.AppendChild(tPitchEle);
            XMLHelperFunctions.SaveISaveableList(TyreChangeSetConstraintsBindable.Cast<ISaveableToXML>().ToList(), tPitchEle, "ChangeSet");

            XMLHelperFunctions.WriteToXML("ReadFuelRemainingFromTelemetry", ReadFuelRemainingFromTelemetry.ToString(System.Globalization.CultureInfo.InvariantCulture), element);


            // Scalars can appear anywhere, because LoadFromXML handles each tag independently.
            // Only the TyreSpecs and TyreSpecSetConstraints order is significant.
            XMLHelperFunctions.WriteToXML("BaseLapTime", BaseLapTime.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
        }

        /// <summary>
        /// Applies recognised child elements onto this instance. Values whose tags are absent keep
        /// their current values, and unknown tags are skipped.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            // Each child node is cast to XmlElement, so the loop expects the element to contain
            // only element children, as SaveToXML produces.
            foreach (XmlElement ele in element.ChildNodes)
            {
                // There is no default branch. Unrecognised tags fall through without effect, and a
                // repeated tag simply overwrites the earlier value.
                switch (ele.Name)
                {
                    case "RaceDuration":
                        // Parses with the invariant culture to match SaveToXML. Text that is not a
                        // number makes double.Parse throw FormatException, which stops the load
                        // with the earlier values already applied.
                        RaceDuration = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "RaceDurationLaps":
                        RaceDurationLaps = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "MaximumStintDuration":
                        MaximumStintDuration = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TrackLength":
                        TrackLength = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TrackRatioAtPitOut":
                        TrackRatioAtPitOut = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TrackRatioAtPitIn":
                        TrackRatioAtPitIn = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "PitOutLapTimeRatio":
                        PitOutLapTimeRatio = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "PitInLapTimeRatio":
                        PitInLapTimeRatio = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreUsageRatioFL":
                        TyreUsageRatioFL = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreUsageRatioFR":
                        TyreUsageRatioFR = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreUsageRatioRL":
                        TyreUsageRatioRL = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreUsageRatioRR":
                        TyreUsageRatioRR = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForPitLane":
                        TimeForPitLane = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "CanChangeTyresDuringRefuel":
                        CanChangeTyresDuringRefuel = bool.Parse(ele.InnerText);
                        break;
                    case "FullCourseYellowSpeed":
                        FullCourseYellowSpeed = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "SafetyCarLapTime":
                        SafetyCarLapTime = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "SafetyCarLapsUntilPitOpens":
                        SafetyCarLapsUntilPitOpens = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "CatchingSafetyCarFactor":
                        CatchingSafetyCarFactor = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FormationLaps":
                        FormationLaps = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "BlancpainPitStopRules":
                        BlancpainPitStopRules = bool.Parse(ele.InnerText);
                        break;
                    case "MinimumLongPitStop":
                        MinimumLongPitStop = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "MaximumShortPitStop":
                        MaximumShortPitStop = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    // Reads the "RaceStart" tag into RaceStartTime, assigning the text unchanged.
                    case "RaceStart":
                        RaceStartTime = ele.InnerText;
                        break;
                    case "Name":
                        Name = ele.InnerText;
                        break;
                    case "BaseLapTime":
                        BaseLapTime = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "Colour":
                        // Rebuilds the colour from the saved ARGB integer. The result is a valid
                        // colour but not a named one.
                        Colour = Color.FromArgb(int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture));
                        break;

                    case "FormationLapFuelConsumptionFactor":
                        FormationLapFuelConsumptionFactor = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelEffect":
                        FuelEffect = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelFlowRate":
                        FuelFlowRate = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelHoseConnectionTime":
                        FuelHoseConnectionTime = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelMargin":
                        FuelMargin = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelTankCapacity":
                        FuelTankCapacity = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "StartingFuel":
                        StartingFuel = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "GoToGridFuelConsumptionFactor":
                        GoToGridFuelConsumptionFactor = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForFourTyreChange":
                        TimeForFourTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForThreeTyreChange":
                        TimeForThreeTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForTwoLeftSideTyreChange":
                        TimeForTwoLeftSideTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForTwoRightSideTyreChange":
                        TimeForTwoRightSideTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForOneLeftSideTyreChange":
                        TimeForOneLeftSideTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForOneRightSideTyreChange":
                        TimeForOneRightSideTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForFrontTyreChange":
                        TimeForFrontTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TimeForRearTyreChange":
                        TimeForRearTyreChange = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreWarmupGradient":
                        TyreWarmupGradient = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreWarmupNumberOfLaps":
                        TyreWarmupNumberOfLaps = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "YellowFuelConsumptionFactor":
                        YellowFuelConsumptionFactor = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "WarmupFuelConsumption":
                        WarmupFuelConsumption = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "FuelinLiters":
                        FuelinLiters = bool.Parse(ele.InnerText);
                        break;
                    case "ExpectedFullCourseYellowDuration":
                        ExpectedFullCourseYellowDuration = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "ExpectedSafetyCarDuration":
                        ExpectedSafetyCarDuration = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "SafetyCarGaps":
                        SafetyCarGaps = ele.InnerText;
                        break;
                    case "SafetyCarPitInPitOut":
                        SafetyCarPitInPitOut = double.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "EngineMaps":

                        // Loads the maps into a temporary list first, so the bindable list is only
                        // cleared once loading has returned.
                        List<EngineMapParameters> loadedEngineMaps = [];
                        XMLHelperFunctions.LoadISaveableList(loadedEngineMaps, ele, "EngineMap");
                        // Clearing and refilling the existing BindingList, instead of replacing
                        // it, keeps the same list object, so anything bound to it sees the change.
                        EngineMapsBindable.Clear();
                        foreach (EngineMapParameters parameter in loadedEngineMaps)
                        {
                            EngineMapsBindable.Add(parameter);
                        }
                        break;
                    case "TyreSpecs":
                        // Same temporary-list, clear and refill sequence as for the engine maps,
                        // using the "TyreSpec" item tag.
                        List<TyreSpecParameters> loadedTyreSpecs = [];
                        XMLHelperFunctions.LoadISaveableList(loadedTyreSpecs, ele, "TyreSpec");
                        TyreSpecsBindable.Clear();
                        foreach (TyreSpecParameters parameter in loadedTyreSpecs)
                        {
                            TyreSpecsBindable.Add(parameter);
                        }
                        break;
                    case "MaximumTotalTyresUsed":
                        MaximumTotalTyresUsed = int.Parse(ele.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "TyreSpecSetConstraints":
                        // Existing constraints are discarded even if no valid constraint is read
                        // back.
                        TyreSpecSetConstraintsBindable.Clear();
                        foreach (XmlElement tsscEle in ele.ChildNodes)
                        {
                            // Each constraint child carries one FL, FR, RL and RR element with a
                            // tyre-spec Id as text and a "Reused" attribute.
                            Guid flTyreId = Guid.Empty;
                            Guid frTyreId = Guid.Empty;
                            Guid rlTyreId = Guid.Empty;
                            Guid rrTyreId = Guid.Empty;

                            TyreSpecParameters flTyre = null;
                            TyreSpecParameters frTyre = null;
                            TyreSpecParameters rlTyre = null;
                            TyreSpecParameters rrTyre = null;
                            // Hold the "Reused" attribute values, passed as the first argument of
                            // each TyreSpecSetConstraintItem.
                            bool flOriginalSet = false;
                            bool frOriginalSet = false;
                            bool rlOriginalSet = false;
                            bool rrOriginalSet = false;

                            foreach (XmlElement e in tsscEle.ChildNodes)
                            {
                                switch (e.Name)
                                {
                                    case "FL":
                                        flTyreId = Guid.Parse(e.InnerText);
                                        // Resolves the Id against the tyre specs loaded so far.
                                        // First throws InvalidOperationException when no spec has
                                        // that Id, for instance if the constraints element came
                                        // before TyreSpecs.
                                        flTyre = TyreSpecsBindable.Where(s => s.Id == flTyreId).First();
                                        // GetAttribute returns an empty string when the attribute
                                        // is absent, and bool.Parse throws on that, so every
                                        // corner element must carry "Reused".
                                        flOriginalSet = bool.Parse(e.GetAttribute("Reused"));
                                        break;
                                    case "FR":
                                        frTyreId = Guid.Parse(e.InnerText);
                                        frTyre = TyreSpecsBindable.Where(s => s.Id == frTyreId).First();
                                        frOriginalSet = bool.Parse(e.GetAttribute("Reused"));
                                        break;
                                    case "RL":
                                        rlTyreId = Guid.Parse(e.InnerText);
                                        rlTyre = TyreSpecsBindable.Where(s => s.Id == rlTyreId).First();
                                        rlOriginalSet = bool.Parse(e.GetAttribute("Reused"));
                                        break;
                                    case "RR":
                                        rrTyreId = Guid.Parse(e.InnerText);
                                        rrTyre = TyreSpecsBindable.Where(s => s.Id == rrTyreId).First();
                                        rrOriginalSet = bool.Parse(e.GetAttribute("Reused"));
                                        break;
                                }
                            }

                            // A constraint is added only when all four corners resolved. A child
                            // missing any corner is skipped silently, and each item takes its name
                            // from the spec currently loaded, not from the XML.
                            if (flTyre != null && frTyre != null && rlTyre != null && rrTyre != null)
                                TyreSpecSetConstraintsBindable.Add(
                                    new TyreSpecSetConstraint(
                                        new TyreSpecSetConstraintItem(flOriginalSet, flTyre.Id, flTyre.Name),
                                        new TyreSpecSetConstraintItem(frOriginalSet, frTyre.Id, frTyre.Name),
                                        new TyreSpecSetConstraintItem(rlOriginalSet, rlTyre.Id, rlTyre.Name),
                                        new TyreSpecSetConstraintItem(rrOriginalSet, rrTyre.Id, rrTyre.Name)));
                        }
                        break;
                    case "TyreChangeSetConstraints":
                        TyreChangeSetConstraintsBindable.Clear();
                        foreach (XmlElement tcscEle in ele.ChildNodes)
                        {
                            // Nullable so that a corner absent from the XML can be told apart from
                            // an explicit false.
                            bool? flChange = null;
                            bool? frChange = null;
                            bool? rlChange = null;
                            bool? rrChange = null;

                            foreach (XmlElement e in tcscEle.ChildNodes)
                            {
                                switch (e.Name)
                                {
                                    case "FL":
                                        // The text must be "True" or "False" in any letter case,
                                        // or bool.Parse throws.
                                        flChange = bool.Parse(e.InnerText);
                                        break;
                                    case "FR":
                                        frChange = bool.Parse(e.InnerText);
                                        break;
                                    case "RL":
                                        rlChange = bool.Parse(e.InnerText);
                                        break;
                                    case "RR":
                                        rrChange = bool.Parse(e.InnerText);
                                        break;
                                }
                            }

                            // Adds the constraint only if all four corners were present. For
                            // example, FL=True, FR=True, RL=False and RR=False becomes a
                            // constraint with those four flags, while a child lacking RR is
                            // dropped.
                            if (flChange.HasValue && frChange.HasValue && rlChange.HasValue && rrChange.HasValue)
                                TyreChangeSetConstraintsBindable.Add(new TyreChangeSetConstraint(flChange.Value, frChange.Value, rlChange.Value, rrChange.Value));
                        }
                        break;
                    case "ReadFuelRemainingFromTelemetry":
                        ReadFuelRemainingFromTelemetry = bool.Parse(ele.InnerText);
                        break;
                }
            }
        }

        /// <summary>
        /// Writes this set as an indented XML file whose root element is "Parameters", the name
        /// that Load looks for.
        /// </summary>
        public void Save(string path)
        {
            XmlWriterSettings settings = new()
            {
                Indent = true,
                CloseOutput = true
            };

            using XmlWriter writer = XmlWriter.Create(path, settings);
            // The writer is disposed when the method ends, after WriteTo, and CloseOutput makes
            // disposal close the file too.
            XmlDocument xmlDoc = new();
            XmlElement ele = xmlDoc.CreateElement("Parameters");
            SaveToXML(ele);

            xmlDoc.AppendChild(ele);
            xmlDoc.WriteTo(writer);
        }

        /// <summary>
        /// Reads the file and applies its "Parameters" root element through LoadFromXML, on top of
        /// the current values.
        /// </summary>
        public void Load(string path)
        {
            XmlDocument xmlDoc = new();
            xmlDoc.Load(path);
            // SelectSingleNode with a bare name finds the document element only when it is named
            // "Parameters", as Save writes it.
            XmlNode node = xmlDoc.SelectSingleNode("Parameters");
            LoadFromXML((XmlElement)node);
        }

        /// <summary>
        /// Deep-copies by serialising to an in-memory XML stream and loading the result into a new
        /// instance. Anything SaveToXML does not write, such as Guid, the display settings and
        /// event subscribers, takes the new instance's defaults.
        /// </summary>
        public StrategyToolsParameterSet Clone()
        {
            XmlWriterSettings settings = new()
            {
                Indent = true,
                CloseOutput = true
            };

            using MemoryStream stream = new();
            using XmlWriter writer = XmlWriter.Create(stream, settings);      
            XmlDocument doc = new();
            // The root name only needs to match the SelectSingleNode call below, since this XML
            // never leaves the method.
            XmlElement ele = doc.CreateElement("StrategyToolsConfig");
            SaveToXML(ele);
            doc.AppendChild(ele);
            doc.WriteTo(writer);
            // The writer buffers its output, so without Flush the stream could still be empty or
            // partial when it is read back.
            writer.Flush();
            // Rewinds to the start. Otherwise Load would begin at the end of what was just written
            // and find no document.
            stream.Position = 0;

            XmlDocument newDoc = new();
            newDoc.Load(stream);
            ele = (XmlElement)newDoc.SelectSingleNode("StrategyToolsConfig");

            // Starts from a default instance. LoadFromXML then overwrites every saved value and
            // refills the lists, so only unsaved members keep their defaults.
            StrategyToolsParameterSet newSettings = new();
            newSettings.LoadFromXML(ele);
            return newSettings;
        }

        /// <summary>
        /// Overwrites this instance from source through the same in-memory XML round trip as Clone.
        /// This instance keeps its own Guid, display settings, event subscribers and BindingList
        /// objects.
        /// </summary>
        public void CopyFrom(StrategyToolsParameterSet source)
        {
            XmlWriterSettings settings = new()
            {
                Indent = true,
                CloseOutput = true
            };

            using MemoryStream stream = new();
            using XmlWriter writer = XmlWriter.Create(stream, settings);
            XmlDocument doc = new();
            XmlElement ele = doc.CreateElement("StrategyToolsConfig");
            // The source is serialised here, so its current list contents and scalars are what get
            // copied.
            source.SaveToXML(ele);
            doc.AppendChild(ele);
            doc.WriteTo(writer);
            writer.Flush();
            stream.Position = 0;

            XmlDocument newDoc = new();
            newDoc.Load(stream);
            ele = (XmlElement)newDoc.SelectSingleNode("StrategyToolsConfig");

            // Loading into this instance clears and refills the bindable lists in place, so UI
            // bindings stay attached. No change event is raised, which is left to the caller.
            LoadFromXML(ele);
        }

        /// <summary>
        /// Lets callers announce a duration change made by other means, such as after LoadFromXML
        /// set RaceDuration directly.
        /// </summary>
        public void RaiseRaceDurationChangedEvent()
        {
            RaceDurationChanged?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// True only when at least one engine map and one tyre spec exist. The other values are not
        /// range-checked.
        /// </summary>
        public bool Valid()
        {
            return EngineMapsBindable.Count() > 0
                && TyreSpecsBindable.Count() > 0;
        }

        public void RaiseParametersChangedEvent()
        {
            ParametersChanged?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Builds the car-side simulation input from the current values and the chosen engine map.
        /// </summary>
        public SimulationCarParameters GetSimulationCarParameters(Guid currentEngineMapId)
        {
            // FirstOrDefault yields null for an unknown Id, and WarmupAndGoToGridFuelConsumption
            // then falls back to 2.0 as the green consumption.
            EngineMapParameters map = EngineMapsBindable.FirstOrDefault((x) => x.Id == currentEngineMapId);
            // Computed once here and passed as an argument, alongside the two inputs it is derived
            // from.
            double warmupandgotogridconsumption = WarmupAndGoToGridFuelConsumption(map);

            // The arguments are positional. Their order must match the SimulationCarParameters
            // constructor exactly, because several adjacent values share the type double and a
            // swap would still compile.
            return new SimulationCarParameters(
                    BaseLapTime,
                    FuelTankCapacity,
                    FuelMargin,
                    YellowFuelConsumptionFactor,
                    FormationLapFuelConsumptionFactor,
                    FuelEffect,
                    TyreWarmupGradient,
                    TyreWarmupNumberOfLaps,
                    FuelFlowRate,
                    FuelHoseConnectionTime,
                    CatchingSafetyCarFactor,
                    TimeForFourTyreChange,
                    TimeForThreeTyreChange,
                    TimeForTwoLeftSideTyreChange,
                    TimeForTwoRightSideTyreChange,
                    TimeForOneLeftSideTyreChange,
                    TimeForOneRightSideTyreChange,
                    TimeForFrontTyreChange,
                    TimeForRearTyreChange,
                    WarmupFuelConsumption,
                    GoToGridFuelConsumptionFactor,
                    warmupandgotogridconsumption,
                    Name,
                    FuelinLiters,
                    StartingFuel
                );
        }

        /// <summary>
        /// Builds the race-side simulation input from the current values. Nothing is cached, so
        /// each call reflects the latest edits.
        /// </summary>
        public SimulationRaceParameters GetSimulationRaceParameters()
        {
            // FullCourseYellowLapTime is evaluated at this call from the current TrackLength and
            // FullCourseYellowSpeed, and the arguments follow the constructor's positional order.
            return new SimulationRaceParameters(
                    CanChangeTyresDuringRefuel,
                    FullCourseYellowLapTime,
                    FullCourseYellowSpeed,
                    FormationLaps,
                    RaceDuration,
                    SafetyCarLapTime,
                    CatchingSafetyCarFactor,
                    SafetyCarLapsUntilPitOpens,
                    TimeForPitLane,
                    TrackLength,
                    TrackRatioAtPitOut,
                    TrackRatioAtPitIn,
                    PitOutLapTimeRatio,
                    PitInLapTimeRatio,
                    TyreUsageRatioFL,
                    TyreUsageRatioFR,
                    TyreUsageRatioRL,
                    TyreUsageRatioRR,
                    BlancpainPitStopRules,
                    MaximumShortPitStop,
                    MinimumLongPitStop,
                    MaximumStintDuration,
                    ExpectedFullCourseYellowDuration,
                    ExpectedSafetyCarDuration,
                    MaximumTotalTyresUsed
                );
        }
    }
}
