/*
 * Keeps one planner strategy as an ordered, doubly linked list of planner stints, which is the
 * base owner's drawable list. RefreshStints turns the stints into a StrategyPlan, runs a fresh
 * Simulator on it, and copies each result stint's times back onto the planner stint. It drops
 * planner stints the result did not reach, rebuilds the lap list, tyre count, total and pit time
 * and per-driver driving time, and then raises ResultUpdated. Stint events feed back in: a
 * pit-stop change re-runs the simulation, and removal requests unlink the stint.
 * RunAlternativeDegradation, ToCSV and UpdateDrivingTimeCalculation read state that RefreshStints
 * leaves behind.
 */
using System.Drawing;
using System.Text;
using System.Windows.Forms;

using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Strategy;

using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.StringDrawing;
using BrivoVik.Core;

using System.Xml;


namespace BrivoVik.StrategySimulation.Planner
{
    public class StrategyPlannerStrategy : BaseOverviewElementOwner<Guid, IStrategyPlannerOptions, StrategyPlannerStint>, ISaveableToXML
    {
        /// <summary>
        /// Raised at the end of RefreshStints unless that call passes blockResultsChangedEvent.
        /// </summary>
        public event EventHandler<ResultUpdatedEventArgs>? ResultUpdated;
        /// <summary>
        /// Raised when a stint reports its own removal, and once for each trailing stint that
        /// RefreshStints trims because the simulation returned fewer stints.
        /// </summary>
        public event EventHandler<StintRemovedEventArgs>? StintRemoved;
        int _resultOrder;
        double _gap;
        int _numberOfTyres;
        List<TrackStatusChange> _trackStatusPlan;
        Dictionary<Guid, TyreSpecParameters> _tyreDictionary;
        Dictionary<Guid, EngineMapParameters> _engineDictionary;
        /// <summary>
        /// Built by each RefreshStints that has at least one stint; RunAlternativeDegradation
        /// simulates this last plan again.
        /// </summary>
        StrategyPlan _plan;
        /// <summary>
        /// Degradation of each tyre spec as it was when the dictionary was assigned, so that
        /// RunAlternativeDegradation can put the values back.
        /// </summary>
        Dictionary<Guid, double> _originalDegs;
        Color _carColour;

        public StrategyPlannerStrategy(string carID, string categoryID, Color carColour, IStrategyPlannerOptions options, IStrategyPlannerCarParameters aParameters, List<TrackStatusChange> trackStatusPlan, Dictionary<Guid, TyreSpecParameters> aTyreDictionary, Dictionary<Guid, EngineMapParameters> aEngineDictionary, List<string> driverIds) : base(carID, categoryID, carColour, options, 0)
        {
            this.Parameters = aParameters;
            _trackStatusPlan = trackStatusPlan;
            _tyreDictionary = aTyreDictionary;
            // Must come after _tyreDictionary is assigned, because it reads that dictionary.
            UpdateOriginalDegs();
            _engineDictionary = aEngineDictionary;
            Simulator = new Simulator(Parameters.RaceParameters, Parameters.CarParameters, trackStatusPlan, SimulatorStepMode.Lap, aTyreDictionary, aEngineDictionary);
            _carColour = carColour;
            _driverIds = driverIds;
        }

        // Update the lookup of drivers for this team - did not know at generation just stored use of Ids
        public void UpdateDriversLookUp(List<string> driverIds)
        {
            _driverIds = driverIds;

            // Stints added later get the list from AddStint or from the LoadFromXML factory.
            foreach (var stint in Stints)
            {
                stint.UpdateDriversLookUp(_driverIds);
            }
        }

        /// <summary>
        /// The copy gets the same parameters, track status list, dictionaries and driver list
        /// objects, but no stints are passed over. Its constructor takes a new degradation snapshot
        /// from the shared tyre dictionary.
        /// </summary>
        public StrategyPlannerStrategy Clone()
        {
            return new StrategyPlannerStrategy(CarID, CategoryID, _carColour, Options, Parameters, _trackStatusPlan, _tyreDictionary, _engineDictionary, _driverIds);
        }

