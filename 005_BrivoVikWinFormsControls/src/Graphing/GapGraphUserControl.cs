using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Graphing;
using BeldeVel.Core.NETStandard.Helpers;

using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;

using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.SessionOverview.BaseItems;
using BrivoVik.WinFormsControls.TrackMaps;
using BrivoVik.WinFormsControls.Workbook;

using NLog;
using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;
using OxyPlot.Legends;
using OxyPlot.Series;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BeldeVel.Core;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.WinFormsControls.Graphing.ScatterPlot;

namespace BrivoVik.WinFormsControls.Graphing
{
    public partial class GapGraphUserControl : UserControl, IWorksheetControlInternal, IWorksheetControl, IUIUpdateControl, IFilterableControl, INotifyPropertyChanged, IReportJsonChartProvider
    {
        /// <summary>
        /// The property name passed here must match the bound property names used in the
        /// constructor exactly, otherwise the ribbon item bound to that property never picks up a
        /// value set in code.
        /// </summary>
        protected void OnPropertyChanged(String property)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(property));
            }
        }

        /// <summary>
        /// Used only by the clipboard and CSV export handlers to record failures.
        /// </summary>
        private static readonly ExtendedLogger _logger = LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        #region Variables

        /// <summary>
        /// Car and category selection for this worksheet; its FilterChanged event triggers a full
        /// RefreshFilterInternal, and it is unhooked and disposed in CleanupResources.
        /// </summary>
        private FilterObject _filterObject = new FilterObject();
        /// <summary>
        /// Shared with _carManager, which keeps it in step with incoming car messages; every
        /// rebuild and every marker update iterates this list.
        /// </summary>
        protected List<GapGraphCarItem> _cars = new List<GapGraphCarItem>();
        /// <summary>
        /// Keyed by category ID; entries are created lazily by the lap and sector handlers and hold
        /// the category's reference data and laps-down series. A reset message replaces the whole
        /// dictionary.
        /// </summary>
        private Dictionary<string, GapGraphCategoryItem> _categories = new Dictionary<string, GapGraphCategoryItem>();
        /// <summary>
        /// Yellow and safety periods, each carrying its own annotation; RefreshAnnotations re-adds
        /// them after the chart's annotations are cleared.
        /// </summary>
        private List<TrackStatusSegment> _trackStatusSegments = new List<TrackStatusSegment>();

        /// <summary>
        /// The chart wrapper that owns the plot model, series, annotations and axes; it is set to
        /// null only by CleanupResources.
        /// </summary>
        protected RennoFen _gapGraph;
        private UICarManager<GapGraphCarItem> _carManager;
        protected RennoFenAxisLimitsController _axisLimitsController;
        private RennoFenLegendController _legendController;
        /// <summary>
        /// The reference car ID as typed or loaded; _referenceCar is resolved from it and can stay
        /// null until a car with this ID arrives.
        /// </summary>
        private string _referenceCarID;
        private bool _hideInOutLaps;
        private bool _hideYellowLaps;
        /// <summary>
        /// Time-loss figures taken from track and track-map option messages; they are added to
        /// ghost gaps in the ghost point methods.
        /// </summary>
        private double _pitLaneDriveThroughTimeLoss;
        private double _timeForFuelAndTyre;
        private double _timeForTyreAndDriver;
        private double _timeForFuel;
        private bool _enableAdvancedFuel;
        private bool _showProjectedRaceSeries;
        /// <summary>
        /// Chooses whether point X values are elapsed session time or lap number; changing it
        /// requires every point to be rebuilt.
        /// </summary>
        private eGapGraphAxisMode _axisMode;
        /// <summary>
        /// Zero turns the laps-down lines off entirely; a value of n keeps the series for one up to
        /// n laps down.
        /// </summary>
        private int _numberOfLapsDownToShow;
        private bool _singleClassMode;
        private eGapGraphType _graphType;
        /// <summary>
        /// Null when no car with _referenceCarID is known yet; it is re-resolved each time the car
        /// manager reports a newly added car.
        /// </summary>
        private GapGraphCarItem _referenceCar;
        /// <summary>
        /// Vertical red line at the latest lap elapsed time received so far; since ClearAnnotations
        /// removes it, it is re-added after every annotation clear.
        /// </summary>
        private LineAnnotation _currentSessionTimeAnnotation = new LineAnnotation();
        private bool _canRefuelAndChangeTyresInParallel = true;
        /// <summary>
        /// Replaced as a whole by each custom-ghosts message; a ghost's position in this list,
        /// disabled ghosts included, is passed on when its series is created.
        /// </summary>
        private List<CustomGhost> _customGhosts = new List<CustomGhost>();
        /// <summary>
        /// Fed every incoming message first, so that it can return per-lap refuel times when
        /// advanced fuel is enabled.
        /// </summary>
        private RefuelRequiredManager _refuelRequiredManager = new RefuelRequiredManager();
        /// <summary>
        /// Reference sector times edited in the reference-times dialog and saved with the layout;
        /// UpdateReferenceLapTime turns them into cumulative fractions.
        /// </summary>
        private List<GapGraphSectorTime> _sectorTimes = new List<GapGraphSectorTime>();
        private bool _showTrackStatus = true;
        private bool _showMarkers = true;
        /// <summary>
        /// Defaults to 120; when sector times are used it becomes the rounded sum of the sector
        /// times.
        /// </summary>
        private double _referenceLapTime = 120d;
        private bool _resetUnderYellow = true;
        /// <summary>
        /// Car IDs parsed from the comma-separated ghost text boxes; a car gets a given kind of
        /// ghost series only if its ID appears in the matching array.
        /// </summary>
        private string[] _fuelGhostCars = new string[0];
        private string[] _tyreFuelGhostCars = new string[0];
        private string[] _customGhostCars = new string[0];
        /// <summary>
        /// Category IDs of the cars that pass the filter, rebuilt in RefreshFilterInternal; a
        /// category's laps-down series are on the chart only while its ID is in this list.
        /// </summary>
        private List<string> _categoriesToShow = new List<string>();
        /// <summary>
        /// Maps each sector's key to its reference time with its cumulative lap fraction;
        /// AddSectorPoint reads it to place sector points within a lap.
        /// </summary>
        private Dictionary<string, GapGraphSectorTime> _referenceSectorTimesLookUp = new Dictionary<string, GapGraphSectorTime>();

        /// <summary>
        /// Builds the ribbon, car manager and chart, then binds the ribbon items; the bindings come
        /// last because adding one reads the current property value, and setters need _gapGraph to
        /// exist.
        /// </summary>
        public GapGraphUserControl()
        {
            this.InitializeComponent(); //needs to be intialized first to get access to DataBinding

            //setup control
            this.Dock = DockStyle.Fill;

            // The name doubles as the worksheet name, since WorksheetName reads and writes Name.
            this.Name = "Gap Graph";

            //setup car manager
            _carManager = new UICarManager<GapGraphCarItem>(Color.Black, _cars, x => new GapGraphCarItem(x.ItemID, x.CarColor, x.CategoryString, x.TyreManufacturer, x.LineStyle, x.LineWidth, x.MarkerSize, x.MarkerStyle, x.MarkerColour));

            //setup filtering
            _filterObject.FilterChanged += _filterObject_FilterChanged;

            //setup gap graph
            this.SetupGraph();

            //setup the graph selector
            var lstGraphTypes = Enum.GetValues(typeof(eGapGraphType))
                                    .Cast<eGapGraphType>()
                                    .Where(x => x != eGapGraphType.AutomaticVirtualLeader)
                                    .Select(x => new { Key = x, Value = GetEnumDisplayName(x) })
                                    .ToList();
            // The graph-mode list leaves out AutomaticVirtualLeader, so that mode cannot be picked
            // from the combo box; the DataSource and members are set before the binding so
            // SelectedValue can be matched against the list keys.
            cb_GraphMode.ComboBoxEx.DataSource = lstGraphTypes;
            cb_GraphMode.ComboBoxEx.DisplayMember = "Value";
            cb_GraphMode.ComboBoxEx.ValueMember = "Key";
            // Two-way binding: a selection sets GraphType right away, and a GraphType change made
            // in code moves the selection through PropertyChanged.
            cb_GraphMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "GraphType", true, DataSourceUpdateMode.OnPropertyChanged);

            //setup the axis selector
            var lstAxisModeTypes = Enum.GetValues(typeof(eGapGraphAxisMode))
                                       .Cast<eGapGraphAxisMode>()
                                       .Select(x => new { Key = x, Value = GetEnumDisplayName(x) })
                                       .ToList();
            // Every axis mode is listed, each shown by its Display attribute name.
            cb_axisMode.ComboBoxEx.DataSource = lstAxisModeTypes;
            cb_axisMode.ComboBoxEx.DisplayMember = "Value";
            cb_axisMode.ComboBoxEx.ValueMember = "Key";
            cb_axisMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "AxisMode", true, DataSourceUpdateMode.OnPropertyChanged);

            //setup other control bindings
            chb_ShowProjectedRaceSeries.DataBindings.Add("CheckedBindable", this, "ShowProjectedRaceSeries", true, DataSourceUpdateMode.OnPropertyChanged);
            // Each check box binding pushes on every check change, so one click runs the matching
            // setter and its redraw at once.
            chb_ShowTrackStatus.DataBindings.Add("CheckedBindable", this, "ShowTrackStatus", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowMarkers.DataBindings.Add("CheckedBindable", this, "ShowMarkers", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_UseSectors.DataBindings.Add("CheckedBindable", this, "UseSectors", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_ReverseYAxis.DataBindings.Add("CheckedBindable", this, "ReverseYAxis", true, DataSourceUpdateMode.OnPropertyChanged);

            // The background check box drives a theme swap and recolours the laps-down lines
            // through the BlackBackground setter.
            chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", true, DataSourceUpdateMode.OnPropertyChanged);

            // With OnPropertyChanged, each keystroke in the reference car box sets ReferenceCarID,
            // and in car-reference mode each of those triggers a full rebuild against the partly
            // typed ID.
            tb_ReferenceCar.DataBindings.Add("Text", this, "ReferenceCarID", true, DataSourceUpdateMode.OnPropertyChanged);
            // These text bindings use the default update mode, so the value reaches the property
            // only when the box validates, not on every keystroke.
            tb_LapsToShow.DataBindings.Add("Text", this, "NumberOfProjectedLapsToShow", true);
            tb_FuelGhosts.DataBindings.Add("Text", this, "FuelGhostCars", true);
            tb_FuelAndtyresGhosts.DataBindings.Add("Text", this, "TyreFuelGhostCars", true);
            // All three ghost-list boxes bind to comma-separated strings that the setters split
            // and trim.
            tb_CustomGhosts.DataBindings.Add("Text", this, "CustomGhostCars", true);

            //setup reference car
            this.ReferenceCarID = WinFormsControlsUserOptions.DefaultReferenceCar;

            // The reset-under-yellow, in/out-lap, yellow-lap and single-class bindings are added
            // after the default reference car has been applied.
            chb_resetUnderYellow.DataBindings.Add("CheckedBindable", this, "ResetUnderYellow", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_HideInOutLaps.DataBindings.Add("CheckedBindable", this, "HideInOutLaps", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_HideYellowLaps.DataBindings.Add("CheckedBindable", this, "HideYellowLaps", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_SingleClassMode.DataBindings.Add("CheckedBindable", this, "SingleClassMode", true, DataSourceUpdateMode.OnPropertyChanged);
            // Laps-down count is committed on validation like the other numeric boxes.
            tb_LapsDownToShow.DataBindings.Add("Text", this, "NumberOfLapsDownToShow", true);
        }

        /// <summary>
        /// Any filter change rebuilds series membership and every point.
        /// </summary>
        void _filterObject_FilterChanged(object sender, FilterChangedEventArgs e)
        {
            this.RefreshFilterInternal();
        }

        /// <summary>
        /// Safe to call more than once: the first call sets _cleanupDone and later calls return
        /// straight away. It runs from CloseWorksheet, possibly deferred through BeginInvoke, and
        /// from Dispose.
        /// </summary>
        private void CleanupResources()
        {
            if (_cleanupDone)
            {
                return;
            }

            _cleanupDone = true;

            // Handlers are detached before each object is disposed so that no refresh can reach a
            // half-torn-down control.
            _filterObject.FilterChanged -= _filterObject_FilterChanged;
            _filterObject.Dispose();

            if (_legendController != null)
            {
                _legendController.RefreshChart -= _legendController_RefreshChart;
                _legendController.Dispose();
                _legendController = null;
            }

            if (_axisLimitsController != null)
            {
                // The axis-limits controller shares the legend controller's refresh handler, so it
                // is detached with that same handler.
                _axisLimitsController.RefreshChart -= _legendController_RefreshChart;
                _axisLimitsController.Dispose();
                _axisLimitsController = null;
            }

            // The chart is shut down before it is disposed, then nulled so later code can test for
            // it.
            if (_gapGraph != null)
            {
                _gapGraph.Shutdown();
                _gapGraph.Dispose();
                _gapGraph = null;
            }

            // After this the manager and both controllers are null; GetRibbonBar checks
            // _cleanupDone for that reason.
            _carManager = null;

            GC.Collect();
        }

        #endregion Variables

        #region Properties

        /// <summary>
        /// Limits how many projected points UpdateProjectedLaps draws per car after its last real
        /// point; zero means no limit.
        /// </summary>
        public int NumberOfProjectedLapsToShow
        {
            get { return _numberOfProjectedLapsToShow; }

            set
            {
                if (value == _numberOfProjectedLapsToShow)
                {
                    return;
                }

                _numberOfProjectedLapsToShow = value;
                this.OnPropertyChanged("NumberOfProjectedLapsToShow");

                // A full rebuild is needed because projected series are recreated from scratch for
                // every car.
                this.RefreshGraph(true);
            }
        }
        protected int _numberOfProjectedLapsToShow = 10;

        /// <summary>
        /// Chooses whether points come from sector messages or lap messages; the rebuild replays
        /// stored laps in the chosen granularity.
        /// </summary>
        public bool UseSectors
        {
            get { return _useSectors; }

            set
            {
                if (_useSectors == value)
                {
                    return;
                }

                _useSectors = value;
                this.OnPropertyChanged("UseSectors");

                this.RefreshGraph(true);
            }
        }
        protected bool _useSectors = false;

        /// <summary>
        /// Flips the Y axis by mirroring its start and end positions instead of recomputing any
        /// gap.
        /// </summary>
        public bool ReverseYAxis
        {
            get { return _reverseYAxis; }

            set
            {
                if (_reverseYAxis == value)
                {
                    return;
                }

                _reverseYAxis = value;
                this.OnPropertyChanged("ReverseYAxis");

                //just reverse axis without having to recalc anything
                _gapGraph.YAxis.StartPosition = Math.Abs((1d - (_gapGraph.YAxis.StartPosition)));
                _gapGraph.YAxis.EndPosition = Math.Abs((1d - (_gapGraph.YAxis.EndPosition)));

                this.RefreshGraph(true);
            }
        }
        protected bool _reverseYAxis = false;

        /// <summary>
        /// Only annotations change, so the series are left untouched.
        /// </summary>
        public bool ShowTrackStatus
        {
            get { return _showTrackStatus; }

            set
            {
                if (_showTrackStatus == value)
                {
                    return;
                }

                _showTrackStatus = value;
                this.OnPropertyChanged("ShowTrackStatus");

                this.RefreshAnnotations();
            }
        }

        /// <summary>
        /// A marker size of 0 hides markers; BaseMarkerSize keeps each car's configured size so it
        /// can be restored.
        /// </summary>
        public bool ShowMarkers
        {
            get
            {
                return _showMarkers;
            }

            set
            {
                if (_showMarkers == value)
                {
                    return;
                }

                _showMarkers = value;
                this.OnPropertyChanged("ShowMarkers");

                // Every series a car owns is updated, custom ghosts and projected fuel included,
                // so all of them hide or show markers together.
                foreach (GapGraphCarItem car in _cars)
                {
                    car.Series.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                    car.EstimatedRaceSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                    car.FuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                    car.TyreFuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                    foreach (var ghost in car.CustomGhostSeries.Values)
                    {
                        ghost.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                    }
                    car.ProjectedFuelSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                }

                // Marker size only affects drawing, so a redraw suffices without replaying laps.
                _gapGraph.RefreshChart();
            }
        }

        /// <summary>
        /// Set from every estimated-time message by its stint length limit; a change triggers a
        /// full rebuild.
        /// </summary>
        public eStragyShowMode RaceProjectionToShow
        {
            get { return _raceProjectionToShow; }

            set
            {
                if (_raceProjectionToShow == value)
                {
                    return;
                }

                _raceProjectionToShow = value;
                this.OnPropertyChanged("RaceProjectionToShow");

                this.RefreshGraph(true);
            }
        }
        private eStragyShowMode _raceProjectionToShow;

        /// <summary>
        /// Changing the axis re-formats the X axis, re-lays out the yellow annotations for the new
        /// unit, and then rebuilds all points because their X values change meaning.
        /// </summary>
        public eGapGraphAxisMode AxisMode
        {
            get
            {
                return _axisMode;
            }

            set
            {
                if (_axisMode == value)
                {
                    return;
                }

                _axisMode = value;
                this.OnPropertyChanged("AxisMode");

                this.SetupXAxis();
                this.UpdateYellowAnnotations();

                this.RefreshGraph(true);
            }
        }

        /// <summary>
        /// The reference car is always re-resolved, but titles, axis colour and points are
        /// refreshed only outside reference-lap-time mode, where the reference car is not used for
        /// gaps.
        /// </summary>
        public string ReferenceCarID
        {
            get
            {
                return _referenceCarID;
            }

            set
            {
                if (_referenceCarID == value)
                {
                    return;
                }

                _referenceCarID = value;
                this.OnPropertyChanged("ReferenceCarID");

                this.UpdateReferenceCar();

                if (_graphType != eGapGraphType.ReferenceLapTime)
                {
                    this.UpdateGraphTitles();
                    this.SetXAxisColourToReferenceCarColour();
                    // The plot is invalidated with data update before the rebuild, so the new axis
                    // colour and titles are redrawn along with the points.
                    _gapGraph.PlotModel.InvalidatePlot(true);
                    this.RefreshGraph(true);
                }
            }
        }

        /// <summary>
        /// In car-reference mode the title names the car ID, as in "Gap to 7"; in any other mode it
        /// reads "Gap to reference time". Both the legend's default title and the Y axis title are
        /// set.
        /// </summary>
        private void UpdateGraphTitles()
        {
            var refText = "reference time";
            if (_graphType == eGapGraphType.CarAsReference)
            {
                refText = _referenceCarID;
            }

            string referenceDisplayName = "Gap to " + refText;
            _legendController.SetNewDefaultTitle(referenceDisplayName);
            _gapGraph.YAxisTitle = referenceDisplayName;
        }

        /// <summary>
        /// A plain setter with no notification or redraw; LoadFromXML uses it, and
        /// UpdateReferenceLapTime or the reference-times dialog can later override the value.
        /// </summary>
        public double ReferenceLapTime
        {
            get { return _referenceLapTime; }

            set { _referenceLapTime = value; }
        }

        /// <summary>
        /// The yellow offset is applied only in reference-lap-time mode, so only that mode needs a
        /// rebuild.
        /// </summary>
        public bool ResetUnderYellow
        {
            get
            {
                return _resetUnderYellow;
            }

            set
            {
                if (_resetUnderYellow == value)
                {
                    return;
                }

                _resetUnderYellow = value;
                this.OnPropertyChanged("ResetUnderYellow");

                if (_graphType == eGapGraphType.ReferenceLapTime)
                {
                    this.RefreshGraph(true);
                }
            }
        }

        /// <summary>
        /// Laps-down lines exist only in reference-lap-time mode; UpdateLapsDown recalculates them
        /// without touching car series.
        /// </summary>
        public int NumberOfLapsDownToShow
        {
            get
            {
                return _numberOfLapsDownToShow;
            }

            set
            {
                if (value == _numberOfLapsDownToShow)
                {
                    return;
                }

                _numberOfLapsDownToShow = value;
                this.OnPropertyChanged("NumberOfLapsDownToShow");

                if (_graphType == eGapGraphType.ReferenceLapTime)
                {
                    this.UpdateLapsDown();
                    _gapGraph.RefreshChart();
                }
            }
        }

        /// <summary>
        /// Single-class mode measures every car's yellow offset against the overall leader's
        /// category. With reset under yellow on, car points change and need a full rebuild;
        /// otherwise only the laps-down lines do.
        /// </summary>
        public bool SingleClassMode
        {
            get { return _singleClassMode; }

            set
            {
                if (_singleClassMode == value)
                {
                    return;
                }

                _singleClassMode = value;
                this.OnPropertyChanged("SingleClassMode");

                if (_graphType == eGapGraphType.ReferenceLapTime)
                {
                    if (_resetUnderYellow)
                    {
                        this.RefreshGraph(true);
                    }
                    else
                    {
                        this.UpdateLapsDown();
                        _gapGraph.RefreshChart();
                    }
                }
            }
        }

        /// <summary>
        /// Stored as an array and exposed as the comma-joined string so it can bind to a text box
        /// and round-trip through XML.
        /// </summary>
        public string FuelGhostCars
        {
            get
            {
                return String.Join(",", _fuelGhostCars);
            }

            set
            {
                // Comparing with the joined form makes "7,12" and an unchanged box a no-op, but
                // "7, 12" is treated as new input and then normalised to "7,12".
                if (value == String.Join(",", _fuelGhostCars))
                {
                    return;
                }

                // Entries are trimmed but not filtered, so an empty string yields one empty entry,
                // and the getter then returns an empty string again.
                _fuelGhostCars =
                    value.Split(',')
                         .Select(c => c.Trim())
                         .ToArray();

                this.OnPropertyChanged("FuelGhostCars");

                // Chart membership is corrected per car before the rebuild refills the points.
                foreach (GapGraphCarItem car in _cars)
                {
                    AddOrRemoveGhostSeries(car);
                }

                this.RefreshGraph(true);
            }
        }

        /// <summary>
        /// Hidden laps become NaN points in AddPointToSeries, which break the line instead of
        /// removing the lap.
        /// </summary>
        public bool HideInOutLaps
        {
            get { return _hideInOutLaps; }

            set
            {
                if (_hideInOutLaps == value)
                {
                    return;
                }

                // The notification is raised after the rebuild here, unlike the other setters.
                _hideInOutLaps = value;

                //refresh
                this.RefreshGraph(true);

                //set value and notify
                OnPropertyChanged("HideInOutLaps");
            }
        }

        public bool HideYellowLaps
        {
            get { return _hideYellowLaps; }

            set
            {
                if (_hideYellowLaps == value)
                {
                    return;
                }

                _hideYellowLaps = value;

                //refresh
                this.RefreshGraph(true);

                //set value and notify
                OnPropertyChanged("HideYellowLaps");
            }
        }

        /// <summary>
        /// Keeps a car's fuel ghost, projected fuel and custom ghost series on the chart only while
        /// the car is listed for that ghost and passes the filter; the projected fuel series also
        /// needs projected series turned on.
        /// </summary>
        private void AddOrRemoveGhostSeries(GapGraphCarItem car)
        {
            if (_fuelGhostCars.Contains(car.CarID) && this.FilterObject.ShouldCarBeShown(car.CarID))
            {
                if (!_gapGraph.PlotModel.Series.Contains(car.FuelGhostSeries))
                {
                    _gapGraph.AddSeries(car.FuelGhostSeries);
                }

                if (!_gapGraph.PlotModel.Series.Contains(car.ProjectedFuelSeries) && _showProjectedRaceSeries)
                {
                    _gapGraph.AddSeries(car.ProjectedFuelSeries);
                }
            }
            else
            {
                if (_gapGraph.PlotModel.Series.Contains(car.FuelGhostSeries))
                {
                    _gapGraph.RemoveSeries(car.FuelGhostSeries);
                }

                if (_gapGraph.PlotModel.Series.Contains(car.ProjectedFuelSeries))
                {
                    _gapGraph.RemoveSeries(car.ProjectedFuelSeries);
                }
            }

            // Custom ghost series are created on demand, one per enabled ghost; when the car is
            // not listed, every series it already has is removed, enabled or not.
            if (_customGhostCars.Contains(car.CarID) && this.FilterObject.ShouldCarBeShown(car.CarID))
            {
                foreach (var customGhost in EnabledCustomGhosts())
                {
                    var series = GetCustomGhostSeries(car, customGhost);
                    if (!_gapGraph.PlotModel.Series.Contains(series))
                    {
                        _gapGraph.AddSeries(series);
                    }
                }
            }
            else
            {
                foreach (var ghost in car.CustomGhostSeries.Values)
                {
                    if (_gapGraph.PlotModel.Series.Contains(ghost))
                    {
                        _gapGraph.RemoveSeries(ghost);
                    }
                }
            }
        }

        /// <summary>
        /// Unlike the fuel list, the tyre-and-fuel membership check is done inline in this setter.
        /// </summary>
        public string TyreFuelGhostCars
        {
            get
            {
                return String.Join(",", _tyreFuelGhostCars);
            }

            set
            {
                if (value == String.Join(",", _tyreFuelGhostCars))
                {
                    return;
                }

                _tyreFuelGhostCars =
                    value.Split(',')
                         .Select(c => c.Trim())
                         .ToArray();

                this.OnPropertyChanged("TyreFuelGhostCars");

                foreach (GapGraphCarItem car in _cars)
                {
                    if (_tyreFuelGhostCars.Contains(car.CarID) && this.FilterObject.ShouldCarBeShown(car.CarID))
                    {
                        if (!_gapGraph.PlotModel.Series.Contains(car.TyreFuelGhostSeries))
                        {
                            _gapGraph.AddSeries(car.TyreFuelGhostSeries);
                        }
                    }
                    else
                    {
                        if (_gapGraph.PlotModel.Series.Contains(car.TyreFuelGhostSeries))
                        {
                            _gapGraph.RemoveSeries(car.TyreFuelGhostSeries);
                        }
                    }
                }

                this.RefreshGraph(true);
            }
        }

        /// <summary>
        /// Blank entries are dropped here, so "7,,12, " becomes the two IDs 7 and 12.
        /// </summary>
        public string CustomGhostCars
        {
            get
            {
                return String.Join(",", _customGhostCars);
            }

            set
            {
                if (value == String.Join(",", _customGhostCars))
                {
                    return;
                }

                _customGhostCars =
                    value.Split(',')
                         .Select(c => c.Trim())
                         .Where(c => String.IsNullOrEmpty(c) == false)
                         .ToArray();

                this.OnPropertyChanged("CustomGhostCars");

                foreach (GapGraphCarItem car in _cars)
                {
                    AddOrRemoveGhostSeries(car);
                }

                this.RefreshGraph(true);
            }
        }

        /// <summary>
        /// A ghost counts only when enabled and named, because its display name is the key of the
        /// car's custom ghost series dictionary.
        /// </summary>
        private IEnumerable<CustomGhost> EnabledCustomGhosts()
        {
            return _customGhosts.Where(g => g.IsEnabled && String.IsNullOrEmpty(g.DisplayName) == false);
        }

        /// <summary>
        /// The marker size is reapplied every time because the series may have just been created
        /// with default settings.
        /// </summary>
        private HHOxyLineSeries GetCustomGhostSeries(GapGraphCarItem car, CustomGhost ghost)
        {
            var series = car.GetOrCreateCustomGhostSeries(ghost.DisplayName, _customGhosts.IndexOf(ghost));
            series.MarkerSize = _showMarkers ? car.BaseMarkerSize : 0;
            return series;
        }

        /// <summary>
        /// A graph-type change rebuilds series membership, titles, axis colour and every point
        /// through RefreshFilterInternal.
        /// </summary>
        public eGapGraphType GraphType
        {
            get { return _graphType; }

            set
            {
                if (_graphType == value)
                {
                    return;
                }

                _graphType = value;
                this.OnPropertyChanged("GraphType");

                this.UpdateGraphTitles();
                this.SetXAxisColourToReferenceCarColour();
                this.RefreshFilterInternal();
            }
        }

        /// <summary>
        /// Leaves _referenceCar null when no car with the ID exists yet.
        /// </summary>
        private void UpdateReferenceCar()
        {
            _referenceCar = _carManager.GetCarByID(_referenceCarID);
        }

        /// <summary>
        /// Projected series are added to or left off the chart in RefreshFilterInternal, so a full
        /// filter refresh is needed.
        /// </summary>
        public bool ShowProjectedRaceSeries
        {
            get { return _showProjectedRaceSeries; }

            set
            {
                if (_showProjectedRaceSeries == value)
                {
                    return;
                }

                _showProjectedRaceSeries = value;
                this.OnPropertyChanged("ShowProjectedRaceSeries");

                this.RefreshFilterInternal();
            }
        }

        /// <summary>
        /// Swaps the chart theme, inverts the laps-down line colour to stay visible, and asks for a
        /// non-immediate redraw.
        /// </summary>
        public bool BlackBackground
        {
            get { return _blackBackground; }

            set
            {
                if (_blackBackground == value)
                {
                    return;
                }

                _blackBackground = value;
                this.OnPropertyChanged("BlackBackground");

                _gapGraph.UpdateTheme(_blackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);

                this.UpdateLapDownsColorWhenChangingBackground();

                this.RefreshGraph(false);
            }
        }
        /// <summary>
        /// The initial background follows the default scoreboard setting in the application
        /// settings.
        /// </summary>
        private bool _blackBackground = BrivoVik.WinFormsControls.Properties.Settings.Default.DefaultScoreboardBlackBackground;

        #endregion Properties

        #region Setup

        /// <summary>
        /// Creates and docks the chart, adds the session-time marker, then creates the legend and
        /// axis-limits controllers. Theme and titles come last because UpdateGraphTitles needs
        /// _legendController.
        /// </summary>
        private void SetupGraph()
        {
            _gapGraph = new RennoFen();
            _gapGraph.Dock = DockStyle.Fill;
            this.Controls.Add(_gapGraph);

            // Places the X axis at Y equal to zero, so cars ahead of the reference sit on one side
            // and cars behind on the other.
            _gapGraph.XAxis.PositionAtZeroCrossing = true;

            _currentSessionTimeAnnotation.Color = OxyColor.FromRgb(255, 0, 0);
            _currentSessionTimeAnnotation.Type = LineAnnotationType.Vertical;
            // The marker starts at 0 and moves forward as lap messages with a later elapsed time
            // arrive.
            _currentSessionTimeAnnotation.X = 0;
            _currentSessionTimeAnnotation.LineStyle = LineStyle.Solid;
            _currentSessionTimeAnnotation.StrokeThickness = 3;
            _gapGraph.AddAnnotation(_currentSessionTimeAnnotation);

            // The refresh timer is activated with 5000 before any deferred refresh can be
            // requested through SetTimerRefreshFlag.
            _gapGraph.ActivateRefreshTimer(5000);

            _legendController = new RennoFenLegendController(_gapGraph.PlotModel);
            // Both controllers raise RefreshChart into the same handler, which rewrites the axis
            // titles before redrawing.
            _legendController.RefreshChart += _legendController_RefreshChart;

            _axisLimitsController = new RennoFenAxisLimitsController(_gapGraph);
            _axisLimitsController.RefreshChart += _legendController_RefreshChart;

            _gapGraph.UpdateTheme(_blackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);
            this.UpdateGraphTitles();
            this.SetupXAxis();
        }

        /// <summary>
        /// Time mode shows the X axis as session time titled "Session Time"; lap mode shows plain
        /// numbers titled "Lap #".
        /// </summary>
        private void SetupXAxis()
        {
            if (_axisMode == eGapGraphAxisMode.Time)
            {
                _gapGraph.UpdateXAxisFormat(eAxisFormat.Time);
                _gapGraph.XAxisTitle = "Session Time";
            }
            else
            {
                _gapGraph.UpdateXAxisFormat(eAxisFormat.Normal);
                _gapGraph.XAxisTitle = "Lap #";
            }
        }

        /// <summary>
        /// Redraws after a legend or axis-limits change, showing or blanking both axis titles
        /// according to the legend controller's AxisTitlesVisible flag.
        /// </summary>
        void _legendController_RefreshChart(object sender, EventArgs e)
        {
            var refText = "reference time";
            if (_graphType == eGapGraphType.CarAsReference)
            {
                refText = _referenceCarID;
            }

            var referenceDisplayName = "Gap to " + refText;
            if (_legendController.AxisTitlesVisible)
            {
                if (_axisMode == eGapGraphAxisMode.Time)
                {
                    _gapGraph.XAxisTitle = "Session Time";
                }
                else
                {
                    _gapGraph.XAxisTitle = "Lap #";
                }
                _gapGraph.YAxisTitle = referenceDisplayName;
            }
            else
            {
                _gapGraph.XAxisTitle = "";
                _gapGraph.YAxisTitle = "";
            }
            
            _gapGraph.RefreshChart();
        }

        /// <summary>
        /// In reference-lap-time mode the X axis line is black on white and white on black;
        /// otherwise it takes the reference car's series colour, and stays as it is while that car
        /// is unknown.
        /// </summary>
        private void SetXAxisColourToReferenceCarColour()
        {
            if (_graphType == eGapGraphType.ReferenceLapTime)
            {
                if (_blackBackground == false)
                {
                    _gapGraph.XAxis.AxislineColor = OxyPlotHelpers.GetOxyColor(Color.Black);
                }
                else
                {
                    _gapGraph.XAxis.AxislineColor = OxyPlotHelpers.GetOxyColor(Color.White);
                }
            }
            else
            {
                GapGraphCarItem car = _carManager.GetCarByID(_referenceCarID);

                if (car == null)
                {
                    return;
                }

                _gapGraph.XAxis.AxislineColor = car.Series.Color;
            }
        }

        #endregion Setup

        #region IWorksheetControl

        /// <summary>
        /// Layout persistence relies on SaveToXML and LoadFromXML below.
        /// </summary>
        public bool CanBeSavedInLayout
        {
            get { return true; }
        }

        public Guid ControlID
        {
            get { return _controlID; }
        }
        private Guid _controlID = Guid.NewGuid();

        public bool IsAddedToProject
        {
            get
            {
                return false;
            }

            set
            {
                // The getter always returns false, so setting false is a no-op and setting true
                // only raises the notification.
                if (this.IsAddedToProject == value)
                {
                    return;
                }

                this.OnPropertyChanged("IsAddedToProject");
            }
        }

        public bool ReinitializationFlag
        {
            get { return _reinitializationFlag; }

            set
            {
                if (_reinitializationFlag == value)
                {
                    return;
                }

                _reinitializationFlag = value;
                this.OnPropertyChanged("ReinitializationFlag");
            }
        }
        private bool _reinitializationFlag;

        public bool RenameAllowed
        {
            get { return true; }
        }

        public bool RequiresPaint
        {
            get { return false; }
        }

        public bool RunsInUIThread
        {
            get { return true; }
        }

        public bool UseBulkInitialization
        {
            get { return true; }
        }

        public Control WorksheetControl
        {
            get { return this; }
        }

        public Icon WorksheetIcon
        {
            get { return Properties.Resources.BasicGraphControl; }
        }

        /// <summary>
        /// The worksheet name is the control's Name; WorksheetNameChanged fires only on a real
        /// change, while PropertyChanged fires on every set.
        /// </summary>
        public string WorksheetName
        {
            get { return this.Name; }

            set
            {
                if (this.Name != value)
                {
                    this.Name = value;
                    this.WorksheetNameChanged?.Invoke(this, value);
                }
                this.OnPropertyChanged("WorksheetName");
            }
        }

        /// <summary>
        /// The filterable-control name maps directly to the base control name.
        /// </summary>
        string IFilterableControl.Name
        {
            get { return base.Name; }

            set { base.Name = value; }
        }

        //Reports Functionality
        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler WorksheetNameChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Exposes the filter so the host can edit car and category selection.
        /// </summary>
        public FilterObject FilterObject
        {
            get
            {
                return _filterObject;
            }
        }

        /// <summary>
        /// Broadcasts no update messages to other controls.
        /// </summary>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;
        }

        /// <summary>
        /// Always returns true; off the UI thread it queues itself through BeginInvoke and returns
        /// at once. It clears the chart, disposes every car item, resets the car manager and
        /// empties all collected data before releasing resources.
        /// </summary>
        public bool CloseWorksheet()
        {
            if (this.IsDisposed)
            {
                return true;
            }

            // BeginInvoke does not wait, so the close finishes later on the UI thread.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Func<bool>(this.CloseWorksheet));
                return true;
            }

            if (_gapGraph != null)
            {
                _gapGraph.ClearSeries();
                _gapGraph.ClearAnnotations();
            }
            if (_carManager != null)
            {
                foreach (GapGraphCarItem car in _cars)
                {
                    car.Dispose();
                }

                // The car manager is reset after the cars are disposed; _cars itself is cleared
                // just below.
                _carManager.HandleResetUIUpdateMessage();
            }

            _cars.Clear();
            foreach (GapGraphCategoryItem cat in _categories.Values)
            {
                cat.ClearData();
            }
            _categories.Clear();
            _trackStatusSegments.Clear();
            _sectorTimes.Clear();
            if (_gapGraph != null)
            {
                _gapGraph.RefreshChart();
            }
            _referenceCar = null;

            if (this.IsDisposed)
            {
                this.CleanupResources();
                return true;
            }

            // With a live handle the cleanup is queued behind the current message, so code still
            // running in this call stack sees the chart and controllers intact.
            if (this.IsHandleCreated)
            {
                this.BeginInvoke(new Action(this.CleanupResources));
            }
            else
            {
                this.CleanupResources();
            }

            return true;
        }

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        /// <summary>
        /// Asks for the full session message history, the whole field's estimated times from the
        /// start and the event entry setup, each tagged with this control's ID.
        /// </summary>
        public DatabaseRequest[] GetDatabaseRequests()
        {
            return new DatabaseRequest[]
        {
            new DatabaseRequest(eDatabaseRequestType.FullSessionDbMessages, new string[0], _controlID),
            new DatabaseRequest(eDatabaseRequestType.FullFieldEstimatedTimeFromStart, new string[0], _controlID),
            new DatabaseRequest(eDatabaseRequestType.EventEntrySetup, new string[0],_controlID)
        };
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        /// <summary>
        /// After cleanup both controllers are null, so an empty array is returned instead of their
        /// ribbons.
        /// </summary>
        public RibbonBar[] GetRibbonBar()
        {
            if (_cleanupDone)
                return Array.Empty<RibbonBar>();

            // Ribbon order: legend options, this control's own options, then axis limits.
            return new RibbonBar[]
            {
                this._legendController.RibbonBar,
                this.ribbonBar1,
                this._axisLimitsController.RibbonBar
            };
        }

        /// <summary>
        /// Only the older RibbonBar array above is provided; this one returns null.
        /// </summary>
        public HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        /// <summary>
        /// The controllers read their own settings first, then each child element is applied
        /// through the property setters in document order, so an element can trigger a redraw as it
        /// is read. Unknown element names are ignored.
        /// </summary>
        public void LoadFromXML(XmlElement parentXMLElement)
        {
            _legendController.LoadFromXML(parentXMLElement, 2);
            _axisLimitsController.LoadFromXML(parentXMLElement, 2);

            foreach (XmlElement element in parentXMLElement.ChildNodes)
            {
                switch (element.Name)
                {
                    case "FilterObject":
                        // The filter reads its own XML element.
                        _filterObject.LoadXML(element);
                        break;

                    case "ReferenceCarId":
                        this.ReferenceCarID = element.InnerText;
                        break;

                    case "ShowProjectedRaceSeries":
                        this.ShowProjectedRaceSeries = Boolean.Parse(element.InnerText);
                        break;

                    case "BlackBackground":
                        this.BlackBackground = Boolean.Parse(element.InnerText);
                        break;

                    case "UseSectors":
                        this.UseSectors = Boolean.Parse(element.InnerText);
                        break;

                    case "ReverseYAxis":
                        this.ReverseYAxis = Boolean.Parse(element.InnerText);
                        break;

                    case "NumberOfProjectedLapsToShow":
                        this.NumberOfProjectedLapsToShow = Int32.Parse(element.InnerText);
                        break;

                    case "FuelGhosts":
                        this.FuelGhostCars = element.InnerText;
                        break;

                    case "TyreGhosts":
                        this.TyreFuelGhostCars = element.InnerText;
                        break;

                    case "CustomGhostCars":
                        this.CustomGhostCars = element.InnerText;
                        break;

                    case "ReferenceLapTime":
                        // Parsed with the invariant culture to match SaveToXML, so "120.5" reads
                        // the same in any locale.
                        this.ReferenceLapTime = Double.Parse(element.InnerText, CultureInfo.InvariantCulture);
                        break;

                    // Sectors are read into a fresh list and copied in. When UseSectors is already
                    // on, the reference lap time is recomputed from their sum, overriding any
                    // ReferenceLapTime element; SaveToXML writes UseSectors first, so this holds
                    // for saved layouts.
                    case "ReferenceSectorTimes":
                        var sectorTimes = new List<GapGraphSectorTime>();
                        XMLHelperFunctions.LoadISaveableList(sectorTimes, element, "SectorTimes");
                        _sectorTimes.Clear();
                        foreach (var s in sectorTimes)
                        {
                            _sectorTimes.Add(s);
                        }

                        if (this.UseSectors && _sectorTimes.Count > 0)
                            this.UpdateReferenceLapTime();
                        break;

                    // An unknown graph type name is ignored, and the current graph type stays.
                    case "GraphType":
                        try
                        {
                            this.GraphType = (eGapGraphType)Enum.Parse(typeof(eGapGraphType), element.InnerText);
                        }
                        catch
                        {
                              // ignored
                        }
                        break;

                    case "ResetUnderYellow":
                        this.ResetUnderYellow = Boolean.Parse(element.InnerText);
                        break;

                    case "NumberOfLapsDownToShow":
                        this.NumberOfLapsDownToShow = Int32.Parse(element.InnerText);
                        break;

                    // An unknown axis mode name is likewise ignored.
                    case "AxisMode":
                        try
                        {
                            this.AxisMode = (eGapGraphAxisMode)Enum.Parse(typeof(eGapGraphAxisMode), element.InnerText);
                        }
                        catch
                        {
                              // ignored
                        }
                        break;

                    case "ShowTrackStatus":
                        // Set on the field, so the annotations are not rebuilt here.
                        _showTrackStatus = Boolean.Parse(element.InnerText);
                        break;

                    case "ShowMarkers":
                        this.ShowMarkers = Boolean.Parse(element.InnerText);
                        break;

                    case "HideInOutLaps":
                        this.HideInOutLaps = Boolean.Parse(element.InnerText);
                        break;

                    case "HideYellowLaps":
                        this.HideYellowLaps = Boolean.Parse(element.InnerText);
                        break;

                    // Both the current element name and the older one set single-class mode.
                    case "SingleClassMode":
                    case "ShowsLapsDownOfOverallLeaderOnly":
                        this.SingleClassMode = Boolean.Parse(element.InnerText);
                        break;
                }
            }
        }

        /// <summary>
        /// Adds one point per laps-down gap stored for a category lap, the k-th gap going to the
        /// series for k laps down. The counter advances only for valid gaps and offsets, so a
        /// MaxValue gap does not use up a series.
        /// </summary>
        private void UpdateLapsDownGraph(GapGraphCategoryLapItem item, GapGraphCategoryItem aCat)
        {
            int lapsDown = 1;
            foreach (double gap in item.LapsDownGap)
            {
                var series = GetCategoryLapsDownSeries(aCat, lapsDown);

                double offset = 0;
                if (_resetUnderYellow)
                {
                    offset = item.Offset;
                }

                if (offset != Double.MaxValue && gap != Double.MaxValue)
                {
                    double newGap = gap - offset;

                    // A car cannot be more laps down than the laps completed, so lap 1 gets no
                    // two-laps-down point.
                    if (item.LapNumber >= lapsDown)
                    {
                        // X is the lap's best elapsed time moved back by k reference laps: best
                        // 1250 with reference 120 and k = 2 gives 1010. In lap mode lap 10 at two
                        // down gives 8.
                        double refElapsedTime = item.BestElapsedTime - (lapsDown * _referenceLapTime);
                        if (_axisMode == eGapGraphAxisMode.LapNumber)
                        {
                            refElapsedTime = item.LapNumber - lapsDown;
                        }

                        // Only points moving right are appended; on an empty series LastOrDefault
                        // gives a default point at X 0, so a point at X 0 or below is never added.
                        if (series.Points.LastOrDefault().X < refElapsedTime)
                        {
                            this.AddLapDownPoints(series, refElapsedTime, newGap);
                        }
                    }

                    lapsDown++;
                }
            }
        }

        /// <summary>
        /// Recalculates every category's laps-down lines from its stored laps. In single-class mode
        /// only the overall leader's category keeps its lines, and with no overall leader known
        /// nothing is changed.
        /// </summary>
        private void UpdateLapsDown()
        {
            string overAllRaceLeaderCategoryID = string.Empty;
            if (_singleClassMode)
            {
                GapGraphCarItem overallLeaderCar = _cars.FirstOrDefault(x => x.OverallPosition == 1);

                if (overallLeaderCar == null)
                {
                    return;
                }

                overAllRaceLeaderCategoryID = overallLeaderCar.CategoryID;
            }

            foreach (GapGraphCategoryItem cat in _categories.Values)
            {
                if (_singleClassMode && cat.Name != overAllRaceLeaderCategoryID)
                {
                    // Lines of the other categories are removed from both the chart and the
                    // category.
                    foreach (var item in cat.LapDownSeries.ToList())
                    {
                        _gapGraph.RemoveSeries(item);
                        cat.LapDownSeries.Remove(item);
                    }
                }
                else
                {
                    int i = 1;
                    foreach (var item in cat.LapDownSeries.ToList())
                    {
                        // Series above the configured count, or every series in car-reference
                        // mode, are dropped; the ones kept have their points cleared when the
                        // category is shown, so they can be refilled below.
                        if (_numberOfLapsDownToShow < i || _graphType == eGapGraphType.CarAsReference)
                        {
                            _gapGraph.RemoveSeries(item);
                            cat.LapDownSeries.Remove(item);
                        }
                        if (_categoriesToShow.Contains(cat.Name))
                        {
                            item.Points.Clear();
                        }
                        i++;
                    }

                    // Nothing is recalculated when the count is zero or gaps are measured to a
                    // car.
                    if (_numberOfLapsDownToShow != 0 && _graphType != eGapGraphType.CarAsReference)
                    {
                        for (int i1 = 1; i1 <= cat.Laps.Count; i1++)
                        {
                            if (cat.Laps.ContainsKey(i1))
                            {
                                // The shared calculation refreshes the lap's laps-down gaps before
                                // they are plotted.
                                GapGraphCalculations.UpdateLapsDown(cat.Laps[i1], _referenceLapTime, _numberOfLapsDownToShow);
                                this.UpdateLapsDownGraph(cat.Laps[i1], cat);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends without any ordering check; UpdateLapsDownGraph checks the X order before
        /// calling it.
        /// </summary>
        private void AddLapDownPoints(HHOxyLineSeries series, double Xcoord, double Ycoord)
        {
            series.Points.Add(new DataPoint(Xcoord, Ycoord));
        }

        /// <summary>
        /// Keeps laps-down lines in the colour that contrasts with the current background.
        /// </summary>
        private void UpdateLapDownsColorWhenChangingBackground()
        {
            OxyColor color = this.BlackBackground ? OxyColors.White : OxyColors.Black;
            foreach (var cat in _categories.Values)
            {
                foreach (var series in cat.LapDownSeries)
                {
                    series.Color = color;
                }
            }
        }

        /// <summary>
        /// Callers ask for one, two, three laps down in order, so a count below lapsDown means
        /// exactly the next series is missing. A new series is titled like "GT3 -2 L" and goes on
        /// the chart only if its category is shown.
        /// </summary>
        private HHOxyLineSeries GetCategoryLapsDownSeries(GapGraphCategoryItem category, int lapsDown)
        {
            if (category.LapDownSeries.Count < lapsDown)
            {
                var series = new HHOxyLineSeries();
                series.Color = this.BlackBackground ? OxyColors.White : OxyColors.Black;
                series.Title = category.Name + $" -{lapsDown} L";
                series.StrokeThickness = 5;
                // Uses the same axis key that EnsureYAxisKey sets on car series, so both plot
                // against one Y axis.
                series.YAxisKey = "yAxis";
                category.LapDownSeries.Add(series);
                if (_categoriesToShow.Contains(category.Name))
                {
                    _gapGraph.AddSeries(series);
                }
            }

            return category.LapDownSeries[lapsDown - 1];
        }

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
        }

        /// <summary>
        /// Writes one element per setting under the names LoadFromXML reads; UseSectors comes
        /// before ReferenceSectorTimes so the sector times can recompute the reference lap time on
        /// load.
        /// </summary>
        public void SaveToXML(XmlElement parentXMLElement)
        {
            XMLHelperFunctions.WriteToXML("ReferenceCarId", _referenceCarID, parentXMLElement);
            XMLHelperFunctions.WriteToXML("ShowProjectedRaceSeries", this.ShowProjectedRaceSeries.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("BlackBackground", this.BlackBackground.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("UseSectors", this.UseSectors.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("ReverseYAxis", this.ReverseYAxis.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("NumberOfProjectedLapsToShow", this.NumberOfProjectedLapsToShow.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("FuelGhosts", this.FuelGhostCars, parentXMLElement);
            XMLHelperFunctions.WriteToXML("TyreGhosts", this.TyreFuelGhostCars, parentXMLElement);
            XMLHelperFunctions.WriteToXML("CustomGhostCars", this.CustomGhostCars, parentXMLElement);
            // Written in invariant form to match the invariant parse on load.
            XMLHelperFunctions.WriteToXML("ReferenceLapTime", this.ReferenceLapTime.ToStringInvariant(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("GraphType", this.GraphType.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("ResetUnderYellow", this.ResetUnderYellow.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("NumberOfLapsDownToShow", this.NumberOfLapsDownToShow.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("AxisMode", this.AxisMode.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("ShowTrackStatus", this.ShowTrackStatus.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("ShowMarkers", this.ShowMarkers.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("HideInOutLaps", this.HideInOutLaps.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("HideYellowLaps", this.HideYellowLaps.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("SingleClassMode", this.SingleClassMode.ToString(), parentXMLElement);

            _legendController.SaveToXML(parentXMLElement);
            _axisLimitsController.SaveToXML(parentXMLElement);

            // Sector times go in a nested element because they are a list.
            var sectorTimesElement = parentXMLElement.OwnerDocument.CreateElement("ReferenceSectorTimes");
            parentXMLElement.AppendChild(sectorTimesElement);
            XMLHelperFunctions.SaveISaveableList(_sectorTimes.Cast<ISaveableToXML>().ToList(), sectorTimesElement, "SectorTimes");

            // The filter writes into its own child element.
            var filterElement = parentXMLElement.OwnerDocument.CreateElement("FilterObject");
            _filterObject.SaveXML(filterElement);
            parentXMLElement.AppendChild(filterElement);
        }

        #endregion IWorksheetControl

        #region IUIUpdateControl methods

        /// <summary>
        /// Replays every car's stored laps into its series, then recalculates the laps-down lines.
        /// The argument chooses between an immediate redraw and a timer-driven one.
        /// </summary>
        private void RefreshGraph(bool aForceImmediateRefresh)
        {
            foreach (GapGraphCarItem car in _cars)
            {
                // In car-reference mode the reference car is skipped because its gap to itself is
                // always zero.
                if (car.CarID != _referenceCarID || _graphType == eGapGraphType.ReferenceLapTime)
                {
                    this.UpdateGraphSeries(car, _referenceCar);
                }
            }

            // The reference car's own series are cleared and only its ghosts are drawn, from a
            // zero gap at each lap.
            if (_referenceCar != null && _graphType == eGapGraphType.CarAsReference)
            {
                _referenceCar.Series.Points.Clear();
                _referenceCar.TyreFuelGhostSeries.Points.Clear();
                _referenceCar.FuelGhostSeries.Points.Clear();

                foreach (var series in _referenceCar.CustomGhostSeries.Values)
                {
                    series.Points.Clear();
                }

                _referenceCar.EstimatedRaceSeries.Points.Clear();

                //Add ghosts to the reference car
                if (_referenceCar.Laps.Count > 0)
                {
                    // Reference-car ghosts use each lap's real stint and lap number, so advanced
                    // refuel times can be looked up per lap.
                    if (_fuelGhostCars.Contains(_referenceCar.CarID))
                    {
                        foreach (var lap in _referenceCar.Laps)
                        {
                            //add ghost
                            double XValue = lap.LapElapsedTime;
                            if (_axisMode == eGapGraphAxisMode.LapNumber)
                                XValue = lap.LapNumber;

                            AddFuelGhostPointToCar(_referenceCar, XValue, 0, lap.StintLapNumber, lap.LapNumber);
                        }
                    }

                    if (_tyreFuelGhostCars.Contains(_referenceCar.CarID))
                    {
                        foreach (var lap in _referenceCar.Laps)
                        {
                            //add ghost
                            double XValue = lap.LapElapsedTime;
                            if (_axisMode == eGapGraphAxisMode.LapNumber)
                                XValue = lap.LapNumber;

                            AddTyreGhostPointToCar(_referenceCar, XValue, 0, lap.StintLapNumber, lap.LapNumber);
                        }
                    }

                    if (_customGhostCars.Contains(_referenceCar.CarID))
                    {
                        foreach (var lap in _referenceCar.Laps)
                        {
                            //add ghost
                            double XValue = lap.LapElapsedTime;
                            if (_axisMode == eGapGraphAxisMode.LapNumber)
                                XValue = lap.LapNumber;

                            AddCustomGhostPointsToCar(_referenceCar, XValue, 0, lap.StintLapNumber, lap.LapNumber);
                        }
                    }
                }
            }

            this.UpdateLapsDown();

            if (aForceImmediateRefresh)
            {
                _gapGraph.RefreshChart();
            }
            else
            {
                _gapGraph.SetTimerRefreshFlag();
            }
        }

        /// <summary>
        /// Bulk messages are unpacked with redraws off and followed by one full rebuild. A single
        /// estimated-time-remaining message is dropped here; estimated times are processed only
        /// inside bulk or full-field messages.
        /// </summary>
        public virtual void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            if (anUpdateMessage is BulkRefreshDataUIUpdateMessage)
            {
                foreach (IUIUpdateMessage message in ((BulkRefreshDataUIUpdateMessage)anUpdateMessage).ListOfUIUpdateMessages)
                {
                    this.ReceiveUIUpdateMessage(message, false);
                }
                this.RefreshFilterInternal();
            }
            else if (anUpdateMessage is EstimatedTimeRemainingUIUpdateMessage)
            {
                return;
            }
            else
            {
                this.ReceiveUIUpdateMessage(anUpdateMessage, true);
            }
        }

        /// <summary>
        /// Dispatches by message type; the first matching handler returns. The refuel manager sees
        /// every message, whatever its type.
        /// </summary>
        private void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage, bool anAllowRefresh)
        {
            _refuelRequiredManager.ReceiveUIUpdateMessage(anUpdateMessage);

            if (anUpdateMessage is CarUIUpdateMessage)
            {
                this.HandleCarUIUpdateMessage((CarUIUpdateMessage)anUpdateMessage, anAllowRefresh);
                return;
            }
            if (anUpdateMessage is CategoryUIUpdateMessage)
            {
                _carManager.HandleCategoryUIUpdateMessage((CategoryUIUpdateMessage)anUpdateMessage);
                return;
            }
            // Position messages are handled separately so a change of overall leader can trigger a
            // rebuild.
            if (anUpdateMessage is PositionUIUpdateMessage posMessage)
            {
                this.HandlePositionUIUpdateMessage(posMessage);
                return;
            }
            // Reset clears all series, cars, categories and yellow segments and moves the
            // session-time marker back to 0; sector times and settings are kept.
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                _gapGraph.ClearSeries();
                _carManager.HandleResetUIUpdateMessage();
                _categories = new Dictionary<string, GapGraphCategoryItem>();
                _trackStatusSegments.Clear();
                _currentSessionTimeAnnotation.X = 0;
                this.RefreshAnnotations();
                return;
            }
            if (anUpdateMessage is LapUIUpdateMessage)
            {
                this.HandleLapUIUpdateMessage((LapUIUpdateMessage)anUpdateMessage, anAllowRefresh);
                return;
            }
            if (anUpdateMessage is SectorUIUpdateMessage)
            {
                this.HandleSectorUIUpdateMessage((SectorUIUpdateMessage)anUpdateMessage, anAllowRefresh);
                return;
            }
            if (anUpdateMessage is YellowFlagSegmentUIUpdateMessage)
            {
                this.HandleYellowFlagSegmentUIUpdateMessage((YellowFlagSegmentUIUpdateMessage)anUpdateMessage, anAllowRefresh);
                return;
            }
            if (anUpdateMessage is EstimatedTimeRemainingUIUpdateMessage)
            {
                this.HandleEstimatedTimeRemainingUIUpdateMessage((EstimatedTimeRemainingUIUpdateMessage)anUpdateMessage, anAllowRefresh);
                return;
            }
            if (anUpdateMessage is FullFieldEstimatedTimeRemainingUIUpdateMessage)
            {
                // Each car's estimate is applied without a redraw, then one deferred redraw covers
                // them all.
                foreach (EstimatedTimeRemainingUIUpdateMessage etrMessage in ((FullFieldEstimatedTimeRemainingUIUpdateMessage)anUpdateMessage).CarEstimatedTimingRemainingMessages)
                {
                    this.HandleEstimatedTimeRemainingUIUpdateMessage(etrMessage, false);
                }
                _gapGraph.SetTimerRefreshFlag();
                return;
            }
            if (anUpdateMessage is TrackOptionsUIUpdateMessage)
            {
                this.HandleTrackOptionsUIUpdateMessage((TrackOptionsUIUpdateMessage)anUpdateMessage);
                return;
            }
            if (anUpdateMessage is TrackMapOptionsUIUpdateMessage)
            {
                this.HandleTrackMapOptionsUIUpdateMessage((TrackMapOptionsUIUpdateMessage)anUpdateMessage);
                return;
            }
            if (anUpdateMessage is ManualStrategyParameterUIUpdateMessage)
            {
                this.HandleManualStrategyParameterUIUpdateMessage((ManualStrategyParameterUIUpdateMessage)anUpdateMessage);
                return;
            }
            if (anUpdateMessage is ChampionshipParametersUIUpdateMessage)
            {
                this.HandleChampionshipParametersUIUpdateMessage((ChampionshipParametersUIUpdateMessage)anUpdateMessage);
                return;
            }
            if (anUpdateMessage is PitstopUIUpdateMessage)
            {
                this.HandlePitstopUIUpdateMessage((PitstopUIUpdateMessage)anUpdateMessage);
                return;
            }
            if (anUpdateMessage is CustomGhostsUIUpdateMessage)
            {
                this.HandleCustomGhostsUIUpdateMessage((CustomGhostsUIUpdateMessage)anUpdateMessage);
                return;
            }
            // A bulk GPS message is expanded into single messages before each is handled.
            if (anUpdateMessage is BulkGpsUIUpdateMessage)
            {
                foreach (var gpsMessage in BulkGpsMessageHelper.ExpandBulkGpsMessage((BulkGpsUIUpdateMessage)anUpdateMessage))
                {
                    this.HandleGpsUIUpdateMessage(gpsMessage);
                }
            }
            else if (anUpdateMessage is GpsUIUpdateMessage)
            {
                this.HandleGpsUIUpdateMessage((GpsUIUpdateMessage)anUpdateMessage);
            }
        }

        /// <summary>
        /// Replaces the ghost definitions. A car's series whose ghost is no longer enabled and
        /// named are removed from the chart and the car; series for new ghosts are then created by
        /// the filter refresh. A null list counts as empty.
        /// </summary>
        private void HandleCustomGhostsUIUpdateMessage(CustomGhostsUIUpdateMessage message)
        {
            _customGhosts = message.CustomGhosts ?? new List<CustomGhost>();

            foreach (var car in _cars)
            {
                // Keys are copied to a list because entries are removed from the dictionary inside
                // the loop.
                foreach (var ghostName in car.CustomGhostSeries.Keys.ToList())
                {
                    if (EnabledCustomGhosts().Any(g => g.DisplayName == ghostName) == false)
                    {
                        var series = car.CustomGhostSeries[ghostName];
                        if (_gapGraph.PlotModel.Series.Contains(series))
                        {
                            this._gapGraph.RemoveSeries(series);
                        }

                        car.CustomGhostSeries.Remove(ghostName);
                    }
                }
            }

            this.RefreshFilterInternal();
        }

        /// <summary>
        /// Keeps each car's energy refill time for custom ghosts that include it; only valid GPS
        /// fixes for known cars with an EnergyRemaining value are used.
        /// </summary>
        private void HandleGpsUIUpdateMessage(GpsUIUpdateMessage gpsMessage)
        {
            //only process valid gps messages
            if (!gpsMessage.Validity.HasFlag(eGpsPointValidity.Valid))
            {
                return;
            }

            //get the car
            GapGraphCarItem car = _carManager.GetCarByID(gpsMessage.ItemID);

            if (car == null)
            {
                return;
            }

            // Without an EnergyRemaining value the previous refill time is kept.
            if (!gpsMessage.OtherData.TryGetValue("EnergyRemaining", out double? energyRemaining))
            {
                return;
            }

            if (energyRemaining.HasValue && gpsMessage.OtherData.TryGetValue("EnergyRefillRate", out double? energyRefillRate) && energyRefillRate.GetValueOrDefault() > 0)
            {
                // The time to refill is the missing energy divided by the rate: remaining 40 and
                // rate 2 give (100 - 40) / 2 = 30. A value above 100 clamps to 0.
                car.EnergyRefillTime = Math.Max(0, (100 - energyRemaining.Value)) / energyRefillRate.Value;
            }
            else
            {
                // MaxValue marks the refill time as unknown, so custom ghosts leave it out.
                car.EnergyRefillTime = double.MaxValue;
            }
        }

        /// <summary>
        /// The car manager records the position first. A car becoming overall leader triggers a
        /// deferred rebuild, because single-class offsets and laps-down lines follow the overall
        /// leader.
        /// </summary>
        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage posMessage)
        {
            _carManager.HandlePositionUIUpdateMessage(posMessage);
            GapGraphCarItem car = _carManager.GetCarByID(posMessage.ItemID);
            if (car == null)
            {
                return;
            }

            switch (posMessage.PosType)
            {
                case PositionUIUpdateMessage.PositionType.Overall:
                    if (car.OverallPosition != posMessage.Position)
                    {
                        car.OverallPosition = posMessage.Position;
                        if (car.OverallPosition == 1)
                        {
                            this.RefreshGraph(false);
                        }
                    }
                    break;

                case PositionUIUpdateMessage.PositionType.Category:
                    car.ClassPosition = posMessage.Position;
                    break;
            }
        }

        /// <summary>
        /// On a new pit stop, marks the stored in-lap and out-lap of that stop; laps not yet stored
        /// get their flags later from the lap message itself. No redraw is requested.
        /// </summary>
        private void HandlePitstopUIUpdateMessage(PitstopUIUpdateMessage pitStopMessage)
        {
            if (pitStopMessage.MessageType != PitstopUIUpdateMessage.PitStopMessageType.NewStop)
                return;

            GapGraphCarItem car = _carManager.GetCarByID(pitStopMessage.ItemID);

            if (car == null)
                return;

            GapGraphLapItem inLap = car.Laps.FirstOrDefault(x => x.LapNumber == pitStopMessage.LapNumber);
            GapGraphLapItem outLap = car.Laps.FirstOrDefault(x => x.LapNumber == pitStopMessage.PitOutLapNumber);

            if (inLap != null)
            {
                inLap.CarStatus = eCarStatus.InLap;
            }
            if (outLap != null)
            {
                outLap.CarStatus = eCarStatus.OutLap;
            }
        }

        /// <summary>
        /// ClearAnnotations also removes the session-time marker, so it is re-added first, then the
        /// yellow segments when track status is shown.
        /// </summary>
        private void RefreshAnnotations()
        {
            _gapGraph.ClearAnnotations();
            _gapGraph.AddAnnotation(_currentSessionTimeAnnotation);

            if (_showTrackStatus)
            {
                foreach (TrackStatusSegment segment in _trackStatusSegments)
                {
                    _gapGraph.AddAnnotation(segment.Annotation);
                }
            }
        }

        /// <summary>
        /// Populates the estimated race series.
        /// </summary>
        /// <param name="aRace">The race.</param>
        /// <param name="aListOfLaps">The list of laps.</param>
        /// <param name="aSeries">The series.</param>
        /// <returns>True if the list of laps was populated, otherwise false.</returns>
        private bool PopulateEstimatedRaceSeries(EstimatedRace aRace, List<GapGraphLapItem> aListOfLaps, HHOxyLineSeries aSeries)
        {
            // A null race leaves the previous estimated laps in place; otherwise they are cleared,
            // and with one or no completed laps the list stays empty.
            if (aRace == null)
            {
                return false;
            }

            aListOfLaps.Clear();

            if (aRace.NumberOfLapsAlreadyCompleted <= 1)
            {
                return false;
            }

            if (aRace.EstimatedStints != null)
            {
                foreach (EstimatedStint stint in aRace.EstimatedStints)
                {
                    this.AddLapsFromEstimatedStint(stint, aListOfLaps);
                }
            }

            return true;
        }

        /// <summary>
        /// Every estimate message updates the projection mode before the car lookup, so a change of
        /// stint limit triggers a full rebuild even for an unknown car. Projected points are
        /// redrawn only when the car already has a plotted point to start from.
        /// </summary>
        private void HandleEstimatedTimeRemainingUIUpdateMessage(EstimatedTimeRemainingUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            GapGraphCarItem car = _carManager.GetCarByID(aMessage.ItemID);

            RaceProjectionToShow = aMessage.StintLengthLimit == eStintLengthLimit.Laps ? eStragyShowMode.Strategy : eStragyShowMode.NoLimits;

            if (car == null)
            {
                return;
            }

            // The average lap time also places time-mode ghosts in GetGhostElapsedTime.
            car.AvgLapTime = aMessage.AvgLapTime;

            if (this.PopulateEstimatedRaceSeries(aMessage.CurrentEstimatedRace, car.EstimatedLaps, car.EstimatedRaceSeries) && car.Series.Points.Any())
            {
                this.UpdateProjectedLaps(car, _referenceCar, car.Series.Points.Last());
                if (anAllowRefresh)
                {
                    _gapGraph.RefreshChart();
                }
            }
        }

        /// <summary>
        /// Copies each estimated lap of the stint, converted, into the list in stint order.
        /// </summary>
        private void AddLapsFromEstimatedStint(EstimatedStint aStint, List<GapGraphLapItem> aListOfLaps)
        {
            foreach (EstimatedLap estimatedLap in aStint.EstimatedLaps)
            {
                var lapItem = this.GetGapGraphLapItemFromEstimatedLap(estimatedLap);
                aListOfLaps.Add(lapItem);
            }
        }

        /// <summary>
        /// Estimated laps get an empty lap ID, stint lap number 0 and green status.
        /// </summary>
        private GapGraphLapItem GetGapGraphLapItemFromEstimatedLap(EstimatedLap aLap)
        {
            return new GapGraphLapItem(Guid.Empty, aLap.LapNumber, aLap.ElapsedTime, aLap.LapTime, 0, eTrackStatus.Green);
        }

        /// <summary>
        /// Lays stints end to end: starting after lap 10, stints of 5 and 8 laps cover laps 11 to
        /// 15 and then 16 to 23.
        /// </summary>
        private void CalculateLapsForEstimatedRace(EstimatedRace aRace, double aLapTime, List<GapGraphLapItem> aListOfLaps, int aStartingLap)
        {
            if (aRace.EstimatedStints != null)
            {
                foreach (EstimatedStint aStint in aRace.EstimatedStints)
                {
                    this.AddLapsForStint(aStint, aLapTime, aListOfLaps, aStartingLap);
                    aStartingLap += aStint.NumberOfLaps;
                }
            }
        }

        /// <summary>
        /// Gives each lap of the stint an evenly spaced elapsed time from the stint start: start
        /// 100 with lap time 90 and 3 laps gives 190, 280 and 370.
        /// </summary>
        private void AddLapsForStint(EstimatedStint aStint, double aLapTime, List<GapGraphLapItem> aListOfLaps, int aStartingLap)
        {
            int startLapNumber = aStartingLap + 1;
            int endLapNumber = startLapNumber + aStint.NumberOfLaps;
            int multiplier = 1;
            for (int i = startLapNumber; i < endLapNumber; i++)
            {
                double elapsedTime = (aStint.StartTime + (multiplier * aLapTime));

                if (double.IsInfinity(elapsedTime))
                    multiplier++;

                aListOfLaps.Add(new GapGraphLapItem(Guid.Empty, i, elapsedTime, aLapTime, i, eTrackStatus.Green));
                multiplier++;
            }
        }

        /// <summary>
        /// Only yellow or safety periods are kept; green and other statuses are ignored. A new
        /// segment is stored and drawn if track status is shown, and an existing one has its times
        /// and laps updated and its annotation re-laid out for the current axis.
        /// </summary>
        protected virtual void HandleYellowFlagSegmentUIUpdateMessage(YellowFlagSegmentUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus) || aMessage.TrackStatus == eTrackStatus.Safety)
            {
                var existingTrackStatus = _trackStatusSegments.FirstOrDefault(x => x.ID == aMessage.ID);
                if (existingTrackStatus == null)
                {
                    var newTrackStatus = new TrackStatusSegment(aMessage.ID,
                                                                aMessage.TrackStatus,
                                                                aMessage.StartTime,
                                                                aMessage.EndTime,
                                                                aMessage.StartLapNumber,
                                                                aMessage.EndLapNumber,
                                                                aMessage.Location);

                    _trackStatusSegments.Add(newTrackStatus);

                    if (_showTrackStatus)
                    {
                        _gapGraph.AddAnnotation(newTrackStatus.Annotation);
                    }

                    return;
                }

                existingTrackStatus.StartTime = aMessage.StartTime;
                existingTrackStatus.EndTime = aMessage.EndTime;
                existingTrackStatus.StartLap = aMessage.StartLapNumber;
                existingTrackStatus.EndLap = aMessage.EndLapNumber;

                existingTrackStatus.UpdateAnnotation(this.AxisMode == eGapGraphAxisMode.LapNumber ? eTrackStatusMode.ByLapNumber : eTrackStatusMode.ByElapsedTime);

                if (anAllowRefresh)
                {
                    _gapGraph.SetTimerRefreshFlag();
                }
            }
        }

        /// <summary>
        /// Re-lays out every segment's annotation by lap number or by elapsed time to match the
        /// axis mode.
        /// </summary>
        private void UpdateYellowAnnotations()
        {
            foreach (var segment in _trackStatusSegments)
            {
                segment.UpdateAnnotation(this.AxisMode == eGapGraphAxisMode.LapNumber ? eTrackStatusMode.ByLapNumber : eTrackStatusMode.ByElapsedTime);
            }
        }

        /// <summary>
        /// Lets the car manager apply the message. A newly added car can be the reference car, so
        /// the reference is re-resolved. With redraws allowed, the matching car's appearance,
        /// marker sizes and ghost membership are updated.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            eCarMessageResult res = _carManager.HandleCarUIUpdateMessage(aMessage);
            if (res == eCarMessageResult.ItemAdded)
            {
                this.UpdateReferenceCar();
            }

            if (anAllowRefresh)
            {
                if (res == eCarMessageResult.ItemAdded || res == eCarMessageResult.ItemUpdated)
                {
                    // The reference car's colour feeds the X axis line in car-reference mode.
                    if (_referenceCarID == aMessage.ItemID)
                    {
                        this.SetXAxisColourToReferenceCarColour();
                    }
                }
            }

            if (anAllowRefresh)
            {
                foreach (GapGraphCarItem car in _cars)
                {
                    if (car.CarID == aMessage.ItemID)
                    {
                        bool result = car.UpdateCarSeriesAppeareance(aMessage.CarColor, aMessage.LineStyle, aMessage.LineWidth, aMessage.MarkerSize, aMessage.MarkerStyle, aMessage.MarkerColour);
                        car.Series.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                        car.EstimatedRaceSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                        car.FuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                        car.TyreFuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                        foreach (var series in car.CustomGhostSeries.Values)
                        {
                            series.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                        }
                        car.ProjectedFuelSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);

                        this.AddOrRemoveGhostSeries(car);

                        // If the appearance did not change, the loop ends without a redraw.
                        if (result == false)
                        {
                            break;
                        }

                        _gapGraph.RefreshChart();
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Only main-sector messages are used, and they are plotted only while UseSectors is on;
        /// category data is updated either way.
        /// </summary>
        protected virtual void HandleSectorUIUpdateMessage(SectorUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (aMessage.SectorMode != eSectorTypes.MainSectors)
            {
                return;
            }

            this.CalculateGapFromSectorMessage(aMessage, anAllowRefresh, _useSectors);
        }

        /// <summary>
        /// Lap messages always update category data but add points only while sectors are not used.
        /// </summary>
        protected virtual void HandleLapUIUpdateMessage(LapUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            this.CalculateGapFromLapMessage(aMessage, anAllowRefresh, !_useSectors);
        }

        /// <summary>
        /// Tests the joined strings, so an empty ghost box counts as not configured.
        /// </summary>
        private bool AnyGhostCarsConfigured()
        {
            return String.IsNullOrEmpty(this.FuelGhostCars) == false ||
                   String.IsNullOrEmpty(this.TyreFuelGhostCars) == false ||
                   String.IsNullOrEmpty(this.CustomGhostCars) == false;
        }

        /// <summary>
        /// A value of -1 means "not given" and keeps the previous fuel or fuel-and-tyre loss; the
        /// tyre and driver time and the advanced-fuel switch are always taken. Ghost positions
        /// change only if some car has ghosts, so only then is the graph rebuilt.
        /// </summary>
        protected virtual void HandleTrackMapOptionsUIUpdateMessage(TrackMapOptionsUIUpdateMessage message)
        {
            if (message.TimeLostFuelAndTyres != -1)
            {
                _timeForFuelAndTyre = message.TimeLostFuelAndTyres;
            }

            if (message.TimeLostFuelOnly != -1)
            {
                _timeForFuel = message.TimeLostFuelOnly;
            }

            _timeForTyreAndDriver = message.TimeForTyreAndDriverChange;

            _enableAdvancedFuel = message.RefuelCompensatedPitTimesEnabled;

            if (!this.AnyGhostCarsConfigured())
                return;

            this.RefreshGraph(true);
        }

        /// <summary>
        /// The drive-through loss is used by custom ghosts that include pit lane loss.
        /// </summary>
        protected virtual void HandleTrackOptionsUIUpdateMessage(TrackOptionsUIUpdateMessage message)
        {
            _pitLaneDriveThroughTimeLoss = message.PitLaneDriveThroughTimeLoss;

            if (!this.AnyGhostCarsConfigured())
                return;

            this.RefreshGraph(true);
        }

        /// <summary>
        /// The message's values are not read here; it only triggers a rebuild when ghosts are
        /// configured.
        /// </summary>
        protected virtual void HandleManualStrategyParameterUIUpdateMessage(ManualStrategyParameterUIUpdateMessage aMessage)
        {
            if (!this.AnyGhostCarsConfigured())
                return;

            this.RefreshGraph(true);
        }

        /// <summary>
        /// The parallel-refuel flag is stored; a rebuild follows only when ghosts are configured.
        /// </summary>
        protected void HandleChampionshipParametersUIUpdateMessage(ChampionshipParametersUIUpdateMessage aMessage)
        {
            _canRefuelAndChangeTyresInParallel = aMessage.CanChangeTyresAndReFuelInParallel;

            if (!this.AnyGhostCarsConfigured())
                return;

            this.RefreshGraph(true);
        }

        /// <summary>
        /// Records a finished lap for a car and adds its point. Laps without a valid lap time are
        /// ignored, and the session-time marker only ever moves forward.
        /// </summary>
        public void CalculateGapFromLapMessage(LapUIUpdateMessage aMessage, bool anAllowRefresh, bool plotLaps)
        {
            // we don't care about new laps with no lap time
            if (aMessage.Laptime.IsValid() == false)
            {
                return;
            }

            if (aMessage.ElapsedTime.IsValid() == true && aMessage.ElapsedTime > _currentSessionTimeAnnotation.X)
            {
                _currentSessionTimeAnnotation.X = aMessage.ElapsedTime;
            }

            GapGraphCarItem car = _carManager.GetCarByID(aMessage.ItemID);

            if (car == null)
            {
                return;
            }

            // A category is created on the first lap or sector of any of its cars.
            if (_categories.ContainsKey(car.CategoryID) == false)
            {
                _categories[car.CategoryID] = new GapGraphCategoryItem(car.CategoryID);
            }

            // Add in the lap item
            GapGraphLapItem newLapItem = car.Laps.FirstOrDefault(x => x.LapNumber == aMessage.LapNumber);
            // A repeated lap number updates the stored lap; a new lap is inserted and the list
            // re-sorted by lap number, so later code can take the last entry as the highest lap.
            if (newLapItem == null)
            {
                newLapItem = new GapGraphLapItem(aMessage.LapID, aMessage.LapNumber, aMessage.ElapsedTime, aMessage.Laptime, aMessage.StintLapNumber, aMessage.TrackStatus);
                car.Laps.Add(newLapItem);
                car.Laps.Sort((x, y) => x.LapNumber.CompareTo(y.LapNumber));
            }
            else
            {
                newLapItem.LapID = aMessage.LapID; // get lap id in
                newLapItem.LapElapsedTime = aMessage.ElapsedTime;
                newLapItem.LapTime = aMessage.Laptime;
                newLapItem.TrackStatus = aMessage.TrackStatus;
            }

            if (aMessage.IsInLap)
            {
                newLapItem.CarStatus = eCarStatus.InLap;
            }
            if (aMessage.IsOutLap)
            {
                newLapItem.CarStatus = eCarStatus.OutLap;
            }

            GapGraphCategoryItem category = _categories[car.CategoryID];
            // Any status other than green or chequered counts as a yellow lap for the category
            // offsets.
            bool yellowLap = aMessage.TrackStatus != eTrackStatus.Green && aMessage.TrackStatus != eTrackStatus.Chequered;
            GapGraphCategoryLapItem categoryItem = GapGraphCalculations.UpdateCategoryLap(category, aMessage.LapNumber, _referenceLapTime, aMessage.ElapsedTime, _numberOfLapsDownToShow, yellowLap);

            // Laps-down points are added incrementally only in reference-lap-time mode; in
            // single-class mode only the overall leader's laps count.
            if (_numberOfLapsDownToShow > 0 && _graphType == eGapGraphType.ReferenceLapTime)
            {
                if (_singleClassMode)
                {
                    if (car.OverallPosition == 1)
                    {
                        this.UpdateLapsDownGraph(categoryItem, category);
                    }
                }
                else
                {
                    this.UpdateLapsDownGraph(categoryItem, category);
                }
            }

            double XValue = aMessage.ElapsedTime;
            if (_axisMode == eGapGraphAxisMode.LapNumber)
                XValue = aMessage.LapNumber;

            // Lap messages add ghost points and never use sectors.
            this.SingleRefreshOfCars(car, categoryItem, anAllowRefresh, aMessage.LapNumber, "", XValue, plotLaps, true, false);
        }

        /// <summary>
        /// Adds the newest point for a lap or sector. When the reference car itself reports, in
        /// car-reference mode, every other shown car gets its point for that lap, since each gap is
        /// complete only once both cars have the lap: a car finishing lap 5 before the reference
        /// gets its point when the reference finishes lap 5.
        /// </summary>
        protected void SingleRefreshOfCars(GapGraphCarItem car, IGapGraphCategoryItem categoryItem, bool allowRefresh, int lapNumber, string sectorName, double lastElapsed, bool plotMain, bool plotGhost, bool useSectors)
        {
            //special session of reference car
            if (car.CarID == _referenceCarID && _graphType == eGapGraphType.CarAsReference)
            {
                if (_referenceCar == null)
                {
                    return;
                }

                // The reference car's ghosts sit on the zero line.
                if (plotGhost)
                {
                    if (_fuelGhostCars.Contains(_referenceCarID))
                    {
                        // Incremental ghost points pass int.MaxValue as stint lap and lap numbers
                        // to the refuel time lookup.
                        this.AddFuelGhostPointToCar(_referenceCar, lastElapsed, 0, int.MaxValue, int.MaxValue);
                    }
                    if (_tyreFuelGhostCars.Contains(_referenceCarID))
                    {
                        this.AddTyreGhostPointToCar(_referenceCar, lastElapsed, 0, int.MaxValue, int.MaxValue);
                    }

                    if (_customGhostCars.Contains(_referenceCarID))
                    {
                        this.AddCustomGhostPointsToCar(_referenceCar, lastElapsed, 0, int.MaxValue, int.MaxValue);
                    }
                }

                // add the latest lap to all other cars
                foreach (GapGraphCarItem c in _cars)
                {
                    if (c == car || this.FilterObject.ShouldCarBeShown(c.CarID) == false) continue;

                    var result = this.UpdateSinglePointOnGraph(c, car, null, lapNumber, sectorName, plotMain, useSectors);
                    if (result.HasValue && plotGhost)
                    {
                        if (_fuelGhostCars.Contains(c.CarID))
                        {
                            this.AddFuelGhostPointToCar(c, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                        }
                        if (_tyreFuelGhostCars.Contains(c.CarID))
                        {
                            this.AddTyreGhostPointToCar(c, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                        }
                        if (_customGhostCars.Contains(c.CarID))
                        {
                            this.AddCustomGhostPointsToCar(c, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                        }
                    }
                }
            }
            else
            {
                // Cars outside the filter get no new point.
                if (this.FilterObject.ShouldCarBeShown(car.CarID) == false)
                    return;

                // add the latest lap to the car
                var result = this.UpdateSinglePointOnGraph(car, _referenceCar, categoryItem, lapNumber, sectorName, plotMain, useSectors);
                if (result.HasValue && plotGhost)
                {
                    if (_fuelGhostCars.Contains(car.CarID))
                    {
                        this.AddFuelGhostPointToCar(car, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                    }
                    if (_tyreFuelGhostCars.Contains(car.CarID))
                    {
                        this.AddTyreGhostPointToCar(car, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                    }
                    if (_customGhostCars.Contains(car.CarID))
                    {
                        this.AddCustomGhostPointsToCar(car, lastElapsed, result.Value.Y, int.MaxValue, int.MaxValue);
                    }
                }
            }

            if (allowRefresh)
            {
                // Incremental points use the deferred redraw, which groups several messages into
                // one redraw.
                _gapGraph.SetTimerRefreshFlag();
            }
        }

        /// <summary>
        /// Places a ghost where the car would be after its next lap: one lap on in lap mode, or its
        /// average lap time on in time mode, for example 3600 plus 95 gives 3695. Without an
        /// average lap time the reference lap time is used.
        /// </summary>
        private double GetGhostElapsedTime(GapGraphCarItem car, double elapsedTime)
        {
            if (_axisMode == eGapGraphAxisMode.LapNumber)
            {
                // on lap mode, necessarily the gap will occur +1 lap ahead,
                // so the ghost should be next to the line at +1 lap
                return elapsedTime + 1;
            }

            // on time mode, the ghost should be plotted at the average position for the next lap,
            // so it is easier to gauge
            return elapsedTime + (car.AvgLapTime != Double.MaxValue ? car.AvgLapTime : _referenceLapTime);
        }

        /// <summary>
        /// With advanced fuel on, the refuel time comes per car and lap from the refuel manager;
        /// otherwise the single fuel-only figure is used for every car.
        /// </summary>
        private double GetFuelTimeForCustomGhost(GapGraphCarItem car, int stintLapNumber, int lapNumber)
        {
            if (_enableAdvancedFuel)
            {
                return _refuelRequiredManager.GetRefueltimeForCar(car.CarID, stintLapNumber, lapNumber);
            }
            else
            {
                return _timeForFuel;
            }
        }

        /// <summary>
        /// Finds the car's lap, and in car-reference mode the reference car's lap, then adds a lap
        /// or sector point. Returns null when any needed lap or sector is missing.
        /// </summary>
        private DataPoint? UpdateSinglePointOnGraph(GapGraphCarItem car, GapGraphCarItem refCar, IGapGraphCategoryItem categoryItem, int lapNumber, string sectorName, bool addPoint, bool useSectors)
        {
            var lapItem = car.Laps.FirstOrDefault(x => x.LapNumber == lapNumber);
            var refLapItem = refCar != null ? refCar.Laps.FirstOrDefault(x => x.LapNumber == lapNumber) : null;

            if (lapItem == null || (refLapItem == null && _graphType == eGapGraphType.CarAsReference))
            {
                return null;
            }

            DataPoint? lastDataPoint = default(DataPoint?);
            if (useSectors)
            {
                if (String.IsNullOrEmpty(sectorName))
                {
                    return null;
                }

                var sectorItem = lapItem.Sectors.FirstOrDefault(x => x.SectorName == sectorName);
                var refSectorItem = refLapItem != null ? refLapItem.Sectors.FirstOrDefault(x => x.SectorName == sectorName) : null;

                if (sectorItem == null || (refSectorItem == null && _graphType == eGapGraphType.CarAsReference))
                {
                    return null;
                }

                lastDataPoint = this.AddSectorPoint(car.Series, categoryItem, sectorItem, refSectorItem, lapItem, refLapItem, addPoint);
            }
            else
            {
                lastDataPoint = this.AddLapPoint(car.Series, categoryItem, lapItem, refLapItem, addPoint);
            }

            return lastDataPoint;
        }

        /// <summary>
        /// Redraws a car's projected series from its last real point through its estimated laps,
        /// skipping those at or before that point. Each later lap is plotted against the reference
        /// car's estimated lap in car-reference mode, up to the projected-lap limit.
        /// </summary>
        private void UpdateProjectedLaps(GapGraphCarItem car, GapGraphCarItem refCar, DataPoint initialDataPoint)
        {
            if (car.EstimatedRaceSeries.Points == null)
            {
                return;
            }

            car.EstimatedRaceSeries.Points.Clear();

            if (_showProjectedRaceSeries == false)
            {
                return;
            }

            List<GapGraphLapItem> carLaps = new List<GapGraphLapItem>();
            List<GapGraphLapItem> refCarLaps = new List<GapGraphLapItem>();

            // Both projection modes take the car's estimated laps and, when a reference car
            // exists, its estimated laps too.
            switch (_raceProjectionToShow)
            {
                case eStragyShowMode.Strategy:
                    if (refCar != null)
                    {
                        refCarLaps = refCar.EstimatedLaps;
                    }

                    carLaps = car.EstimatedLaps;
                    break;
                case eStragyShowMode.NoLimits:
                    if (refCar != null)
                    {
                        refCarLaps = refCar.EstimatedLaps;
                    }

                    carLaps = car.EstimatedLaps;
                    break;
            }

            car.EstimatedRaceSeries.Points.Add(initialDataPoint);

            int lapsForRace = 0;

            GapGraphCategoryItem cat = null;
            if (_categories.ContainsKey(car.CategoryID))
            {
                cat = _categories[car.CategoryID];
            }

            // Projected points reuse the category's last lap for their yellow offset.
            GapGraphCategoryLapItem categoryItem = cat?.Laps.Values.LastOrDefault();

            foreach (var lap in carLaps)
            {
                if ((_axisMode == eGapGraphAxisMode.LapNumber && lap.LapNumber <= initialDataPoint.X)
                    || (_axisMode == eGapGraphAxisMode.Time && lap.LapElapsedTime <= initialDataPoint.X))
                {
                    continue;
                }

                var refLap = refCarLaps.FirstOrDefault(x => x.LapNumber == lap.LapNumber);
                if (refLap == null && _graphType == eGapGraphType.CarAsReference)
                {
                    continue;
                }

                this.AddLapPoint(car.EstimatedRaceSeries, categoryItem, lap, refLap, true);

                lapsForRace++;
                // With a limit of 10, at most 10 projected points follow the starting point; a
                // limit of 0 draws all of them.
                if (_numberOfProjectedLapsToShow != 0 && lapsForRace >= _numberOfProjectedLapsToShow)
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Records a main-sector crossing and updates the category's sector data, then adds a point
        /// when plotting sectors. Invalid exit times and unknown cars are ignored.
        /// </summary>
        public void CalculateGapFromSectorMessage(SectorUIUpdateMessage aMessage, bool anAllowRefresh, bool plotSectors)
        {
            if (aMessage.SectorExitTime.IsValid() == false)
            {
                return;
            }

            GapGraphCarItem car = _carManager.GetCarByID(aMessage.ItemID);

            if (car == null)
            {
                return;
            }

            // A sector message numbered lap 6 is stored on lap item 5.
            int lapNumber = aMessage.LapNumber - 1;

            GapGraphLapItem lapItem = car.Laps.FirstOrDefault(x => x.LapNumber == lapNumber);
            if (lapItem == null)
            {
                //Timing bug where the first sector comes before the lap
                lapItem = new GapGraphLapItem(aMessage.LapID, lapNumber, Double.MaxValue, 0, aMessage.StintLapNumber - 1, aMessage.TrackStatus);
                car.Laps.Add(lapItem);
            }

            //Add in the sector item
            GapGraphSectorItem sectorItem = lapItem.Sectors.FirstOrDefault(x => x.SectorName == aMessage.SectorName);
            // A repeated sector updates its stored times instead of adding a duplicate.
            if (sectorItem == null)
            {
                sectorItem = new GapGraphSectorItem(lapNumber, aMessage.SectorName, aMessage.SectorExitTime, aMessage.SectorTime);
                lapItem.Sectors.Add(sectorItem);
            }
            else
            {
                sectorItem.SectorElapsedTime = aMessage.SectorExitTime;
                sectorItem.SectorTime = aMessage.SectorTime;
            }

            if (_categories.ContainsKey(car.CategoryID) == false)
            {
                _categories[car.CategoryID] = new GapGraphCategoryItem(car.CategoryID);
            }

            GapGraphCategoryItem category = _categories[car.CategoryID];
            bool yellowLap = aMessage.TrackStatus != eTrackStatus.Green && aMessage.TrackStatus != eTrackStatus.Chequered;
            // Category sector data is updated even when sectors are not plotted.
            GapGraphCategorySectorItem categorySector = GapGraphCalculations.UpdateCategorySector(category, lapNumber, aMessage.SectorName, aMessage.SectorIndex, _referenceLapTime, _referenceSectorTimesLookUp, aMessage.SectorExitTime, _numberOfLapsDownToShow, yellowLap);

            if (plotSectors == false)
            {
                return;
            }

            double XValue = aMessage.SectorExitTime;
            if (_axisMode == eGapGraphAxisMode.LapNumber)
            {
                XValue = aMessage.LapNumber;
                if (categorySector != null)
                {
                    XValue += (aMessage.LapNumber + categorySector.SectorPercentage);
                }
            }

            // Sector points never add ghost points.
            this.SingleRefreshOfCars(car, categorySector, anAllowRefresh, lapNumber, aMessage.SectorName, XValue, true, false, _useSectors);
        }

        /// <summary>
        /// Rebuilds one car's main and ghost series from its stored laps. In car-reference mode it
        /// plots only up to the lower of the two cars' last lap numbers, so a car on lap 20 against
        /// a reference on lap 18 is plotted for laps 1 to 18.
        /// </summary>
        private void UpdateGraphSeries(GapGraphCarItem aCar, GapGraphCarItem aRefCar)
        {
            aCar.Series.Points.Clear();
            aCar.FuelGhostSeries.Points.Clear();
            aCar.TyreFuelGhostSeries.Points.Clear();
            foreach (var series in aCar.CustomGhostSeries.Values)
            {
                series.Points.Clear();
            }

            if (aCar.Laps.Count == 0)
            {
                // no data to replot here
                return;
            }

            // The lap lists are copied, and each lookup keeps the first lap seen for a lap number.
            var refLaps = aRefCar != null ? aRefCar.Laps.ToList() : null;
            var carLaps = aCar.Laps.ToList();
            Dictionary<int, GapGraphLapItem> refLapToItemDictionary = null;
            Dictionary<int, GapGraphLapItem> carLapToItemDictionary = new Dictionary<int, GapGraphLapItem>();

            if (_graphType == eGapGraphType.CarAsReference)
            {
                // Without reference laps nothing can be plotted against the car.
                if (refLaps == null || refLaps.Count == 0)
                {
                    return;
                }  // no reference car data

                refLapToItemDictionary = new Dictionary<int, GapGraphLapItem>();
                foreach (var lap in refLaps)
                {
                    if (!refLapToItemDictionary.ContainsKey(lap.LapNumber))
                    {
                        refLapToItemDictionary.Add(lap.LapNumber, lap);
                    }
                }
            }

            // create a mapping between lap number and car item for this car
            foreach (var lap in carLaps)
            {
                if (!carLapToItemDictionary.ContainsKey(lap.LapNumber))
                {
                    carLapToItemDictionary.Add(lap.LapNumber, lap);
                }
            }

            // calculate the next point to plot
            int lastLapNumber = carLaps.Last().LapNumber;
            if (_graphType == eGapGraphType.CarAsReference && refLaps.Last().LapNumber < lastLapNumber)
            {
                lastLapNumber = refLaps.Last().LapNumber;
            }

            DataPoint? cachedLast = default(DataPoint?);

            GapGraphCategoryItem cat = null;
            if (_categories.ContainsKey(aCar.CategoryID))
            {
                // Replays rebuild the category offsets from the start, so the last known offset is
                // reset first.
                cat = _categories[aCar.CategoryID];

                // reset the lastknown offset for updates later
                cat.LastKnownOffset = 0.0;
            }

            // iterate over each lap for the car
            for (int i = 1; i <= lastLapNumber; i++)
            {
                if (!carLapToItemDictionary.ContainsKey(i))
                {
                    // no lap registered for this car (yet)
                    continue;
                }

                // collect all the data we need
                var categoryLap = GapGraphCalculations.UpdateCategoryLapOffset(cat, i, _referenceLapTime);

                GapGraphLapItem carLap = carLapToItemDictionary[i];
                GapGraphLapItem refCarLap = null;
                if (_graphType == eGapGraphType.CarAsReference && refLapToItemDictionary.ContainsKey(i))
                {
                    refCarLap = refLapToItemDictionary[i];
                }

                if (_useSectors)
                {
                    // Sectors are taken in name order, and the index counts only the sectors
                    // actually plotted.
                    var carSectors = carLap.Sectors.OrderBy(x => x.SectorName);

                    int index = 0;
                    foreach (var carSector in carSectors)
                    {
                        // collect all the sector data we need
                        var categorySector = GapGraphCalculations.UpdateCategorySectorOffset(cat, i, index, _referenceLapTime);
                        GapGraphSectorItem refCarSector = null;
                        if (refCarLap != null)
                        {
                            refCarSector = refCarLap.Sectors.FirstOrDefault(x => x.SectorName == carSector.SectorName);
                        }

                        if (carSector == null || carSector.SectorElapsedTime == Double.MaxValue)
                        {
                            // nothing to plot
                            continue;
                        }

                        // add the data
                        var newPoint = this.AddSectorPoint(aCar.Series, categorySector, carSector, refCarSector, carLap, refCarLap, true);
                        if (newPoint.HasValue)
                        {
                            cachedLast = newPoint;
                        }
                        index++;
                    }
                }
                else
                {
                    // add the data
                    var newPoint = this.AddLapPoint(aCar.Series, categoryLap, carLap, refCarLap, true);
                    if (newPoint.HasValue)
                    {
                        cachedLast = newPoint;
                    }
                }

                // Each lap's ghost points start from the last point plotted so far, carrying this
                // lap's stint and lap numbers.
                if (cachedLast.HasValue)
                {
                    if (_fuelGhostCars.Contains(aCar.CarID))
                    {
                        this.AddFuelGhostPointToCar(aCar, cachedLast.Value.X, cachedLast.Value.Y, carLap.StintLapNumber, carLap.LapNumber);
                    }
                    if (_tyreFuelGhostCars.Contains(aCar.CarID))
                    {
                        this.AddTyreGhostPointToCar(aCar, cachedLast.Value.X, cachedLast.Value.Y, carLap.StintLapNumber, carLap.LapNumber);
                    }
                    if (_customGhostCars.Contains(aCar.CarID))
                    {
                        this.AddCustomGhostPointsToCar(aCar, cachedLast.Value.X, cachedLast.Value.Y, carLap.StintLapNumber, carLap.LapNumber);
                    }
                }
            }

            // Projection starts from the car's last real point.
            if (cachedLast.HasValue)
            {
                this.UpdateProjectedLaps(aCar, aRefCar, cachedLast.Value);
            }
        }

        /// <summary>
        /// Plots a sector against the reference elapsed at that sector. Returns null if the car's
        /// sector time is invalid, or, in car-reference mode, if the reference sector is missing or
        /// invalid.
        /// </summary>
        private DataPoint? AddSectorPoint(HHOxyLineSeries series, IGapGraphCategoryItem categoryItem, GapGraphSectorItem carSector, GapGraphSectorItem refSector, GapGraphLapItem carLap, GapGraphLapItem refCarLap, bool addPoint)
        {
            // make sure data is valid
            if (carSector.SectorElapsedTime.IsValid() == false || (_graphType == eGapGraphType.CarAsReference && (refSector == null || refSector.SectorElapsedTime.IsValid() == false)))
            {
                return null;
            }

            // should use the new reference lap time, not the constructor given, so we always have the correct reference lap time
            // as we pan across lap boundaries
            double percentage = 0d;
            if (_referenceSectorTimesLookUp.ContainsKey(carSector.SectorName))
            {
                percentage = _referenceSectorTimesLookUp[carSector.SectorName].Percentage;
            }

            // calculate the reference time
            double refElapsedTime = _referenceLapTime * (carSector.LapNumber + percentage);
            if (_graphType == eGapGraphType.CarAsReference)
            {
                refElapsedTime = refSector.SectorElapsedTime;
            }

            // create datapoint
            return this.AddPointToSeries(series, categoryItem, carLap, refCarLap, carSector.SectorElapsedTime, refElapsedTime, carSector.LapNumber + percentage, addPoint);
        }

        /// <summary>
        /// The lap's point: the car's elapsed time at the end of the lap against the reference
        /// (the reference lap time times the lap number, or the reference car's elapsed time at
        /// the end of the same lap). Null when either elapsed time is not valid.
        /// </summary>
        private DataPoint? AddLapPoint(HHOxyLineSeries series, IGapGraphCategoryItem categoryItem, GapGraphLapItem carLap, GapGraphLapItem refCarLap, bool addPoint)
        {
            if (carLap.LapElapsedTime.IsValid() == false || (_graphType == eGapGraphType.CarAsReference && (refCarLap == null || refCarLap.LapElapsedTime.IsValid() == false)))
            {
                return null;
            }

            // Lap 10 with reference 120 gives 1200, so a car elapsed of 1212.5 becomes a gap of
            // 12.5; a positive gap means behind the reference.
            double refElapsedTime = _referenceLapTime * carLap.LapNumber;
            if (_graphType == eGapGraphType.CarAsReference)
            {
                refElapsedTime = refCarLap.LapElapsedTime;
            }

            return this.AddPointToSeries(series, categoryItem, carLap, refCarLap, carLap.LapElapsedTime, refElapsedTime, carLap.LapNumber, addPoint);
        }

        /// <summary>
        /// Where the car would be had it stopped for fuel at this point: the fuel time added to its
        /// gap, plotted one lap on.
        /// </summary>
        private void AddFuelGhostPointToCar(GapGraphCarItem car, double xValue, double yValue, int stintLapNumber, int lapNumber)
        {
            // A gap of 12 with a fuel time of 25 gives a ghost at 37, placed one lap later.
            car.FuelGhostSeries.Points.Add(new DataPoint(this.GetGhostElapsedTime(car, xValue), yValue + this.GetFuelTimeForCustomGhost(car, stintLapNumber, lapNumber)));
        }

        /// <summary>
        /// As the fuel ghost, with the time lost for fuel and tyres.
        /// </summary>
        private void AddTyreGhostPointToCar(GapGraphCarItem car, double xValue, double yValue, int stintLapNumber, int lapNumber)
        {
            // Uses the single fuel-and-tyre figure; the stint and lap numbers are not used.
            car.TyreFuelGhostSeries.Points.Add(new DataPoint(this.GetGhostElapsedTime(car, xValue), yValue + _timeForFuelAndTyre));
        }

        /// <summary>
        /// One point per enabled custom ghost: its offset, the fuel time times its multiplier when
        /// it refuels, the drive-through loss and the car's energy refill time when it includes
        /// them.
        /// </summary>
        private void AddCustomGhostPointsToCar(GapGraphCarItem car, double xValue, double yValue, int stintLapNumber, int lapNumber)
        {
            // An offset of 2, a refuel with multiplier 0.5 on a fuel time of 30 and a
            // drive-through loss of 20 give 2 + 15 + 20 = 37 above the car's gap.
            double ghostX = this.GetGhostElapsedTime(car, xValue);
            foreach (var ghost in this.EnabledCustomGhosts())
            {
                double timeLost = ghost.Offset;
                if (ghost.IsRefuel)
                {
                    timeLost += this.GetFuelTimeForCustomGhost(car, stintLapNumber, lapNumber) * ghost.Multiplier;
                }
                if (ghost.IncludePitLaneLoss)
                {
                    timeLost += _pitLaneDriveThroughTimeLoss;
                }
                if (ghost.IncludeGTPGTDRefillTime && car.EnergyRefillTime != double.MaxValue)
                {
                    timeLost += car.EnergyRefillTime;
                }

                this.GetCustomGhostSeries(car, ghost).Points.Add(new DataPoint(ghostX, yValue + timeLost));
            }
        }

        /// <summary>
        /// Turns a car and reference elapsed time into a gap point and, if asked, puts it into the
        /// series in X order. The point is returned even when it is not added, so ghosts and
        /// projections can start from it.
        /// </summary>
        private DataPoint AddPointToSeries(HHOxyLineSeries series, IGapGraphCategoryItem categoryItem, GapGraphLapItem carLap, GapGraphLapItem refCarLap, double carElapsed, double refElapsed, double xValueForLapMode, bool addPoint)
        {
            // workout the x axis value, default to time
            double xAxisValue = carElapsed;
            if (_axisMode == eGapGraphAxisMode.LapNumber)
            {
                // In time mode against a car, X is the later of the two elapsed times, so no point
                // is plotted before the reference reached that lap.
                xAxisValue = xValueForLapMode;
            }
            else if (_graphType == eGapGraphType.CarAsReference && refElapsed > xAxisValue)
            {
                // when using time on the axis and comparing to a car, we cannot plot if the reference hasn't yet reached this lap
                xAxisValue = refElapsed;
            }

            // workout the reference time
            double refAdjustment = 0d;
            // The yellow offset applies only in reference-lap-time mode with reset under yellow
            // on. Single-class mode takes it from the overall leader's category at the same lap,
            // and otherwise from the car's own category lap.
            if (_resetUnderYellow && _graphType == eGapGraphType.ReferenceLapTime && categoryItem != null)
            {
                if (_singleClassMode)
                {
                    GapGraphCarItem overAllRaceLeader = _cars.FirstOrDefault(x => x.OverallPosition == 1);
                    if (overAllRaceLeader != null && _categories.ContainsKey(overAllRaceLeader.CategoryID))
                    {
                        var rlLap = _categories[overAllRaceLeader.CategoryID].GetLap(categoryItem.LapNumber);
                        if (rlLap != null)
                        {
                            refAdjustment = rlLap.Offset;
                        }
                    }
                }
                else
                {
                    refAdjustment = categoryItem.Offset;
                }
            }

            // calculate the y value for the data point, needs to be the difference between car's elapsed and reference elapsed
            double yValue = carElapsed - refElapsed - refAdjustment;

            // Hidden laps get a NaN gap, which OxyPlot leaves undrawn, breaking the line at that
            // lap.
            if (this.LapShouldBeHidden(carLap) || (_graphType == eGapGraphType.CarAsReference && this.LapShouldBeHidden(refCarLap)))
            {
                yValue = double.NaN;
            }

            // create the data point
            var newPoint = new DataPoint(xAxisValue, yValue);

            // maybe add to the series
            if (addPoint)
            {
                // only add it if greater than the last X ordinate and ignore any laps we have already sent events for.
                if (series.Points.Count == 0 || series.Points.Last().X <= xAxisValue)
                {
                    series.Points.Add(newPoint);
                }
                else
                {
                    var index = series.Points.BinarySearch(newPoint, new DataPointComparer());
                    if (index < 0)
                    {
                        series.Points.Insert(~index, newPoint);
                    }
                }
            }

            return newPoint;
        }

        /// <summary>
        /// A lap is hidden when in/out laps are hidden and it is an in or out lap, or when yellow
        /// laps are hidden and its status is neither green nor chequered.
        /// </summary>
        private bool LapShouldBeHidden(GapGraphLapItem lap)
        {
            return (HideInOutLaps && (lap.CarStatus == eCarStatus.InLap || lap.CarStatus == eCarStatus.OutLap) ||
                    HideYellowLaps && (lap.TrackStatus != eTrackStatus.Green && lap.TrackStatus != eTrackStatus.Chequered));
        }

        public void RefreshFilter()
        {
        }

        /// <summary>
        /// Sets the Y-axis key on each series, the same key the laps-down series use.
        /// </summary>
        private void EnsureYAxisKey(IEnumerable<HHOxyLineSeries> series)
        {
            foreach (var hhOxyLineSeries in series)
            {
                hhOxyLineSeries.YAxisKey = "yAxis";
            }
        }

        /// <summary>
        /// Clears every series from the chart and re-adds the ones for cars whose category or car
        /// is selected: main, projected if enabled, and each kind of ghost the car is listed for.
        /// It then restores laps-down lines for shown categories and rebuilds all points.
        /// </summary>
        private void RefreshFilterInternal()
        {
            _gapGraph.ClearSeries();
            _categoriesToShow.Clear();

            foreach (GapGraphCarItem car in _cars)
            {
                // Marker sizes are reapplied first so re-added series match the markers setting.
                car.Series.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                car.EstimatedRaceSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                car.FuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                car.TyreFuelGhostSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                foreach (var ghost in car.CustomGhostSeries.Values)
                {
                    ghost.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
                }
                car.ProjectedFuelSeries.MarkerSize = (_showMarkers ? car.BaseMarkerSize : 0);
            }

            // A car shows when either its category or the car itself is selected.
            var cps = _cars.Where(x => this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID)).Select(x => x.Series);
            if (cps.Count() > 0)
            {
                this.EnsureYAxisKey(cps);
                _gapGraph.AddSeriesRange(cps);
            }

            if (_showProjectedRaceSeries)
            {
                var eqps =
                    _cars.Where(x => (this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID)))
                         .Select(x => x.EstimatedRaceSeries);
                if (eqps.Count() > 0)
                {
                    _gapGraph.AddSeriesRange(eqps);
                }
            }

            var fps = _cars.Where(x => (this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID))
                                            && _fuelGhostCars.Contains(x.CarID)).Select(x => x.FuelGhostSeries);
            if (fps.Count() > 0)
            {
                this.EnsureYAxisKey(fps);
                _gapGraph.AddSeriesRange(fps);
            }

            var tfps = _cars.Where(x => (this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID))
                                       && _tyreFuelGhostCars.Contains(x.CarID)).Select(x => x.TyreFuelGhostSeries);
            if (tfps.Count() > 0)
            {
                this.EnsureYAxisKey(tfps);
                _gapGraph.AddSeriesRange(tfps);
            }

            // Custom ghost series are created here on demand, one per enabled ghost for each
            // listed car.
            var series = _cars.Where(x => (this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID))
                                          && _customGhostCars.Contains(x.CarID))
                              .SelectMany(x => this.EnabledCustomGhosts().Select(ghost => this.GetCustomGhostSeries(x, ghost)))
                              .ToList();
            if (series.Count > 0)
            {
                this.EnsureYAxisKey(series);
                _gapGraph.AddSeriesRange(series);
            }

            _categoriesToShow.AddRange(_cars.Where(x => (this.FilterObject.IsCategorySelected(x.CategoryID) || this.FilterObject.IsCarSelected(x.CarID)))
                                            .Select(y => y.CategoryID)
                                            .Distinct());

            // Laps-down series are re-added up to the configured count for shown categories and
            // removed for hidden ones.
            if (_numberOfLapsDownToShow > 0)
            {
                foreach (var cat in _categories.Values)
                {
                    foreach (var series1 in cat.LapDownSeries)
                    {
                        if (_categoriesToShow.Contains(cat.Name))
                        {
                            for (int i = 1; i <= _numberOfLapsDownToShow; i++)
                            {
                                if (cat.LapDownSeries.Count >= i && _gapGraph.PlotModel.Series.Contains(cat.LapDownSeries[i - 1]) == false)
                                {
                                    _gapGraph.AddSeries(cat.LapDownSeries[i - 1]);
                                }
                            }
                        }
                        else if (_gapGraph.PlotModel.Series.Contains(series1))
                        {
                            _gapGraph.RemoveSeries(series1);
                        }
                    }
                }
            }

            // The points are rebuilt and drawn immediately.
            this.RefreshGraph(true);
        }

        #endregion IUIUpdateControl methods

        /// <summary>
        /// Returns the Name of the enum member's Display attribute; a member without one makes the
        /// lookup throw, and the constructor lists every axis mode and all but one graph mode
        /// through it.
        /// </summary>
        public static string GetEnumDisplayName<T>(T enumValue) where T : Enum
        {
            return enumValue.GetType()
                   .GetMember(enumValue.ToString())
                   .First()
                   .GetCustomAttribute<DisplayAttribute>()
                   .Name;
        }

        #region Event Handlers

        /// <summary>
        /// Opens the reference-times dialog and applies it only on OK. The sector flag is written
        /// to the field directly, so the setter's rebuild does not run; the notification at the end
        /// updates the check box.
        /// </summary>
        private void HandleEditReferenceTimes(object sender, EventArgs e)
        {
            var ftf = new GapGraphEditReferenceTimesForm(_sectorTimes, _useSectors, this.ReferenceLapTime);

            if (ftf.ShowDialog() == DialogResult.OK)
            {
                _useSectors = ftf.EnableSectorUpdate;

                if (_useSectors)
                {
                    // With sectors on, the reference lap time and cumulative fractions are
                    // recalculated from the new times, then copied onto each stored category lap's
                    // sectors by position.
                    _sectorTimes = ftf.SectorTimes.ToList();
                    this.UpdateReferenceLapTime();

                    //recalculate laps based on sectors
                    foreach (var keyPairCat in _categories)
                    {
                        foreach (var keyPairLaps in keyPairCat.Value.Laps)
                        {
                            int i = 0;
                            foreach (var key in _referenceSectorTimesLookUp.Keys)
                            {
                                keyPairLaps.Value.GetSector(i).SectorPercentage = _referenceSectorTimesLookUp[key].Percentage;
                                i++;
                            }
                        }
                    }
                }
                else
                {
                    // With sectors off, the dialog's single lap time is the new reference.
                    _referenceLapTime = ftf.LapTimeForReference;
                }

                // Only reference-lap-time mode depends on the reference times, so only it is
                // rebuilt.
                if (_graphType == eGapGraphType.ReferenceLapTime)
                {
                    this.RefreshGraph(true);
                }

                this.OnPropertyChanged("UseSectors");
            }
        }

        /// <summary>
        /// Rebuilds the sector lookup and reference lap time from the sector times. Sectors of 30,
        /// 45 and 45 sum to 120 and get cumulative fractions 0.25, 0.625 and 1.0 with indexes 0 to
        /// 2.
        /// </summary>
        private void UpdateReferenceLapTime()
        {
            _referenceSectorTimesLookUp.Clear();
            double refSums = _sectorTimes.Sum(item => item.TimesSect);
            // When the sum is 0 or less the lookup stays empty and the reference lap time becomes
            // that sum.
            if (refSums > 0)
            {
                double cumPercentage = 0;
                int counter = 0;
                foreach (var time in _sectorTimes)
                {
                    cumPercentage += time.TimesSect / refSums;
                    time.Percentage = cumPercentage;
                    time.Index = counter;

                    _referenceSectorTimesLookUp[time.SectorNumber] = time;
                    ++counter;
                }
            }

            // Rounded to three decimals.
            _referenceLapTime = Math.Round(refSums, 3);
        }

        /// <summary>
        /// The chart wrapper builds the JSON items.
        /// </summary>
        public JSONBaseD3Item[] GetJSONChartItem()
        {
            return _gapGraph.GetJSONChartItem();
        }

        /// <summary>
        /// Draws the plot view at its client size into a bitmap and places it on the clipboard. A
        /// failure at either step is logged and ends the handler without an alert.
        /// </summary>
        private void btn_CopyToClipboard_Click(object sender, EventArgs e)
        {
            //take full plot view snapshot
            var bmp = new Bitmap(_gapGraph.PlotView.ClientSize.Width, _gapGraph.PlotView.ClientSize.Height);
            try
            {
                _gapGraph.PlotView.DrawToBitmap(bmp, _gapGraph.PlotView.ClientRectangle);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{33CD8168-877A-4A77-B259-0FDA5F1EBA60}", "Error drawing graph to a bitmap");
                return;
            }

            try
            {
                Clipboard.SetImage(bmp);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{E047FD90-ECF8-46EB-8519-345B8D3BEDB6}", "Error copying graph bitmap to the Clipboard");
                return;
            }

            DesktopAlert.Show("The graph has been copied to your clipboard");
        }

        /// <summary>
        /// Writes the visible series side by side, one X and one Y column each, headed by the
        /// series title twice. Row i holds the i-th defined point of each series, or a blank pair
        /// once that series has no more points.
        /// </summary>
        private void btn_ExportCsv_Click(object sender, EventArgs e)
        {
            //get the save location
            var outputPath = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", true);

            if (String.IsNullOrEmpty(outputPath))
            {
                return;
            }

            int linesRequired = 0;
            try
            {
                //get the maximum number of lines to be written
                for (int i = 0; i <= _gapGraph.PlotModel.Series.Count - 1; i++)
                {
                    // Each series is cast to LineSeries; a cast failure is caught below and shown
                    // as an error alert.
                    var series = (LineSeries)_gapGraph.PlotModel.Series[i];
                    if (series.Points.Count > linesRequired)
                    {
                        linesRequired = series.Points.Count;
                    }
                }

                //write the csv
                using (StreamWriter writer = new StreamWriter(outputPath))
                {
                    List<List<PointWithString>> lines = new List<List<PointWithString>>();

                    for (int i = 0; i < _gapGraph.PlotModel.Series.Count; i++)
                    {
                        if (_gapGraph.PlotModel.Series[i].IsVisible)
                        {
                            writer.Write("\"" + _gapGraph.PlotModel.Series[i].Title + "\"" + Globals.CSVSeparator + "\"" + _gapGraph.PlotModel.Series[i].Title + "\"" + Globals.CSVSeparator);

                            lines.Add(new List<PointWithString>());

                            var series = (LineSeries)_gapGraph.PlotModel.Series[i];

                            for (int j = 0; j < series.Points.Count; j++)
                            {
                                if (series.Points[j].IsDefined())
                                {
                                    // Values are written with the current culture's number format.
                                    lines[lines.Count - 1].Add(new PointWithString(series.Points[j].X.ToString(), series.Points[j].Y.ToString()));
                                }
                            }
                        }
                    }

                    writer.WriteLine();

                    for (int i = 0; i < linesRequired; i++)
                    {
                        for (int j = 0; j < lines.Count; j++)
                        {
                            if (i < lines[j].Count)
                            {
                                writer.Write("\"" + lines[j][i].X + "\"" + Globals.CSVSeparator + "\"" + lines[j][i].Y + "\"" + Globals.CSVSeparator);
                            }
                            else
                            {
                                writer.Write("\"\"" + Globals.CSVSeparator + "\"\"" + Globals.CSVSeparator);
                            }
                        }
                        writer.WriteLine();
                    }

                    // Close the file
                    writer.Close();
                }

                //print success!
                DesktopAlert.Show("The CSV file was successfully created at: " + outputPath);
            }
            catch (Exception ex)
            {
                _logger.Error(ex, "{CBDBBF48-1004-453C-B80E-E964E2E1C6FB}", "Error exporting graph to CSV");
                DesktopAlert.Show("There was an error creating the CSV file " + outputPath, eDesktopAlertColor.Red, eAlertPosition.Bottom);
            }
        }

        #endregion Event Handlers

        #region Dispose

        /// <summary>
        /// Extra cleanup runs before the designer components and the base control are disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            this.DisposeAdditional(disposing);
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Runs only on explicit disposal and only once; the finalizer path skips it.
        /// </summary>
        private void DisposeAdditional(bool disposing)
        {
            if (disposing == false || _disposed == true)
            {
                return;
            }

            _disposed = true;

            this.CleanupResources();
        }

        /// <summary>
        /// Set on the first explicit dispose so the cleanup is not repeated.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Set by CleanupResources; GetRibbonBar also reads it.
        /// </summary>
        private bool _cleanupDone;

        #endregion Dispose
    }
}
