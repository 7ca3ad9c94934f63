/*
 * Plots lap telemetry built from GPS points: speed and inferred pedal position against distance
 * with time deltas to a reference lap, the driving line, or stacked telemetry channels. Live UI
 * update messages build per-car, per-session lap models point by point, and Add Laps loads stored
 * laps from the local database. GetLapsToPlot turns _graphDataSelections into the laps shown,
 * syncing the CurrentlyShownLaps grid and loading or unloading points, before RefreshPlot draws
 * the active mode. RecalculateLapSpeed derives speed, an acceleration filter, pedal state, longest
 * coast and point times, which brake-zone and delta analysis read; _dataPointCalculationType, set
 * by the plot mode, selects how points are derived.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar.SuperGrid;
using DevComponents.DotNetBar.SuperGrid.Style;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helper;
using BeldeVel.Core.NETStandard.Helpers;
using BeldeVel.Core.NETStandard.Logging;
using BeldeVel.Core.WinForms.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.Communication.Implementation.Messages;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.Graphing;
using BrivoVik.WinFormsControls.ProgressBars;
using BrivoVik.WinFormsControls.Workbook;
using Meta.Numerics;
using Meta.Numerics.Statistics;
using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;
using OxyPlot.Series;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.EntityFrameworkCore;
using Color = System.Drawing.Color;
using Tuple = System.Tuple;

namespace BrivoVik.WinFormsControls.GpsData
{
    public partial class GpsSpeedTraceControl : UserControl, IWorksheetControlInternal, IUIUpdateControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Shared by every instance; Bg_DoWork uses it to record a failed lap query before the
        /// error dialog is shown.
        /// </summary>
        private static readonly ExtendedLogger logger = NLog.LogManager.LogFactory.GetCurrentClassLogger<ExtendedLogger>();

        #region Private Members

		/// <summary>
		/// Every car known to the control, each holding its lap models keyed by session id; live
		/// messages and Add Laps both add to it, and lookups use SingleOrDefault, so one entry per
		/// car id is expected.
		/// </summary>
		private List<GpsSpeedCarModel> _cars = new List<GpsSpeedCarModel>();
		private const string SPEED_MODE_TEXT = "Speed";
        private const string DRIVING_LINE_MODE_TEXT = "Driving Line";
        private const string LIVE_TELEM_MODE_TEXT = "Live Telem";

		/// <summary>
		/// The combo lists these in this order, and HandleTrackContourUIUpdateMessage2 treats index
		/// 0 as the speed mode, so the speed entry must stay first.
		/// </summary>
		private string[] _gpsPlotModes = { SPEED_MODE_TEXT, DRIVING_LINE_MODE_TEXT, LIVE_TELEM_MODE_TEXT };
		/// <summary>
		/// Set by the plot mode handler: Gps derives distance and speed from positions, TimeStamp
		/// integrates the received speed over receive times.
		/// </summary>
		private eDataPointCalculationType _dataPointCalculationType;
	    /// <summary>
	    /// Chooses whether GetSpeedLineSeries plots against distance or point time; any other value
	    /// makes that method throw NotSupportedException.
	    /// </summary>
	    private ePlotMode _plotMode = ePlotMode.Distance;
	    /// <summary>
	    /// Passed to GetLapGpsDataPointEnumerable everywhere, so it decides which of a lap's points
	    /// take part in distance, speed and plotting.
	    /// </summary>
	    private eGpsSpeedSourceMode _gpsSpeedSourceMode = eGpsSpeedSourceMode.Rgps;
	    private eDisplayMode _displayMode;
	    /// <summary>
	    /// Starts from the application settings; the BlackBackground setter changes it and restyles
	    /// plot and grid.
	    /// </summary>
	    private bool _blackBackground = Properties.Settings.Default.DefaultScoreboardBlackBackground;
        Dictionary<string, List<LapToGetGpsSpeeds>> _seriesByCar = new Dictionary<string, List<LapToGetGpsSpeeds>>();
	    private LapToGetGpsSpeeds _selectedLapOnChart;
	    private LapToGetGpsSpeeds _referenceLapForDelta;
	    private bool _showAverages;
	    private bool _showBestLap;
	    private double _longestCoastForLapToBeSave = 100.0;
	    private double _enforcedMaxYAxis = 350;
		private bool _filterSpeed = true;
        private int _speedFilterWindowSize = 4;
        /// <summary>
        /// With the default 10 Hz, _gpsSamplePeriod is 0.1 s, the time assumed between consecutive
        /// points in RecalculateLapSpeed.
        /// </summary>
        private double _gpsSampleRateHz = 10.0;
        /// <summary>
        /// Given in g; _maxAccThreshold converts it to m/s², so 8 g becomes 78.48.
        /// </summary>
        private double _maxAccThresholdG = 8;
        /// <summary>
        /// Zero Hz gives an infinite period and every derived speed becomes zero.
        /// </summary>
        private double _gpsSamplePeriod => 1.0 / _gpsSampleRateHz;
	    /// <summary>
	    /// The chart control that owns the OxyPlot model, the main axes and the series collection
	    /// this class fills.
	    /// </summary>
	    private RennoFen _plot;
	    private bool _refreshFlag;
	    private SuperGridControl _seriesInfoGrid;
	    private LinearAxis _pedalPositionAxis;
	    /// <summary>
	    /// Shaded band drawn over the selected grid row's coast-to-brake-end span in speed mode;
	    /// the alpha of 64 keeps the traces visible under it.
	    /// </summary>
	    private RectangleAnnotation _brakeZoneAnnotation = new RectangleAnnotation()
	    {
		    Fill = OxyColor.FromArgb(64, 0, 0, 0)
	    };
	    /// <summary>
	    /// Drives what is plotted: each entry names a live car, a car's best or save laps, or a
	    /// stored lap; it is saved to and loaded from the layout XML.
	    /// </summary>
	    private List<GpsSpeedGraphDataSelection> _graphDataSelections = new List<GpsSpeedGraphDataSelection>();
	    /// <summary>
	    /// Set by a single right click on the plot; RefreshPlot searches from the first point
	    /// beyond this distance for the brake zone. Starts at 0.
	    /// </summary>
	    private double _brakeZoneAnalysisDistance;
	    /// <summary>
	    /// Set by a double right click; delta traces only use points beyond this distance, and each
	    /// trace is shifted so its first delta is zero.
	    /// </summary>
	    private double _deltaCalculationStartDistance;
	    private double _minimumSpeedThreshold = 5.0;
	    /// <summary>
	    /// Last contour point's distance, or null without a track definition; when set, the speed
	    /// graph's X axis is zoomed to 0..length.
	    /// </summary>
	    private double? _currentTrackLength;
	    /// <summary>
	    /// Corners drawn as vertical lines on the speed graph; the contour handler drops any named
	    /// "AZ".
	    /// </summary>
	    private List<TrackMapCorner> _corners;
	    /// <summary>
	    /// Event-best lap and its car, taken from EventBest messages;
	    /// GetBestLapFromCurrentSession() uses them when ShowBestLap is on.
	    /// </summary>
	    private Guid _bestLapId;
	    private string _bestLapCarId;
	    /// <summary>
	    /// Guid.Empty until a session status message arrives; live data and session-based lookups
	    /// only use the session stored under this id.
	    /// </summary>
	    private Guid _activeSessionId;
	    /// <summary>
	    /// Static getters picked by _plotMode so the point-to-X choice is made once per series, not
	    /// per point.
	    /// </summary>
	    private static Func<LapGpsDataPoint, double> _xDistanceValueGetter = x => x.Distance;
	    private static Func<LapGpsDataPoint, double> _xTimeValueGetter = x => x.Time;
	    /// <summary>
	    /// Reads a channel value for plotting: "Speed" maps to SpeedForGraph, any other name is
	    /// looked up in OtherData, and a missing channel or a null value plots as 0.0, so gaps show
	    /// as zero rather than breaks.
	    /// </summary>
	    private static Func<LapGpsDataPoint, string, double> _pointDataGetter = (x, y) =>
	    {
		    if (y == "Speed")
			    return x.SpeedForGraph;
		    if (x?.OtherData != null && x.OtherData.TryGetValue(y, out var vals) && vals.HasValue)
			    return vals.Value;
		    return 0.0;
	    };
	    /// <summary>
	    /// Seven stacked axes for the telemetry mode; each Key matches the yAxisKey
	    /// RefreshIndyCarPlot passes, and the axes are added to or removed from the plot model when
	    /// the mode changes.
	    /// </summary>
	    List<LinearAxis> _indyCarAxes = new List<LinearAxis>()
	    {
		    new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "Throttle",
				Key = "YThrottle",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "Brake",
				Key = "YBrake",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "SteeringAngle",
				Key = "YSteeringAngle",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "Speed",
				Key = "YSpeed",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "Gear",
				Key = "YGear",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "RPM",
				Key = "YRPM",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    },
			new LinearAxis()
		    {
			    Position = AxisPosition.Left,
			    Title = "SoC",
				Key = "YSoC",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
		    }

	    };
	    #endregion

	    #region Public Properties

	    /// <summary>
	    /// Wraps CurrentlyShownLaps for the grid; its Current item is the row GetSelectedLap
	    /// returns for the brake zone shading.
	    /// </summary>
	    private BindingSource _currentlyShownLapsBs;
	    /// <summary>
	    /// Builds plot and grid, binds ribbon items to properties, then sets up the speed graph;
	    /// the bindings need _plot and the grid in place first because property setters can refresh
	    /// the plot.
	    /// </summary>
	    public GpsSpeedTraceControl()
        {
	        // Created before the grid binding below, which assigns CurrentlyShownLaps as its data
	        // source.
	        _currentlyShownLapsBs = new BindingSource();
	        _controlID = Guid.NewGuid();
	        _activeSessionId = Guid.Empty;
            InitializeComponent();
            Name = "Telemetry Graph";
            this.Dock = DockStyle.Fill;
            _plot = new RennoFen();
            _plot.Dock = DockStyle.Fill;
            panel2.Controls.Add(_plot);

			// The lower panel's grid; its columns bind to CurrentlyShowLap property names, so
			// renaming those properties breaks the columns silently.
			_seriesInfoGrid = new SuperGridControl();
			_seriesInfoGrid.Dock = DockStyle.Fill;
            panel1.Controls.Add(_seriesInfoGrid);

            _currentlyShownLapsBs.DataSource = CurrentlyShownLaps;
            _seriesInfoGrid.PrimaryGrid.DataSource = _currentlyShownLapsBs;

	        _seriesInfoGrid.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
	        // With auto generation off only the columns added below appear.
	        _seriesInfoGrid.PrimaryGrid.AutoGenerateColumns = false;
	        _seriesInfoGrid.PrimaryGrid.ShowRowHeaders = false;

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        HeaderText = "Car",
		        DataPropertyName = "CarId",
		        Width = 60
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        HeaderText = "L#",
		        DataPropertyName = "LapNumber",
		        Width = 60
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
				HeaderText = "LT",
				DataPropertyName = "LapTime",
				Width = 100
			});

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        HeaderText = "Coast Length",
		        DataPropertyName = "FormattedCoastLength",
		        Width = 100
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        HeaderText = "Coast Point",
		        DataPropertyName = "FormattedDistanceToStartCoast",
		        Width = 100
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        HeaderText = "Brake Point",
		        DataPropertyName = "FormattedDistanceToStartBrake",
		        Width = 100
	        });

	        // The three checkbox columns edit ReferenceForDelta, ShowDelta and ShowOnGraph;
	        // HandleCurrentlyShowLap keeps a single reference row, and RefreshPlot reads the other
	        // two.
	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
		        EditorType = typeof(GridCheckBoxEditControl),
		        HeaderText = "Delta Ref",
		        DataPropertyName = "ReferenceForDelta",
		        Width = 60
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}},
				EditorType = typeof(GridCheckBoxEditControl),
		        HeaderText = "Delta",
		        DataPropertyName = "ShowDelta",
		        Width = 60
	        });

	        _seriesInfoGrid.PrimaryGrid.Columns.Add(new DevComponents.DotNetBar.SuperGrid.GridColumn()
	        {
		        CellStyles = {Default = {Alignment = Alignment.MiddleCenter}}, 
				EditorType = typeof(GridCheckBoxEditControl),
		        HeaderText = "Show",
		        DataPropertyName = "ShowOnGraph",
		        Width = 60
	        });

            // Delta traces are drawn against "yAxis2", the key the speed-graph zero line and the
            // delta series both use.
            _plot.ActivateSecondaryYAxis("Delta");
            // A right-side axis whose range SetupGraphForSpeedGraph fixes to -1.1..1.1 so pedal
            // states map to -1, 0 and 1.
            _pedalPositionAxis = new LinearAxis()
            {
                Position = AxisPosition.Right,
                Title = "",
                Key = "yAxis3",
				AxislineThickness = 4,
				AxislineStyle = LineStyle.Solid
			};
            _plot.PlotModel.Axes.Add(_pedalPositionAxis);
	        // Right clicks on the plot set the brake-zone and delta start distances.
	        _plot.PlotModel.MouseDown += PlotModel_MouseDown;

			// Checkbox bindings push each change straight into the matching property setter, which
			// refreshes or restyles.
			chb_BlackBackground.DataBindings.Add("CheckedBindable", this, "BlackBackground", true, DataSourceUpdateMode.OnPropertyChanged);
			chb_ShowAverages.DataBindings.Add("CheckedBindable", this, "ShowAverages", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowBestLap.DataBindings.Add("CheckedBindable", this, "ShowBestLap", true, DataSourceUpdateMode.OnPropertyChanged);
            chb_FilterSpeed.DataBindings.Add("CheckedBindable", this, "FilterSpeed", true, DataSourceUpdateMode.OnPropertyChanged);
            tb_SpeedFilterWindowSize.DataBindings.Add("Text", this, "SpeedFilterWindowSize", true, DataSourceUpdateMode.OnPropertyChanged);
			// The plot mode combo gets the three mode strings; its SelectedIndexChanged handler is
			// attached below, after the GPS source binding.
			cmb_PlotMode.ComboBoxEx.DataSource = _gpsPlotModes;

	        // Each source-mode item is a (display name, enum value) tuple: Item1 is shown and
	        // Item2 binds to GpsSpeedSourceMode. The display name comes from the enum's
	        // DisplayAttribute.
	        cmb_GPSType.DisplayMember = "Item1";
	        cmb_GPSType.ComboBoxEx.ValueMember = "Item2";
			cmb_GPSType.ComboBoxEx.DataSource = Enum.GetValues(typeof(eGpsSpeedSourceMode)).Cast<Enum>().Select(x => new Tuple<string, Enum>(x.GetAttribute<System.ComponentModel.DataAnnotations.DisplayAttribute>().Name, x)).ToList();
	        // Not formatted, so the selected enum value reaches the setter as is; changing it
	        // forces a full recalculation.
	        cmb_GPSType.DataBindings.Add("SelectedValue", this, "GpsSpeedSourceMode", false, DataSourceUpdateMode.OnPropertyChanged);
			cmb_PlotMode.SelectedIndexChanged += Cmb_PlotMode_SelectedIndexChanged;
            // The offset container and the label follow SelectedLapOnChart through its property
            // change events.
            con_SeriesOffset.DataBindings.Add("Enabled", this, "LapSeriesIsSelectedOnChart", true, DataSourceUpdateMode.OnPropertyChanged);
            lbl_SelectedSeriesName.DataBindings.Add("Text", this, "NameOfLapSeriesSelectedOnChart", true, DataSourceUpdateMode.OnPropertyChanged);

            // setup the min coast
			tb_MinCoastRequired.DataBindings.Add("Text", this, "MinimumCoastForLapToBeSave", true, DataSourceUpdateMode.OnPropertyChanged);
            // These four bind to plain setters with no change event or refresh, so a new value
            // only takes effect at the next plot refresh.
            tb_EnforcedMaxYAxis.DataBindings.Add("Text", this, "EnforcedMaxYAxis", true, DataSourceUpdateMode.OnPropertyChanged);
            tb_MaxAccThreshold.DataBindings.Add("Text", this, "MaxAccThresholdG", true, DataSourceUpdateMode.OnPropertyChanged);
			tb_GpsSampleRate.DataBindings.Add("Text", this, "GpsSampleRateHz", true, DataSourceUpdateMode.OnPropertyChanged);

			// UpdateTheme below calls the mode handler again, which rebuilds the graph for
			// whatever mode the combo holds.
			SetupGraphForSpeedGraph();
			UpdateTheme();
			
        }

	    /// <summary>
	    /// Colours the plot and every grid style for the dark or light background, then re-runs the
	    /// plot mode setup so mode annotations pick up the new colours.
	    /// </summary>
	    private void UpdateTheme()
	    {
		    _plot.UpdateTheme(_blackBackground ? eRennoFenTheme.Black : eRennoFenTheme.White);

		    _seriesInfoGrid.DefaultVisualStyles.GridPanelStyle.Background = new Background(_blackBackground ? Color.Black : Color.White);

		    _seriesInfoGrid.DefaultVisualStyles.CellStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.CellStyles.Default.TextColor = _blackBackground ? Color.White : Color.Black;

		    _seriesInfoGrid.DefaultVisualStyles.FilterColumnHeaderStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.HeaderStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.TitleStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.ColumnHeaderRowStyles.Default.WhiteSpaceBackground = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.RowStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
		    _seriesInfoGrid.DefaultVisualStyles.ColumnHeaderStyles.Default.Background = new Background(_blackBackground ? Color.Black : Color.White);
            _seriesInfoGrid.DefaultVisualStyles.ColumnHeaderStyles.Default.TextColor = _blackBackground ? Color.White : Color.Black;

            _seriesInfoGrid.Refresh();
		    // Null arguments are fine because the handler only reads the combo.
		    Cmb_PlotMode_SelectedIndexChanged(null, null);
    }

	    /// <summary>
	    /// A changed source selects different points for each lap, so the setter forces
	    /// recalculation of all laps rather than reusing stored speeds.
	    /// </summary>
	    public eGpsSpeedSourceMode GpsSpeedSourceMode
	    {
		    get => _gpsSpeedSourceMode;
		    set
		    {
			    if (_gpsSpeedSourceMode == value)
				    return;
			    _gpsSpeedSourceMode = value;
			    OnPropertyChanged();
			    RefreshPlot(true);
		    }
	    }

        /// <summary>
        /// Equal values return early, so a bound checkbox echoing the value back does not restyle
        /// twice.
        /// </summary>
        public bool BlackBackground
        {
			get => _blackBackground;
			set
			{
				if (value == _blackBackground)
					return;
				_blackBackground = value;
				OnPropertyChanged();
                UpdateTheme();
            }
        }

        /// <summary>
        /// Stores the lap series that the user has selected on the UI.
        /// </summary>
        public LapToGetGpsSpeeds SelectedLapOnChart
        {
            get => _selectedLapOnChart;
            set
            {
                // Derived properties are announced before the property itself so the bound offset
                // container and label update from the new value.
                if (Equals(_selectedLapOnChart, value))
                    return;
                _selectedLapOnChart = value;
                OnPropertyChanged(nameof(LapSeriesIsSelectedOnChart));
                OnPropertyChanged(nameof(NameOfLapSeriesSelectedOnChart));
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Raises a change only; RefreshPlot takes the delta reference from the grid's
        /// ReferenceForDelta flags instead.
        /// </summary>
        public LapToGetGpsSpeeds ReferenceLapForDelta
        {
            get => _referenceLapForDelta;
            set
            {
                if (Equals(_referenceLapForDelta, value))
                    return;
                _referenceLapForDelta = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Drives the Enabled binding of the offset controls.
        /// </summary>
        public bool LapSeriesIsSelectedOnChart => SelectedLapOnChart != null;

        /// <summary>
        /// Example: car "12", lap 7 gives "12 Lap 7 " plus the truncated lap time text.
        /// </summary>
        public string NameOfLapSeriesSelectedOnChart
            => SelectedLapOnChart == null
                ? "No Selection"
                : SelectedLapOnChart.CarID + " Lap " + SelectedLapOnChart.LapNumber + " " +
                  LapTimeStrings.GetTimeStringTruncated(SelectedLapOnChart.LapTime);

        public event PropertyChangedEventHandler PropertyChanged;
	    /// <summary>
	    /// Rows of the lower grid; GetLapsToPlot adds and removes items so it matches the laps
	    /// plotted, and the speed, telemetry and driving-line views draw from it.
	    /// </summary>
	    public HHBindingList<CurrentlyShowLap> CurrentlyShownLaps { get; } = new HHBindingList<CurrentlyShowLap>();

	    /// <summary>
	    /// Returns the live list, so callers can change the selections directly.
	    /// </summary>
	    public List<GpsSpeedGraphDataSelection> GraphDataSelections => _graphDataSelections;

	    /// <summary>
	    /// Only stores the flag and refreshes; no plotting step shown here reads it.
	    /// </summary>
	    public bool ShowAverages
        {
            get => _showAverages;
            set
            {
                if (value == _showAverages)
                    return;
                _showAverages = value;
                OnPropertyChanged();
                RefreshPlot();
            }
        }

        public bool ShowBestLap
        {
            get => _showBestLap;
            set
            {
                if (value == _showBestLap)
                    return;
                _showBestLap = value;
                OnPropertyChanged();
                RefreshPlot();
            }
        }
        
        /// <summary>
        /// Save laps need a longest coast strictly greater than this, in metres; 100 by default.
        /// </summary>
        public double MinimumCoastForLapToBeSave
        {
	        get => _longestCoastForLapToBeSave;
	        set => _longestCoastForLapToBeSave = value;
        }

        /// <summary>
        /// Upper bound for the speed graph's Y axis; read when the speed graph is set up.
        /// </summary>
        public double EnforcedMaxYAxis
        {
	        get => _enforcedMaxYAxis;
	        set => _enforcedMaxYAxis = value;
        }

		/// <summary>
		/// Recalculation is forced because smoothing is applied inside RecalculateLapSpeed, not at
		/// draw time.
		/// </summary>
		public bool FilterSpeed
        {
	        get => _filterSpeed;
	        set
	        {
				if (_filterSpeed == value)
					return;
				_filterSpeed = value;
				OnPropertyChanged();
                RefreshPlot(true);
			}
        }

        /// <summary>
        /// Window passed to the convolution in RecalculateLapSpeed; a change forces recalculation.
        /// </summary>
        public int SpeedFilterWindowSize
        {
	        get => _speedFilterWindowSize;
	        set
	        {
		        if (_speedFilterWindowSize == value)
			        return;
		        _speedFilterWindowSize = value;
		        OnPropertyChanged();
		        RefreshPlot(true);
	        }
        }

		/// <summary>
		/// Read through _gpsSamplePeriod at the next speed calculation.
		/// </summary>
		public double GpsSampleRateHz
		{
			get => _gpsSampleRateHz;
			set => _gpsSampleRateHz = value;
		}

		public double MaxAccThresholdG
		{
			get => _maxAccThresholdG;
			set => _maxAccThresholdG = value;
		}

        /// <summary>
        /// Converts g to m/s² with 9.81: the default 8 g gives 78.48.
        /// </summary>
        private double _maxAccThreshold => _maxAccThresholdG * 9.81;
        #endregion

        #region Private Methods
        /// <summary>
        /// CallerMemberName fills in the calling property's name.
        /// </summary>
        private void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
	        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Turns one session's flat lap rows into the selection form's tree. Example: rows for cars
        /// 7 and 12 with laps 3, 1, 2 become two car entries ordered by car number, each holding
        /// its laps ordered by lap number; a null lap number becomes 0.
        /// </summary>
        private GpsQuerySessionsCarsLaps GroupBySession(IGrouping<string, (string SessionName, string SessionId, DateTime SessionStartTime, string CarId, string CarNumber, string LapId, int? LapNumber, double LapTime)> sessionGroup)
		{
			// All rows of a group share session name and start time, so the first row supplies
			// them.
			var sessionGroupingKeys = sessionGroup.First();	
			// ActiveSessionId lets the selection form know which session is live.
			return new GpsQuerySessionsCarsLaps()
			{
				SessionName = sessionGroupingKeys.SessionName,
				SessionId = sessionGroup.Key,
				ActiveSessionId = _activeSessionId.ToString(),
				SessionStartTime = sessionGroupingKeys.SessionStartTime,
				CarsLaps = sessionGroup.GroupBy(x => new { x.CarId, x.CarNumber })
					.OrderBy(g => g.Key.CarNumber)
					.Select(carGroup => new GpsQueryCarsLaps()
					{
						CarID = carGroup.Key.CarId, 
						Laps = carGroup.OrderBy(x => x.LapNumber).Select(x =>
							new GpsQueryLapItem()
							{
								LapID = x.LapId, 
								LapNumber = x.LapNumber ?? 0, 
								LapTime = x.LapTime
							}).ToList()
					}).ToList()
			};
		}

		/// <summary>
		/// Converts the click's screen position to data coordinates on the main axes, so the stored
		/// distances are in lap metres.
		/// </summary>
		private void PlotModel_MouseDown(object sender, OxyMouseDownEventArgs e)
		{
			var dataPoints = Axis.InverseTransform(e.Position, _plot.XAxis, _plot.YAxis);
			// A single right click sets the brake-zone distance and a double right click the delta
			// start; neither refreshes, so the new value shows at the next refresh.
			if (e.ClickCount == 1 && e.ChangedButton == OxyMouseButton.Right)
				_brakeZoneAnalysisDistance = dataPoints.X;
			else if (e.ClickCount == 2 && e.ChangedButton == OxyMouseButton.Right)
				_deltaCalculationStartDistance = dataPoints.X;
		}

        private void HandleSelectedLapOnChartChanged()
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LapSeriesIsSelectedOnChart)));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(NameOfLapSeriesSelectedOnChart)));
        }

        #region Graph Mode Handler
        /// <summary>
        /// Switches display mode, clears the old series, reconfigures axes for the new mode and
        /// refreshes; an item not in the list leaves mode and calculation type as they were.
        /// </summary>
        private void Cmb_PlotMode_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Series from the previous mode would otherwise stay on axes the new mode hides or
			// removes.
			_plot.ClearSeries();
			switch (cmb_PlotMode.SelectedItem as string)
			{
                case SPEED_MODE_TEXT:
					SetupGraphForSpeedGraph();
                    _displayMode = eDisplayMode.Speed;
                    _dataPointCalculationType = eDataPointCalculationType.Gps;
					break;
                case DRIVING_LINE_MODE_TEXT:
					SetupGraphForTrackContourPlot();
                    _displayMode = eDisplayMode.DrivingLine;
                    _dataPointCalculationType = eDataPointCalculationType.Gps;
					break;
                case LIVE_TELEM_MODE_TEXT:
					SetupGraphForIndyCarGraph();
                    _displayMode = eDisplayMode.IndyCar;
                    _dataPointCalculationType = eDataPointCalculationType.TimeStamp;
					break;
			}

            // Runs after the mode fields are set, so GetLapsToPlot and the draw step see the new
            // calculation type.
            RefreshPlot();
        }

		/// <summary>
		/// Configures distance against speed with the delta axis above and the pedal strip below,
		/// then corner and zero-line annotations.
		/// </summary>
		private void SetupGraphForSpeedGraph()
		{
            // The telemetry axes must leave the model or they would keep occupying plot space.
            ClearIndyCarAxes();
            _plot.XAxisTitle = "Lap Distance [m]";
			_plot.YAxisTitle = "Speed [km/h]";
			_plot.AutoScaleXAxis = false;
			_plot.YAxis.IsAxisVisible = true;
			_plot.XAxis.LabelFormatter = null;
			_plot.YAxis.LabelFormatter = null;
			_plot.XAxis.MajorGridlineThickness = 0;
			_plot.YAxis.MajorGridlineThickness = 1;
			// Fixed range from 0 to EnforcedMaxYAxis; the extent calculator keeps later rescaling
			// to the same range.
			_plot.YAxis.Zoom(0, _enforcedMaxYAxis);
            _plot.YExtentCalculator = () => new Tuple<double, double>(0, _enforcedMaxYAxis);
			// The delta axis takes the top 75% of the height, leaving the bottom for the pedal
			// strip.
			_plot.SeconadryYAxis.StartPosition = 0.25;
			_plot.SeconadryYAxis.EndPosition = 1.0;
			_plot.SeconadryYAxis.IsAxisVisible = true;
			_pedalPositionAxis.IsAxisVisible = true;
			// A range of -1.1 to 1.1 with step 1 puts ticks at -1, 0 and 1, which the formatter
			// labels Brake, Coast and Throttle; other ticks get no label.
			_pedalPositionAxis.Minimum = -1.1;
			_pedalPositionAxis.Maximum = 1.1;
			_pedalPositionAxis.MajorGridlineThickness = 0;
			_pedalPositionAxis.MajorStep = 1;
			_pedalPositionAxis.StartPosition = 0;
			// The pedal strip uses the bottom 15% of the plot height.
			_pedalPositionAxis.EndPosition = 0.15;
			_pedalPositionAxis.LabelFormatter = (double x) => x == 0 ? "Coast" : x == 1 ? "Throttle" : x == -1 ? "Brake" : "";
			// Without a track definition the X axis keeps its current zoom.
			if (_currentTrackLength.HasValue)
				_plot.XAxis.Zoom(0, _currentTrackLength.Value);

			// Annotations are rebuilt from scratch each time, so theme or corner changes replace
			// the old ones.
			_plot.ClearAnnotations();
			var annotations = new List<LineAnnotation>();
			// Zero line on the delta axis, white on black or black on white.
			annotations.Add(new LineAnnotation()
			{
				Type = LineAnnotationType.Horizontal,
				Y = 0,
				YAxisKey = "yAxis2",
				Color = _blackBackground
					? OxyColor.FromArgb(255, 255, 255, 255)
					: OxyColor.FromArgb(255, 0, 0, 0),
				LineStyle = LineStyle.Solid
			});
			// Corner lines at alpha 64 keep the corner markers faint behind the traces.
			if (_corners != null)
				foreach (var corner in _corners)
				{
					var annotation = new LineAnnotation()
					{
						Type = LineAnnotationType.Vertical,
						Text = corner.Name,
						X = corner.Distance,
						Color = _blackBackground
							? OxyColor.FromArgb(64, 255, 255, 255)
							: OxyColor.FromArgb(64, 0, 0, 0),
						LineStyle = LineStyle.Solid
					};

					annotations.Add(annotation);
				}

			_plot.AddAnnotations(annotations);

			RefreshPlot();
		}

        /// <summary>
        /// Sets up a map-like plot of longitude against latitude; numeric labels and titles are
        /// blanked because raw coordinates carry no useful scale here.
        /// </summary>
        private void SetupGraphForTrackContourPlot()
        {
	        ClearIndyCarAxes();
			_plot.YAxis.IsAxisVisible = true;
			_plot.AutoScaleXAxis = true;
            _plot.AutoScaleYAxis = true;
            _plot.YExtentCalculator = null;
			// Formatters returning empty strings hide tick labels while the axes still scale.
			_plot.XAxis.LabelFormatter = x => "";
			_plot.YAxis.LabelFormatter = x => "";
            _plot.XAxisTitle = "";
            _plot.YAxisTitle = "";
            _plot.XAxis.MajorGridlineThickness = 0;
            _plot.YAxis.MajorGridlineThickness = 0;
            _plot.SeconadryYAxis.IsAxisVisible = false;
            _pedalPositionAxis.IsAxisVisible = false;
            _plot.ClearAnnotations();
            RefreshPlot();
		}

        /// <summary>
        /// Clearing the custom axis callback first stops the chart from asking for the telemetry
        /// axes again.
        /// </summary>
        private void ClearIndyCarAxes()
        {
	        _plot.GetCustomYAxes = null;
			foreach (var axis in _indyCarAxes)
	        {
		        _plot.PlotModel.Axes.Remove(axis);
	        }
        }

        /// <summary>
        /// Stacks the seven telemetry axes in equal horizontal bands and hides the main Y axis, the
        /// delta axis and the pedal axis.
        /// </summary>
        private void SetupGraphForIndyCarGraph()
        {
	        _plot.GetCustomYAxes = () => _indyCarAxes;
	        _plot.XAxisTitle = "Lap Distance [m]";
	        _plot.YAxisTitle = "Speed [km/h]";
	        _plot.AutoScaleXAxis = false;
	        _plot.XAxis.MajorGridlineThickness = 1;
	        _plot.XAxis.LabelFormatter = null;
	        _plot.YAxis.LabelFormatter = null;
	        _plot.YAxis.IsAxisVisible = false;
	        _plot.YExtentCalculator = null;

	        // Each axis gets an equal share: with seven axes each band is about 0.143 of the
	        // height.
	        var yAxisSpan = 1.0 / _indyCarAxes.Count;
	        _plot.ClearAnnotations();
	        for (var i = 0; i < _indyCarAxes.Count; ++i)
	        {
		        var axis = _indyCarAxes[i];
		        // Contains check avoids adding an axis twice when the mode is chosen again.
		        if (!_plot.PlotModel.Axes.Contains(axis))
			        _plot.PlotModel.Axes.Add(axis);

		        // Axis 0 (Throttle) spans 1.0 down to about 0.857; axis 6 (SoC) spans about 0.143
		        // down to 0.
		        var end = 1 - i * yAxisSpan;
		        var start = end - yAxisSpan;
				
				axis.MajorGridlineThickness = 1;
		        axis.MajorGridlineStyle = LineStyle.Solid;
		        axis.StartPosition = start;
		        axis.EndPosition = end;
		        // A separator annotation per axis marks the band boundary against the X axis.
		        _plot.AddAnnotation(new YAxisSeparatorAnnotation(_plot.XAxis, axis));
	        }

	        _plot.SeconadryYAxis.IsAxisVisible = false;
	        _pedalPositionAxis.IsAxisVisible = false;
	        RefreshPlot();
		}

        #endregion

        #region Button Handlers
        /// <summary>
        /// Loads the session, car and lap list on a background worker behind a modal progress form,
        /// then opens the lap selection with the result.
        /// </summary>
        private void btn_AddLaps_Click(object sender, EventArgs e)
		{
			// The worker object carries the form so the completed handler can close it, and
			// carries Results back to this method.
			var bgw = new BackgroundWorker();
			bgw.RunWorkerCompleted += Bg_RunWorkerCompleted;
			bgw.DoWork += Bg_DoWork;
			var continuousProgressForm = new ContinuousProgressForm("Loading sessions and laps");
			// The worker starts once the form is shown, so its completion never closes it before;
			// the lap selection opens once the progress form's dialog has ended.
			var workerObject = new AddLapsFormBgWorkerObject(continuousProgressForm, null);
			// ShowDialog blocks here until Bg_RunWorkerCompleted closes the form.
			continuousProgressForm.Shown += (s, a) => bgw.RunWorkerAsync(workerObject);
			continuousProgressForm.ShowDialog();
			// Null Results means the query failed; an empty list still opens the selection form.
			if(workerObject.Results == null)
				MessageBox.Show("There was an error loading the laps and cars.  Please contact support.", "Error loading laps", MessageBoxButtons.OK,
					MessageBoxIcon.Error);
			else
				ShowAddLapsForm(workerObject.Results);
		}
        
        /// <summary>
        /// Reads the stored laps that have GPS points, with their session and car, and groups them
        /// by session for the lap selection. A failure leaves Results null, which the completed
        /// handler reports.
        /// </summary>
        private void Bg_DoWork(object sender, DoWorkEventArgs e)
        {
            // The worker object passed to RunWorkerAsync is handed back through e.Result so the
            // completed handler can reach the form.
            var workerObject = (AddLapsFormBgWorkerObject)e.Argument;
            try
            {
                // A fresh context per run; the query runs on the worker thread, not the UI thread.
                using (var dbContext = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
                {
                    // Kept as an unexecuted query, so the Contains below becomes part of the main
                    // SQL query.
                    var lapIdsWithGps = dbContext.CarTrackGpsPoints.Select(x => x.LapID).Distinct();
                    // Rows are materialised before the tuple projection so that the session-name
                    // choice runs in memory; a user-applied name, when not empty, wins over the
                    // stored name.
                    var rows = (from lap in dbContext.LapTables
                                join session in dbContext.SessionTables on lap.SessionID equals session.ID
                                join car in dbContext.CompetitorTables on lap.CarID equals car.ID
                                where lapIdsWithGps.Contains(lap.LapID)
                                select new { session.SessionName, session.UserAppliedSessionName, SessionId = session.ID, session.SessionStartTime, lap.CarID, car.CompetitorNumber, lap.LapID, lap.LapNumber, lap.Laptime })
                        .ToList()
                        .Select(x => (SessionName: string.IsNullOrEmpty(x.UserAppliedSessionName) ? x.SessionName : x.UserAppliedSessionName, SessionId: x.SessionId, SessionStartTime: x.SessionStartTime, CarId: x.CarID, CarNumber: x.CompetitorNumber, LapId: x.LapID, LapNumber: x.LapNumber, LapTime: x.Laptime));
                    // Groups by session id; GroupBySession then nests cars and laps.
                    workerObject.Results = rows.GroupBy(x => x.SessionId).Select(GroupBySession).ToList();
                }
            }
            catch (Exception ex)
            {
                // Any failure, query or grouping, ends here and leaves Results null.
                logger.Error(ex, "{6C1D5E0B-2F4A-4C49-9E57-3B8B2D0C7A14}", "Failed to load the sessions and laps for the GPS analysis");
                workerObject.Results = null;
            }

            // Set in both paths, so the completed handler always finds the worker object.
            e.Result = workerObject;
        }

        /// <summary>
        /// Carries state between the button handler, the worker and the completed handler.
        /// </summary>
        private class AddLapsFormBgWorkerObject
		{
            public AddLapsFormBgWorkerObject(ContinuousProgressForm aForm, List<GpsQuerySessionsCarsLaps> aResults)
			{
				Form = aForm;
				Results = aResults;
			}

			public ContinuousProgressForm Form { get; set; }
			public List<GpsQuerySessionsCarsLaps> Results { get; set; }
        }

		/// <summary>
		/// Runs when the worker finishes; closing the form ends ShowDialog in btn_AddLaps_Click,
		/// which then reads Results.
		/// </summary>
		private void Bg_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			var formQuery = (AddLapsFormBgWorkerObject)e.Result;
			formQuery.Form.Close();
			formQuery.Form.Dispose();
		}

		/// <summary>
		/// Loads GPS points for the laps the user picked, builds or replaces their lap models and
		/// adds a database selection for each, then refreshes.
		/// </summary>
		private void ShowAddLapsForm(List<GpsQuerySessionsCarsLaps> aListOfLaps)
		{
			// The active session id lets the form mark the live session.
			var form = new SelectLapsForGPSAnalysisForm(aListOfLaps, _activeSessionId);
			if (form.ShowDialog() != DialogResult.OK)
				return;

			var selectedLaps = form.GetSelectedLaps();
			// Cancel or an empty pick leaves everything as it was.
			if (selectedLaps.Length == 0)
				return;

			// A point qualifies if all Corrected bits are set in its Validity, or if Validity is
			// -1.
			var validity = (int)eGpsPointValidity.Corrected;
			var lapIds = selectedLaps.Select(x => x.LapID).ToList();

			using (var dbContext = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
			{
				// Filtered and ordered in the database, then grouped in memory into a list of
				// points per lap id, in receive order. Distance starts at 0 and speed is
				// unvalidated until calculated.
				var points = dbContext.CarTrackGpsPoints.Where(x => lapIds.Contains(x.LapID) && ((x.Validity & validity) == validity || x.Validity == -1))
					.OrderBy(x => x.ReceivedTime)
					.ToList()
                    .GroupBy(x => x.LapID)
                    .ToDictionary(g => g.Key,
                        g => g.Select(pts => new LapGpsDataPoint()
                        {
                            Distance = 0.0,
                            Latitude = pts.Latitude,
                            Longitude = pts.Longitude,
                            GPSType = pts.GPSType,
                            Speed = pts.Speed,
                            SpeedValid = false,
                            AccelFilterPassed = false,
                            ReceiveTime = pts.ReceivedTime,
                            OtherDataString = pts.OtherData,
                        }).ToList());

				// A selected lap with no qualifying points is skipped and gets no model or
				// selection.
				foreach (var lap in selectedLaps)
				{
					List<LapGpsDataPoint> lapPoints;
					if (!points.TryGetValue(lap.LapID, out lapPoints) || lapPoints.Count == 0)
						continue;

					lap.Points = lapPoints;
					GpsSpeedCarModel carModel;

					// Unknown cars are created black with no category; a later car message sets
					// the colour.
					carModel = _cars.SingleOrDefault(x => x.Id == lap.CarID);

					if (carModel == null)
					{
						carModel = new GpsSpeedCarModel(lap.CarID, global::System.Drawing.Color.Black, "");
						_cars.Add(carModel);
					}

					// SessionID and LapID are parsed as GUID strings; a malformed value throws
					// FormatException.
					var sessionId = Guid.Parse(lap.SessionID);
					if (!carModel.Sessions.ContainsKey(sessionId))
						carModel.Sessions.Add(sessionId, new GpsSpeedCarSessionModel());
					var currentSession = carModel.Sessions[sessionId];

					// Loading a lap again replaces its earlier model instead of adding a
					// duplicate.
					var existingLap = currentSession.Laps.FirstOrDefault(x => x.LapID.ToString() == lap.LapID);
					if (existingLap != null)
						currentSession.Laps.Remove(existingLap);

					var speedLap = new GpsSpeedLapModel(Guid.Parse(lap.LapID), lap.LapNumber, lap.LapTime);
					// Calculated false makes the next GetSpeedLineSeries compute speeds for this
					// lap.
					speedLap.Calculated = false;
                    speedLap.AddRangePoints(lap.Points);
					currentSession.Laps.Add(speedLap);
					// Keeps laps in lap-number order so Last() and the second-to-last index mean
					// current and previous lap.
					currentSession.Laps.Sort((x, y) => x.LapNumber.CompareTo(y.LapNumber));

					// The selection is keyed by type, car, session and lap, so loading the same
					// lap again adds no second entry.
					if (!_graphDataSelections.Any(x => x.Type == eGraphDataSelectionType.FromDatabase && x.CarId == lap.CarID && x.SessionId == lap.SessionID && x.LapId == lap.LapID))
					{
						_graphDataSelections.Add(new GpsSpeedGraphDataSelection()
						{
							Type = eGraphDataSelectionType.FromDatabase,
							CarId = lap.CarID,
							LapId = lap.LapID,
							SessionId = lap.SessionID,
							SessionName = lap.SessionName,
							LapNumber = lap.LapNumber,
						});
                        // Distances are computed only for a newly added selection; a reloaded lap
                        // gets them when its speed is next calculated.
                        CheckDistanceAcrossPoints(speedLap);
					}
				}
			}

			// GetLapsToPlot inside the refresh picks up the new selections.
			RefreshPlot();
		}
		private void btn_RemoveLaps_Click(object sender, EventArgs e)
		{
			var currentLaps = new List<LapToGetGpsSpeeds>();
			foreach (var value in _seriesByCar.Values)
			{
				currentLaps.AddRange(value);
			}

			if (currentLaps.Count == 0)
				return;

			var form = new RemoveLapsFromGpsAnalysisForm(currentLaps);
			if (form.ShowDialog() != DialogResult.OK)
				return;

			foreach (var lap in form.GetSelectedLaps())
			{
				if (_seriesByCar.ContainsKey(lap.CarID))
					_seriesByCar[lap.CarID].Remove(lap);
			}

			RefreshPlot();
		}

		/// <summary>
		/// Writes one CSV file per plotted lap, named from the chosen path plus car id and lap
		/// number.
		/// </summary>
		private void btn_ExportCsv_Click(object sender, EventArgs e)
		{
			string saveFilePath = FileHelperFunctionsWinForms.GetSaveFilePath("Comma Separated Value File (*.csv)|*.csv", ".csv", "", true);
			if (string.IsNullOrEmpty(saveFilePath))
			{
				return;
			}

			// Checks the plot's line series, not the laps, so an empty graph stops the export even
			// when selections exist.
			if (_plot.PlotModel.Series.Where(x => x is LineSeries && ((LineSeries)x).Points.Count > 0).Count() == 0)
			{
				MessageBox.Show("There is no data on the graph to export" +
					"", "Export error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			
			// GetLapsToPlot also resyncs the grid and loads points, so it can change the shown
			// laps as a side effect.
			var lapsToPlot = GetLapsToPlot();
			// Removes the extension: "C:\out\run.csv" becomes "C:\out\run".
			var baseFilePath = Path.ChangeExtension(saveFilePath, null);

			// Case-insensitive, matching how Windows paths compare.
			var filePathSet = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

			// Each lap's point source matches the current calculation type through
			// GetLapGpsDataPointsForExport.
			foreach (var lapToPlot in lapsToPlot)
			{
				var pointsForExport = GetLapGpsDataPointsForExport(lapToPlot.Lap).ToList();
				// The union of channel names across the lap's points, in first-seen order, fixes
				// the extra columns for every row of this file.
				var otherDataChannels = GetOtherDataChannels(pointsForExport);
				var fileContents = new List<string>();
				var sb = new StringBuilder();
				// Every header and data line ends with a trailing separator.
				sb.Append("Receive Time" + Core.Globals.CSVSeparator + "Distance" + Core.Globals.CSVSeparator + "Speed" + Core.Globals.CSVSeparator + "Latitude" + Core.Globals.CSVSeparator + "Longitude" + Core.Globals.CSVSeparator);
				foreach (var channel in otherDataChannels)
				{
					sb.Append(channel + Core.Globals.CSVSeparator);
				}
				fileContents.Add(sb.ToString());

				foreach (var data in pointsForExport)
				{
					sb = new StringBuilder();
					// Receive time keeps milliseconds and all numbers use invariant formatting, so
					// the file does not depend on the machine's culture.
					sb.Append(data.ReceiveTime.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + Core.Globals.CSVSeparator + data.Distance.ToStringInvariant() +
						Core.Globals.CSVSeparator + data.Speed.ToStringInvariant() + Core.Globals.CSVSeparator + data.Latitude.ToStringInvariant() +
						Core.Globals.CSVSeparator + data.Longitude.ToStringInvariant() + Core.Globals.CSVSeparator);
					foreach (var channel in otherDataChannels)
					{
						// A point without the channel leaves an empty cell, keeping columns
						// aligned.
						if (data.OtherData != null && data.OtherData.TryGetValue(channel, out var val) && val != null)
							sb.Append(val.Value.ToStringInvariant());
						sb.Append(Core.Globals.CSVSeparator);
					}
					fileContents.Add(sb.ToString());
				}

				// Example: base "run", car "12", lap 5 gives "run_car12_lap5.csv"; a second lap
				// with the same car and number becomes "run_car12_lap5_2.csv".
				var filePath = $"{baseFilePath}_car{lapToPlot.Car.Id}_lap{lapToPlot.Lap.LapNumber}.csv";
				var fileCounter = 1;
				// HashSet.Add returns false for a name already used in this export, so the counter
				// grows until the name is new. Files already on disk are overwritten.
				while (!filePathSet.Add(filePath))
				{
					++fileCounter;
					filePath = $"{baseFilePath}_car{lapToPlot.Car.Id}_lap{lapToPlot.Lap.LapNumber}_{fileCounter}.csv";
				}

				File.WriteAllLines(filePath, fileContents.ToArray());
			}

			DesktopAlert.Show("The GPS data CSV export is complete.", eDesktopAlertColor.Green, eAlertPosition.TopLeft);
		}

		/// <summary>
		/// Timestamp mode exports every stored point; Gps mode exports only the points the GPS
		/// source mode selects.
		/// </summary>
		private IEnumerable<LapGpsDataPoint> GetLapGpsDataPointsForExport(GpsSpeedLapModel aLap)
		{
			if (_dataPointCalculationType == eDataPointCalculationType.TimeStamp)
				return aLap.GpsPoints;
			return aLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode);
		}

		/// <summary>
		/// Linear Contains keeps first-seen order, which fixes the column order.
		/// </summary>
		private static List<string> GetOtherDataChannels(IEnumerable<LapGpsDataPoint> aListOfPoints)
		{
			var otherChannels = new List<string>();
			foreach (var point in aListOfPoints)
			{
				if(point.OtherData == null)
					continue;
				foreach (var channel in point.OtherData.Keys)
				{
					if(!otherChannels.Contains(channel))
						otherChannels.Add(channel);
				}
			}

			return otherChannels;
		}

        private void btn_IncreaseOffset_Click(object sender, EventArgs e)
        {
            if (SelectedLapOnChart == null)
                return;

            // The "+" button lowers Offset by 1.0 and the "-" button raises it; both refresh.
            SelectedLapOnChart.Offset -= 1.0;
            RefreshPlot();
        }

        private void btn_DecreaseOffset_Click(object sender, EventArgs e)
        {
            if (SelectedLapOnChart == null)
                return;

            SelectedLapOnChart.Offset += 1.0;
            RefreshPlot();
        }

        private void btn_Reset_Click(object sender, EventArgs e)
        {
            if (SelectedLapOnChart == null)
                return;

            // Reset sets Offset back to 0.
            SelectedLapOnChart.Offset = 0;
            RefreshPlot();
        }
        #endregion

        #region RefreshPlot
        private void SetRefreshFlag()
		{
			_refreshFlag = true;
		}

        /// <summary>
        /// Returns a car's newest lap in the active session (solid line) and, when there is one,
        /// the lap before it (dotted). A null or unknown car, a missing session or no laps gives an
        /// empty list.
        /// </summary>
        private List<LapToPlotModel> GetCurrentAndPreviousLapsFromCurrentSession(string carId)
        {
	        var list = new List<LapToPlotModel>();
	        if (string.IsNullOrEmpty(carId))
		        return list;

	        var selectedCar = _cars.SingleOrDefault(x => x.Id == carId);
			if (selectedCar == null)
				return list;

	        if (!selectedCar.Sessions.TryGetValue(_activeSessionId, out var currentSession))
		        return list;

	        if (currentSession.Laps.Count == 0)
		        return list;

			// The last lap is the one HandleGpsUIUpdateMessage appends live points to.
			list.Add(new LapToPlotModel(selectedCar, currentSession.Laps.Last()));
			if (currentSession.Laps.Count > 1)
			{
				// Laps are kept in lap-number order, so Count - 2 is the previous lap.
				list.Add(new LapToPlotModel(selectedCar, currentSession.Laps[currentSession.Laps.Count - 2]) { LineStyle = LineStyle.Dot });
			}

			return list;
        }

        /// <summary>
        /// Returns the event-best lap taken from BestLapUIUpdateMessage, or null when that car, the
        /// active session or the lap is not held.
        /// </summary>
        private LapToPlotModel GetBestLapFromCurrentSession()
        {
	        if (string.IsNullOrEmpty(_bestLapCarId))
		        return null;

			var selectedCar = _cars.SingleOrDefault(x => x.Id == _bestLapCarId);
			if(selectedCar == null)
				return null;

			if (!selectedCar.Sessions.TryGetValue(_activeSessionId, out var currentSession))
				return null;

	        var bestLap = currentSession.Laps.FirstOrDefault(x => x.LapID == _bestLapId);
			if(bestLap == null)
				return null;

	        return new LapToPlotModel(selectedCar, bestLap);
		}

		/// <summary>
		/// Returns a car's own best lap in the active session, using the BestLapId that car-best
		/// messages set; Guid.Empty means none yet.
		/// </summary>
		private LapToPlotModel GetBestLapFromCurrentSession(string carId)
		{
			if (string.IsNullOrEmpty(carId))
				return null;

			var selectedCar = _cars.SingleOrDefault(x => x.Id == carId);
			if (selectedCar == null)
				return null;

			if (!selectedCar.Sessions.ContainsKey(_activeSessionId))
				return null;
            GpsSpeedCarSessionModel currentSession = selectedCar.Sessions[_activeSessionId];
			// SingleOrDefault throws if two laps share that id.
			if (currentSession.BestLapId == Guid.Empty)
				return null;

			var bestLap = currentSession.Laps.SingleOrDefault(x => x.LapID == currentSession.BestLapId);
			if (bestLap == null)
				return null;

			return new LapToPlotModel(selectedCar, bestLap);
		}

		/// <summary>
		/// Returns a car's "save" laps in the active session: timed, green-flag laps close to the
		/// best with a long enough coast. Without a best lap time the list is empty.
		/// </summary>
		private IEnumerable<LapToPlotModel> GetAllSaveLapsFromCurrentSession(string carId)
        {
			var list = new List<LapToPlotModel>();
			if (string.IsNullOrEmpty(carId))
				return list;

			var selectedCar = _cars.SingleOrDefault(x => x.Id == carId);
			if (selectedCar == null)
				return list;

			if (!selectedCar.Sessions.ContainsKey(_activeSessionId))
				return list;
            GpsSpeedCarSessionModel currentSession = selectedCar.Sessions[_activeSessionId];
			// Every lap is compared against the session best time, so none can be judged without
			// it.
			if (currentSession.BestLapTime == null)
				return list;

			return currentSession.Laps.Where(x =>
				{
					// Laps without an id are unfinished live laps.
					if (x.LapID == Guid.Empty)
						return false;
					// In-laps, out-laps and laps numbered 1 or lower are excluded.
					if (x.IsInLap || x.IsOutLap || x.LapNumber <= 1)
						return false;

					// Must be under 110% of the best: with a 60.0 s best, 65.9 s passes and 66.0 s
					// fails.
					if (x.LapTime >= currentSession.BestLapTime.Value * 1.1)
						return false;

					if (x.TrackStatus != BrivoVik.Core.Definitions.Enums.eTrackStatus.Green)
						return false;

					// Strictly greater: with the default 100 m, a longest coast of exactly 100 m
					// fails.
					if (x.LongestCoastDistance <= MinimumCoastForLapToBeSave)
						return false;

					return true;
				}).Select(x => new LapToPlotModel(selectedCar, x))
				.ToList();
		}

		/// <summary>
		/// Finds the lap model a database selection refers to, or null when the car, session or lap
		/// is not held, which happens after a layout load before the lap is loaded again.
		/// </summary>
		private LapToPlotModel GetLapFromDb(GpsSpeedGraphDataSelection dataSelection)
		{
			var selectedCar = _cars.SingleOrDefault(x => x.Id == dataSelection.CarId);
			if (selectedCar == null)
				return null;

			// SessionId is parsed as a GUID; a malformed value throws FormatException.
			if (!selectedCar.Sessions.ContainsKey(Guid.Parse(dataSelection.SessionId)))
				return null;
            GpsSpeedCarSessionModel currentSession = selectedCar.Sessions[Guid.Parse(dataSelection.SessionId)];

			var bestLap = currentSession.Laps.FirstOrDefault(x => x.LapID.ToString() == dataSelection.LapId);
			if (bestLap == null)
				return null;

			return new LapToPlotModel(selectedCar, bestLap);
		}

        /// <summary>
        /// Finds the car one place ahead from CurrentPosition; a leader or a car at position 0 gets
        /// null.
        /// </summary>
        private string GetCarIdAhead(string currentCarId)
        {
	        var selectedCar = _cars.SingleOrDefault(x => x.Id == currentCarId);
	        if (selectedCar == null)
		        return null;

	        if (selectedCar.CurrentPosition <= 1)
		        return null;

	        var carAhead = _cars.FirstOrDefault(x => x.CurrentPosition == selectedCar.CurrentPosition - 1);

	        return carAhead?.Id;
        }

        /// <summary>
        /// Finds the car one place behind; a car at position 0 gets null, and the last car gets
        /// null because no car holds the next position.
        /// </summary>
        private string GetCarIdBehind(string currentCarId)
        {
	        var selectedCar = _cars.SingleOrDefault(x => x.Id == currentCarId);
	        if (selectedCar == null)
		        return null;

	        if (selectedCar.CurrentPosition == 0)
		        return null;

	        var carBehind = _cars.FirstOrDefault(x => x.CurrentPosition == selectedCar.CurrentPosition + 1);

	        return carBehind?.Id;
        }

		/// <summary>
		/// Builds one line series for a lap and channel in the car's colour and line style; speeds
		/// are recalculated first when needed in Gps mode.
		/// </summary>
		private LineSeries GetSpeedLineSeries(LapToPlotModel model, bool forceCalculation, string channel, Func<LapGpsDataPoint, string, double> dataGetter, string yAxisKey)
		{
			if (model == null)
				return null;

			Func<LapGpsDataPoint, double> xValueGetter;
			// Points are drawn against distance or time by the getter chosen here.
			switch (_plotMode)
			{
				case ePlotMode.Time:
					xValueGetter = _xTimeValueGetter;
					break;
				case ePlotMode.Distance:
					xValueGetter = _xDistanceValueGetter;
					break;
				default:
					throw new NotSupportedException();
			}

			List<DataPoint> points;

			switch (_dataPointCalculationType)
			{
				case eDataPointCalculationType.Gps:
					// A live lap (empty id) is recalculated on every refresh because points keep
					// arriving; other laps only when not yet calculated or when forced.
					if ((model.Lap.LapID == Guid.Empty || !model.Lap.Calculated) || forceCalculation)
					{
						CheckDistanceAcrossPoints(model.Lap);
						RecalculateLapSpeed(model.Lap);
					}
					// The first point is skipped and only points that passed the acceleration
					// filter are drawn, so rejected speeds leave gaps.
					points = model.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode)
						.Skip(1)
						.Where(x => x.AccelFilterPassed)
						.Select(x => new DataPoint(xValueGetter(x), dataGetter(x, channel)))
						.ToList();
					break;
				case eDataPointCalculationType.TimeStamp:
					// Timestamp mode draws every point, with speeds and distances taken from the
					// receive-time integration.
					points = model.Lap.GpsPoints.Select(x => new DataPoint(xValueGetter(x), dataGetter(x, channel))).ToList();
					break;
                default:
                    throw new NotImplementedException();
			}

			// For a live lap the newest up to six points are left off: 40 points give 34, 4 points
			// give none.
			if (model.Lap.LapID == Guid.Empty)
			{
				var countToRemove = Math.Min(6, points.Count());
				points = points.Take(points.Count() - countToRemove).ToList();
			}
			// The series' Y axis is chosen by key, so the same builder serves the speed axis and
			// the stacked telemetry axes.
			var lineSeries = new LineSeries()
			{
				Color = model.Car.Colour.GetOxyColor(),
                YAxisKey = yAxisKey,
				LineStyle = model.LineStyle
			};
			lineSeries.Points.AddRange(points);
			return lineSeries;
		}

		/// <summary>
		/// Builds a stepped pedal trace at -1, 0 or 1 on the pedal axis; returns null when no
		/// filtered point has a pedal state.
		/// </summary>
		private LineSeries GetPedalPositionLineSeries(LapToPlotModel model)
		{
			if (model == null)
				return null;

			
			// Points must have passed the acceleration filter and carry a pedal state, matching
			// what the speed trace draws.
			var allPoints = model.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.AccelFilterPassed && x.PedalPosition != null);

			if (allPoints.Count() == 0)
				return null;

			// Starting from the first state avoids a step at the first point.
			var currentPedalPosition = allPoints.First().PedalPosition.Value;
			var points = new List<DataPoint>();
			foreach (var point in model.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.AccelFilterPassed && x.PedalPosition != null))
			{
				// On a change, a point with the old value at the new distance makes a vertical
				// step. Example: coast at 100 m, brake at 110 m gives (100, 0), (110, 0), (110,
				// -1).
				if (currentPedalPosition != point.PedalPosition.Value)
				{
					points.Add(new DataPoint(point.Distance, GetGraphValueForPedalPosition(currentPedalPosition)));
				}

				points.Add(new DataPoint(point.Distance, GetGraphValueForPedalPosition(point.PedalPosition.Value)));

				currentPedalPosition = point.PedalPosition.Value;
			}


			var lineSeries = new LineSeries()
			{
				YAxisKey = _pedalPositionAxis.Key,
				Color = model.Car.Colour.GetOxyColor(),
			};
			lineSeries.Points.AddRange(points);
			return lineSeries;
		}

        /// <summary>
        /// Draws the lap's driving line as longitude (X) against latitude (Y); null when no point
        /// has a valid distance.
        /// </summary>
        private LineSeries GetGpsPositionSeries(LapToPlotModel model)
        {
            if (model == null)
                return null;

            // A lap with no distance-valid point has no usable line.
            if (model.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.DistanceValid).Count() == 0)
                return null;

            // Uses the same skip-first and acceleration filter as the speed trace, so both views
            // show the same points.
            var points = model.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode)
                .Skip(1)
                .Where(x => x.AccelFilterPassed)
                .Select(x => new DataPoint(x.Longitude, x.Latitude))
                .ToList();

            var lineSeries = new LineSeries()
            {
                Color = model.Car.Colour.GetOxyColor()
            };
            lineSeries.Points.AddRange(points);
            return lineSeries;
        }

        /// <summary>
        /// Values match the pedal axis labels: Throttle 1, Coast 0, Brake -1; any other state
        /// throws.
        /// </summary>
        private int GetGraphValueForPedalPosition(ePedalPosition pedalPosition)
        {
	        switch (pedalPosition)
	        {
                case ePedalPosition.Throttle:
			        return 1;
                case ePedalPosition.Coast:
			        return 0;
                case ePedalPosition.Brake:
			        return -1;
				default:
					throw new NotImplementedException();
	        }
        }

        /// <summary>
        /// The grid's current row, or null when the list is empty.
        /// </summary>
        private CurrentlyShowLap GetSelectedLap()
        {
	        return (CurrentlyShowLap)_currentlyShownLapsBs.Current;
        }

		/// <summary>
		/// Collects laps from all selections, keeps the grid rows and lap point memory in step with
		/// that list, and returns it. Callers must run it before drawing, because it also loads
		/// points for laps that were unloaded.
		/// </summary>
		private List<LapToPlotModel> GetLapsToPlot()
		{
			var lapsToPlot = new List<LapToPlotModel>();
			// Live selections add the current and previous lap, and with ShowInFrontAndBehind
			// those of the cars one position ahead and behind.
			foreach (var selection in _graphDataSelections)
			{
				switch (selection.Type)
				{
					case eGraphDataSelectionType.Live:
						lapsToPlot.AddRange(GetCurrentAndPreviousLapsFromCurrentSession(selection.CarId));
						if (selection.ShowInFrontAndBehind)
						{
							lapsToPlot.AddRange(GetCurrentAndPreviousLapsFromCurrentSession(GetCarIdAhead(selection.CarId)));
							lapsToPlot.AddRange(GetCurrentAndPreviousLapsFromCurrentSession(GetCarIdBehind(selection.CarId)));
						}
						break;
					case eGraphDataSelectionType.Best:
						var bestLapCar = GetBestLapFromCurrentSession(selection.CarId);
						if (bestLapCar != null)
							lapsToPlot.Add(bestLapCar);
						break;
					case eGraphDataSelectionType.AllSave:
						IEnumerable<LapToPlotModel> allSave = GetAllSaveLapsFromCurrentSession(selection.CarId);
						lapsToPlot.AddRange(allSave);
						break;
					case eGraphDataSelectionType.FromDatabase:
						var lap = GetLapFromDb(selection);
						if (lap != null)
							lapsToPlot.Add(lap);
						break;
				}
			}

			// The event-best lap is added when ShowBestLap is on, on top of the selections.
			if (_showBestLap)
			{
				var bestLap = GetBestLapFromCurrentSession();
				if (bestLap != null)
					lapsToPlot.Add(bestLap);
			}

			// A lap picked by several selections is kept once, keyed by lap id plus car id.
			lapsToPlot = CoreLibraryExtensions.DistinctBy(lapsToPlot, x => x.Lap.LapID.ToString() + x.Car.Id).ToList();

			// New laps get a grid row with the change handler attached; existing rows keep their
			// checkbox states.
			foreach (var item in lapsToPlot)
			{
                if (!CurrentlyShownLaps.Any(x => x.Lap.Lap.LapID == item.Lap.LapID && x.Lap.Car.Id == item.Car.Id))
				    CurrentlyShownLaps.Add(GetCurrentlyShowLap(item ));
			}

            // Rows for laps no longer plotted are removed and their handlers detached; ToList lets
            // the loop remove from the list it reads.
            foreach (var item in CurrentlyShownLaps.ToList())
			{
                if (!lapsToPlot.Any(x => x.Lap.LapID == item.Lap.Lap.LapID && x.Car.Id == item.Lap.Car.Id))
                    CloseCurrentlyShownLap(item);
			}

            // Each remaining row is pointed at this call's model; Single finds exactly one match
            // because the list is deduplicated and every remaining row matches a plotted lap.
            foreach (var item in CurrentlyShownLaps)
            {
                item.Lap = lapsToPlot.Single(x => x.Lap.LapID == item.Lap.Lap.LapID && x.Car.Id == item.Lap.Car.Id);
            }

			// Frees points of calculated, loaded laps that are no longer plotted; live laps (empty
			// id) keep theirs.
			foreach (var car in _cars)
            {
                foreach (var session in car.Sessions)
                {
                    foreach (var lap in session.Value.Laps)
                    {
                        if (lap.LapID == Guid.Empty || !lap.Calculated || lap.Loaded != eLapLoadStatus.Loaded)
                            continue;
                        // Reference comparison: only the very lap model instances in the plot list
                        // stay loaded.
                        if (!lapsToPlot.Any(x => x.Lap == lap))
                        {
                            lap.Loaded = eLapLoadStatus.Unloaded;
                            lap.ClearGpsPoints();
                        }
                    }
                }
            }

            // Unloaded laps that are plotted again reload their points from the database and are
            // recalculated.
            foreach (var lap in lapsToPlot)
            {
                if (lap.Lap.Loaded != eLapLoadStatus.Unloaded)
                    continue;


                var validity = (int)eGpsPointValidity.Corrected;
                using (var dbContext = BaseDatabaseInterface.GetDBContext(BrivoVikCoreGlobals.eSoftwareMode.Local))
                {
                    // Same validity rule as ShowAddLapsForm: all Corrected bits set, or -1; points
                    // come back in receive order.
                    var points = dbContext.CarTrackGpsPoints.Where(pts => pts.LapID == lap.Lap.LapID.ToString() && ((pts.Validity & validity) == validity || pts.Validity == -1))
                        .OrderBy(pts => pts.ReceivedTime)
                        .Select(pts => new LapGpsDataPoint()
                        {
                            Distance = 0.0,
                            Latitude = pts.Latitude,
                            Longitude = pts.Longitude,
                            GPSType = pts.GPSType,
                            Speed = pts.Speed,
                            ReceiveTime = pts.ReceivedTime,
                            OtherDataString = pts.OtherData,
                        }).ToList();

                    lap.Lap.AddRangePoints(points);
				    // Distances must exist before RecalculateLapSpeed reads them.
				    CheckDistanceAcrossPoints(lap.Lap);
				}

                // Marked loaded before recalculating so the lap counts as loaded if it leaves the
                // plot later.
                lap.Lap.Loaded = eLapLoadStatus.Loaded;
                RecalculateLapSpeed(lap.Lap);
            }

			return lapsToPlot;
		}

        /// <summary>
        /// Sets each point's distance, and in timestamp mode its time, from the lap start.
        /// </summary>
        private void CheckDistanceAcrossPoints(GpsSpeedLapModel lap)
        {
	        switch (_dataPointCalculationType)
            {
                case eDataPointCalculationType.Gps:

			        // Distance accumulates from the first point, which keeps the distance it
			        // already has (0 when loaded).
			        var currentLap = lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).ToList();
			        var previousDistance = 0.0;
			        for (var i = 1; i < currentLap.Count; i++)
			        {
				        var distBetweenPoints = GpsPointHelpers.GetDistanceBetweenTwoPoints(currentLap[i - 1].Latitude, currentLap[i - 1].Longitude, currentLap[i].Latitude, currentLap[i].Longitude);

						// A move under 1 cm marks the point invalid and adds nothing. Example:
						// steps of 12.3 m, 0.005 m and 11.9 m give 12.3, invalid, then 24.2.
						if (Math.Abs(distBetweenPoints) < 0.01)
                        {
                            currentLap[i].DistanceValid = false;
						}
                        else
                        {
                            previousDistance += distBetweenPoints;

                            currentLap[i].Distance = previousDistance;
				            currentLap[i].DistanceValid = true;
                        }
			        }
			        break;
                // Timestamp mode integrates received speed over receive time with the trapezoid
                // rule.
                case eDataPointCalculationType.TimeStamp:

	                if (!lap.GpsPoints.Any())
		                return;

	                // The first point anchors time and distance at 0.
	                var firstPoint = lap.GpsPoints.First();
	                firstPoint.Time = 0;
                    firstPoint.Distance = 0;
	                for (var i = 1; i < lap.GpsPoints.Count; i++)
	                {
                        var calcTime = (lap.GpsPoints[i].ReceiveTime - firstPoint.ReceiveTime).TotalSeconds;
                        var timeDiff = (lap.GpsPoints[i].ReceiveTime - lap.GpsPoints[i - 1].ReceiveTime).TotalSeconds;
                        // Example: speeds 50 and 52 with 0.1 s between points add (50 + 52) / 2 ×
                        // 0.1 = 5.1 to the distance.
                        var aveSpeed = (lap.GpsPoints[i].Speed + lap.GpsPoints[i - 1].Speed) / 2.0;

		                lap.GpsPoints[i].Time = calcTime;
		                lap.GpsPoints[i].Distance = lap.GpsPoints[i - 1].Distance + aveSpeed * timeDiff;
	                }
			        break;
            }
        }

		/// <summary>
		/// Refresh without forcing speed recalculation.
		/// </summary>
		private void RefreshPlot()
		{
			RefreshPlot(false);
		}
		/// <summary>
		/// Redraws the active display mode; in speed mode it also computes each shown lap's brake
		/// zone and the delta traces against the reference lap.
		/// </summary>
		private void RefreshPlot(bool forceCalculation)
        {
            // The return value is dropped; the call is made to sync CurrentlyShownLaps and load
            // points before drawing.
            GetLapsToPlot();

            switch (_displayMode)
            {
                case eDisplayMode.Speed:

                    var series = PlotGpsSpeeds(forceCalculation);

                    // Brake zone per shown lap: find the first point beyond the clicked distance,
                    // find where braking ends near it, then walk back over brake and coast points.
                    // Example with points every 10 m, states T T T C C B B B T T and a click at 55
                    // m: end brake 70, start brake 40, start coast 20, giving 50 and 30.
                    foreach (var lap in CurrentlyShownLaps)
                    {
                        var currentLap = lap.Lap.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.CanBeUsedForAccelerationDerivative()).ToList();
                        // No point beyond the clicked distance leaves the lap's earlier values
                        // unchanged.
                        var braking = currentLap.FirstOrDefault(x => x.Distance > _brakeZoneAnalysisDistance);
                        if (braking != null)
                        {
	                        var index = currentLap.IndexOf(braking);
	                        // Starting on throttle, walk back to the last non-throttle point, the
	                        // end of the previous braking.
	                        if (currentLap[index].PedalPosition == ePedalPosition.Throttle)
	                        {
		                        while (index > 0 && currentLap[index].PedalPosition == ePedalPosition.Throttle)
			                        --index;
	                        }
	                        else
	                        {
		                        // Otherwise walk forward to the next throttle point and step back
		                        // one, landing on the last non-throttle point; running off the end
		                        // lands on the last point.
		                        while (index < currentLap.Count && currentLap[index].PedalPosition != ePedalPosition.Throttle)
			                        ++index;
		                        --index;
	                        }
	                        var endBrakeLapDistance = currentLap[index].Distance;

	                        // The walk stops on the first non-brake point before the braking,
	                        // whose distance marks the brake start.
	                        while (index > 0 && currentLap[index].PedalPosition == ePedalPosition.Brake)
		                        --index;
	                        var startBrakeLapDistance = currentLap[index].Distance;

	                        // Likewise the coast start is the first non-coast point before the
	                        // coast.
	                        while (index > 0 && currentLap[index].PedalPosition == ePedalPosition.Coast)
		                        --index;
	                        var startCoastLapDistance = currentLap[index].Distance;

	                        // Both lengths are measured back from the brake end and fill the
	                        // grid's coast and brake columns.
	                        lap.DistanceToStartCoast = endBrakeLapDistance - startCoastLapDistance;
	                        lap.DistanceToStartBrake = endBrakeLapDistance - startBrakeLapDistance;

	                        lap.StartCoastLapDistance = startCoastLapDistance;
							lap.EndBrakeLapDistance = endBrakeLapDistance;
                        }
                    }

					// The shaded band follows the grid's current row; with no row the band is
					// removed.
					var currentLapDataGrid = GetSelectedLap();
		            if (currentLapDataGrid != null)
		            {
			            // Contains check keeps the annotation from being added twice.
			            if (!_plot.PlotModel.Annotations.Contains(_brakeZoneAnnotation))
				            _plot.AddAnnotation(_brakeZoneAnnotation);
			            _brakeZoneAnnotation.MinimumX = currentLapDataGrid.StartCoastLapDistance;
			            _brakeZoneAnnotation.MaximumX = currentLapDataGrid.EndBrakeLapDistance;
		            }
		            else
		            {
			            if (_plot.PlotModel.Annotations.Contains(_brakeZoneAnnotation))
				            _plot.PlotModel.Annotations.Remove(_brakeZoneAnnotation);
		            }

		            // HandleCurrentlyShowLap keeps at most one row as reference, so FirstOrDefault
		            // finds that one.
		            var deltaReference = CurrentlyShownLaps.FirstOrDefault(x => x.ReferenceForDelta);
                    // Without a reference, only speed and pedal series are drawn.
                    if (deltaReference == null)
                    {
						_plot.ClearSeries();
                        _plot.AddSeriesRange(series);
                        return;
                    }

                    // Reference points beyond the delta start, in distance order, for the binary
                    // search below.
                    var deltaRefPoints = deltaReference.Lap.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode)
                        .Where(x => x.CanBeUsedForAccelerationDerivative() && x.Distance > _deltaCalculationStartDistance)
                        .ToList();

					// Deltas are drawn for rows marked Delta and Show, other than the reference
					// itself.
					foreach (var lap in CurrentlyShownLaps.Where(x => x.ShowDelta && x != deltaReference && x.ShowOnGraph))
                    {
                        var lineSeries = new LineSeries();
                        lineSeries.Color = lap.Lap.Car.Colour.GetOxyColor();
                        // Delta traces use the delta axis above the pedal strip.
                        lineSeries.YAxisKey = "yAxis2";

                        var points = new List<DataPoint>();
                        foreach (var point in lap.Lap.Lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.CanBeUsedForAccelerationDerivative() && x.Distance > _deltaCalculationStartDistance))
                        {
                            // The comparer orders by distance, so the complement of a negative
                            // result is the index of the first reference point further along.
                            var bIndex = deltaRefPoints.BinarySearch(point, new ComapreOffsetLapGpsDataPoints(0.0));
                            // Points at exactly a reference distance are skipped.
                            if (bIndex >= 0)
                                continue;

                            var bIndexComplement = ~bIndex;
                            // Points before the first or after the last reference point have no
                            // pair to interpolate between and are skipped.
                            if (bIndexComplement >= deltaRefPoints.Count || bIndexComplement <= 0)
                                continue;

                            var prevP = deltaRefPoints[bIndexComplement - 1];
                            var nextP = deltaRefPoints[bIndexComplement];
                            // Linear interpolation of the reference time at this point's distance.
                            // Example: reference at 100 m, 5.0 s and 110 m, 5.4 s, point at 104 m:
                            // (5.0 × 6 + 5.4 × 4) / 10 = 5.16 s.
                            var tPrevOffset = (prevP.Time * (nextP.GetOffsetDistance(0) - point.GetOffsetDistance(0)) + nextP.Time * (point.GetOffsetDistance(0) - prevP.GetOffsetDistance(0))) / (nextP.GetOffsetDistance(0) - prevP.GetOffsetDistance(0));
                            // Positive means this lap is slower than the reference there: a point
                            // time of 5.3 s gives +0.14 s.
                            var t = (point.Time - tPrevOffset);


							points.Add(new DataPoint(point.Distance, t));
						}

						// Each trace is shifted so its first delta is zero, making it measure time
						// gained or lost from the delta start distance on.
						if (points.Count > 0)
						{
							var timeOffset = points[0].Y;
                            foreach (var p in points)
                            {
	                            lineSeries.Points.Add(new DataPoint(p.X, p.Y - timeOffset));
                            }
							series.Add(lineSeries);
						}
					}
					

					// The whole series list replaces the plot's series in one step.
					_plot.ClearSeries();
					_plot.AddSeriesRange(series);
					break;

				case eDisplayMode.DrivingLine:
                    PlotGpsPositions();
                    break;
                
                case eDisplayMode.IndyCar:
                    RefreshIndyCarPlot();
                    break;
			}
		}

        /// <summary>
        /// Draws seven channel series per shown lap, one on each stacked telemetry axis; channels a
        /// point lacks plot as 0.
        /// </summary>
        private void RefreshIndyCarPlot()
        {
            var series = new List<LineSeries>();

            // The null check keeps GetSpeedLineSeries from receiving no model, so no series added
            // here is null.
            foreach (var lap in CurrentlyShownLaps.Where(x => x.ShowOnGraph))
            {
                if (lap.Lap == null)
                    continue;
                // The channel names are OtherData keys, except "Speed", which reads the point's
                // speed.
                series.Add(GetSpeedLineSeries(lap.Lap, false, "Throttle", _pointDataGetter, "YThrottle"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "Brake", _pointDataGetter, "YBrake"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "Steering", _pointDataGetter, "YSteeringAngle"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "Speed", _pointDataGetter, "YSpeed"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "Gear", _pointDataGetter, "YGear"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "RPM", _pointDataGetter, "YRPM"));
                series.Add(GetSpeedLineSeries(lap.Lap, false, "PctRemain", _pointDataGetter, "YSoC"));
            }

            _plot.ClearSeries();
            _plot.AddSeriesRange(series);
        }
        /// <summary>
        /// Attaches the handler that keeps a single delta reference; CloseCurrentlyShownLap
        /// detaches it.
        /// </summary>
        private CurrentlyShowLap GetCurrentlyShowLap(LapToPlotModel model)
        {
            CurrentlyShowLap vm = new CurrentlyShowLap(model);
			vm.PropertyChanged += HandleCurrentlyShowLap;
			return vm;
        }

        /// <summary>
        /// Detaching before removal keeps a removed row from still calling the handler.
        /// </summary>
        private void CloseCurrentlyShownLap(CurrentlyShowLap vm)
        {
	        vm.PropertyChanged -= HandleCurrentlyShowLap;
			CurrentlyShownLaps.Remove(vm);
        }

        /// <summary>
        /// When a row becomes the delta reference, every other row's flag is cleared; clearing a
        /// flag does nothing more.
        /// </summary>
        private void HandleCurrentlyShowLap(object sender, PropertyChangedEventArgs e)
        {
            var vm = (CurrentlyShowLap)sender;
            if (e.PropertyName == nameof(CurrentlyShowLap.ReferenceForDelta))
            {
	            if (vm.ReferenceForDelta)
	            {
		            foreach (var item in CurrentlyShownLaps)
		            {
			            if (item == vm)
				            continue;
			            // The handler is detached around the change so setting the flag false does
			            // not re-enter this method.
			            item.PropertyChanged -= HandleCurrentlyShowLap;
			            item.ReferenceForDelta = false;
			            item.PropertyChanged += HandleCurrentlyShowLap;
		            }
	            }
            }
        }

        /// <summary>
        /// Builds the speed series and, when present, the pedal series for each shown lap; a lap
        /// with no speed series gets no pedal series either.
        /// </summary>
        private List<LineSeries> PlotGpsSpeeds(bool forceCalculation)
        {
            var lineSeries = new List<LineSeries>();

            foreach (var currentCarLap in CurrentlyShownLaps.Where(x => x.ShowOnGraph))
            {
                // Speed goes on the main "yAxis" key.
                var resultLine = GetSpeedLineSeries(currentCarLap.Lap, forceCalculation, "Speed", _pointDataGetter, "yAxis");
				if(resultLine == null)
					continue;
                lineSeries.Add(resultLine);
				resultLine = GetPedalPositionLineSeries(currentCarLap.Lap);
				if(resultLine != null)
					lineSeries.Add(resultLine);
            }

            return lineSeries;
        }

        /// <summary>
        /// Draws every shown lap's driving line and replaces the plot's series.
        /// </summary>
        private void PlotGpsPositions()
        {
            var lineSeries = new List<LineSeries>();

            foreach (var currentCarLap in CurrentlyShownLaps.Where(x => x.ShowOnGraph))
            {
                var resultLine = GetGpsPositionSeries(currentCarLap.Lap);
                if (resultLine != null)
                    lineSeries.Add(resultLine);
            }

            _plot.ClearSeries();
            _plot.AddSeriesRange(lineSeries);
        }

        private void CalculateDistanceMovigAverage(LapToGetGpsSpeeds lap, int numberOfSamples)
        {
            if (lap == null)
                return;

            var halfW = numberOfSamples / 2;

            var averages = new Dictionary<int, double>();
            for (var i = halfW; i < lap.Points.Count() - halfW; i++)
            {
                var valid = true;

                for (var j = i - halfW; j <= i + halfW; j++)
                {
                    if (!lap.Points[j].SpeedValid)
                    {
                        valid = false;
                        break;
                    }
                }

                if (!valid || averages.ContainsKey(i))
                    continue;
                
                var sum = 0.0;
                var cnt = 0;
                for (var j = i - halfW; j <= i + halfW; j++)
                {
                    sum += lap.Points[j].Distance;
                    ++cnt;
                }

                if (cnt > 0)
                    averages[i] = sum / cnt;
            }
            
            foreach (var average in averages)
            {
                lap.Points[average.Key].Distance = average.Value;
            }
        }
        
        private void CalculateSpeedOnFullLap(LapToGetGpsSpeeds lap)
        {
            if (lap == null)
                return;

            if (lap.Points.Where(x => x.SpeedValid).Count() < 5)
                return;

            for (var i = 1; i < lap.Points.Count(); ++i)
            {
                if (lap.Points[i].SpeedValid && lap.Points[i - 1].SpeedValid)
                    lap.Points[i].Speed = (lap.Points[i].Distance - lap.Points[i - 1].Distance) * 5.0 * 3.6;
            }
        }

        private void FilterPointsByMinimumSpeed(List<LapGpsDataPoint> points)
        {
            foreach (var point in points.Where(x => x.SpeedValid && x.Speed < _minimumSpeedThreshold))
                point.SpeedValid = false;
        }

        private void FilterDisplayedPoints(LapToGetGpsSpeeds lap)
        {
            if (lap == null)
                return;

            var validPoints = lap.Points.Where(x => x.SpeedValid).ToList();
            
            if (validPoints.Count < 2)
                return;

            for (var i = 1; i < validPoints.Count - 1; ++i)
            {
                var speedDifference1 = validPoints[i].Speed - validPoints[i + 1].Speed;
                var speedDifference2 = validPoints[i].Speed - validPoints[i - 1].Speed;
                if (Math.Abs(speedDifference1) > 20 && Math.Abs(speedDifference2) > 20)
                    validPoints[i].SpeedValid = false;
            }
        }

        private int GetPreviousValidAccelerationPoint(List<LapGpsDataPoint> points, int startIndex)
        {
            for (var i = startIndex; i >= 0; --i)
            {
                if (points[i].AccelFilterPassed)
                    return i;
            }
                    
            return -1;
        }

		#endregion
		#endregion

		#region Private Functions

		/// <summary>
		/// From v² = u² + 2as: a = (v² - u²) / (2s). Example: 20 to 30 over 25 m gives (900 - 400)
		/// / 50 = 10. A distance of 0 gives infinity or NaN.
		/// </summary>
		private double CalculateAccelerationFromDistance(double vInit, double vFinal, double distance)
		{
			return (vFinal * vFinal - vInit * vInit) / (2 * distance);
		}

        /// <summary>
        /// Derives each usable point's time from the lap start by dividing each distance step by
        /// the mean speed of its two ends.
        /// </summary>
        private void CalculateTimeForLapPoints(List<LapGpsDataPoint> aLap, bool aShouldRoundToNearestTenth)
        {
            // Only points usable for the acceleration derivative take part; with none the method
            // returns.
            var lap = aLap.Where(x => x.CanBeUsedForAccelerationDerivative()).ToList();
            if (lap.Count == 0)
                return;

			lap[0].Time = 0.0;
            var prevDistance = lap[0].Distance;
            var prevTime = 0.0;
            var prevSpeed = lap[0].Speed;
            for (var i = 1; i < lap.Count; ++i)
			{
				// Example: 10 m at speeds 40 and 60 gives 10 / 50 = 0.2 s.
				var timeOffset = (lap[i].Distance - prevDistance) / ((lap[i].Speed + prevSpeed) / 2);
				// Rounding is per step, not on the sum: 0.14 s becomes 0.1 s.
				if (aShouldRoundToNearestTenth)
					timeOffset = Math.Round(timeOffset * 10.0) / 10.0;
				lap[i].Time = prevTime + timeOffset;
                prevTime = lap[i].Time;
                prevDistance = lap[i].Distance;
                prevSpeed = lap[i].Speed;
			}
		}
		#endregion

        #region IWorksheetControl Implementation
        #region IUIUpdateControl

        /// <summary>
        /// Sends each message type to its handler; unknown types are ignored. blockRefresh only
        /// reaches the lap handler.
        /// </summary>
        private void ProcessMessage(IUIUpdateMessage message, bool blockRefresh)
        {
            switch (message)
            {
                case LapUIUpdateMessage msg:
                    HandleLapUIUpdateMessage(msg, blockRefresh);
                    break;
                case SessionStatusUIUpdateMessage msg:
                    HandleSessionStatusUIUpdateMessage(msg);
                    break;
                case CarUIUpdateMessage msg:
                    HandleCarUIUpdateMessage(msg);
                    break;
                // A bulk GPS message is expanded and each point handled in order, as if sent
                // singly.
                case BulkGpsUIUpdateMessage msg:
                    foreach (var gpsMsg in BulkGpsMessageHelper.ExpandBulkGpsMessage(msg))
                        HandleGpsUIUpdateMessage(gpsMsg);
                    break;
                case GpsUIUpdateMessage msg:
                    HandleGpsUIUpdateMessage(msg);
                    break;
                case PositionUIUpdateMessage msg:
                    HandlePositionUIUpdateMessage(msg);
                    break;
                case TrackContourUIUpdateMessage2 msg:
                    HandleTrackContourUIUpdateMessage2(msg);
                    break;
                case BestLapUIUpdateMessage msg:
                    HandleBestLapUIUpdateMessage(msg);
                    break;
            }
        }

        /// <summary>
        /// EventBest records the lap the Show Best Lap option draws; types at or above CarBest
        /// update that car's best lap in the active session.
        /// </summary>
        private void HandleBestLapUIUpdateMessage(BestLapUIUpdateMessage bestLapMsg)
        {
	        // Only EventBest sets the event-best car and lap.
	        if (bestLapMsg.BestType == eBestType.EventBest)
	        {
		        _bestLapCarId = bestLapMsg.CarID;
                _bestLapId = bestLapMsg.BestLapID;
	        }

	        // Compares enum values, so the order of eBestType decides which types count.
	        if (bestLapMsg.BestType >= eBestType.CarBest)
	        {
		        var carModel = _cars.SingleOrDefault(x => x.Id == bestLapMsg.CarID);
		        if (carModel != null && carModel.Sessions.ContainsKey(_activeSessionId))
		        {
			        carModel.Sessions[_activeSessionId].BestLapId = bestLapMsg.BestLapID;
			        carModel.Sessions[_activeSessionId].BestLapTime = bestLapMsg.LapTime;
		        }
	        }
        }

        /// <summary>
        /// A null definition clears track length and corners; otherwise the length is the last
        /// contour point's distance.
        /// </summary>
        private void HandleTrackContourUIUpdateMessage2(TrackContourUIUpdateMessage2 message)
        {
	        if (message.Definition == null)
	        {
		        _currentTrackLength = null;
		        _corners = null;
	        }
	        else
	        {
		        _currentTrackLength = message.Definition.Points.Last().Distance;
		        // Corners named "AZ" are left out of the corner lines.
		        _corners = message.Definition.Corners.Where(x => x.Name != "AZ").ToList();
			}
            // Index 0 is the speed mode; only that graph draws track length and corners, so other
            // modes are left alone.
            if(cmb_PlotMode.SelectedIndex == 0)
                SetupGraphForSpeedGraph();
        }

        /// <summary>
        /// Adds a car on first sight and afterwards only updates its colour.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage carMsg)
		{
			var carModel = _cars.SingleOrDefault(x => x.Id == carMsg.ItemID);
	        if (carModel == null)
	        {
		        carModel = new GpsSpeedCarModel(carMsg.ItemID, carMsg.CarColor, carMsg.CategoryString);
		        // A car seen before any session gets its session entry from
		        // HandleSessionStatusUIUpdateMessage instead.
		        if (_activeSessionId != Guid.Empty)
                    carModel.Sessions.Add(_activeSessionId, new GpsSpeedCarSessionModel());
				_cars.Add(carModel);
	        }
			else
				carModel.Colour = carMsg.CarColor;
		}

		/// <summary>
		/// Completes the live lap with the message's details, recalculates it and appends a new
		/// empty lap for the next points.
		/// </summary>
		public void HandleLapUIUpdateMessage(LapUIUpdateMessage message, bool blockRefresh)
		{
			var carModel = _cars.SingleOrDefault(x => x.Id == message.ItemID);
			if (carModel == null)
				return;

	        if (!carModel.Sessions.ContainsKey(_activeSessionId))
				return;
            GpsSpeedCarSessionModel currentSession = carModel.Sessions[_activeSessionId];

			if (currentSession.Laps.Count == 0)
				return;

			// The last lap is the one receiving live points.
			var lap = currentSession.Laps.LastOrDefault();
            // When the message names a lap already held, the last lap is dropped and the named lap
            // is updated instead.
            if (currentSession.Laps.Any(x => x.LapID == message.LapID))
            {
	            if (lap != null)
		            currentSession.Laps.Remove(lap);
	            lap = currentSession.Laps.FirstOrDefault(x => x.LapID == message.LapID);
            }
            
            if (lap == null)
                return;

            // The live lap gets its id here, which makes it a finished lap for the plotting and
            // save-lap rules.
            lap.LapTime = message.Laptime;
            lap.LapID = message.LapID;
            lap.LapNumber = message.LapNumber;
            lap.IsInLap = message.IsInLap;
            lap.IsOutLap = message.IsOutLap;
            lap.TrackStatus = message.TrackStatus;
            RecalculateLapSpeed(lap);
            // The new lap, numbered one higher, becomes the target of following GPS points.
            currentSession.Laps.Add(new GpsSpeedLapModel(lap.LapNumber + 1));
		}

		/// <summary>
		/// Appends a live point to the car's last lap and derives its distance, and in timestamp
		/// mode its speed and time.
		/// </summary>
		private void HandleGpsUIUpdateMessage(GpsUIUpdateMessage gpsMsg)
		{
            // Points without the Corrected flag are dropped.
            if (!gpsMsg.Validity.HasFlag(eGpsPointValidity.Corrected))
                return;

            var carModel = _cars.SingleOrDefault(x => x.Id == gpsMsg.ItemID);
	        if (carModel == null)
		        return;

	        if (!carModel.Sessions.ContainsKey(_activeSessionId))
				return;
            GpsSpeedCarSessionModel currentSession = carModel.Sessions[_activeSessionId];
			if (currentSession.Laps.Count == 0)
				return;
			// Points always go to the newest lap; with no lap yet they are dropped.
			var lap = currentSession.Laps.Last();


			var dataPoint = new LapGpsDataPoint()
			{
				ReceiveTime = gpsMsg.ReceiveTime,
				Latitude = gpsMsg.Latitude,
				Longitude = gpsMsg.Longitude,
				GPSType = gpsMsg.GPSType,
				OtherData = gpsMsg.OtherData
			};
			// The point is added first, so the lap's point list already includes it below.
			lap.AddGpsPoint(dataPoint);

			switch (_dataPointCalculationType)
			{
				case eDataPointCalculationType.Gps:
					var currentLap = lap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).ToList();
					// The previous point is the last one of the selected source other than the new
					// point itself.
					var lastPoint = currentLap.LastOrDefault(x => !ReferenceEquals(x, dataPoint));
					// A first point starts the lap at distance 0.
					if (lastPoint == null)
					{
						dataPoint.Distance = 0;
						dataPoint.DistanceValid = true;
						break;
					}
					var distBetweenPoints = GpsPointHelpers.GetDistanceBetweenTwoPoints(lastPoint.Latitude,
						lastPoint.Longitude, dataPoint.Latitude, dataPoint.Longitude);
					// Distance accumulates even for tiny moves; the flag below marks moves under 1
					// cm as invalid.
					dataPoint.Distance = lastPoint.Distance + distBetweenPoints;

					if (Math.Abs(distBetweenPoints) < 0.01)
						dataPoint.DistanceValid = false;
					else
						dataPoint.DistanceValid = true;
					break;
                // Timestamp mode takes speed from the message and integrates distance with the
                // trapezoid rule.
                case eDataPointCalculationType.TimeStamp:
					dataPoint.Speed = gpsMsg.Speed;
					dataPoint.SpeedValid = true;
	                // Count - 2 is the point before the new one, which was appended at Count - 1.
	                if (lap.GpsPoints.Count > 1)
	                {
		                var previousPoint = lap.GpsPoints[lap.GpsPoints.Count - 2];
                        var calcTime = (dataPoint.ReceiveTime - lap.GpsPoints.First().ReceiveTime).TotalSeconds;
                        var timeDiff = (dataPoint.ReceiveTime - previousPoint.ReceiveTime).TotalSeconds;
                        var aveSpeed = (dataPoint.Speed + previousPoint.Speed) / 2.0;

		                dataPoint.Time = calcTime;
		                dataPoint.Distance = previousPoint.Distance + aveSpeed * timeDiff;
	                }
	                else
	                {
		                dataPoint.Time = 0;
		                dataPoint.Distance = 0;
	                }
		                
					break;

            }
		}

		/// <summary>
		/// Recomputes a lap's speeds from point distances, rejects physically implausible points,
		/// optionally smooths, then derives acceleration, pedal state, longest coast and point
		/// times. The passes run in a fixed order, because each reads flags or speeds written by
		/// the one before.
		/// </summary>
		private void RecalculateLapSpeed(GpsSpeedLapModel currentLap)
		{
            // Timestamp mode keeps the received speeds, so nothing here applies.
            if (_dataPointCalculationType == eDataPointCalculationType.TimeStamp)
                return;

            // Only points with a valid distance take part; fewer than two leave the lap unchanged.
            var currentLapGpsPoints = currentLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.DistanceValid).ToList();
			if (currentLapGpsPoints.Count < 2)
				return;

            // Speed is distance per sample period: at 10 Hz a 2.5 m step gives 25 m/s. The first
            // point keeps its previous speed.
            for (var i = 1; i < currentLapGpsPoints.Count; ++i)
			{
                var speed = (currentLapGpsPoints[i].Distance - currentLapGpsPoints[i - 1].Distance) / _gpsSamplePeriod;
                currentLapGpsPoints[i].Speed = speed;
            }
            
            // Every flag is cleared first, so points the passes below never mark stay rejected. No
            // step marks the first or last point as passed.
            foreach (var lgdp in currentLapGpsPoints)
                lgdp.AccelFilterPassed = false;

			// Forward pass: a point passes when the acceleration to the next point is within the
			// limit. Example: 25 to 26 m/s over 2.6 m gives (676 - 625) / 5.2 = 9.8 m/s², under
			// 78.48.
			for (var i = 1; i < currentLapGpsPoints.Count - 1; ++i)
			{
				var curSpeedKph = currentLapGpsPoints[i].Speed;
				var nextSpeedKph = currentLapGpsPoints[i + 1].Speed;
				var distance = currentLapGpsPoints[i + 1].Distance - currentLapGpsPoints[i].Distance;
				// The else belongs to the inner if, so points whose next neighbour is 50 m or more
				// away stay rejected.
				if (distance < 50)
					if (Math.Abs(CalculateAccelerationFromDistance(curSpeedKph, nextSpeedKph, distance)) > _maxAccThreshold)
						currentLapGpsPoints[i].AccelFilterPassed = false;
					else
						currentLapGpsPoints[i].AccelFilterPassed = true;
				
			}

			// Backward pass: any pair over the limit rejects its earlier point, even if the
			// forward pass accepted it.
			for (var i = currentLapGpsPoints.Count - 1; i > 0; --i)
			{
				var curSpeedKph = currentLapGpsPoints[i].Speed;
				var previousSpeedKph = currentLapGpsPoints[i - 1].Speed;
				var distance = currentLapGpsPoints[i].Distance - currentLapGpsPoints[i - 1].Distance;
				if (distance < 50)
					if (Math.Abs(CalculateAccelerationFromDistance(previousSpeedKph, curSpeedKph, distance)) > _maxAccThreshold)
						currentLapGpsPoints[i - 1].AccelFilterPassed = false;
			}

			// Forward repair for a rejected point after an accepted one: it tries step times of
			// 0.5 to 4 sample periods and keeps the one needing the least acceleration.
			for (var i = 1; i < currentLapGpsPoints.Count - 1; ++i)
			{
				if (currentLapGpsPoints[i].AccelFilterPassed || !currentLapGpsPoints[i - 1].AccelFilterPassed)
					continue;

				var distance = currentLapGpsPoints[i].Distance - currentLapGpsPoints[i - 1].Distance;
				var accepted = new List<Tuple<double, double, double>>();

				// Example at 10 Hz with 5 m and a previous speed of 25 m/s: candidates 100, 50,
				// 33.3, 25, 20 ... 12.5 m/s; 0.2 s gives 25 m/s and zero acceleration.
				for (int w = 1; w < 9; w++)
				{
					var testSpd = distance / (_gpsSamplePeriod * 0.5 * w);
					var testAcc = CalculateAccelerationFromDistance(currentLapGpsPoints[i - 1].Speed, testSpd, distance);
					accepted.Add(new Tuple<double, double, double>(_gpsSamplePeriod * 0.5 * w, testSpd, testAcc));
				}

				var result = accepted.MinBy(x => Math.Abs(x.Item3));
				// The best candidate is accepted only under the limit; the point then gets that
				// period, speed and acceleration.
				if (Math.Abs(result.Item3) < _maxAccThreshold)
				{
					currentLapGpsPoints[i].Period = result.Item1;
                    currentLapGpsPoints[i].Speed = result.Item2;
					currentLapGpsPoints[i].AccelFilterPassed = true;
					currentLapGpsPoints[i].Acceleration = result.Item3;
				}
            }

			// Backward repair mirrors the forward one, fitting a rejected point before an accepted
			// one.
			for (var i = currentLapGpsPoints.Count - 2; i > 0; --i)
			{
				if (currentLapGpsPoints[i].AccelFilterPassed || !currentLapGpsPoints[i + 1].AccelFilterPassed)
					continue;

				var distance = currentLapGpsPoints[i + 1].Distance - currentLapGpsPoints[i].Distance;
				var accepted = new List<Tuple<double, double, double>>();
				for (int w = 1; w < 9; w++)
				{
					var testSpd = distance / (_gpsSamplePeriod * 0.5 * w);
					var testAcc = CalculateAccelerationFromDistance(testSpd, currentLapGpsPoints[i + 1].Speed, distance);
					accepted.Add(new Tuple<double, double, double>(_gpsSamplePeriod * 0.5 * w, testSpd, testAcc));

				}

				var result = accepted.MinBy(x => Math.Abs(x.Item3));
				if (Math.Abs(result.Item3) < _maxAccThreshold)
				{
					currentLapGpsPoints[i].Period = result.Item1;
					currentLapGpsPoints[i].Speed = result.Item2;
					currentLapGpsPoints[i].AccelFilterPassed = true;
					currentLapGpsPoints[i].Acceleration = result.Item3;
				}
		}

            // Indices below refer to this list of accepted points only.
            var filteredPoints = currentLapGpsPoints.Where(x => x.AccelFilterPassed).ToList();
			var removeIndices = new List<int>();
            for (var i = 1; i < filteredPoints.Count - 1; ++i)
			{
				var curSpeedKph = filteredPoints[i].Speed;
				var nextSpeedKph = filteredPoints[i + 1].Speed;
				var distance = filteredPoints[i + 1].Distance - filteredPoints[i].Distance;
                if (Math.Abs(CalculateAccelerationFromDistance(curSpeedKph, nextSpeedKph, distance)) > _maxAccThreshold)
                    removeIndices.Add(i);
				else
					filteredPoints[i].AccelFilterPassed = true;

            }

            // Rejections within ten positions of one another are merged: rejections at 12, 15 and
            // 30 clear 12 to 15, while 30 has no partner and is left as it is.
            foreach (var index in removeIndices)
            {
                // LastOrDefault gives 0 when no partner exists; any partner is above index, so it
                // cannot be 0.
                var maxInd = removeIndices.LastOrDefault(x => x > index && x < index + 10);

                if (maxInd != default(int))
                {
                    for (var i = index; i <= maxInd; ++i)
                    {
						filteredPoints[i].AccelFilterPassed = false;
                    }
                }
            }

			// Smoothing runs only over accepted points; null results from the convolution leave
			// the speed unchanged.
			if(_filterSpeed)
				MathHelpers.Convolution(filteredPoints.Where(x => x.AccelFilterPassed).ToList(), _speedFilterWindowSize, x => x.Speed, (x, y) =>
				{
					if (y != null) x.Speed = y.Value;
				});

			// The acceleration window uses all points of the source, not only distance-valid ones;
			// those the derivative cannot use are filtered out per window.
			var listOfPointsForAccel = currentLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).ToList();
            // The first two and last three points are outside the loop and keep their previous
            // acceleration.
            for (var i = 2; i < listOfPointsForAccel.Count - 3; ++i)
            {
                // A five-point window centred on i, keeping the usable points; fewer than three
                // gives no acceleration.
                var points = new List<LapGpsDataPoint>() { listOfPointsForAccel[i - 2], listOfPointsForAccel[i - 1], listOfPointsForAccel[i], listOfPointsForAccel[i + 1], listOfPointsForAccel[i + 2] }.Where(x => x.CanBeUsedForAccelerationDerivative()).ToList();
                if (points.Count < 3)
                {
                    listOfPointsForAccel[i].Acceleration = null;
                    continue;
                }

                // Speed is fitted against distance, so the stored value is the regression's first
                // parameter estimate for that window.
                var mVs = new MultivariateSample(2);
                foreach (var point in points)
                {
                    mVs.Add(new[] { point.Distance, point.Speed });
                }

                var result = mVs.LinearRegression(1);
                var uv = result.Parameters[0].Estimate;
                var accel = uv.Value;
                listOfPointsForAccel[i].Acceleration = accel;
            }

            // Decelerations beyond -0.1 count as braking.
            var cutOff = -0.1;
            ePedalPosition lastPedalPosition = ePedalPosition.Throttle;

			// Pedal state from acceleration: 0 or more is throttle, down to -0.1 coast unless the
			// previous state was brake, below that brake. Example: 0.2, -0.05, -0.3, -0.05, 0.1
			// gives T, C, B, B, T.
			foreach (var point in currentLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode))
			{
				if (point.Acceleration == null)
				{
					point.PedalPosition = null;
				}
				else
				{
					if (point.Acceleration >= 0.0)
						point.PedalPosition = ePedalPosition.Throttle;
					else if (point.Acceleration > cutOff && lastPedalPosition != ePedalPosition.Brake)
						point.PedalPosition = ePedalPosition.Coast;
					else
						point.PedalPosition = ePedalPosition.Brake;

					lastPedalPosition = point.PedalPosition.Value;
				}
			}

			// A live lap (empty id) stays uncalculated, so GetSpeedLineSeries recalculates it at
			// each refresh.
			if(currentLap.LapID != Guid.Empty)
				currentLap.Calculated = true;

			// Calculate Longest Coast
			var minCoast = 0.0;
			// Longest coast: the distance from the first to the last point of a coast run. A run
			// from 300 m to 420 m gives 120 m; a run still open at the last point is not counted.
			var prevDistance = 0.0;
			double? startCoastDistance = null;

			foreach (var point in currentLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.CanBeUsedForAccelerationDerivative()))
			{
				if (startCoastDistance == null && point.PedalPosition == ePedalPosition.Coast)
				{
					startCoastDistance = point.Distance;
				}
				else if (startCoastDistance != null && point.PedalPosition != ePedalPosition.Coast)
				{
					var coastLength = prevDistance - startCoastDistance.Value;
					minCoast = Math.Max(minCoast, coastLength);
					startCoastDistance = null;
				}

				prevDistance = point.Distance;
			}

			// Compared with MinimumCoastForLapToBeSave by the save-lap rule.
			currentLap.LongestCoastDistance = minCoast;
			// Point times feed the delta traces, which interpolate the reference lap's times.
			CalculateTimeForLapPoints(currentLap.GetLapGpsDataPointEnumerable(_gpsSpeedSourceMode).Where(x => x.CanBeUsedForAccelerationDerivative()).ToList(), true);
		}
        
		/// <summary>
		/// On a new session id every known car gets an empty session model, so live laps have a
		/// place to go.
		/// </summary>
		public void HandleSessionStatusUIUpdateMessage(SessionStatusUIUpdateMessage sessionStatusMsg)
		{
			// Repeated messages for the same session change nothing.
			if (_activeSessionId != sessionStatusMsg.SessionID)
			{
				_activeSessionId = sessionStatusMsg.SessionID;
				foreach (var car in _cars)
				{
					if (!car.Sessions.ContainsKey(_activeSessionId))
						car.Sessions.Add(_activeSessionId, new GpsSpeedCarSessionModel());
				}
			}
		}

		/// <summary>
		/// Stores the car's race position for the ahead and behind lookups.
		/// </summary>
		private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage posMsg)
		{
			var carModel = _cars.SingleOrDefault(x => x.Id == posMsg.ItemID);
			if (carModel == null)
				return;

			// Only the car's own position type is stored; other position kinds are ignored.
			if (posMsg.PosType != PositionUIUpdateMessage.PositionType.OwnPosition)
				return;

			carModel.CurrentPosition = posMsg.Position;
		}

		/// <summary>
		/// Entry point for UI update messages; a bulk message is unpacked and each inner message
		/// handled in order.
		/// </summary>
		public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            switch (anUpdateMessage)
            {
                case BulkRefreshDataUIUpdateMessage bulkRefreshDataUIUpdateMessage:
                    {
	                    foreach (var message in bulkRefreshDataUIUpdateMessage.ListOfUIUpdateMessages)
	                    {
		                    ProcessMessage(message, true);
	                    }
						SetRefreshFlag();
						break;
                    }
                // A single message is handled with blockRefresh false.
                default:
                    ProcessMessage(anUpdateMessage, false);
                    break;
            }
        }

        /// <summary>
        /// The control sends no messages of its own.
        /// </summary>
        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;
        }

        /// <summary>
        /// Redraws only when the flash flag changes, so paint calls between toggles cost nothing.
        /// </summary>
        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
	        if (aFlashFlag != _lastFlashFlag)
	        {
		        _lastFlashFlag = aFlashFlag;
		        RefreshPlot();
	        }
        }

        /// <summary>
        /// Asks for all category definitions, tagged with this control's id.
        /// </summary>
        public DatabaseRequest[] GetDatabaseRequests()
        {
            return new[]
            {
                new DatabaseRequest(BrivoVik.Core.Definitions.Enums.eDatabaseRequestType.AllCategoriesDefinitions, new string[0], _controlID)
            };
        }

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        public bool CanBeSavedInLayout => true;

        public Guid ControlID => _controlID;

        /// <summary>
        /// The getter returns false, so the setter only raises a change when given true, and stores
        /// nothing.
        /// </summary>
        public bool IsAddedToProject
        {
            get => false;
            set
            {
                if (IsAddedToProject == value)
                    return;
                OnPropertyChanged();
            }
        }
        public bool RenameAllowed => true;

        public Control WorksheetControl => this;

		public Icon WorksheetIcon { get; } = null;

		/// <summary>
		/// WorksheetNameChanged fires only for a new name; PropertyChanged fires on every set.
		/// </summary>
		public string WorksheetName
		{
			get => Name;
			set
			{
				if (value != Name)
				{
					Name = value;
					WorksheetNameChanged?.Invoke(this, value);
				}
                OnPropertyChanged();
            }
		}

		/// <summary>
		/// Messages are expected on the UI thread, which the plot and grid updates need.
		/// </summary>
		public bool RunsInUIThread => true;

		public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        /// <summary>
        /// If <c>True</c> then entire initialization messages will be packaged in one <c>BulkRefreshDataUIUpdateMessage</c> message and sent to control.
        /// </summary>
        public bool UseBulkInitialization => false;

        public bool RequiresPaint => true;

        private bool _lastFlashFlag = false;
        private Guid _controlID;
        private bool _reinitializationFlag;

        /// <summary>
        /// Stores the flag and notifies on change.
        /// </summary>
        public bool ReinitializationFlag
        {
            get => _reinitializationFlag;
			set
			{
                if (_reinitializationFlag == value)
                    return;
                _reinitializationFlag = value;
                OnPropertyChanged();
            }
        }

        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler WorksheetNameChanged;

        /// <summary>
        /// Invokes on closing the form. Closed form means that user specified to hide this form and not to destroy it completely.
        /// </summary>
        /// <returns><c>True</c> if form is actually closed otherwise <c>False</c></returns>
        public bool CloseWorksheet()
        {
	        return true;
        }
        #endregion
        #region File Operations


		/// <summary>
		/// The ribbon the host workbook shows for this worksheet.
		/// </summary>
		public RibbonBar[] GetRibbonBar()
		{
			return new[] { ribbonBar1 };
		}

		public HHRibbonBar[] GetRibbonBars()
		{
			return null;
		}

		/// <summary>
		/// Gets the project control.
		/// </summary>
		public IProjectObject GetWorksheetProjectControl()
		{
			return null;
		}

		/// <summary>
		/// Restores settings by element name, ignoring unknown elements; numbers use invariant
		/// culture, matching SaveToXML.
		/// </summary>
		public void LoadFromXML(System.Xml.XmlElement parentXMLElement)
		{
			foreach (System.Xml.XmlElement xmlElement in parentXMLElement.ChildNodes)
			{
				switch (xmlElement.Name)
				{
					case "GraphSelections":
						// Selections are read into the live list that GetLapsToPlot reads.
						XMLHelperFunctions.LoadISaveableList<GpsSpeedGraphDataSelection>(_graphDataSelections, xmlElement, "GraphSelection");
						break;
					case "ShowBestLap":
						ShowBestLap = bool.Parse(xmlElement.InnerText);
						break;
                    case "MinimumCoastForLapToBeSave":
                        MinimumCoastForLapToBeSave = double.Parse(xmlElement.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture);
                        break;
                    case "EnforcedMaxYAxis":
                        EnforcedMaxYAxis = double.Parse(xmlElement.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture);
                        break;
                    case "MaxAccThresholdG":
                        MaxAccThresholdG = double.Parse(xmlElement.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture);
                        break;
                    case "GpsSampleRateHz":
                        GpsSampleRateHz = double.Parse(xmlElement.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture);
                        break;
                    case "GraphMode":
						// Setting the index fires the plot mode handler, which rebuilds the graph
						// for that mode.
						cmb_PlotMode.SelectedIndex = int.Parse(xmlElement.InnerText);
						break;
                    case "SpeedFilterWindowSize":
                        SpeedFilterWindowSize = int.Parse(xmlElement.InnerText);
                        break;
                    case "FilterSpeed":
                        FilterSpeed = bool.Parse(xmlElement.InnerText);
                        break;
                    case "GPSType":
                        GpsSpeedSourceMode = (eGpsSpeedSourceMode)Enum.Parse(typeof(eGpsSpeedSourceMode), xmlElement.InnerText);
                        break;
                    case "BlackBackground":
                        BlackBackground = bool.Parse(xmlElement.InnerText);
                        break;
                }
            }

			// Stored-lap selections are dropped after load, as their lap models are not held yet;
			// only live, best and save selections come back.
			_graphDataSelections.RemoveAll(x => x.Type == eGraphDataSelectionType.FromDatabase);
		}

		/// <summary>
		/// Writes the selections and options LoadFromXML reads back, numbers in invariant culture.
		/// </summary>
		public void SaveToXML(System.Xml.XmlElement parentXMLElement)
		{
			var graphSelections = parentXMLElement.OwnerDocument.CreateElement("GraphSelections");
			parentXMLElement.AppendChild(graphSelections);
			XMLHelperFunctions.SaveISaveableList(_graphDataSelections, graphSelections, "GraphSelection");

			XMLHelperFunctions.WriteToXML("ShowBestLap", ShowBestLap.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("MinimumCoastForLapToBeSave", MinimumCoastForLapToBeSave.ToStringInvariant(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("GraphMode", cmb_PlotMode.SelectedIndex.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("GPSType", _gpsSpeedSourceMode.ToString(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("EnforcedMaxYAxis", EnforcedMaxYAxis.ToStringInvariant(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("MaxAccThresholdG", MaxAccThresholdG.ToStringInvariant(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("GpsSampleRateHz", GpsSampleRateHz.ToStringInvariant(), parentXMLElement);
			XMLHelperFunctions.WriteToXML("SpeedFilterWindowSize", SpeedFilterWindowSize.ToStringInvariant(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("FilterSpeed", FilterSpeed.ToString(), parentXMLElement);
            XMLHelperFunctions.WriteToXML("BlackBackground", BlackBackground.ToString(), parentXMLElement);
        }
        #endregion
        #endregion

        /// <summary>
        /// Adds live, best and save-lap selections for the chosen car; there is no refresh here, so
        /// they appear at the next plot refresh.
        /// </summary>
        private void btn_AddLiveFollow_Click(object sender, EventArgs e)
        {
	        var form = new AddLiveModeForm(_cars);
	        form.ShowDialog();
	        if (form.DialogResult == DialogResult.OK)
	        {
		        // Either option adds one live selection; ShowInFrontAndBehind records the second
		        // one.
		        if(form.ShowPreviousAndCurrentLaps || form.ShowCarsAheadAndBehind)
			        _graphDataSelections.Add(new GpsSpeedGraphDataSelection()
			        {
				        CarId = form.SelectedCar,
						ShowInFrontAndBehind = form.ShowCarsAheadAndBehind,
						Type = eGraphDataSelectionType.Live
			        });
		        if (form.ShowBestLap)
			        _graphDataSelections.Add(new GpsSpeedGraphDataSelection()
			        {
				        CarId = form.SelectedCar,
						Type = eGraphDataSelectionType.Best
			        });
		        if (form.ShowAllSaveLaps)
			        _graphDataSelections.Add(new GpsSpeedGraphDataSelection()
			        {
				        CarId = form.SelectedCar,
						Type = eGraphDataSelectionType.AllSave
			        });
	        }
        }

        /// <summary>
        /// Removes the chosen selections from the live list and refreshes, which also drops their
        /// grid rows.
        /// </summary>
        private void btn_RemoveLaps2_Click(object sender, EventArgs e)
        {
	        var form = new RemoveFromLiveModeForm(_graphDataSelections);
	        form.ShowDialog();
	        if (form.DialogResult != DialogResult.OK)
		        return;

	        foreach (var item in form.GetSelectedSelections())
	        {
		        _graphDataSelections.Remove(item);
	        }
	        RefreshPlot();
        }

        /// <summary>
        /// The form gets a copy of the shown rows, so later grid changes do not reach it.
        /// </summary>
        private void btn_CoastLengthKPI_Click(object sender, EventArgs e)
        {
	        var form = new CoastLengthVariationForm(CurrentlyShownLaps.ToList());
	        form.ShowDialog();
        }

        /// <summary>
        /// Orders points by GetOffsetDistance with a fixed offset; RefreshPlot uses offset 0 to
        /// binary search the delta reference.
        /// </summary>
        private class ComapreOffsetLapGpsDataPoints : IComparer<LapGpsDataPoint>
        {
	        private double _offset;

	        public ComapreOffsetLapGpsDataPoints(double anOffset)
	        {
		        _offset = anOffset;
	        }

	        /// <summary>
	        /// Returns 0 for equal distances, which the delta search treats as an exact hit and
	        /// skips.
	        /// </summary>
	        public int Compare(LapGpsDataPoint x, LapGpsDataPoint y)
	        {
		        if (x.GetOffsetDistance(_offset) < y.GetOffsetDistance(_offset))
			        return -1;
		        if (x.GetOffsetDistance(_offset) > y.GetOffsetDistance(_offset))
			        return 1;
		        return 0;
	        }
        }

        #region Component Designer generated code

        /// <summary>
        /// Holds designer components so Dispose can release them.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private DevComponents.DotNetBar.RibbonBar ribbonBar1;
        private DevComponents.DotNetBar.ButtonItem btn_AddLaps;
        private DevComponents.DotNetBar.ButtonItem btn_RemoveLaps;
        private DevComponents.DotNetBar.ButtonItem btn_ExportCsv;
        private DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowAverages;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        private DevComponents.DotNetBar.ItemContainer itemContainer21;
        private DevComponents.DotNetBar.LabelItem labelItem1;
        private DevComponents.DotNetBar.ComboBoxItem cmb_PlotMode;
        private DevComponents.DotNetBar.LabelItem lbl_gpsType;
        private DevComponents.DotNetBar.ComboBoxItem cmb_GPSType;
        private DevComponents.DotNetBar.ItemContainer con_SeriesOffset;
        private DevComponents.DotNetBar.LabelItem lbl_SelectedSeriesName;
        private DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.LabelItem labelItem3;
        private DevComponents.DotNetBar.ButtonItem btn_DecreaseOffset;
        private DevComponents.DotNetBar.ButtonItem btn_IncreaseOffset;
        private DevComponents.DotNetBar.ItemContainer itemContainer3;
        private DevComponents.DotNetBar.ButtonItem btn_Reset;
        private DevComponents.DotNetBar.ButtonItem btn_AddLiveFollow;
        private DevComponents.DotNetBar.ButtonItem btn_RemoveLaps2;
        private DevComponents.DotNetBar.ItemContainer itemContainer5;
        private DevComponents.DotNetBar.ItemContainer itemContainer51;
        private DevComponents.DotNetBar.ItemContainer itemContainer6;
        private DevComponents.DotNetBar.ItemContainer itemContainer61;
        private DevComponents.DotNetBar.CheckBoxItem chb_ShowBestLap;
        private DevComponents.DotNetBar.CheckBoxItem chb_BlackBackground;
        private DevComponents.DotNetBar.ItemContainer itemContainer7;
        private DevComponents.DotNetBar.ItemContainer itemContainer8;
        private DevComponents.DotNetBar.ItemContainer itemContainer81;
        private DevComponents.DotNetBar.ItemContainer itemContainer82;
        private DevComponents.DotNetBar.ItemContainer itemContainer83;
        private DevComponents.DotNetBar.LabelItem labelItem2;
        private DevComponents.DotNetBar.TextBoxItem tb_MinCoastRequired;
        private DevComponents.DotNetBar.ExpandableSplitter expandableSplitter1;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel2;
        private DevComponents.DotNetBar.ButtonItem btn_CoastLengthKPI;
        private DevComponents.DotNetBar.LabelItem labelItem4;
        private DevComponents.DotNetBar.LabelItem labelItem41;
        private DevComponents.DotNetBar.LabelItem labelItem42;
        private DevComponents.DotNetBar.TextBoxItem tb_EnforcedMaxYAxis;
        private DevComponents.DotNetBar.TextBoxItem tb_MaxAccThreshold;
        private DevComponents.DotNetBar.TextBoxItem tb_SpeedFilterWindowSize;
        private DevComponents.DotNetBar.CheckBoxItem chb_FilterSpeed;
        private DevComponents.DotNetBar.ItemContainer itemContainer84;
        private DevComponents.DotNetBar.LabelItem lbl_GpsSampleRate;
        private DevComponents.DotNetBar.TextBoxItem tb_GpsSampleRate;

        /// <summary>
        /// Disposes designer components when disposing, then the base control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the ribbon with its buttons, option containers and text boxes, and the lower
        /// grid panel with its expandable splitter; panel2 fills the rest and receives the plot in
        /// the constructor.
        /// </summary>
        private void InitializeComponent()
        {
            this.ribbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.btn_AddLiveFollow = new DevComponents.DotNetBar.ButtonItem();
            this.btn_AddLaps = new DevComponents.DotNetBar.ButtonItem();
            this.btn_RemoveLaps2 = new DevComponents.DotNetBar.ButtonItem();
            this.btn_RemoveLaps = new DevComponents.DotNetBar.ButtonItem();
            this.btn_ExportCsv = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer21 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem1 = new DevComponents.DotNetBar.LabelItem();
            this.cmb_PlotMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.lbl_gpsType = new DevComponents.DotNetBar.LabelItem();
            this.cmb_GPSType = new DevComponents.DotNetBar.ComboBoxItem();
            this.chb_ShowAverages = new DevComponents.DotNetBar.CheckBoxItem();
            this.con_SeriesOffset = new DevComponents.DotNetBar.ItemContainer();
            this.lbl_SelectedSeriesName = new DevComponents.DotNetBar.LabelItem();
            this.itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem3 = new DevComponents.DotNetBar.LabelItem();
            this.btn_DecreaseOffset = new DevComponents.DotNetBar.ButtonItem();
            this.btn_IncreaseOffset = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.btn_Reset = new DevComponents.DotNetBar.ButtonItem();
            this.itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer61 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_ShowBestLap = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_BlackBackground = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer7 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem2 = new DevComponents.DotNetBar.LabelItem();
            this.tb_MinCoastRequired = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer8 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer81 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer82 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer83 = new DevComponents.DotNetBar.ItemContainer();
            this.labelItem4 = new DevComponents.DotNetBar.LabelItem();
            this.labelItem41 = new DevComponents.DotNetBar.LabelItem();
            this.labelItem42 = new DevComponents.DotNetBar.LabelItem();
            this.tb_EnforcedMaxYAxis = new DevComponents.DotNetBar.TextBoxItem();
            this.tb_MaxAccThreshold = new DevComponents.DotNetBar.TextBoxItem();
            this.tb_SpeedFilterWindowSize = new DevComponents.DotNetBar.TextBoxItem();
            this.itemContainer84 = new DevComponents.DotNetBar.ItemContainer();
            this.lbl_GpsSampleRate = new DevComponents.DotNetBar.LabelItem();
            this.tb_GpsSampleRate = new DevComponents.DotNetBar.TextBoxItem();
            this.chb_FilterSpeed = new DevComponents.DotNetBar.CheckBoxItem();
            this.itemContainer51 = new DevComponents.DotNetBar.ItemContainer();
            this.btn_CoastLengthKPI = new DevComponents.DotNetBar.ButtonItem();
            this.expandableSplitter1 = new DevComponents.DotNetBar.ExpandableSplitter();
            this.panel1 = new System.Windows.Forms.Panel();
            this.panel2 = new System.Windows.Forms.Panel();
            this.SuspendLayout();
            // 
            // ribbonBar1
            // 
            this.ribbonBar1.AutoOverflowEnabled = true;
            this.ribbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.ContainerControlProcessDialogKey = true;
            this.ribbonBar1.DragDropSupport = true;
            this.ribbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_AddLiveFollow,
            this.btn_AddLaps,
            this.btn_RemoveLaps2,
            this.btn_RemoveLaps,
            this.btn_ExportCsv,
            this.itemContainer1,
            this.con_SeriesOffset,
            this.itemContainer5,
            this.itemContainer51,
            this.btn_CoastLengthKPI});
            this.ribbonBar1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY";
            this.ribbonBar1.Location = new System.Drawing.Point(23, 141);
            this.ribbonBar1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.ribbonBar1.Name = "ribbonBar1";
            this.ribbonBar1.Size = new System.Drawing.Size(1021, 115);
            this.ribbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.ribbonBar1.TabIndex = 0;
            this.ribbonBar1.Text = "Options";
            this.ribbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_AddLiveFollow
            // 
            this.btn_AddLiveFollow.Image = Properties.Resources.Add_48;
            this.btn_AddLiveFollow.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_AddLiveFollow.Name = "btn_AddLiveFollow";
            this.btn_AddLiveFollow.SubItemsExpandWidth = 14;
            this.btn_AddLiveFollow.Text = "Add Live Follow";
            this.btn_AddLiveFollow.Click += new System.EventHandler(this.btn_AddLiveFollow_Click);
            // 
            // btn_AddLaps
            // 
            this.btn_AddLaps.Image = Properties.Resources.Add_48;
            this.btn_AddLaps.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_AddLaps.Name = "btn_AddLaps";
            this.btn_AddLaps.SubItemsExpandWidth = 14;
            this.btn_AddLaps.Text = "Add Laps";
            this.btn_AddLaps.Click += new System.EventHandler(this.btn_AddLaps_Click);
            // 
            // btn_RemoveLaps2
            // 
            this.btn_RemoveLaps2.Image = Properties.Resources.Delete_48;
            this.btn_RemoveLaps2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_RemoveLaps2.Name = "btn_RemoveLaps2";
            this.btn_RemoveLaps2.SubItemsExpandWidth = 14;
            this.btn_RemoveLaps2.Text = "Remove Selections";
            this.btn_RemoveLaps2.Click += new System.EventHandler(this.btn_RemoveLaps2_Click);
            // 
            // btn_RemoveLaps
            // 
            this.btn_RemoveLaps.Image = Properties.Resources.Delete_48;
            this.btn_RemoveLaps.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_RemoveLaps.Name = "btn_RemoveLaps";
            this.btn_RemoveLaps.SubItemsExpandWidth = 14;
            this.btn_RemoveLaps.Text = "Remove Laps";
            this.btn_RemoveLaps.Visible = false;
            this.btn_RemoveLaps.Click += new System.EventHandler(this.btn_RemoveLaps_Click);
            // 
            // btn_ExportCsv
            // 
            this.btn_ExportCsv.Image = Properties.Resources.CSVFileIcon_48;
            this.btn_ExportCsv.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_ExportCsv.Name = "btn_ExportCsv";
            this.btn_ExportCsv.SubItemsExpandWidth = 14;
            this.btn_ExportCsv.Text = "Export\r\nCSV";
            this.btn_ExportCsv.Click += new System.EventHandler(this.btn_ExportCsv_Click);
            // 
            // itemContainer1
            // 
            this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer1.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer2,
            this.itemContainer21,
            this.chb_ShowAverages});
            this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer2
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem1,
            this.cmb_PlotMode});
            this.itemContainer2.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer21
            // 
            this.itemContainer21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer21.Name = "itemContainer21";
            this.itemContainer21.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lbl_gpsType,
            this.cmb_GPSType});
            this.itemContainer21.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem1
            // 
            this.labelItem1.Name = "labelItem1";
            this.labelItem1.Text = "Plot Mode";
            this.labelItem1.Width = 70;
            // 
            // cmb_PlotMode
            // 
            this.cmb_PlotMode.ComboWidth = 100;
            this.cmb_PlotMode.DropDownHeight = 106;
            this.cmb_PlotMode.DropDownWidth = 100;
            this.cmb_PlotMode.GlobalItem = false;
            this.cmb_PlotMode.ItemHeight = 18;
            this.cmb_PlotMode.Name = "cmb_PlotMode";
            this.cmb_PlotMode.Text = "comboBoxItem1";
            // 
            // lbl_gpsType
            // 
            this.lbl_gpsType.Name = "labelItemGPSType";
            this.lbl_gpsType.Text = "GPS Type";
            this.lbl_gpsType.Width = 70;
            // 
            // cmb_GPSType
            // 
            this.cmb_GPSType.ComboWidth = 100;
            this.cmb_GPSType.DropDownHeight = 106;
            this.cmb_GPSType.DropDownWidth = 100;
            this.cmb_GPSType.GlobalItem = false;
            this.cmb_GPSType.Name = "cmb_PlotMode";
            this.cmb_GPSType.Text = "cmb_GPSType";
            // 
            // chb_ShowAverages
            // 
            this.chb_ShowAverages.GlobalItem = false;
            this.chb_ShowAverages.Name = "chb_ShowAverages";
            this.chb_ShowAverages.Text = "Show Averages";
            this.chb_ShowAverages.Visible = false;
            // 
            // con_SeriesOffset
            // 
            this.con_SeriesOffset.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.con_SeriesOffset.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.con_SeriesOffset.Name = "con_SeriesOffset";
            this.con_SeriesOffset.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lbl_SelectedSeriesName,
            this.itemContainer4,
            this.itemContainer3});
            this.con_SeriesOffset.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.con_SeriesOffset.Visible = false;
            // 
            // lbl_SelectedSeriesName
            // 
            this.lbl_SelectedSeriesName.Name = "lbl_SelectedSeriesName";
            this.lbl_SelectedSeriesName.Text = "SERIES NAME";
            this.lbl_SelectedSeriesName.TextAlignment = System.Drawing.StringAlignment.Center;
            // 
            // itemContainer4
            // 
            this.itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer4.Name = "itemContainer4";
            this.itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem3,
            this.btn_DecreaseOffset,
            this.btn_IncreaseOffset});
            this.itemContainer4.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem3
            // 
            this.labelItem3.Name = "labelItem3";
            this.labelItem3.Text = "Offset";
            // 
            // btn_DecreaseOffset
            // 
            this.btn_DecreaseOffset.GlobalItem = false;
            this.btn_DecreaseOffset.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far;
            this.btn_DecreaseOffset.Name = "btn_DecreaseOffset";
            this.btn_DecreaseOffset.Text = "  -  ";
            this.btn_DecreaseOffset.Click += new System.EventHandler(this.btn_DecreaseOffset_Click);
            // 
            // btn_IncreaseOffset
            // 
            this.btn_IncreaseOffset.GlobalItem = false;
            this.btn_IncreaseOffset.Name = "btn_IncreaseOffset";
            this.btn_IncreaseOffset.Text = "  +  ";
            this.btn_IncreaseOffset.Click += new System.EventHandler(this.btn_IncreaseOffset_Click);
            // 
            // itemContainer3
            // 
            this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer3.HorizontalItemAlignment = DevComponents.DotNetBar.eHorizontalItemsAlignment.Center;
            this.itemContainer3.Name = "itemContainer3";
            this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_Reset});
            this.itemContainer3.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_Reset
            // 
            this.btn_Reset.GlobalItem = false;
            this.btn_Reset.ItemAlignment = DevComponents.DotNetBar.eItemAlignment.Far;
            this.btn_Reset.Name = "btn_Reset";
            this.btn_Reset.Text = "Reset";
            this.btn_Reset.Click += new System.EventHandler(this.btn_Reset_Click);
            // 
            // itemContainer5
            // 
            this.itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer5.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer5.Name = "itemContainer5";
            this.itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer6,
            this.itemContainer61,
            this.itemContainer7});
            this.itemContainer5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer6
            // 
            this.itemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer6.Name = "itemContainer6";
            this.itemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_ShowBestLap});
            this.itemContainer6.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer61
            // 
            this.itemContainer61.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer61.Name = "itemContainer61";
            this.itemContainer61.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_BlackBackground});
            this.itemContainer61.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // chb_ShowBestLap
            // 
            this.chb_ShowBestLap.GlobalItem = false;
            this.chb_ShowBestLap.Name = "chb_ShowBestLap";
            this.chb_ShowBestLap.Text = "Show Best Lap";
            // 
            // chb_BlackBackground
            // 
            this.chb_BlackBackground.GlobalItem = false;
            this.chb_BlackBackground.Name = "chb_BlackBackground ";
            this.chb_BlackBackground.Text = "Black Background";
            // 
            // itemContainer7
            // 
            this.itemContainer7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer7.Name = "itemContainer7";
            this.itemContainer7.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem2,
            this.tb_MinCoastRequired});
            this.itemContainer7.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem2
            // 
            this.labelItem2.Name = "labelItem2";
            this.labelItem2.Text = "Save lap minimum coast required [m]";
            // 
            // tb_MinCoastRequired
            // 
            this.tb_MinCoastRequired.GlobalItem = false;
            this.tb_MinCoastRequired.Name = "tb_MinCoastRequired";
            this.tb_MinCoastRequired.Text = "textBoxItem1";
            this.tb_MinCoastRequired.TextBoxWidth = 50;
            // 
            // itemContainer8
            // 
            this.itemContainer8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer8.Name = "itemContainer8";
            this.itemContainer8.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem4,
            this.tb_EnforcedMaxYAxis});
            this.itemContainer8.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer81
            // 
            this.itemContainer81.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer81.Name = "itemContainer81";
            this.itemContainer81.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem41,
            this.tb_MaxAccThreshold});
            this.itemContainer81.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer82
            // 
            this.itemContainer82.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer82.Name = "itemContainer82";
            this.itemContainer82.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.chb_FilterSpeed});
            this.itemContainer82.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // itemContainer83
            // 
            this.itemContainer83.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer83.Name = "itemContainer83";
            this.itemContainer83.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.labelItem42,
            this.tb_SpeedFilterWindowSize});
            this.itemContainer83.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // labelItem4
            // 
            this.labelItem4.Name = "labelItem4";
            this.labelItem4.Text = "Y Axis Auto Scale Max";
            this.labelItem4.Width = 135;
            // 
            // labelItem41
            // 
            this.labelItem41.Name = "labelItem41";
            this.labelItem41.Text = "Max Acc Threshold [g]";
            this.labelItem41.Width = 135;
            // 
            // labelItem42
            // 
            this.labelItem42.Name = "labelItem42";
            this.labelItem42.Text = "Speed Filter Window Size";
            this.labelItem42.Width = 135;
            // 
            // tb_EnforcedMaxYAxis
            // 
            this.tb_EnforcedMaxYAxis.GlobalItem = false;
            this.tb_EnforcedMaxYAxis.Name = "tb_EnforcedMaxYAxis";
            this.tb_EnforcedMaxYAxis.Text = "textBoxItem1";
            this.tb_EnforcedMaxYAxis.TextBoxWidth = 50;
            // 
            // tb_MaxAccThreshold
            // 
            this.tb_MaxAccThreshold.GlobalItem = false;
            this.tb_MaxAccThreshold.Name = "tb_MaxAccThreshold";
            this.tb_MaxAccThreshold.Text = "textBoxItem1";
            this.tb_MaxAccThreshold.TextBoxWidth = 50;
            // 
            // tb_SpeedFilterWindowSize
            // 
            this.tb_SpeedFilterWindowSize.GlobalItem = false;
            this.tb_SpeedFilterWindowSize.Name = "tb_MaxAccThreshold";
            this.tb_SpeedFilterWindowSize.Text = "textBoxItem1";
            this.tb_SpeedFilterWindowSize.TextBoxWidth = 50;
            // 
            // itemContainer84
            // 
            this.itemContainer84.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer84.Name = "itemContainer84";
            this.itemContainer84.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lbl_GpsSampleRate,
            this.tb_GpsSampleRate});
            this.itemContainer84.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // lbl_GpsSampleRate
            // 
            this.lbl_GpsSampleRate.Name = "lbl_GpsSampleRate";
            this.lbl_GpsSampleRate.Text = "GPS Sample Rate [Hz]";
            this.lbl_GpsSampleRate.Width = 135;
            // 
            // tb_GpsSampleRate
            // 
            this.tb_GpsSampleRate.GlobalItem = false;
            this.tb_GpsSampleRate.Name = "tb_GpsSampleRate";
            this.tb_GpsSampleRate.Text = "textBoxItem1";
            this.tb_GpsSampleRate.TextBoxWidth = 50;
            // 
            // chb_FilterSpeed
            // 
            this.chb_FilterSpeed.GlobalItem = false;
            this.chb_FilterSpeed.Name = "chb_FilterSpeed";
            this.chb_FilterSpeed.Text = "Filter Speed";
            // 
            // itemContainer51
            // 
            this.itemContainer51.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer51.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer51.Name = "itemContainer51";
            this.itemContainer51.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer8,
            this.itemContainer81,
            this.itemContainer82,
            this.itemContainer83,
            this.itemContainer84});
            this.itemContainer51.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // 
            // btn_CoastLengthKPI
            // 
            this.btn_CoastLengthKPI.Image = Properties.Resources.GraphIcon_36;
            this.btn_CoastLengthKPI.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_CoastLengthKPI.Name = "btn_CoastLengthKPI";
            this.btn_CoastLengthKPI.SubItemsExpandWidth = 14;
            this.btn_CoastLengthKPI.Text = "Coast Length Variation";
            this.btn_CoastLengthKPI.Click += new System.EventHandler(this.btn_CoastLengthKPI_Click);
            // 
            // expandableSplitter1
            // 
            this.expandableSplitter1.BackColor = System.Drawing.Color.FromArgb(227, 239, 255);
            this.expandableSplitter1.BackColor2 = System.Drawing.Color.FromArgb(101, 147, 207);
            this.expandableSplitter1.BackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.expandableSplitter1.BackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground;
            this.expandableSplitter1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.expandableSplitter1.ExpandableControl = this.panel1;
            this.expandableSplitter1.ExpandFillColor = System.Drawing.Color.FromArgb(101, 147, 207);
            this.expandableSplitter1.ExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.expandableSplitter1.ExpandLineColor = System.Drawing.Color.FromArgb(0, 0, 0);
            this.expandableSplitter1.ExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter1.ForeColor = System.Drawing.Color.Black;
            this.expandableSplitter1.GripDarkColor = System.Drawing.Color.FromArgb(0, 0, 0);
            this.expandableSplitter1.GripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter1.GripLightColor = System.Drawing.Color.FromArgb(227, 239, 255);
            this.expandableSplitter1.GripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.expandableSplitter1.HotBackColor = System.Drawing.Color.FromArgb(252, 151, 61);
            this.expandableSplitter1.HotBackColor2 = System.Drawing.Color.FromArgb(255, 184, 94);
            this.expandableSplitter1.HotBackColor2SchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground2;
            this.expandableSplitter1.HotBackColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemPressedBackground;
            this.expandableSplitter1.HotExpandFillColor = System.Drawing.Color.FromArgb(101, 147, 207);
            this.expandableSplitter1.HotExpandFillColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.expandableSplitter1.HotExpandLineColor = System.Drawing.Color.FromArgb(0, 0, 0);
            this.expandableSplitter1.HotExpandLineColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText;
            this.expandableSplitter1.HotGripDarkColor = System.Drawing.Color.FromArgb(101, 147, 207);
            this.expandableSplitter1.HotGripDarkColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2;
            this.expandableSplitter1.HotGripLightColor = System.Drawing.Color.FromArgb(227, 239, 255);
            this.expandableSplitter1.HotGripLightColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarBackground;
            this.expandableSplitter1.Location = new System.Drawing.Point(0, 396);
            this.expandableSplitter1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.expandableSplitter1.Name = "expandableSplitter1";
            this.expandableSplitter1.Size = new System.Drawing.Size(1149, 7);
            this.expandableSplitter1.Style = DevComponents.DotNetBar.eSplitterStyle.Office2007;
            this.expandableSplitter1.TabIndex = 1;
            this.expandableSplitter1.TabStop = false;
            // 
            // panel1
            // 
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 403);
            this.panel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(1149, 115);
            this.panel1.TabIndex = 2;
            // 
            // panel2
            // 
            this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(1149, 396);
            this.panel2.TabIndex = 3;
            // 
            // GpsSpeedTraceControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.ribbonBar1);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.expandableSplitter1);
            this.Controls.Add(this.panel1);
            this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.Name = "GpsSpeedTraceControl";
            this.Size = new System.Drawing.Size(1149, 518);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