        public IStrategyPlannerCarParameters Parameters { get; protected set; }
        public Simulator Simulator { get; protected set; }
        /// <summary>
        /// This is the base's drawable list itself, so its order is both the drawing order and the
        /// race order used by RefreshStints, ToCSV and RelinkStints.
        /// </summary>
        public List<StrategyPlannerStint> Stints { get { return DrawableElements; } }
        public List<StrategyResultLap> Laps { get; set; } = new List<StrategyResultLap>();
        StringDrawerCache _resultOrderCache = new StringDrawerCache();
        public StrategyResult Result { get; protected set; }

        public int ResultOrder
        {
            get { return _resultOrder; }
            set
            {
                _resultOrder = value;
                // Each setter also refreshes the string cache that HandleAdditionalDrawing paints,
                // so values appear without reformatting at draw time.
                _resultOrderCache.StringValue = value.ToString();
            }
        }

        public double Gap
        {
            get { return _gap; }
            set
            {
                _gap = value;
                // The format forces a sign: 1.5 gives "+1.500", -0.25 gives "-0.250" and 0 gives
                // "0.000".
                _gapCache.StringValue = value.ToString("+0.000;-0.000;0.000");
            }
        }

        public int NumberOfTyres
        {
            get { return _numberOfTyres; }
            set { _numberOfTyres = value; _numberOfTyresCache.StringValue = value.ToString(); }
        }

        StringDrawerCache _gapCache = new StringDrawerCache();
        StringDrawerCache _numberOfLapsCache = new StringDrawerCache();
        StringDrawerCache _numberOfTyresCache = new StringDrawerCache();
        StringDrawerCache _timeCache = new StringDrawerCache();
        StringDrawerCache _pitTimeCache = new StringDrawerCache();

        public Color CarColor { get { return _carColour; } }

        private List<string> _driverIds = new List<string>();
        
        /// <summary>
        /// Replaces all simulation inputs, renames and recolours the strategy from the new
        /// parameters, then re-simulates and raises ResultUpdated.
        /// </summary>
        public void ParametersChanged(IStrategyPlannerCarParameters aParameters, List<TrackStatusChange> trackStatusPlan, Dictionary<Guid, TyreSpecParameters> aTyreDictionary, Dictionary<Guid, EngineMapParameters> aEngineDictionary)
        {
            this.Parameters = aParameters;
            _trackStatusPlan = trackStatusPlan;
            _tyreDictionary = aTyreDictionary;
            UpdateOriginalDegs();
            _engineDictionary = aEngineDictionary;
            CarID = Parameters.Name;
            DrawingColour = Parameters.Colour;
            Simulator = new Simulator(Parameters.RaceParameters, Parameters.CarParameters, trackStatusPlan, SimulatorStepMode.Lap, aTyreDictionary, aEngineDictionary);
            RefreshStints(false, false);
        }

        /// <summary>
        /// Replaces the snapshot rather than merging it, so keys removed from the tyre dictionary
        /// are no longer restored.
        /// </summary>
        void UpdateOriginalDegs()
        {
            _originalDegs = new Dictionary<Guid, double>();
            foreach (var pair in _tyreDictionary)
            {
                _originalDegs.Add(pair.Key, pair.Value.Degradation);
            }
        }

        /// <summary>
        /// An index of -1 appends. In both non-empty cases the new stint is linked after the
        /// current last stint; RelinkStints rebuilds the links from list order.
        /// </summary>
        public void AddStint(StrategyPlannerStint stint, int index = -1)
        {
            stint.DrawingColour = DrawingColour;

            if (Stints.Count == 0)
            {
                Stints.Add(stint);
            }
            else if (index == -1)
            {
                var lastItem = Stints[Stints.Count - 1];
                lastItem.NextStint = stint;
                stint.DrawingColour = DrawingColour;
                stint.PreviousStint = lastItem;

                Stints.Add(stint);
            }
            else
            {
                var lastItem = Stints[Stints.Count - 1];
                lastItem.NextStint = stint;
                stint.DrawingColour = DrawingColour;
                stint.PreviousStint = lastItem;

                Stints.Insert(index, stint);
            }

            // Update known drivers Lookup for this stint
            stint.UpdateDriversLookUp(_driverIds);

            // RemoveStint detaches these same three handlers.
            stint.PitStopChanged += Stint_PitStopChanged;
            stint.StintRemoved += Stint_StintRemoved;
            stint.RequestRemoveStint += Stint_RequestRemoveStint;
        }

