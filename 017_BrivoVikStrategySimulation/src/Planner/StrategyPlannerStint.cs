/*
 * Models one stint of a race strategy as a movable, resizable block on a time-axis overview,
 * holding per-corner tyre choices, refuelling mode, engine map, driver and lap count. The stint's
 * length comes from the Simulator: MaximizeLaps asks it for the longest possible stint, starting
 * after the previous stint's end time and fuel when there is one, then trims that to a lap or time
 * limit. Double-click edits and drag-resizing both reshape the block this way. Stints are linked
 * through PreviousStint and NextStint, and a tyre specification set on one stint flows forward
 * into the following stints that keep that tyre. Drawing reads string caches and tyre colours that
 * the setters, Result and BuildTyreString keep current, while LoadFromXML and SaveToXML store the
 * settings by element name with invariant-culture numbers.
 */
using DevComponents.DotNetBar;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.StrategySimulation;
using BeldeVel.StrategySimulation.Collections;
using BeldeVel.StrategySimulation.Strategy;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.StringDrawing;
using NLog;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using static BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions;

namespace BrivoVik.StrategySimulation.Planner
{
    public class StrategyPlannerStint : 
        BaseOverviewElement<Guid, IStrategyPlannerOptions>, ISaveableToXML
    {
        /// <summary>
        /// One named logger shared by every stint; HandleDoubleClick's catch block writes to it.
        /// </summary>
        private static ExtendedLogger logger = LogManager.LogFactory.GetLogger<ExtendedLogger>("StrategyPlannerStint");

        public event EventHandler<StintRemovedEventArgs> StintRemoved;

        /// <summary>
        /// Raised by HandleDoubleClick after the options dialog closes and the stint has been
        /// re-maximised, so listeners can rebuild the strategy around the new pit stop.
        /// </summary>
        public event EventHandler<EventArgs> PitStopChanged;

        /// <summary>
        /// Raised by LoadFromXML when any of the four tyre specifications could not be resolved,
        /// leaving the owner to drop this stint.
        /// </summary>
        public event EventHandler<EventArgs> RequestRemoveStint;

        /// <summary>
        /// False means this corner keeps the previous stint's tyre. The tyre specification setters
        /// of the stint before this one read this flag to decide whether to copy their value
        /// forward.
        /// </summary>
        public bool ChangeTyreFL { get; set; } = true;

        public bool ChangeTyreFR { get; set; } = true;

        public bool ChangeTyreRL { get; set; } = true;

        public bool ChangeTyreRR { get; set; } = true;

        /// <summary>
        /// Fill colours for the four tyre boxes, indexed 0 to 3 as FL, FR, RL, RR. They are filled
        /// by BuildTyreString and read only when drawing.
        /// </summary>
        protected Color[] _tyreColors = new Color[4];

        /// <summary>
        /// The owning strategy; its Parameters supply default tyre spec and engine map and the
        /// lists used to resolve Guids on load.
        /// </summary>
        StrategyPlannerStrategy _strategy;

        StrategyResultStint _result;

        public override bool AllowMove { get; } = true;

        public override bool AllowResize { get; } = true;

        public bool Maximize { get; set;} = true;

        /// <summary>
        /// The element id is a fresh Guid and the end time is startTime + stintLength. All four
        /// corners start on the strategy's default tyre spec. NextStint is still null here, so the
        /// chained assignment does not propagate anywhere.
        /// </summary>
        public StrategyPlannerStint(StrategyPlannerStrategy strategy, double startTime, 
            double stintLength, int numberOfLaps, IStrategyPlannerOptions options, Simulator simulator)
            : base(Guid.NewGuid(), startTime, startTime + stintLength, options, 0.0)
        {
            _strategy = strategy;
            Simulator = simulator;

            NumberOfLaps = numberOfLaps;

            TyreSpecificationFL = TyreSpecificationFR = 
                TyreSpecificationRL = TyreSpecificationRR = _strategy.Parameters.DefaultTyreSpec;

            // BuildTyreString reads each specification's Name, so it must run only after all four
            // specifications have been assigned.
            BuildTyreString();
        }

        /// <summary>
        /// The list is stored by reference, not copied. It is later passed to the options dialog
        /// for driver selection.
        /// </summary>
        public void UpdateDriversLookUp(List<string> driverIds)
        {
            _driverIds = driverIds;
        }

        /// <summary>
        /// Copies every setting onto a new stint with a new Guid, owned by the given strategy.
        /// NextStint and PreviousStint are not copied, so the clone is unlinked.
        /// </summary>
        public StrategyPlannerStint Clone(StrategyPlannerStrategy strategy)
        {
            // Copying EngineMap copies the resolved value. When this stint had no explicit map,
            // the clone stores the owner's default object explicitly and stops falling back to it.
            StrategyPlannerStint stint = new StrategyPlannerStint(strategy, StartTime, EndTime - StartTime, NumberOfLaps, Options, Simulator)
            {
                NumberOfLaps = NumberOfLaps,
                TimedFill = TimedFill,
                ChangeTyreFL = ChangeTyreFL,
                ChangeTyreFR = ChangeTyreFR,
                ChangeTyreRL = ChangeTyreRL,
                ChangeTyreRR = ChangeTyreRR,
                ReuseTyreFL = ReuseTyreFL,
                ReuseTyreFR = ReuseTyreFR,
                ReuseTyreRL = ReuseTyreRL,
                ReuseTyreRR = ReuseTyreRR,
                TyreSpecificationFL = TyreSpecificationFL,
                TyreSpecificationFR = TyreSpecificationFR,
                TyreSpecificationRL = TyreSpecificationRL,
                TyreSpecificationRR = TyreSpecificationRR,
                EngineMap = EngineMap,
                ManualPitStopTimeEnabled = ManualPitStopTimeEnabled,
                ManualPitStopTime = ManualPitStopTime,
                DriverId = DriverId
            };

            stint.UpdateDriversLookUp(_driverIds);

            stint.Maximize = Maximize;
            // With maxTime at double.MaxValue only the lap count can cut the stint. Because the
            // clone has no PreviousStint, the simulator is asked for a stint from the start, and
            // with Maximize true the stint's timing is left unchanged.
            stint.MaximizeLaps(double.MaxValue, NumberOfLaps, Maximize);

            stint.BuildTyreString();

            return stint;
        }

        public StrategyPlannerStrategy Owner
        {
            get { return _strategy; }
        }

        public void UpdateSimulator(Simulator sim)
        {
            Simulator = sim;
        }

        public Simulator Simulator { get; private set; }

        /// <summary>
        /// Setting a result copies its timing, fuel and lap count into the element and refreshes
        /// the length and average-lap text.
        /// </summary>
        public StrategyResultStint Result
        {
            get { return _result; }
            set
            {
                _result = value;

                // Times are rounded up to whole units, e.g. a result ending at 1234.2 places the
                // block's end at 1235.
                StartTime = Math.Ceiling(_result.StartTime);
                EndTime = Math.Ceiling(_result.EndTime);

                StartFuel = _result.StartFuel;
                EndFuel = _result.EndFuel;

                NumberOfLaps = _result.NumberOfLaps;

                UpdateStintLengthCache();
            }
        }

        /// <summary>
        /// Filled from Result. MaximizeLaps uses the previous stint's EndFuel as this stint's
        /// starting fuel.
        /// </summary>
        public double StartFuel { get; set; }

        public double EndFuel { get; set; }

        /// <summary>
        /// Links are excluded from JSON serialisation, which avoids walking the doubly linked chain
        /// in both directions.
        /// </summary>
        [JsonIgnore]
        public StrategyPlannerStint NextStint { get; set; }

        [JsonIgnore]
        public StrategyPlannerStint PreviousStint { get; set; }

        public bool ReuseTyreFL { get; set; }

        public bool ReuseTyreFR { get; set; }

        public bool ReuseTyreRL { get; set; }

        public bool ReuseTyreRR { get; set; }

        public string DriverId { get; set; }

        IStrategyPlannerTyreSpecParameters _tyreSpecificationFL;
        /// <summary>
        /// The equality check compares references and ends the forward propagation. Each set walks
        /// along NextStint while the next stint keeps this corner's tyre (ChangeTyreFL false), so a
        /// double-stinted tyre carries the same spec. The walk stops at the first stint that
        /// changes it.
        /// </summary>
        public IStrategyPlannerTyreSpecParameters TyreSpecificationFL
        {
            get { return _tyreSpecificationFL; }
            set
            {
                if (_tyreSpecificationFL == value) return;

                _tyreSpecificationFL = value;

                if (NextStint != null && !NextStint.ChangeTyreFL) NextStint.TyreSpecificationFL = _tyreSpecificationFL;
            }
        }

        IStrategyPlannerTyreSpecParameters _tyreSpecificationFR;
        /// <summary>
        /// Same forward propagation as TyreSpecificationFL, gated by the next stint's ChangeTyreFR.
        /// </summary>
        public IStrategyPlannerTyreSpecParameters TyreSpecificationFR
        {
            get { return _tyreSpecificationFR; }
            set
            {
                if (_tyreSpecificationFR == value) return;

                _tyreSpecificationFR = value;

                if (NextStint != null && !NextStint.ChangeTyreFR) NextStint.TyreSpecificationFR = _tyreSpecificationFR;
            }
        }

        IStrategyPlannerTyreSpecParameters _tyreSpecificationRL;
        /// <summary>
        /// Same forward propagation as TyreSpecificationFL, gated by the next stint's ChangeTyreRL.
        /// </summary>
        public IStrategyPlannerTyreSpecParameters TyreSpecificationRL
        {
            get { return _tyreSpecificationRL; }
            set
            {
                if (_tyreSpecificationRL == value) return;

                _tyreSpecificationRL = value;

                if (NextStint != null && !NextStint.ChangeTyreRL) NextStint.TyreSpecificationRL = _tyreSpecificationRL;
            }
        }

        IStrategyPlannerTyreSpecParameters _tyreSpecificationRR;
        /// <summary>
        /// Same forward propagation as TyreSpecificationFL, gated by the next stint's ChangeTyreRR.
        /// </summary>
        public IStrategyPlannerTyreSpecParameters TyreSpecificationRR
        {
            get { return _tyreSpecificationRR; }
            set
            {
                if (_tyreSpecificationRR == value) return;

                _tyreSpecificationRR = value;

                if (NextStint != null && !NextStint.ChangeTyreRR) NextStint.TyreSpecificationRR = _tyreSpecificationRR;
            }
        }

        public bool ManualPitStopTimeEnabled { get; set; }

        public double ManualPitStopTime { get; set; }

        /// <summary>
        /// Recomputes the four box colours from each corner's spec name, its reuse flag and whether
        /// it is kept. Call it after any change to specs, reuse or change flags, because drawing
        /// does not recompute them.
        /// </summary>
        public void BuildTyreString()
        {
            _tyreColors[0] = TyreColorHelpers.GetTyreColor(TyreSpecificationFL.Name, ReuseTyreFL, !ChangeTyreFL);
            _tyreColors[1] = TyreColorHelpers.GetTyreColor(TyreSpecificationFR.Name, ReuseTyreFR, !ChangeTyreFR);
            _tyreColors[2] = TyreColorHelpers.GetTyreColor(TyreSpecificationRL.Name, ReuseTyreRL, !ChangeTyreRL);
            _tyreColors[3] = TyreColorHelpers.GetTyreColor(TyreSpecificationRR.Name, ReuseTyreRR, !ChangeTyreRR);
        }

        /// <summary>
        /// Asks the simulator for the longest stint these tyres and engine map allow. When
        /// aUseFullLength is false, it trims that stint to the last lap within both maxLaps and
        /// maxTime, then sets EndTime, NumberOfLaps and Maximize from the trimmed result. When
        /// aUseFullLength is true, the simulator result is not applied.
        /// </summary>
        void MaximizeLaps(double maxTime, double maxLaps, bool aUseFullLength)
        {
            StrategyResultStint stint = null;

            if (PreviousStint != null)
            {
                // With a previous stint, the simulation starts at its end time and end fuel, with
                // all four tyres passed as true.
                stint = Simulator.MaximumStint(PreviousStint.EndTime, PreviousStint.EndFuel,
                    TyreSet<bool>.All(true),
                    new TyreSet<string>(TyreSpecificationFL.Name, TyreSpecificationFR.Name, TyreSpecificationRL.Name, TyreSpecificationRR.Name),
                    new TyreSet<Guid>(TyreSpecificationFL.Guid, TyreSpecificationFR.Guid, TyreSpecificationRL.Guid, TyreSpecificationRR.Guid),
                    EngineMap.Guid);
            }
            else
            {
                // Without a previous stint, the overload taking only tyre specs and engine map is
                // used.
                stint = Simulator.MaximumStint(
                    new TyreSet<string>(TyreSpecificationFL.Name, TyreSpecificationFR.Name, TyreSpecificationRL.Name, TyreSpecificationRR.Name),
                    new TyreSet<Guid>(TyreSpecificationFL.Guid, TyreSpecificationFR.Guid, TyreSpecificationRL.Guid, TyreSpecificationRR.Guid),
                    EngineMap.Guid);
            }

            if (stint != null && !aUseFullLength)
            {
                double endTime = 0;
                int endLapNumber = 1;
                foreach (StrategyResultLap lap in stint.Laps)
                {
                    // Laps are kept while both limits hold, with 30 added to maxTime as slack.
                    // E.g. start 0, maxTime 600, laps ending at 590, 620, 640: the first two pass
                    // (620 <= 630) and the third stops the loop.
                    if (lap.StintLapNumber <= maxLaps && 
                        lap.EndTime <= stint.StartTime + maxTime + 30)
                    {
                        // If even the first lap fails, endTime stays 0 and endLapNumber 1 from
                        // their initial values.
                        endLapNumber = lap.StintLapNumber;
                        endTime = lap.EndTime;
                    }
                    else
                    {
                        break;
                    }
                }

                // Maximize ends true only when every lap of the maximum stint fitted, e.g. 20 of
                // 30 laps kept gives false, and 30 of 30 gives true.
                if (endLapNumber < stint.Laps.Count)
                {
                    Maximize = false;
                }
                else
                {
                    Maximize = true;
                }

                EndTime = endTime;
                NumberOfLaps = endLapNumber;

                // EndTime and NumberOfLaps have just changed, so the length and average-lap
                // strings must be refreshed.
                UpdateStintLengthCache();
            }
        }

        /// <summary>
        /// Text caches for the block's rows. Their strings are set by NumberOfLaps,
        /// UpdateStintLengthCache and UpdateDrivingTimeCache, and their layout is invalidated on
        /// width change.
        /// </summary>
        private StringDrawerCache _numberOfLapsCache = new StringDrawerCache();

        private StringDrawerCache _stintLengthCache = new StringDrawerCache();

        private StringDrawerCache _averageLapTimeCache = new StringDrawerCache();

        private StringDrawerCache _drivingTimeCache = new StringDrawerCache();

        /// <summary>
        /// Splits the block height into equal rows: lap count at the top, then stint length,
        /// average lap time and driver/driving time in rows 1 to 3. Tyre boxes, the timed-fill
        /// marker and the pit-stop gap are drawn on top.
        /// </summary>
        protected override void HandleAdditionalDrawing(Graphics g, Color textColour, IStrategyPlannerOptions options)
        {
            base.HandleAdditionalDrawing(g, textColour, options);

            // Simplified mode uses 4 rows and hides the tyre boxes. Otherwise 5 rows are used,
            // which makes each row shorter.
            int numRows = options.SimplifiedPitStopOptions ? 4 : 5;
            int counter = 0;

            StringWritingFunctions.WriteStringToStint(this.Width, _numberOfLapsCache,
                this.Height / numRows, g, this.LeftMostCoordinate, this.TopMostCoordinate, textColour, 10, 
                HorizontalAlignment.Center, FontStyle.Bold);

            using (Pen pen = new Pen(Color.Black))
            {
                if (!options.SimplifiedPitStopOptions)
                {
                    // The four tyre boxes form a 2x2 grid in the top-left corner. Each box is
                    // Width/15 wide and Height/4 tall, with 5 units of margin around them.
                    float rectHeight = Height / 4;

                    using (Brush brush = new SolidBrush(_tyreColors[0]))
                    {
                        // FL box at top-left; FR sits one box width plus 5 to its right, and RL/RR
                        // repeat that on a second row one box height plus 5 lower.
                        Point tl = new Point((int)(LeftMostCoordinate + 5), (int)(TopMostCoordinate + 5));
                        Rectangle rect = new Rectangle(tl, new Size((int)(Width / 15), (int)rectHeight));

                        g.FillRectangle(brush, rect);
                        g.DrawRectangle(pen, rect);
                    }

                    using (Brush brush = new SolidBrush(_tyreColors[1]))
                    {
                        Point tl = new Point((int)(LeftMostCoordinate + 10 + Width / 15), (int)(TopMostCoordinate + 5));
                        Rectangle rect = new Rectangle(tl, new Size((int)(Width / 15), (int)rectHeight));

                        g.FillRectangle(brush, rect);
                        g.DrawRectangle(pen, rect);
                    }

                    using (Brush brush = new SolidBrush(_tyreColors[2]))
                    {
                        Point tl = new Point((int)(LeftMostCoordinate + 5), (int)(TopMostCoordinate + 10 + rectHeight));
                        Rectangle rect = new Rectangle(tl, new Size((int)(Width / 15), (int)rectHeight));

                        g.FillRectangle(brush, rect);
                        g.DrawRectangle(pen, rect);
                    }

                    using (Brush brush = new SolidBrush(_tyreColors[3]))
                    {
                        Point tl = new Point((int)(LeftMostCoordinate + 10 + Width / 15), (int)(TopMostCoordinate + 10 + rectHeight));
                        Rectangle rect = new Rectangle(tl, new Size((int)(Width / 15), (int)rectHeight));

                        g.FillRectangle(brush, rect);
                        g.DrawRectangle(pen, rect);
                    }
                }

                if (TimedFill)
                {
                    // The marker is a circle sized to the smaller of a tenth of the width and a
                    // third of the height, so it stays round and inside short or narrow blocks.
                    float diam = Math.Min(Width / 10, Height / 3);

                    // Centred vertically and placed so its centre sits 15 units inside the right
                    // edge.
                    Point tl = new Point((int)(RightMostCoordinate - diam / 2f - 15), (int)(TopMostCoordinate + Height / 2f - diam / 2f));

                    Rectangle ellipseRect = new Rectangle(tl, new Size((int)diam, (int)diam));

                    g.DrawEllipse(pen, ellipseRect);

                    using (Brush brush = new SolidBrush(Color.DarkRed))
                    {
                        g.FillEllipse(brush, ellipseRect);
                    }
                }
            }

            // The pre-increment moves each string one row down, so counter runs 1, 2, 3 across the
            // three calls.
            StringWritingFunctions.WriteStringToStint(this.Width, _stintLengthCache,
                this.Height / numRows, g, this.LeftMostCoordinate, this.TopMostCoordinate + (++counter * (this.Height / numRows)), 
                textColour, 10, HorizontalAlignment.Center, FontStyle.Bold);

            StringWritingFunctions.WriteStringToStint(this.Width, _averageLapTimeCache,
                this.Height / numRows, g, this.LeftMostCoordinate, this.TopMostCoordinate + (++counter * (this.Height / numRows)), 
                textColour, 10, HorizontalAlignment.Center);

            StringWritingFunctions.WriteStringToStint(this.Width, _drivingTimeCache,
                this.Height / numRows, g, this.LeftMostCoordinate, this.TopMostCoordinate + (++counter * (this.Height / numRows)), 
                textColour, 10, HorizontalAlignment.Center);

            //handle planned stops which overlap due to pit stop time
            if (PreviousStint != null)
            {
                // Only the vertical position of this element is used, so the gap fill lines up
                // with the block's top.
                Point Loc = GetMyLocation(0);

                Color color;

                // The gap is coloured one way when at least one tyre is changed at this stop, and
                // another way when all four are kept.
                if (ChangeTyreFL || ChangeTyreFR || ChangeTyreRL || ChangeTyreRR)
                    color = Color.FromArgb(235, 255, 192, 0);
                else
                    color = Color.FromArgb(235, 0, 175, 239);

                using (Brush brush = new SolidBrush(color))
                {
                    // The gap spans from one past the previous block's right edge to this block's
                    // left edge. Both ends are inclusive through the +1 values, so adjoining
                    // blocks leave no unpainted column.
                    int gap1startX = PreviousStint.BoundingRect.X + PreviousStint.BoundingRect.Width + 1;
                    int gapWidth = this.BoundingRect.X - gap1startX + 1;

                    g.FillRectangle(brush, new Rectangle(
                        gap1startX,
                        Loc.Y, 
                        gapWidth, (int)Height + 1));
                }
            }
        }

        /// <summary>
        /// Opens the stint options dialog and copies its values back on OK. Re-maximising, the
        /// PitStopChanged event and the colour rebuild run even when the dialog is cancelled. Any
        /// exception is logged and not rethrown.
        /// </summary>
        public override void HandleDoubleClick(MouseEventArgs e)
        {
            try
            {
                // The second argument tells the dialog whether a previous stint exists.
                using (StrategyPlannerStintOptionsForm form = new StrategyPlannerStintOptionsForm(this, 
                    (PreviousStint != null),
                    _driverIds, Options.SimplifiedPitStopOptions))
                {
                    if (form.ShowDialog() == DialogResult.OK)
                    {
                        NumberOfLaps = form.StintLength;
                        TimedFill = form.TimedRefueling;
                        // A Double status means the tyre stays on for another stint, so that
                        // corner is not changed. Every other status changes it.
                        ChangeTyreFL = (form.StatusFL == ePlannerStintTyreStatus.Double) ? false : true;
                        ChangeTyreFR = (form.StatusFR == ePlannerStintTyreStatus.Double) ? false : true;
                        ChangeTyreRL = (form.StatusRL == ePlannerStintTyreStatus.Double) ? false : true;
                        ChangeTyreRR = (form.StatusRR == ePlannerStintTyreStatus.Double) ? false : true;
                        // Only a Reused status marks the fitted tyre as reused.
                        ReuseTyreFL = (form.StatusFL == ePlannerStintTyreStatus.Reused) ? true : false;
                        ReuseTyreFR = (form.StatusFR == ePlannerStintTyreStatus.Reused) ? true : false;
                        ReuseTyreRL = (form.StatusRL == ePlannerStintTyreStatus.Reused) ? true : false;
                        ReuseTyreRR = (form.StatusRR == ePlannerStintTyreStatus.Reused) ? true : false;
                        // Kept tyres take the previous stint's spec, and changed tyres take the
                        // dialog's choice. Assigning also runs the forward propagation into later
                        // stints.
                        if (!ChangeTyreFL) TyreSpecificationFL = PreviousStint.TyreSpecificationFL;
                        else TyreSpecificationFL = form.TyreSpecificationFL;
                        if (!ChangeTyreFR) TyreSpecificationFR = PreviousStint.TyreSpecificationFR;
                        else TyreSpecificationFR = form.TyreSpecificationFR;
                        if (!ChangeTyreRL) TyreSpecificationRL = PreviousStint.TyreSpecificationRL;
                        else TyreSpecificationRL = form.TyreSpecificationRL;
                        if (!ChangeTyreRR) TyreSpecificationRR = PreviousStint.TyreSpecificationRR;
                        else TyreSpecificationRR = form.TyreSpecificationRR;
                        EngineMap = form.StintEngineMap;
                        DriverId = form.DriverID;
                        ManualPitStopTimeEnabled = form.ManualPitStopTimeEnabled;
                        ManualPitStopTime = form.ManualPitStopTime;
                        Maximize = form.MaximizeStint;
                    }
                }

                // Re-fits the stint to the new lap count with no time limit. When Maximize is set,
                // the length is left as it is.
                MaximizeLaps(double.MaxValue, NumberOfLaps, Maximize);
                PitStopChanged?.Invoke(this, EventArgs.Empty);
                BuildTyreString();
            }
            catch (Exception ex)
            {
                logger.Error(ex, "{C36921BA-53B2-4211-A37B-9A99013B0757}", "Error updating planned pit stop");
            }
        }

        /// <summary>
        /// Text layout depends on width, so every cache must be measured again on its next draw.
        /// </summary>
        protected override void HandleElementWidthChanged()
        {
            base.HandleElementWidthChanged();

            _numberOfLapsCache.RecalculationRequired = true;
            _stintLengthCache.RecalculationRequired = true;
            _averageLapTimeCache.RecalculationRequired = true;
            _drivingTimeCache.RecalculationRequired = true;
        }

        /// <summary>
        /// Re-entry guard: while one resize is being applied, nested calls return immediately.
        /// </summary>
        bool _resizing = false;
        public override void SetNewResizedWidth(double width)
        {
            if (_resizing) return;

            _resizing = true;

            // Converts the new pixel width into a time limit, e.g. scaling 2.0 and width 299 give
            // 600.
            double maxTime = Options.XAxisScaling * (width + 1);

            // Lap cap of 100 with trimming always on, so the resized block snaps to the last whole
            // lap that fits the dragged width.
            MaximizeLaps(maxTime, 100, false);
            UpdateStintLengthCache();

            _resizing = false;
        }

        /// <summary>
        /// Average lap time is the stint duration divided by the lap count, e.g. 600 over 8 laps
        /// gives "75.00".
        /// </summary>
        void UpdateStintLengthCache()
        {
            _stintLengthCache.StringValue = LapTimeStrings.GetTimeString(EndTime - StartTime);

            _averageLapTimeCache.StringValue = ((EndTime - StartTime) / NumberOfLaps).ToString("F2");
        }

        /// <summary>
        /// double.MaxValue is the value meaning "no driving time": only the driver id is shown, or
        /// an empty string when there is none.
        /// </summary>
        public void UpdateDrivingTimeCache(double drivingTime)
        {
            if (drivingTime == double.MaxValue)
            {
                _drivingTimeCache.StringValue = DriverId ?? "";
                return;
            }

            _drivingTimeCache.StringValue = DriverId + " " + LapTimeStrings.GetTimeString(drivingTime);
        }

        int _numberOfLaps;
        /// <summary>
        /// The lap-count text is updated only when the value actually changes.
        /// </summary>
        public int NumberOfLaps
        {
            get { return _numberOfLaps; }
            set
            {
                if (_numberOfLaps == value) return;
                _numberOfLaps = value;                

                _numberOfLapsCache.StringValue = value.ToString();
            }
        }

        public bool TimedFill {  get; set; }

        IStrategyPlannerEngineMapParameters _engineMap = null;
        /// <summary>
        /// Unset or null maps fall back to the owner's default engine map on every read. This
        /// fallback also covers a Guid on load that matched no map.
        /// </summary>
        public IStrategyPlannerEngineMapParameters EngineMap
        {
            get 
            {
                if (_engineMap == null) return Owner.Parameters.DefaultEngineMap;

                return _engineMap;                
            }

            set 
            { 
                _engineMap = value;                
            }
        }

        /// <summary>
        /// Green-flag consumption per lap times laps, e.g. 20 laps at 2.5 gives 50.
        /// </summary>
        public double FuelRequired
        {
            get
            {
                return NumberOfLaps * EngineMap.GreenFuelConsumption;
            }
        }

        /// <summary>
        /// Without timed refuelling, double.MaxValue is returned in place of an amount.
        /// </summary>
        public double FuelToAdd
        {
            get { return TimedFill ? FuelRequired : double.MaxValue; }
        }

        private List<string> _driverIds;

        /// <summary>
        /// Arrays are ordered FL, FR, RL, RR. The getter returns a new array each time, so editing
        /// it does not change the stint. The setter reads indices 0 to 3 and rebuilds the tyre
        /// colours.
        /// </summary>
        public bool[] TyresToChange
        {
            get { return new bool[]
                {
                    ChangeTyreFL, ChangeTyreFR, ChangeTyreRL, ChangeTyreRR
                }; 
            }
            set
            {
                ChangeTyreFL = value[0];
                ChangeTyreFR = value[1];
                ChangeTyreRL = value[2];
                ChangeTyreRR = value[3];

                BuildTyreString();
            }
        }

        /// <summary>
        /// Same FL, FR, RL, RR order as TyresToChange. The setter goes through each specification
        /// property, so forward propagation into later stints applies.
        /// </summary>
        public IStrategyPlannerTyreSpecParameters[] TyreSpecs
        {
            get
            {
                return new IStrategyPlannerTyreSpecParameters[]
                {
                    TyreSpecificationFL, TyreSpecificationFR,
                    TyreSpecificationRL, TyreSpecificationRR
                };
            }
            set
            {
                TyreSpecificationFL = value[0];
                TyreSpecificationFR = value[1];
                TyreSpecificationRL = value[2];
                TyreSpecificationRR = value[3];

                BuildTyreString();
            }
        }

        /// <summary>
        /// Reads child elements by name, so order does not matter and unknown names are ignored.
        /// Numbers use the invariant culture to match SaveToXML. Maximize is restored but
        /// MaximizeLaps is not called, so the saved times stand as loaded.
        /// </summary>
        public void LoadFromXML(XmlElement element)
        {
            foreach (XmlNode child in element.ChildNodes)
            {
                XmlElement elem = child as XmlElement;

                switch (elem.Name)
                {
                    case "StartTime":
                        StartTime = double.Parse(elem.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "EndTime":
                        EndTime = double.Parse(elem.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "NumberOfLaps":
                        NumberOfLaps = int.Parse(elem.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    case "Maximize":
                        Maximize = bool.Parse(elem.InnerText);
                        break;
                    case "TimedRefueling":
                        TimedFill = bool.Parse(elem.InnerText);
                        break;
                    case "ChangeTyreFL":
                        ChangeTyreFL = bool.Parse(elem.InnerText);
                        break;
                    case "ChangeTyreFR":
                        ChangeTyreFR = bool.Parse(elem.InnerText);
                        break;
                    case "ChangeTyreRL":
                        ChangeTyreRL = bool.Parse(elem.InnerText);
                        break;
                    case "ChangeTyreRR":
                        ChangeTyreRR = bool.Parse(elem.InnerText);
                        break;
                    case "EngineMap":
                        Guid guidEM = Guid.Parse(elem.InnerText);
                        EngineMap = Owner.Parameters.EngineMaps.Where(x => x.Guid == guidEM).FirstOrDefault();
                        break;
                    case "TyreSpecificationFL":
                        Guid guidFL = Guid.Parse(elem.InnerText);
                        // A Guid missing from the owner's tyre specs falls back to the first spec.
                        // The value stays null only when that list is empty.
                        TyreSpecificationFL = Owner.Parameters.TyreSpecs.Where(x => x.Guid == guidFL).FirstOrDefault();
                        if (TyreSpecificationFL == null)
                            TyreSpecificationFL = Owner.Parameters.TyreSpecs.FirstOrDefault();
                        break;
                    case "TyreSpecificationFR":
                        Guid guidFR = Guid.Parse(elem.InnerText);
                        TyreSpecificationFR = Owner.Parameters.TyreSpecs.Where(x => x.Guid == guidFR).FirstOrDefault();
                        if (TyreSpecificationFR == null)
                            TyreSpecificationFR = Owner.Parameters.TyreSpecs.FirstOrDefault();
                        break;
                    case "TyreSpecificationRL":
                        Guid guidRL = Guid.Parse(elem.InnerText);
                        TyreSpecificationRL = Owner.Parameters.TyreSpecs.Where(x => x.Guid == guidRL).FirstOrDefault();
                        if (TyreSpecificationRL == null)
                            TyreSpecificationRL = Owner.Parameters.TyreSpecs.FirstOrDefault();
                        break;
                    case "TyreSpecificationRR":
                        Guid guidRR = Guid.Parse(elem.InnerText);
                        TyreSpecificationRR = Owner.Parameters.TyreSpecs.Where(x => x.Guid == guidRR).FirstOrDefault();
                        if (TyreSpecificationRR == null)
                            TyreSpecificationRR = Owner.Parameters.TyreSpecs.FirstOrDefault();
                        break;
                }
            }

            // Any corner still without a spec, whether its element was absent or no specs exist,
            // asks the owner to remove the stint. The code below still reaches BuildTyreString.
            if (TyreSpecificationFL == null || 
                TyreSpecificationFR == null ||
                TyreSpecificationRL == null ||
                TyreSpecificationRR == null)
            {
                RequestRemoveStint?.Invoke(this, new EventArgs());
            }

            UpdateStintLengthCache();

            BuildTyreString();
        }

        /// <summary>
        /// Writes one child element per setting under the names LoadFromXML reads. Bools are
        /// written as "True"/"False", which bool.Parse accepts back.
        /// </summary>
        public void SaveToXML(XmlElement element)
        {
            WriteToXML("StartTime", StartTime.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            WriteToXML("EndTime", EndTime.ToString(System.Globalization.CultureInfo.InvariantCulture), element);
            WriteToXML("NumberOfLaps", NumberOfLaps.ToString(), element);
            WriteToXML("Maximize", Maximize.ToString(), element);
            WriteToXML("TimedRefueling",TimedFill.ToString(), element);
            WriteToXML("ChangeTyreFL", ChangeTyreFL.ToString(), element);
            WriteToXML("ChangeTyreFR", ChangeTyreFR.ToString(), element);
            WriteToXML("ChangeTyreRL", ChangeTyreRL.ToString(), element);
            WriteToXML("ChangeTyreRR", ChangeTyreRR.ToString(), element);
            // Each Guid is written only when the value is not the same object as Owner.Parameters.
            if ((object)EngineMap != (object)Owner.Parameters)
                WriteToXML("EngineMap", EngineMap.Guid.ToString(), element);
            if ((object)TyreSpecificationFL != (object)Owner.Parameters)
                WriteToXML("TyreSpecificationFL", TyreSpecificationFL.Guid.ToString(), element);
            if ((object)TyreSpecificationFR != (object)Owner.Parameters)
                WriteToXML("TyreSpecificationFR", TyreSpecificationFR.Guid.ToString(), element);
            if ((object)TyreSpecificationRL != (object)Owner.Parameters)
                WriteToXML("TyreSpecificationRL", TyreSpecificationRL.Guid.ToString(), element);
            if ((object)TyreSpecificationRR != (object)Owner.Parameters)
                WriteToXML("TyreSpecificationRR", TyreSpecificationRR.Guid.ToString(), element);
        }
    }
}