        /// <summary>
        /// The sender is the stint asking to go. It is unlinked and removed, but no re-simulation
        /// happens here.
        /// </summary>
        private void Stint_RequestRemoveStint(object? sender, EventArgs e)
        {
            if (sender == null) { return; }
            var stint = (StrategyPlannerStint)sender;
            RemoveStint(stint);
        }

        /// <summary>
        /// Splices the stint out by joining its neighbours to each other, or clears the single
        /// neighbour's link at either end. Callers must run RefreshStints themselves if results
        /// should change.
        /// </summary>
        public void RemoveStint(StrategyPlannerStint stint)
        {
            if (stint.PreviousStint != null && stint.NextStint != null)
            {
                stint.PreviousStint.NextStint = stint.NextStint;
                stint.NextStint.PreviousStint = stint.PreviousStint;
            }
            else if (stint.PreviousStint != null)
            {
                stint.PreviousStint.NextStint = null;
            }
            else if (stint.NextStint != null)
            {
                stint.NextStint.PreviousStint = null;
            }

            stint.PitStopChanged -= Stint_PitStopChanged;
            stint.StintRemoved -= Stint_StintRemoved;
            stint.RequestRemoveStint -= Stint_RequestRemoveStint;

            Stints.Remove(stint);
        }

        /// <summary>
        /// Any pit-stop edit re-runs the whole simulation and raises ResultUpdated.
        /// </summary>
        private void Stint_PitStopChanged(object? sender, EventArgs e)
        {
            RefreshStints(false, false);
        }

        /// <summary>
        /// Removes locally first, then forwards the same event arguments to listeners of this
        /// strategy.
        /// </summary>
        private void Stint_StintRemoved(object? sender, StintRemovedEventArgs e)
        {
            RemoveStint(e.Stint);
            if (StintRemoved != null) { StintRemoved(this, e); }
        }

        /// <summary>
        /// blockWhileDragging keeps a dragged stint's own start, end and panel so the drag is not
        /// snapped back mid-move; blockResultsChangedEvent suppresses ResultUpdated.
        /// </summary>
        public void RefreshStints(bool blockWhileDragging = false, bool blockResultsChangedEvent = false)
        {
            // With no stints nothing is simulated, and Result, Laps and every drawn value keep
            // their old state.
            if (Stints.Count == 0) { return; }

            var list = new List<StrategyPlanStint>();

            // A new simulator on every run picks up the current parameters and dictionaries.
            Simulator = new Simulator(Parameters.RaceParameters, Parameters.CarParameters, _trackStatusPlan, SimulatorStepMode.Lap, _tyreDictionary, _engineDictionary);

            foreach (var stint in Stints)
            {
                stint.UpdateSimulator(Simulator);
                // Defaults are used unless the stint lists exactly four entries; the four slots
                // follow the order FL, FR, RL, RR, as the reuse flags below do.
                var tyresChanged = new TyreSet<bool>(true, true, true, true);
                var tyreSpecIds = new TyreSet<Guid>(Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid(), Guid.NewGuid());

                if (stint.TyresToChange.Count() == 4)
                {
                    tyresChanged = new TyreSet<bool>(stint.TyresToChange[0], stint.TyresToChange[1], stint.TyresToChange[2], stint.TyresToChange[3]);
                }

                if (stint.TyreSpecs.Count() == 4)
                {
                    tyreSpecIds = new TyreSet<Guid>(stint.TyreSpecs[0].Guid, stint.TyreSpecs[1].Guid, stint.TyreSpecs[2].Guid, stint.TyreSpecs[3].Guid);
                }

                var planStint = new StrategyPlanStint(stint.NumberOfLaps, stint.Maximize, stint.TimedFill,
                            tyresChanged,
                            tyreSpecIds,
                            stint.EngineMap.Guid,
                            new TyreSet<bool>(stint.ReuseTyreFL, stint.ReuseTyreFR, stint.ReuseTyreRL, stint.ReuseTyreRR),
                            0d, 0,
                            false, "", 0, stint.ManualPitStopTimeEnabled, stint.ManualPitStopTime, 0d, false);

                list.Add(planStint);
            }

            _plan = new StrategyPlan(list);

            var result = Simulator.SimulateStrategy(_plan, true);
            Result = result;

            // The result may hold fewer stints than the planner, so only matching indexes are
            // copied.
            for (int i = 0; i < Stints.Count; i++)
            {
                if (i < result.Stints.Count)
                {
                    Stints[i].Result = result.Stints[i];

                    if (!(Stints[i].Dragging && blockWhileDragging))
                    {
                        Stints[i].StartTime = result.Stints[i].StartTime;
                        Stints[i].EndTime = result.Stints[i].EndTime;
                        Stints[i].UpdatePanelDimensions(Options, Location.Y);
                    }
                }
            }

            // Trims from the end. For example, five planner stints and three result stints remove
            // stints five then four, raising StintRemoved twice.
            while (result.Stints.Count < Stints.Count)
            {
                var lastStint = Stints[Stints.Count - 1];
                RemoveStint(lastStint);
                if (StintRemoved != null) { StintRemoved(this, new StintRemovedEventArgs(lastStint)); }
            }

            // The same laps are also appended to the result's own lap list.
            Laps = UpdateLapsFromResult(result);
            result.Laps.AddRange(Laps);

            NumberOfLaps = result.NumberOfLaps;
            Time = result.Time;
            // Must follow the assignment of Result above, because it reads the result's last
            // stint.
            UpdateDrivingTimeCalculation();

            _numberOfLapsCache.StringValue = NumberOfLaps.ToString();

            NumberOfTyres = GetResultsNumberOfTyres(result);

            _timeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(Time);

            // Pit Time
            double lPitTime = 0;
            // Pit time is the sum of the gaps between each stint's start and the previous stint's
            // end. For example, ends at 3600 and 7200 with the next starts at 3625.5 and 7223 give
            // 25.5 + 23 = 48.5 seconds.
            foreach (var stint in Stints)
            {
                if (stint.PreviousStint != null) // only start next pit stop after first stint 
                {
                    lPitTime += stint.StartTime - stint.PreviousStint.EndTime; // doees not include tyre times since thats stationary
                }
            }
            _pitTimeCache.StringValue = LapTimeStrings.ConvertSecondsToTruncatedStringTimeFormat(lPitTime);

            if (!blockResultsChangedEvent)
            {
                if (ResultUpdated != null) { ResultUpdated(this, new ResultUpdatedEventArgs(this)); }
            }

        }

        /// <summary>
        /// For each stint it takes the time its driver has driven in the six hours up to that
        /// stint's end, and stores that in the stint's cache.
        /// </summary>
        protected void UpdateDrivingTimeCalculation()
        {
            if (Stints.Any() == false)
            {
                return;
            }

            var strategyEndTime = Result.Stints.Last().EndTime; // Time is affected if only 1 Stint with pit in - i.e. does not include time for pit stop since it is not an item actually used

            // Calculate the stints for the race as if each stint ends at the end of each planner stint (since we dont know what the driving times will be yet), this will do the calculation of driver time correctly
            List<IStint> tmpDrivingOnlyStints = Stints.Select(x => new PlannerDrivingTimeCalculationStint(x.StartTime, x.EndTime, x.DriverId)).Cast<IStint>().ToList();

            // At each stint ending, calculate how long the driver has been driving for up to that time
            int i = 0;
            foreach (var stint in tmpDrivingOnlyStints)
            {
                // Double.MaxValue stays as the marker for a stint with no driver assigned.
                var drivingTime = Double.MaxValue;

                if (string.IsNullOrEmpty(stint.DriverID) == false)
                {
                    // Only stints ending by this stint's end count. Evaluating stint 2 therefore
                    // includes stints 1 and 2 but not 3.
                    drivingTime = DrivingTimeCalculations.GetDrivingTimeInLastSixHours(tmpDrivingOnlyStints.Where(x => x.EndTime <= stint.EndTime).ToList(), stint.DriverID, stint.EndTime, false, stint.EndTime);
                }

                // Now update the stint with information we know
                Stints[i].UpdateDrivingTimeCache(drivingTime);
                i++;
            }
        }

        /// <summary>
        /// Starts at 4 for the opening set and adds one for each corner changed and not reused in
        /// stints after the first. For example, stint 2 changing all four new and stint 3 changing
        /// both fronts while reusing FL gives 4 + 4 + 1 = 9.
        /// </summary>
        private int GetResultsNumberOfTyres(StrategyResult result)
        {
            var nTyres = 4; // include the original 4 + one for each set used after

            if (result.Stints.Count <= 1)
                return nTyres;

            for (int i = 1; i < result.Stints.Count; i++)
            {
                var stint = result.Stints[i];

                if (stint.TyresChanged != null && stint.TyresReused != null)
                {
                    for (int z = 0; z < 4; z++)
                    {
                        if (stint.TyresChanged[z] && !stint.TyresReused[z])
                        {
                            nTyres++;
                        }
                    }
                }
            }

            return nTyres;
        }

        /// <summary>
        /// Flattens the laps of all result stints in order, skipping null stints; a null result
        /// gives an empty list.
        /// </summary>
        private List<StrategyResultLap> UpdateLapsFromResult(StrategyResult result)
        {
            List<StrategyResultLap> laps = new List<StrategyResultLap>();

            if (result == null)
                return laps;

            foreach (var stint in result.Stints)
            {
                if (stint != null)
                {
                    laps.AddRange(stint.Laps);
                }
            }

            return laps;
        }

        /// <summary>
        /// Sets every tyre spec's degradation to deg and re-simulates the last plan on a separate
        /// simulator, then restores values from the snapshot. The spec objects are shared, so other
        /// holders of the dictionary see deg while this runs. The current Simulator, Result and
        /// stints stay untouched. RefreshStints must have built _plan first.
        /// </summary>
        public StrategyResult RunAlternativeDegradation(double deg)
        {
            foreach (var tSpec in _tyreDictionary.Values)
            {
                tSpec.Degradation = deg;
            }

            var simulator = new Simulator(
                Parameters.RaceParameters, Parameters.CarParameters, _trackStatusPlan, SimulatorStepMode.Lap,
                _tyreDictionary, _engineDictionary);

            var result = simulator.SimulateStrategy(_plan, true);

            // revert changes
            foreach (var pair in _tyreDictionary)
            {
                // Only keys present when the snapshot was last taken are restored.
                if (_originalDegs.ContainsKey(pair.Key))
                {
                    pair.Value.Degradation = _originalDegs[pair.Key];
                }
            }

            return result;
        }

        /// <summary>
        /// Rebuilds both links of every stint purely from list position, for example after the list
        /// has been reordered. The first stint gets no previous stint and the last gets no next
        /// stint.
        /// </summary>
        public void RelinkStints()
        {
            for (int i = 0; i < Stints.Count; i++)
            {
                if (i == 0)
                {
                    Stints[i].PreviousStint = null;
                }
                else
                {
                    Stints[i].PreviousStint = Stints[i - 1];
                }

                if (i == Stints.Count - 1)
                {
                    Stints[i].NextStint = null;
                }
                else
                {
                    Stints[i].NextStint = Stints[i + 1];
                }
            }
        }

        /// <summary>
        /// Builds six semicolon-separated rows, each starting with its label and then one cell per
        /// lap across all stints: lap number, elapsed time, lap time, fuel, IN/OUT marker and stop
        /// time. Rows are joined by CRLF. Double.MaxValue becomes an empty cell. Each stint's
        /// Result must already be set by RefreshStints.
        /// </summary>
        public string ToCSV()
        {
            StringBuilder lapCsv = new StringBuilder("Lap Number");
            StringBuilder elapsedTimeCsv = new StringBuilder("Elapsed Time");
            StringBuilder lapTimeCsv = new StringBuilder("Lap Time");
            StringBuilder lapTypeCsv = new StringBuilder("In/Out Lap");
            StringBuilder pitTimeCsv = new StringBuilder("Stop Time");
            StringBuilder fuelRemainingCsv = new StringBuilder("Fuel Remaining");

            foreach (var stint in Stints)
            {
                foreach (var lap in stint.Result.Laps)
                {
                    lapCsv.Append($";{lap.Number}");
                    elapsedTimeCsv.Append($";{lap.EndTime}");

                    if (lap.FuelRemaining != Double.MaxValue)
                    {
                        fuelRemainingCsv.Append($";{lap.FuelRemaining}");
                    }
                    else
                    {
                        fuelRemainingCsv.Append($";");
                    }

                    if (lap.Time != Double.MaxValue)
                    {
                        lapTimeCsv.Append($";{lap.Time}");
                    }
                    else
                    {
                        lapTimeCsv.Append($";");
                    }

                    switch (lap.LapType)
                    {
                        case LapType.Normal:
                            lapTypeCsv.Append($";");
                            pitTimeCsv.Append($";");
                            break;
                        case LapType.PitIn:
                            lapTypeCsv.Append($";IN");
                            pitTimeCsv.Append($";");
                            break;
                        case LapType.PitOut:
                            lapTypeCsv.Append($";OUT");
                            // The stop time appears only on an out lap. For example, a stint
                            // starting at 3625.5 after one ending at 3600 writes 25.5.
                            pitTimeCsv.Append($";{stint.StartTime - stint.PreviousStint.EndTime}");
                            break;
                    }
                }

            }
            lapCsv.Append($"\r\n{elapsedTimeCsv.ToString()}");
            lapCsv.Append($"\r\n{lapTimeCsv.ToString()}");
            lapCsv.Append($"\r\n{fuelRemainingCsv.ToString()}");
            lapCsv.Append($"\r\n{lapTypeCsv.ToString()}");
            lapCsv.Append($"\r\n{pitTimeCsv.ToString()}");
            return lapCsv.ToString();
        }

        protected override void HandleAdditionalDrawingForElementOwnerTitle(Graphics g, int scrollOffset, IStrategyPlannerOptions options)
        {
            base.HandleAdditionalDrawingForElementOwnerTitle(g, scrollOffset, options);
        }

        /// <summary>
        /// Paints the summary block at the right edge, whose width is AdditionalWidthToShowAtRight.
        /// A divider runs along the row's bottom. The first quarter holds position and gap, the
        /// second quarter laps and tyres, and the right half total time and pit time. The top line
        /// of each group sits at a sixth of the row height and the bottom line at half.
        /// </summary>
        protected override void HandleAdditionalDrawing(Graphics g, IStrategyPlannerOptions options, Size overallSize)
        {
            base.HandleAdditionalDrawing(g, options, overallSize);

            using (Pen myLinePen = new Pen(options.BlackBackground ? Color.White : Color.Black))
                g.DrawLine(myLinePen, new Point(overallSize.Width - (int)Math.Round(options.AdditionalWidthToShowAtRight), (int)Math.Round(TopMostCoordinate + options.HeightForRow)),
                    new Point(overallSize.Width, (int)Math.Round(TopMostCoordinate + options.HeightForRow))
                    );

            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 4f, _resultOrderCache, options.HeightForRow / 3, g, overallSize.Width - options.AdditionalWidthToShowAtRight, TopMostCoordinate + options.HeightForRow / 6, Color.White, Convert.ToInt32(12), HorizontalAlignment.Right, FontStyle.Bold);

            // The gap is red when positive and green otherwise. The tyre count turns red once it
            // exceeds the race's MaximumTotalTyresUsed.
            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 4f, _gapCache, (options.HeightForRow / 3), g, overallSize.Width - options.AdditionalWidthToShowAtRight, TopMostCoordinate + options.HeightForRow / 2, Gap > 0d ? Color.Red : Color.Green, Convert.ToInt32(10), HorizontalAlignment.Right);
            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 4f, _numberOfLapsCache, (options.HeightForRow / 2), g, overallSize.Width - (3 * options.AdditionalWidthToShowAtRight / 4f), TopMostCoordinate + options.HeightForRow / 6, Color.White, Convert.ToInt32(10), HorizontalAlignment.Right);
            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 4f, _numberOfTyresCache, (options.HeightForRow / 2), g, overallSize.Width - (3 * options.AdditionalWidthToShowAtRight / 4f), TopMostCoordinate + options.HeightForRow / 2, NumberOfTyres > Parameters.RaceParameters.MaximumTotalTyresUsed ? Color.Red : Color.Green, Convert.ToInt32(10), HorizontalAlignment.Right);

            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 2f, _timeCache, (options.HeightForRow / 3), g, overallSize.Width - (1 * options.AdditionalWidthToShowAtRight / 2f), TopMostCoordinate + options.HeightForRow / 6, Color.White, Convert.ToInt32(11), HorizontalAlignment.Right);
            StringWritingFunctions.WriteStringToStint(options.AdditionalWidthToShowAtRight / 2f, _pitTimeCache, (options.HeightForRow / 3), g, overallSize.Width - (1 * options.AdditionalWidthToShowAtRight / 2f), TopMostCoordinate + options.HeightForRow / 2, Color.White, Convert.ToInt32(10), HorizontalAlignment.Right);
        }
        public override void HandleMouseClick(MouseEventArgs e)
        {            
            base.HandleMouseClick(e);
        }

        public int NumberOfLaps { get; set; }
        public double Time { get; set; }

        /// <summary>
        /// Reads the name and colour, builds stints through the factory so each gets the current
        /// simulator, the driver list, the colour and a pit-stop handler, then chains them in file
        /// order. It does not re-simulate.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlElement child in element.ChildNodes)
            {
                switch (child.Name)
                {
                    case "StrategyName":
                        CarID = child.InnerText;
                        break;
                    case "StrategyColour":
                        // The colour is stored as the signed ARGB integer that SaveToXML writes.
                        DrawingColour = Color.FromArgb(int.Parse(child.InnerText));
                        break;
                }
            }

            XMLHelperFunctions.LoadISaveableList<StrategyPlannerStint>(DrawableElements, element, "StrategyPlannerStint", () =>
            {
                var stint = new StrategyPlannerStint(this, 0, 0, 0, Options, Simulator);
                stint.UpdateDriversLookUp(_driverIds);
                stint.DrawingColour = DrawingColour;
                stint.PitStopChanged += Stint_PitStopChanged;
                return stint;
            });

            // Only links between neighbours are set; the first stint's previous link and the last
            // stint's next link are left as they are.
            for (int i = 1; i < Stints.Count(); i++)
            {
                Stints[i].PreviousStint = Stints[i - 1];
                Stints[i - 1].NextStint = Stints[i];
            }
        }

        /// <summary>
        /// The element names match those LoadFromXML reads, so saving and then loading restores the
        /// name, colour and stints.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            XMLHelperFunctions.WriteToXML("StrategyName", CarID, element);
            XMLHelperFunctions.WriteToXML("StrategyColour", DrawingColour.ToArgb().ToString(), element);
            XMLHelperFunctions.SaveISaveableList(DrawableElements, element, "StrategyPlannerStint");
        }
    }

    /// <summary>
    /// Carries the stint that was removed, whether the stint itself asked for it or RefreshStints
    /// trimmed it.
    /// </summary>
    public class StintRemovedEventArgs : EventArgs
    {
        public StrategyPlannerStint Stint { get; set; }

        public StintRemovedEventArgs(StrategyPlannerStint stint)
        {
            this.Stint = stint;
        }
    }
}
