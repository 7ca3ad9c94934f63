/*
 * Shows live per-car timing data as a scatter graph inside a worksheet, with user-selectable X and
 * Y quantities, an optional reference car whose values are subtracted from every other car, and
 * track-status annotations. Update messages arrive through ReceiveUIUpdateMessage, either directly
 * or from the shared data cache. HandleCacheMessage routes them by type to handlers that let each
 * ScatterPlotCarItem update its stored points. Afterwards either one reference number is appended
 * to the plotted series or all series are rebuilt, and a throttled redraw follows. Setters bound
 * to ribbon items change axis modes, delta options and series layout, and each one recomputes
 * points before redrawing. Settings round-trip through SaveToXML and LoadFromXML, and both
 * CloseWorksheet and Dispose end in CleanupResources, which does its work only once.
 */
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Layout;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core;
using BrivoVik.Core.Definitions;
using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.Helpers;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;
using BrivoVik.Desktop.Definitions.PlugInFramework;
using BrivoVik.Desktop.Definitions.Worksheet;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using BrivoVik.WinFormsControls.Properties;
using BrivoVik.WinFormsControls.Workbook;
using OxyPlot;
using OxyPlot.Annotations;
using OxyPlot.Axes;
using OxyPlot.Series;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Timer = System.Windows.Forms.Timer;

namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot
{
    /// <summary>
    /// Implements the worksheet, filtering, report-export, argument-receiving and data-cache
    /// subscriber contracts. Several members that have nothing to contribute return null, a
    /// constant or an empty body.
    /// </summary>
    public class ScatterPlotUserControl : UserControl, IWorksheetControlInternal, IFilterableControl, INotifyPropertyChanged, IReportJsonChartProvider, IArgsReceiverWorksheet, IScatterPlotDataCacheSubscriber
    {
        #region Data

        /// <summary>
        /// Owns the plotted series, axes and annotations. CleanupResources shuts it down and sets
        /// it to null, so code that can run after cleanup must not assume it exists.
        /// </summary>
        protected RennoFen _scatterGraph = new RennoFen();
        /// <summary>
        /// The same list instance is handed to the UICarManager in the constructor, which fills it
        /// through GetCarItem, so it has to be cleared in place and never reassigned.
        /// </summary>
        protected List<ScatterPlotCarItem> _cars = new List<ScatterPlotCarItem>();
        /// <summary>
        /// Cars kept across a reset message. When a car with a matching CarID is created again,
        /// GetCarItem reuses its driver lookup and copies its series options. The car manager's
        /// dispose callback skips these cars, and CloseWorksheet disposes them.
        /// </summary>
        protected List<ScatterPlotCarItem> _previousCars = new List<ScatterPlotCarItem>();
        /// <summary>
        /// Each segment owns one annotation. The list is the source RefreshAnnotations uses after
        /// the graph's annotations are cleared, so a segment stays here even while ShowTrackStatus
        /// is off.
        /// </summary>
        private List<TrackStatusSegment> _trackStatusSegments = new List<TrackStatusSegment>();
        /// <summary>
        /// Chooses which axis modes and series-setting defaults apply. It changes only in
        /// SwitchMode, which returns early when the value is already set.
        /// </summary>
        private Globals.GraphType _graphType;
        private FilterObject _filterObject = new FilterObject();
        /// <summary>
        /// X and Y mode lists. The combo boxes receive copies made with ToList, so after changing a
        /// list its combo box DataSource has to be reassigned to show the change.
        /// </summary>
        protected List<ScatterPlotDataType> _graphModes = new List<ScatterPlotDataType>();
        protected List<ScatterPlotDataType> _yGraphModes = new List<ScatterPlotDataType>();
        protected RennoFenAxisLimitsController _axisLimitsController;
        protected RennoFenBasicControls _basicControls;
        protected RennoFenBasicCSVExporter _csvExporter;
        protected UICarManager<ScatterPlotCarItem> _carManager;
        private RennoFenLegendController _legendController;
        protected ScatterPlotDataType _xAxisMode;
        protected ScatterPlotDataType _yAxisMode;
        /// <summary>
        /// Axis ids read from XML are held here rather than applied at once, because sector and
        /// speed modes only exist after a track message. RestoreSavedAxisModes and
        /// HandleTrackUIUpdateMessage both resolve them.
        /// </summary>
        private string _loadedXAxisId;
        private string _loadedYAxisId;
        /// <summary>
        /// Coalesces non-forced refreshes from RefreshGraph. It starts disabled, and each deferred
        /// request restarts its one-second countdown.
        /// </summary>
        private Timer _refreshThrottleTimer = new Timer() { Interval = (int)TimeSpan.FromSeconds(1).TotalMilliseconds, Enabled = false };
        /// <summary>
        /// True while a deferred redraw is waiting. The timer tick redraws only while this is set,
        /// and a forced refresh clears it.
        /// </summary>
        private bool _pendingRefresh;
        /// <summary>
        /// Series settings loaded from XML, keyed by car ID. They are applied when a car with that
        /// ID is created in GetCarItem, is added in HandleCarUIUpdateMessage, or already exists at
        /// the end of LoadFromXML.
        /// </summary>
        private Dictionary<string, IPlotSeriesSettingsContainer> _loadedSeries = new Dictionary<string, IPlotSeriesSettingsContainer>();

        /// <summary>
        /// The car object matching _referenceCarNumber. It stays null until a car with that ID
        /// exists, and a null value here switches the whole graph to absolute values.
        /// </summary>
        private ScatterPlotCarItem _referenceCar;
        /// <summary>
        /// The user-entered ID. It survives reset messages and XML loads, so the reference car can
        /// be matched again whenever that car is created.
        /// </summary>
        private string _referenceCarNumber;
        /// <summary>
        /// Makes DisposeAdditional act only once per control, even if Dispose is called again.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// Set at the start of CleanupResources so that the queued call from CloseWorksheet and a
        /// later Dispose do not release the same objects twice.
        /// </summary>
        private bool _cleanupDone;

        /// <summary>
        /// Detaches event handlers, stops the throttle timer and releases the controllers and the
        /// graph. After it has run, GetRibbonBar returns an empty array because the controllers it
        /// would hand out are null.
        /// </summary>
        private void CleanupResources()
        {
            if (_cleanupDone)
                return;
            _cleanupDone = true;

            // The static options event holds a reference to this control, so it is detached first.
            // Otherwise colour changes would keep calling into a closed control.
            WinFormsControlsUserOptions.TrackStatusColoursChanged -= OnTrackStatusColoursChanged;
            _filterObject.FilterChanged -= _filterObject_FilterChanged;
            _filterObject.Dispose();

            _refreshThrottleTimer.Tick -= _refreshThrottleTimer_Tick;
            _refreshThrottleTimer.Stop();
            _refreshThrottleTimer.Dispose();

            if (_legendController != null)
            {
                _legendController.RefreshChart -= _legendController_RefreshChart;
                _legendController.Dispose();
                _legendController = null;
            }

            if (_axisLimitsController != null)
            {
                // The axis limits controller was subscribed with the legend controller's handler
                // in the constructor, so the same handler is removed here.
                _axisLimitsController.RefreshChart -= _legendController_RefreshChart;
                _axisLimitsController.Dispose();
                _axisLimitsController = null;
            }

            if (_basicControls != null)
            {
                _basicControls.Dispose();
                _basicControls = null;
            }

            if (_csvExporter != null)
            {
                _csvExporter.Dispose();
                _csvExporter = null;
            }

            // The graph is shut down before it is disposed and then set to null. Later calls such
            // as CloseWorksheet's null check rely on that null.
            if (_scatterGraph != null)
            {
                _scatterGraph.Shutdown();
                _scatterGraph.Dispose();
                _scatterGraph = null;
            }

            _carManager = null;
            GC.Collect();
        }

        /// <summary>
        /// Bound to the reference-car text box, which pushes every change of its text.
        /// </summary>
        public string ReferenceCarNumber
        {
            get
            {
                return _referenceCarNumber;
            }
            // Setting the number looks up the matching car at once. With no match, _referenceCar
            // becomes null and the graph shows absolute values until GetCarItem creates that car.
            // Both axes are put back on autoscale so they fit the switch between absolute and
            // delta values, and the redraw is immediate.
            set
            {
                if (_referenceCarNumber == value)
                    return;

                _referenceCarNumber = value;
                OnPropertyChanged(new(nameof(ReferenceCarNumber)));

                // Exact, case-sensitive match on CarID; the first car that matches wins.
                _referenceCar = _cars.FirstOrDefault(x => x.CarID == _referenceCarNumber);
                UpdateReferenceDeltaOptionsVisibility();
                SetGraphTitle();
                RefreshDataPoints();

                _scatterGraph.AutoScaleXAxis = true;
                _scatterGraph.AutoScaleYAxis = true;
                RefreshGraph(true);
            }
        }

        /// <summary>
        /// When true, every driver gets a series, and delta mode is off even if a reference car is
        /// set. That is why IsDeltaMode and ShouldUsePercentDelta notifications are raised here as
        /// well.
        /// </summary>
        public bool OneSeriesPerDriver
        {
            get
            {
                return _oneSeriesPerDriver;
            }
            set
            {
                if (value == _oneSeriesPerDriver)
                    return;

                _oneSeriesPerDriver = value;
                OnPropertyChanged(new(nameof(IsDeltaMode)));
                OnPropertyChanged(new(nameof(ShouldUsePercentDelta)));
                OnPropertyChanged(new(nameof(OneSeriesPerDriver)));
                // Driver-name choices are offered in the filter only while series are split per
                // driver.
                _filterObject.ShowDriverNameSelections = _oneSeriesPerDriver;
                UpdateReferenceDeltaOptionsVisibility();
                SetGraphTitle();

                // The plotted series list itself changes between per-car and per-driver series, so
                // it is rebuilt here, not only the points. The redraw is immediate.
                RefreshFilterInternal(true);
            }
        }

        /// <summary>
        /// The mode of the X Axis.
        /// </summary>
        public ScatterPlotDataType XAxisMode
        {
            get
            {
                return _xAxisMode;
            }
            // Each car re-derives its stored points for the new pair of modes first. Then the
            // title, the time or number axis format and the track-status annotations are updated,
            // because their placement depends on the X mode's TrackStatusMode. Only after that are
            // the plotted series refilled and redrawn.
            set
            {
                if (_xAxisMode == value)
                    return;

                _xAxisMode = value;
                OnPropertyChanged(new(nameof(XAxisModeId)));
                OnPropertyChanged(new(nameof(XAxisMode)));

                foreach (var car in _cars)
                {
                    car.UpdateAxesModes(_xAxisMode, _yAxisMode);
                }

                SetGraphTitle();
                SetupXAxis();
                UpdateTrackStatusAnnotations();
                RefreshDataPoints();
                RefreshGraph(true);
            }
        }

        /// <summary>
        /// The mode of the y-axis.
        /// </summary>
        public ScatterPlotDataType YAxisMode
        {
            get
            {
                return _yAxisMode;
            }
            // A descending mode flips each car's sort direction before UpdateAxesModes runs with
            // false as its last argument. Regressions are then recalculated only if at least one
            // car was showing one before the change.
            set
            {
                if (_yAxisMode == value)
                    return;

                _yAxisMode = value;
                OnPropertyChanged(new(nameof(YAxisModeId)));
                OnPropertyChanged(new(nameof(YAxisMode)));

                // Captured before the cars are updated, so the check reflects what was visible
                // under the previous Y mode.
                var anyRaiseVisible = _cars.Any(car => car.IsRegressionVisible());

                foreach (var car in _cars)
                {
                    // A null Y mode leaves each car's sort direction unchanged.
                    if (_yAxisMode != null)
                        car.ChangeSortDirection(!_yAxisMode.IsDescendingRA);
                    car.UpdateAxesModes(_xAxisMode, _yAxisMode, false);
                }

                if (anyRaiseVisible)
                {
                    foreach (var car in _cars)
                    {
                        car.RecalculateRegressions();
                    }
                }

                SetGraphTitle();
                RefreshDataPoints();
                RefreshGraph(true);
            }
        }

        /// <summary>
        /// Bridge for the X combo box binding, which works on ids. An unknown id falls back to the
        /// first X mode; for example, an id missing from a list that starts with LapTime selects
        /// LapTime. The change notification is raised even when no mode could be chosen, so the
        /// combo box reads the value back.
        /// </summary>
        public string XAxisModeId
        {
            get
            {
                return _xAxisMode?.Id;
            }
            set
            {
                if (string.Equals(XAxisModeId, value, StringComparison.Ordinal))
                    return;

                if (_xAxisMode?.Id == value)
                {
                    OnPropertyChanged(new(nameof(XAxisModeId)));
                    return;
                }

                // An empty _graphModes gives null here, and the setter is then skipped.
                ScatterPlotDataType mode = _graphModes.FirstOrDefault(x => x.Id == value) ?? _graphModes.FirstOrDefault();
                if (mode != null)
                {
                    XAxisMode = mode;
                }

                OnPropertyChanged(new(nameof(XAxisModeId)));
            }
        }

        /// <summary>
        /// Same rules as XAxisModeId, but the search and the fallback use _yGraphModes, which can
        /// differ from the X list in RaisingAverage mode.
        /// </summary>
        public string YAxisModeId
        {
            get
            {
                return _yAxisMode?.Id;
            }
            set
            {
                if (string.Equals(YAxisModeId, value, StringComparison.Ordinal))
                    return;

                if (_yAxisMode?.Id == value)
                {
                    OnPropertyChanged(new(nameof(YAxisModeId)));
                    return;
                }

                ScatterPlotDataType mode = _yGraphModes.FirstOrDefault(x => x.Id == value) ?? _yGraphModes.FirstOrDefault();
                if (mode != null)
                {
                    YAxisMode = mode;
                }

                OnPropertyChanged(new(nameof(YAxisModeId)));
            }
        }

        /// <summary>
        /// Entry point for incremental updates. A reference number of -1 means no single point was
        /// named, so every series is rebuilt. Otherwise the car and the named driver get just that
        /// point. The average series are not appended to: for each enabled average,
        /// RefreshDataPoints rebuilds the car-level series of every car, and the driver-level
        /// series of the named driver, or of all drivers when driverId is null or empty.
        /// </summary>
        public void RefreshSingleDataPoint(ScatterPlotCarItem updatedCar, int referenceNumber, string driverId)
        {
            if (referenceNumber == -1)
            {
                RefreshDataPoints();
                return;
            }

            // Only driver series whose key equals driverId receive the point here.
            RefreshSingleDataPoint(updatedCar, x => x.CarSeries, x => x.DriverLookup.Where(a => a.Key == driverId).Select(b => b.Value.Series).ToList(), referenceNumber);

            var refreshAllDrivers = string.IsNullOrEmpty(driverId);

            if (updatedCar.IsRaisingAverageEnabled())
            {
                RefreshDataPoints(x => x.CarRaisingAverageSeries, x => x.DriverLookup.Where(a => refreshAllDrivers || (a.Key == driverId)).Select(b => b.Value.RaisingAverageSeries).ToList());
            }

            if (updatedCar.IsMovingAverageEnabled())
            {
                RefreshDataPoints(x => x.CarMovingAverageSeries, x => x.DriverLookup.Where(a => refreshAllDrivers || (a.Key == driverId)).Select(b => b.Value.MovingAverageSeries).ToList());
            }
        }

        /// <summary>
        /// Refreshes the specified series container with the specified reference number.
        /// </summary>
        /// <param name="seriesContainer">The series container.</param>
        /// <param name="referenceNumber">The reference number.</param>
        public void RefreshSingleDataPoint(SeriesContainer seriesContainer, int referenceNumber)
        {
            // Appends the stored point with this reference number to the end of the plotted
            // series; nothing already plotted is removed or replaced. If no stored point has that
            // number, nothing is added. A stored point with a missing coordinate becomes
            // DataPoint.Undefined rather than being skipped.
            var lastPoint = seriesContainer.DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceNumber);

            if (lastPoint == null)
            {
                return;
            }

            if (lastPoint.IsDefined())
            {
                seriesContainer.AddPointToSeries(new DataPoint(lastPoint.X.Value, lastPoint.Y.Value));
            }
            else
            {
                seriesContainer.AddPointToSeries(DataPoint.Undefined);
            }
        }

        /// <summary>
        /// Refreshes the series by the specified updated laps referenceNumber.
        /// </summary>
        /// <param name="updatedCar">The updated car.</param>
        /// <param name="seriesContainerSelector">The series container.</param>
        /// <param name="driverSeriesContainerSelector"></param>
        /// <param name="referenceNumber">The updated laps referenceNumber.</param>
        public void RefreshSingleDataPoint(ScatterPlotCarItem updatedCar, Func<ScatterPlotCarItem, SeriesContainer> seriesContainerSelector, Func<ScatterPlotCarItem, List<SeriesContainer>> driverSeriesContainerSelector,
            int referenceNumber)
        {
            if (updatedCar == _referenceCar && !OneSeriesPerDriver)
            {
                var referenceSeriesContainer = seriesContainerSelector.Invoke(updatedCar);

                var referenceDataPoint = referenceSeriesContainer.DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceNumber);

                if (referenceDataPoint == null)
                {
                    return;
                }

                if (!referenceDataPoint.IsDefined())
                {
                    referenceSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                }
                else
                {
                    // The reference car is drawn along Y = 0, so each other car's height is its
                    // distance from the reference.
                    referenceSeriesContainer.AddPointToSeries(new DataPoint(referenceDataPoint.X.Value, 0));
                }

                // A car with no stored point for this reference number gets nothing appended. A
                // car whose point, or the reference point, is undefined gets a gap.
                foreach (var car in _cars.Where(x => x != _referenceCar))
                {
                    var carSeriesContainer = seriesContainerSelector.Invoke(car);
                    var dataPoint = carSeriesContainer.DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceNumber);
                    if (dataPoint != null)
                    {
                        if (!referenceDataPoint.IsDefined() || !dataPoint.IsDefined())
                        {
                            carSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                            continue;
                        }
                        else
                        {
                            double delta;
                            // Example in absolute mode: a reference value of 92.4 and a car value
                            // of 93.1 plot at 0.7. With percent delta on, the same pair plots at
                            // about 0.76.
                            if (TryGetDeltaValue(dataPoint.Y.Value, referenceDataPoint.Y.Value, out delta))
                            {
                                carSeriesContainer.AddPointToSeries(new DataPoint(dataPoint.X.Value, delta));
                            }
                            else
                            {
                                carSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                            }
                        }
                    }
                }
            }
            else if (_referenceCar == null || OneSeriesPerDriver)
            {
                RefreshSingleDataPoint(seriesContainerSelector.Invoke(updatedCar), referenceNumber);
                foreach (var driverSeries in driverSeriesContainerSelector.Invoke(updatedCar))
                {
                    RefreshSingleDataPoint(driverSeries, referenceNumber);
                }
            }
            else
            {
                var referenceSeriesContainer = seriesContainerSelector.Invoke(updatedCar);

                var referenceDataPoint = referenceSeriesContainer.DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceNumber);

                if (referenceDataPoint == null)
                {
                    return;
                }

                // Values of the two cars are paired only through equal reference numbers. If
                // either car lacks the number, nothing is appended.
                var referenceCarDataPoint = seriesContainerSelector.Invoke(_referenceCar).DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceNumber);

                if (referenceCarDataPoint == null)
                {
                    return;
                }

                // An undefined value on either side appends a gap, which keeps one plotted entry
                // for each update.
                if (!referenceCarDataPoint.IsDefined() || !referenceDataPoint.IsDefined())
                {
                    referenceSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                    return;
                }
                else
                {
                    double delta;
                    if (TryGetDeltaValue(referenceDataPoint.Y.Value, referenceCarDataPoint.Y.Value, out delta))
                    {
                        referenceSeriesContainer.AddPointToSeries(new DataPoint(referenceDataPoint.X.Value, delta));
                    }
                    else
                    {
                        referenceSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes the data points.
        /// </summary>
        public void RefreshDataPoints()
        {
            RefreshDataPoints(x => x.CarSeries, x => x.DriverLookup.Values.Select(a => a.Series).ToList());
            RefreshDataPoints(x => x.CarRaisingAverageSeries, x => x.DriverLookup.Values.Select(a => a.RaisingAverageSeries).ToList());
            RefreshDataPoints(x => x.CarMovingAverageSeries, x => x.DriverLookup.Values.Select(a => a.MovingAverageSeries).ToList());
        }

        /// <summary>
        /// Refreshes the date points.
        /// </summary>
        /// <param name="seriesContainer">The series container.</param>
        public void RefreshDataPoints(SeriesContainer seriesContainer)
        {
            seriesContainer.ClearAllSeries();
            foreach (var point in seriesContainer.DataPoints)
            {
                if (!point.IsDefined())
                {
                    seriesContainer.AddPointToSeries(DataPoint.Undefined);
                }
                else
                {
                    seriesContainer.AddPointToSeries(new DataPoint(point.X.Value, point.Y.Value));
                }
            }
        }

        /// <summary>
        /// Refreshes the series.
        /// </summary>
        /// <param name="seriesContainerSelector">The series container selector.</param>
        /// <param name="driverSeriesContainerSelector"></param>
        public void RefreshDataPoints(Func<ScatterPlotCarItem, SeriesContainer> seriesContainerSelector, Func<ScatterPlotCarItem, List<SeriesContainer>> driverSeriesContainerSelector)
        {
            if (_referenceCar == null || OneSeriesPerDriver)
            {
                foreach (var seriesContainer in _cars)
                {
                    RefreshDataPoints(seriesContainerSelector.Invoke(seriesContainer));
                    foreach (var driverSeries in driverSeriesContainerSelector.Invoke(seriesContainer))
                    {
                        RefreshDataPoints(driverSeries);
                    }
                }
            }
            else
            {
                foreach (var seriesContainer in _cars)
                {
                    // Every car's plotted series is emptied before the loop, because the loop
                    // below only appends.
                    seriesContainerSelector.Invoke(seriesContainer).ClearAllSeries();
                }

                foreach (var referenceDataPoint in seriesContainerSelector.Invoke(_referenceCar).DataPoints)
                {
                    // Looked up again on each pass; it is the same container for the whole loop.
                    var referenceSeriesContainer = seriesContainerSelector.Invoke(_referenceCar);
                    if (!referenceDataPoint.IsDefined())
                    {
                        referenceSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                    }
                    else
                    {
                        referenceSeriesContainer.AddPointToSeries(new DataPoint(referenceDataPoint.X.Value, 0));
                    }

                    foreach (var car in _cars.Where(x => x != _referenceCar))
                    {
                        var carSeriesContainer = seriesContainerSelector.Invoke(car);

                        // An undefined reference point puts a gap into every other car at that
                        // position. This keeps each car's plotted entries in step with the
                        // reference car's points.
                        if (!referenceDataPoint.IsDefined())
                        {
                            carSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                            continue;
                        }

                        // Each match is a linear search, so the cost grows with the number of
                        // reference points times the number of points each car holds.
                        var dataPoint = carSeriesContainer.DataPoints.FirstOrDefault(x => x.ReferenceNumber == referenceDataPoint.ReferenceNumber);

                        if (dataPoint == null || !dataPoint.IsDefined())
                        {
                            carSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                        }
                        else
                        {
                            double delta;
                            if (TryGetDeltaValue(dataPoint.Y.Value, referenceDataPoint.Y.Value, out delta))
                            {
                                carSeriesContainer.AddPointToSeries(new DataPoint(dataPoint.X.Value, delta));
                            }
                            else
                            {
                                carSeriesContainer.AddPointToSeries(DataPoint.Undefined);
                            }
                        }
                    }
                }
                return;
            }
        }

        #endregion Data

        #region Public Properties

        protected bool _oneSeriesPerDriver;
        private ScatterPlotDataCache _dataCache;

        public FilterObject FilterObject
        {
            get
            {
                return _filterObject;
            }
        }

        public bool IsDeltaMode
        {
            get
            {
                // The same condition guards delta plotting in RefreshDataPoints, percent deltas,
                // the title prefix and the relative-delta checkbox, so these must change together.
                return _referenceCar != null && !OneSeriesPerDriver;
            }
        }

        private bool _showXAsPercentage;
        private bool _showYDeltaAsPercentage;

        /// <summary>
        /// Created in the constructor, after InitializeComponent, and stays null before that.
        /// UpdateReferenceDeltaOptionsVisibility checks for that null.
        /// </summary>
        private CheckBoxItem chb_ShowXAsPercentage;
        private CheckBoxItem chb_ShowYDeltaAsPercentage;

        #endregion Public Properties

        #region Worksheet Functions

        /// <summary>
        /// When called off the UI thread, the close is queued with BeginInvoke and true is returned
        /// before any state is cleared. The control unregisters from the data cache first, so no
        /// new messages arrive while the cars, segments and graph content are emptied. The resource
        /// cleanup itself is queued when a handle exists, so it runs after the current UI message.
        /// </summary>
        public bool CloseWorksheet()
        {
            if (IsDisposed)
            {
                return true;
            }

            if (InvokeRequired)
            {
                BeginInvoke(new Func<bool>(CloseWorksheet));
                return true;
            }

            _dataCache?.UnregisterSubscriber(this);

            _carManager?.HandleResetUIUpdateMessage();

            // Cars in _cars are left to the car manager, which was reset just above. Cars kept
            // from a reset are disposed explicitly below, because the manager's dispose callback
            // skips them.
            _cars.Clear();

            foreach (var car in _previousCars)
            {
                car.Dispose();
            }
            _previousCars.Clear();

            _trackStatusSegments.Clear();
            _loadedSeries.Clear();

            if (_scatterGraph != null)
            {
                _scatterGraph.ClearSeries();
                _scatterGraph.ClearAnnotations();
                _scatterGraph.RefreshChart();
            }

            // Only the car object is dropped; _referenceCarNumber keeps its value.
            _referenceCar = null;

            if (IsDisposed)
            {
                CleanupResources();
                return true;
            }

            if (IsHandleCreated)
            {
                BeginInvoke(new Action(CleanupResources));
            }
            else
            {
                CleanupResources();
            }

            return true;
        }

        #endregion Worksheet Functions

        #region User Option Changes

        /// <summary>
        /// Gets or sets a value indicating whether [show X as percentage].
        /// </summary>
        /// <value><c>true</c> if [show X as percentage]; otherwise, <c>false</c>.</value>
        public bool ShowXAsPercentage
        {
            get
            {
                return _showXAsPercentage;
            }
            // Each car converts its own X values, then the series are refilled and redrawn. The
            // checkbox is shown only in RaisingAverage mode, but the setter acts in any mode.
            set
            {
                if (value == _showXAsPercentage)
                    return;

                _showXAsPercentage = value;
                OnPropertyChanged(new(nameof(ShowXAsPercentage)));

                foreach (var car in _cars)
                {
                    car.ChangeXAxisIsPercent(_showXAsPercentage);
                }

                SetGraphTitle();
                RefreshDataPoints();
                RefreshGraph(true);
            }
        }

        public bool ShowYDeltaAsPercentage
        {
            get
            {
                return _showYDeltaAsPercentage;
            }
            // No per-car conversion is needed, because TryGetDeltaValue computes percentages while
            // the series are refilled. The value has a visible effect only in delta mode, which is
            // why ShouldUsePercentDelta is notified as well.
            set
            {
                if (value == _showYDeltaAsPercentage)
                    return;

                _showYDeltaAsPercentage = value;
                OnPropertyChanged(new(nameof(ShouldUsePercentDelta)));
                OnPropertyChanged(new(nameof(ShowYDeltaAsPercentage)));

                SetGraphTitle();
                RefreshDataPoints();
                RefreshGraph(true);
            }
        }

        private bool _showTrackStatus = true;
        public bool ShowTrackStatus
        {
            get
            {
                return _showTrackStatus;
            }
            // Segments stay in _trackStatusSegments either way; turning the option off only leaves
            // their annotations out of the graph.
            set
            {
                if (value == _showTrackStatus)
                    return;

                _showTrackStatus = value;
                OnPropertyChanged(new(nameof(ShowTrackStatus)));

                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ShowTrackStatus)));

                RefreshAnnotations();
            }
        }

        /// <summary>
        /// Rebuilds the graph's annotations solely from the segment list and redraws immediately.
        /// </summary>
        private void RefreshAnnotations()
        {
            _scatterGraph.ClearAnnotations();

            if (_showTrackStatus)
            {
                foreach (var segment in _trackStatusSegments)
                {
                    _scatterGraph.AddAnnotation(segment.Annotation);
                }
            }

            _scatterGraph.RefreshChart();
        }

        private bool ShouldUsePercentDelta
        {
            get
            {
                return _showYDeltaAsPercentage && _referenceCar != null && !OneSeriesPerDriver;
            }
        }

        /// <summary>
        /// In absolute mode the result is value minus referenceValue and always succeeds. In
        /// percent mode the difference is divided by the reference and multiplied by 100; for
        /// example, 3 against a reference of 4 gives -25. Because double.Epsilon is the smallest
        /// positive double, the zero test catches only an exact zero reference. It then returns
        /// false, and callers plot a gap.
        /// </summary>
        private bool TryGetDeltaValue(double value, double referenceValue, out double deltaValue)
        {
            if (!ShouldUsePercentDelta)
            {
                deltaValue = value - referenceValue;
                return true;
            }

            if (Math.Abs(referenceValue) < double.Epsilon)
            {
                deltaValue = 0;
                return false;
            }

            deltaValue = ((value - referenceValue) / referenceValue) * 100.0;
            return true;
        }

        /// <summary>
        /// Greys out the relative-delta option outside delta mode. Its checked value is kept, and
        /// it takes effect again once delta mode returns.
        /// </summary>
        private void UpdateReferenceDeltaOptionsVisibility()
        {
            if (chb_ShowYDeltaAsPercentage == null)
                return;

            chb_ShowYDeltaAsPercentage.Enabled = _referenceCar != null && !OneSeriesPerDriver;
        }

        /// <summary>
        /// Repositions each annotation for the current X mode's track-status mode. When no X mode
        /// is set, None is used.
        /// </summary>
        private void UpdateTrackStatusAnnotations()
        {
            foreach (var segment in _trackStatusSegments)
            {
                segment.UpdateAnnotation(_xAxisMode?.TrackStatusMode ?? eTrackStatusMode.None);
            }
        }

        /// <summary>
        /// Recolours each segment's annotation and forces an immediate redraw. Besides being
        /// public, it runs whenever the static colour-options event fires.
        /// </summary>
        public void RefreshTrackStatusColours()
        {
            foreach (var segment in _trackStatusSegments)
            {
                segment.RefreshColour();
            }

            RefreshGraph(true);
        }

        private void OnTrackStatusColoursChanged(object sender, EventArgs e)
        {
            RefreshTrackStatusColours();
        }

        #endregion User Option Changes

        #region Initializer

        /// <summary>
        /// Initializes a new instance of the <see cref="ScatterPlotUserControl" /> class.
        /// </summary>
        public ScatterPlotUserControl()
        {
            InitializeComponent();

            WinFormsControlsUserOptions.TrackStatusColoursChanged += OnTrackStatusColoursChanged;

            _filterObject.ShowDriverNameSelections = true;
            _filterObject.ShowDriverRatingSelections = true;

            chb_ShowXAsPercentage = new CheckBoxItem
            {
                Visible = false,
                GlobalItem = false,
                Text = "Show X as %",
                Name = "chb_ShowXAsPercentage"
            };

            // Hidden here; SwitchMode shows it only for RaisingAverage graphs.
            itemContainer3.SubItems.Add(chb_ShowXAsPercentage);

            chb_ShowYDeltaAsPercentage = new CheckBoxItem
            {
                Visible = true,
                GlobalItem = false,
                Text = "Relative Delta (%)",
                Name = "chb_ShowYDeltaAsPercentage"
            };

            itemContainer6.SubItems.Add(chb_ShowYDeltaAsPercentage);

            chb_ShowTrackStatus = new CheckBoxItem
            {
                Visible = true,
                GlobalItem = false,
                Text = "Show Track Status",
                Name = "chb_ShowTrackStatus"
            };

            itemContainer3.SubItems.Add(chb_ShowTrackStatus);

            Dock = DockStyle.Fill;
            Name = "Lap Graph";

            _scatterGraph.Dock = DockStyle.Fill;
            Controls.Add(_scatterGraph);
            // Places the X axis where Y is zero, which in delta mode is the reference car's line.
            _scatterGraph.XAxis.PositionAtZeroCrossing = true;
            // A refresh timer inside the graph, separate from _refreshThrottleTimer. The
            // yellow-flag handler requests redraws through SetTimerRefreshFlag instead of
            // RefreshGraph.
            _scatterGraph.ActivateRefreshTimer(1000);

            _legendController = new RennoFenLegendController(_scatterGraph.PlotModel);
            _legendController.RefreshChart += _legendController_RefreshChart;

            _axisLimitsController = new RennoFenAxisLimitsController(_scatterGraph);
            // Shares the legend controller's handler, so refresh events from either controller
            // re-apply the axis titles.
            _axisLimitsController.RefreshChart += _legendController_RefreshChart;

            InitializeParameterLists();

            // Set the data sources for the combo boxes.
            cb_xAxisMode.ComboBoxEx.ValueMember = "Id";
            cb_yAxisMode.ComboBoxEx.ValueMember = "Id";
            cb_xAxisMode.ComboBoxEx.DisplayMember = "Name";
            cb_yAxisMode.ComboBoxEx.DisplayMember = "Name";
            // Selections write through XAxisModeId and YAxisModeId as soon as they change. In
            // turn, PropertyChanged events from this control update the combo boxes.
            cb_xAxisMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "XAxisModeId", true, DataSourceUpdateMode.OnPropertyChanged);
            cb_yAxisMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "YAxisModeId", true, DataSourceUpdateMode.OnPropertyChanged);
            // The text box writes on every change of its text, so each typed character runs the
            // ReferenceCarNumber lookup and an immediate redraw.
            tb_referenceCar.DataBindings.Add("Text", this, "ReferenceCarNumber", false, DataSourceUpdateMode.OnPropertyChanged);
            chb_ShowXAsPercentage.DataBindings.Add(new Binding("CheckedBindable", this, nameof(ShowXAsPercentage), false, DataSourceUpdateMode.OnPropertyChanged));
            chb_ShowYDeltaAsPercentage.DataBindings.Add(new Binding("CheckedBindable", this, nameof(ShowYDeltaAsPercentage), false, DataSourceUpdateMode.OnPropertyChanged));
            chb_OneSeriesPerDriver.DataBindings.Add(new Binding("CheckedBindable", this, nameof(OneSeriesPerDriver), false, DataSourceUpdateMode.OnPropertyChanged));
            chb_ShowTrackStatus.DataBindings.Add(new Binding("CheckedBindable", this, nameof(ShowTrackStatus), false, DataSourceUpdateMode.OnPropertyChanged));

            // Set up the filter object.
            _filterObject.FilterChanged += _filterObject_FilterChanged;
            _refreshThrottleTimer.Tick += _refreshThrottleTimer_Tick;

            // The manager builds cars through GetCarItem. Its dispose callback spares cars held in
            // _previousCars, because those are reused after a reset.
            _carManager = new UICarManager<ScatterPlotCarItem>(Color.Black, _cars, GetCarItem, disposeCar: x => { if (!_previousCars.Contains(x)) x.Dispose(); });

            _basicControls = new RennoFenBasicControls(_scatterGraph);

            _csvExporter = new RennoFenBasicCSVExporter(_scatterGraph);

            SetGraphTitle();
            SetupXAxis();

            // Refresh the graph.
            RefreshGraph(true);

            // The shared cache may be null, in which case the control works only with messages
            // passed to it directly.
            _dataCache = ScatterPlotDataCache.Instance;
            _dataCache?.RegisterSubscriber(this);
        }

        /// <summary>
        /// Factory the car manager calls for a new car message. A car kept from before a reset with
        /// the same ID hands over its driver lookup object itself, and its series options are
        /// copied. Otherwise options loaded from XML are used when present. A new car whose ID
        /// equals _referenceCarNumber becomes the reference car.
        /// </summary>
        protected virtual ScatterPlotCarItem GetCarItem(CarUIUpdateMessage x)
        {
            IPlotSeriesSettingsContainer previousCarSettingsContainer = null;
            Dictionary<string, DriverPlotItem> previousDriverLookup = null;
            var previousCar = _previousCars.FirstOrDefault(car => car.CarID == x.ItemID);

            if (previousCar != null)
            {
                previousCarSettingsContainer = previousCar.SeriesSettingsContainer;
                previousDriverLookup = previousCar.DriverLookup;
            }

            // The sort flag is true only when a Y mode exists and is not descending; a null Y mode
            // gives false.
            var toReturn = new ScatterPlotCarItem(x.ItemID, x.CarColor, x.CategoryString, x.TyreManufacturer, x.LineStyle, x.LineWidth, x.MarkerSize, x.MarkerStyle, x.MarkerColour, _xAxisMode, _yAxisMode, GetSeriesSettingContainer, _yAxisMode?.IsDescendingRA == false, _showXAsPercentage, _dataCache, this);

            if (previousDriverLookup != null)
            {
                toReturn.DriverLookup = previousDriverLookup;
            }

            // Options from a previous car take priority over options loaded from XML.
            if (previousCarSettingsContainer != null && toReturn.SeriesSettingsContainer != null)
            {
                toReturn.SeriesSettingsContainer.CopyOptions(previousCarSettingsContainer);
            }
            else if (_loadedSeries.TryGetValue(x.ItemID, out IPlotSeriesSettingsContainer container))
            {
                toReturn.SeriesSettingsContainer.CopyOptions(container);
            }

            if (toReturn.CarID == _referenceCarNumber)
            {
                _referenceCar = toReturn;
                UpdateReferenceDeltaOptionsVisibility();
            }

            return toReturn;
        }

        /// <summary>
        /// Yields a new data type for each lap numeric tag each time it is enumerated, using the
        /// tag's id string and name.
        /// </summary>
        private IEnumerable<ScatterPlotDataType> GetLapNumericTagPlotDataTypes()
        {
            foreach (var tag in Globals.LAP_NUMERIC_TAG_INFOS)
            {
                yield return new ScatterPlotDataType(tag.IDString, tag.Name, eScatterPlotDataSource.LapTag);
            }
        }

        /// <summary>
        /// Replaces both mode lists, so any sector or speed modes added from a track message are
        /// lost; SwitchMode adds them back from the last track message. Only Basic and
        /// RaisingAverage fill the lists; any other type keeps the previous lists. It ends by
        /// selecting lap number against lap time through the setters.
        /// </summary>
        protected virtual void InitializeParameterLists()
        {
            if (_graphType == Globals.GraphType.Basic)
            {
                _graphModes = [
                    ScatterPlotDataTypes.LapTime,
                    ScatterPlotDataTypes.LapNumber,
                    ScatterPlotDataTypes.ElapsedTime,
                    ScatterPlotDataTypes.NumberOfCarsPassed,
                    ScatterPlotDataTypes.NumberOfCarsPassedBy,
                    ScatterPlotDataTypes.GappToClassLeader,
                    ScatterPlotDataTypes.GapToLeader,
                    ScatterPlotDataTypes.Position,
                    ScatterPlotDataTypes.ClassPosition,
                    ScatterPlotDataTypes.StintNumber,
                    ScatterPlotDataTypes.NumberOfLapsInStint,
                    ScatterPlotDataTypes.LapTimeDegradation,
                    ScatterPlotDataTypes.SanitizedAverageLapTime,
                    ScatterPlotDataTypes.AverageLapTime,
                ];
                // In Basic mode both lists hold the same entries, so any quantity can go on either
                // axis.
                _graphModes.AddRange(GetLapNumericTagPlotDataTypes());

                _yGraphModes = [
                    ScatterPlotDataTypes.LapTime,
                    ScatterPlotDataTypes.LapNumber,
                    ScatterPlotDataTypes.ElapsedTime,
                    ScatterPlotDataTypes.NumberOfCarsPassed,
                    ScatterPlotDataTypes.NumberOfCarsPassedBy,
                    ScatterPlotDataTypes.GappToClassLeader,
                    ScatterPlotDataTypes.GapToLeader,
                    ScatterPlotDataTypes.Position,
                    ScatterPlotDataTypes.ClassPosition,
                    ScatterPlotDataTypes.StintNumber,
                    ScatterPlotDataTypes.NumberOfLapsInStint,
                    ScatterPlotDataTypes.LapTimeDegradation,
                    ScatterPlotDataTypes.SanitizedAverageLapTime,
                    ScatterPlotDataTypes.AverageLapTime,
                ];
                _yGraphModes.AddRange(GetLapNumericTagPlotDataTypes());
            }
            else if (_graphType == Globals.GraphType.RaisingAverage)
            {
                // RaisingAverage fixes X to lap number. Y starts at lap time, and track-derived
                // modes are added to Y only.
                _graphModes = [ScatterPlotDataTypes.LapNumber];

                _yGraphModes = [ScatterPlotDataTypes.LapTime];
            }

            // The combo boxes receive copies, so later list changes need another assignment.
            cb_xAxisMode.ComboBoxEx.DataSource = _graphModes.ToList();
            cb_yAxisMode.ComboBoxEx.DataSource = _yGraphModes.ToList();

            XAxisMode = ScatterPlotDataTypes.LapNumber;
            YAxisMode = ScatterPlotDataTypes.LapTime;
        }

        /// <summary>
        /// Resolves the saved axis ids into modes. An id not in a list is added as a new
        /// Lap-sourced mode named after the id, so the saved choice survives until a track message
        /// supplies the real mode. AddGraphMode then removes that placeholder by name and calls
        /// this method again. A missing saved id falls back to lap number for X and lap time for Y.
        /// </summary>
        private void RestoreSavedAxisModes()
        {
            var xAxisMode = GetOrAddAxisMode(_loadedXAxisId, _graphModes, ScatterPlotDataTypes.LapNumber, out bool xAxisChanged);

            if (xAxisChanged)
            {
                cb_xAxisMode.ComboBoxEx.DataSource = _graphModes.ToList();
            }

            XAxisMode = xAxisMode;

            var yAxisMode = GetOrAddAxisMode(_loadedYAxisId, _yGraphModes, ScatterPlotDataTypes.LapTime, out bool yAxisChanged);

            if (yAxisChanged)
            {
                cb_yAxisMode.ComboBoxEx.DataSource = _yGraphModes.ToList();
            }

            // A saved Y mode missing from the X list is added there too, and the X combo box is
            // refreshed.
            if (!string.IsNullOrEmpty(_loadedYAxisId) && !_graphModes.Any(x => x.Id == yAxisMode.Id))
            {
                _graphModes.Add(yAxisMode);
                cb_xAxisMode.ComboBoxEx.DataSource = _graphModes.ToList();
            }

            YAxisMode = yAxisMode;
        }

        /// <summary>
        /// Covers cars that already exist when loading finishes. Cars created later receive their
        /// loaded settings in GetCarItem or HandleCarUIUpdateMessage.
        /// </summary>
        private void ApplyLoadedSeriesSettingsToExistingCars()
        {
            if (_loadedSeries == null || _loadedSeries.Count == 0 || _cars == null || _cars.Count == 0)
                return;

            foreach (var car in _cars)
            {
                if (_loadedSeries.TryGetValue(car.CarID, out var settings))
                {
                    car.SeriesSettingsContainer.CopyOptions(settings);
                }
            }
        }
        /// <summary>
        /// An empty id returns the default without touching the list, and a known id returns the
        /// existing mode. Otherwise a placeholder whose id and name both equal axisId is appended,
        /// and addedMode tells the caller to refresh its combo box.
        /// </summary>
        private static ScatterPlotDataType GetOrAddAxisMode(string axisId, List<ScatterPlotDataType> modesList, ScatterPlotDataType defaultMode, out bool addedMode)
        {
            addedMode = false;

            if (string.IsNullOrEmpty(axisId))
            {
                return defaultMode;
            }

            var existing = modesList.FirstOrDefault(x => x.Id == axisId);

            if (existing != null)
            {
                return existing;
            }

            var mode = new ScatterPlotDataType(axisId, axisId, eScatterPlotDataSource.Lap);
            modesList.Add(mode);
            addedMode = true;

            return mode;

        }

        #region Setup

        /// <summary>
        /// Only the X axis format follows the mode: time formatting when the mode is formatted as
        /// time, plain numbers otherwise.
        /// </summary>
        private void SetupXAxis()
        {
            if (_xAxisMode?.IsFormattedAsTime == true)
            {
                _scatterGraph.UpdateXAxisFormat(eAxisFormat.Time);
            }
            else
            {
                _scatterGraph.UpdateXAxisFormat(eAxisFormat.Normal);
            }
        }

        #endregion Setup

        private void _legendController_RefreshChart(object sender, EventArgs e)
        {
            UpdateAxisTitles();
        }

        /// <summary>
        /// Titles are cleared while the legend controller hides them. A percent X axis is titled
        /// "Laps [%]" whatever the X mode is. " Delta [%]" is added to the Y title only for percent
        /// deltas, so plain delta mode keeps the plain Y name.
        /// </summary>
        private void UpdateAxisTitles()
        {
            if (_legendController.AxisTitlesVisible)
            {
                if (ShowXAsPercentage)
                {
                    _scatterGraph.XAxisTitle = "Laps [%]";
                }
                else
                {
                    _scatterGraph.XAxisTitle = _xAxisMode?.Name;
                }

                if (ShouldUsePercentDelta)
                {
                    _scatterGraph.YAxisTitle = $"{_yAxisMode?.Name} Delta [%]";
                }
                else
                {
                    _scatterGraph.YAxisTitle = _yAxisMode?.Name;
                }
            }
            else
            {
                _scatterGraph.XAxisTitle = "";
                _scatterGraph.YAxisTitle = "";
            }

            // Redraws immediately, not through the throttle.
            _scatterGraph.RefreshChart();
        }

        #endregion Initializer

        #region Get JSON

        public JSONBaseD3Item[] GetJSONChartItem()
        {
            return _scatterGraph.GetJSONChartItem();
        }

        #endregion Get JSON

        #region Filter/Refresh

        /// <summary>
        /// Refreshes the filter.
        /// </summary>
        public void RefreshFilter()
        {
        }

        /// <summary>
        /// Handles the FilterChanged event of the _filterObject control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="FilterChangedEventArgs"/> instance containing the event data.</param>
        private void _filterObject_FilterChanged(object sender, FilterChangedEventArgs e)
        {
            RefreshFilterInternal(false);
        }

        /// <summary>
        /// Refreshes the filter.
        /// </summary>
        private void RefreshFilterInternal(bool refresh)
        {
            _scatterGraph.ClearSeries();
            var dataPointList = _cars.SelectMany(x => x.GetCarSeries(_oneSeriesPerDriver, _filterObject));

            if (dataPointList != null && dataPointList.Count() > 0)
            {
                _scatterGraph.AddSeriesRange(dataPointList, false);
            }

            RefreshGraph(refresh);
        }

        #endregion Filter/Refresh

        #region Refresh Graphic

        /// <summary>
        /// Refreshes the graph.
        /// </summary>
        public void RefreshGraph(bool aForceImmediateRefresh)
        {
            if (aForceImmediateRefresh)
            {
                _pendingRefresh = false;
                _refreshThrottleTimer.Stop();
                _scatterGraph.RefreshChart();
                return;
            }

            _pendingRefresh = true;
            _refreshThrottleTimer.Stop();
            _refreshThrottleTimer.Start();
        }

        /// <summary>
        /// The timer is stopped after one redraw, so it does not keep firing while nothing is
        /// pending.
        /// </summary>
        private void _refreshThrottleTimer_Tick(object sender, EventArgs e)
        {
            if (!_pendingRefresh)
            {
                return;
            }

            _pendingRefresh = false;
            _refreshThrottleTimer.Stop();
            _scatterGraph.RefreshChart();
        }

        #endregion Refresh Graphic

        #region Axes and Setup

        /// <summary>
        /// The delta prefix follows the same condition as IsDeltaMode. For example, with a
        /// reference car, per-car series, percent deltas on, a Y mode named A and an X mode named
        /// B, the title is "Delta % A vs. B".
        /// </summary>
        private void SetGraphTitle()
        {
            string prefix = "";

            if (_referenceCar != null && !OneSeriesPerDriver)
            {
                prefix += ShouldUsePercentDelta ? "Delta % " : "Delta ";
            }

            _legendController.SetNewDefaultTitle(prefix + _yAxisMode?.Name + " vs. " + _xAxisMode?.Name);
            UpdateAxisTitles();
        }

        #endregion Axes and Setup

        public bool IsAddedToProject
        {
            get
            {
                return false;
            }
            set
            {
                if (IsAddedToProject == value)
                {
                    return;
                }

                OnPropertyChanged(new(nameof(IsAddedToProject)));
            }
        }

        /// <summary>
        /// Describes whether the project item needs to be reinitialized.
        /// </summary>
        private bool _reinitializationFlag;
        /// <summary>
        /// Raises PropertyChanged only when the value really changes.
        /// </summary>
        public bool ReinitializationFlag
        {
            get
            {
                return _reinitializationFlag;
            }
            set
            {
                if (_reinitializationFlag == value)
                {
                    return;
                }

                _reinitializationFlag = value;
                OnPropertyChanged(new(nameof(ReinitializationFlag)));
            }
        }

        public bool RequiresPaint
        {
            get
            {
                return false;
            }
        }

        public bool CanBeSavedInLayout
        {
            get
            {
                return true;
            }
        }

        public event AddNewWorksheetEventHandler AddNewWorksheet;

        public bool RenameAllowed
        {
            get
            {
                return true;
            }
        }

        public event RequestCloseWorksheetEventHandler RequestCloseWorksheet;

        public event WorksheetNameChangedEventHandler WorksheetNameChanged;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The data bindings set up in the constructor listen to this event. Raising it for an id
        /// property makes the bound combo box read the value again.
        /// </summary>
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        /// <summary>
        /// New for each instance and passed as the requester in GetDatabaseRequests.
        /// </summary>
        private Guid _controlID = Guid.NewGuid();

        public Guid ControlID
        {
            get
            {
                return _controlID;
            }
        }

        public List<IUIUpdateMessage> BroadcastUIUpdateMessages()
        {
            return null;
        }

        public bool RunsInUIThread
        {
            get
            {
                return true;
            }
        }

        public List<IUIDbMessage> GetDatabaseMessages()
        {
            return null;
        }

        /// <summary>
        /// Asks for cars, sectors, driver information and the lap numeric tags whose ids come from
        /// LAP_NUMERIC_TAG_INFOS, the same list that GetLapNumericTagPlotDataTypes turns into axis
        /// modes.
        /// </summary>
        public DatabaseRequest[] GetDatabaseRequests()
        {
            return [
                new DatabaseRequest(eDatabaseRequestType.GetAllCars, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.getAllSectors, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.getDriverInfo, [], _controlID),
                new DatabaseRequest(eDatabaseRequestType.getLapNumericTagsForControl, Globals.LAP_NUMERIC_TAG_INFOS.Select(x => x.IDString).ToArray(), _controlID)];
        }

        public List<IUIUpdateMessage> GetInitializationMessages(Guid aTargetControlID)
        {
            return null;
        }

        /// <summary>
        /// After cleanup the controllers are null, so an empty array is returned instead of
        /// dereferencing them.
        /// </summary>
        public RibbonBar[] GetRibbonBar()
        {
            if (_cleanupDone)
            {
                return Array.Empty<RibbonBar>();
            }

            return new RibbonBar[] { _basicControls.rbn_BasicOptions, _csvExporter.rbn_CSVExport, _legendController.RibbonBar, ribbonBar1, _axisLimitsController.RibbonBar };
        }

        public HHRibbonBar[] GetRibbonBars()
        {
            return null;
        }

        public IProjectObject GetWorksheetProjectControl()
        {
            return null;
        }

        public bool UseBulkInitialization
        {
            get
            {
                return true;
            }
        }

        public Control WorksheetControl
        {
            get
            {
                return this;
            }
        }

        public Icon WorksheetIcon
        {
            get
            {
                return (Icon)Resources.BasicGraphControl;
            }
        }

        /// <summary>
        /// Gets a name for the control that can be displayed to the user.
        /// </summary>
        /// <returns>The control name.</returns>
        public string WorksheetName
        {
            get
            {
                return Name;
            }
            set
            {
                if (Name != value)
                {
                    Name = value;

                    WorksheetNameChanged?.Invoke(this, value);
                }

                OnPropertyChanged(new(nameof(WorksheetName)));
            }
        }

        /// <summary>
        /// Explicit implementation for the filter contract. It maps straight onto Control.Name
        /// without raising WorksheetNameChanged.
        /// </summary>
        string IFilterableControl.Name
        {
            get
            {
                return Name;
            }
            set
            {
                Name = value;
            }
        }

        #region Save / load

        /// <summary>
        /// Saves the control properties to the xml.
        /// </summary>
        /// <param name="parentXMLElement">The parent XML element.</param>
        public virtual void SaveToXML(XmlElement parentXMLElement)
        {
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("GraphType", PropertyHelper.ToStringInvariant(_graphType), parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("Version", 2.ToString(), parentXMLElement);
            _basicControls.SaveToXML(parentXMLElement);
            _axisLimitsController.SaveToXML(parentXMLElement);
            _legendController.SaveToXML(parentXMLElement);

            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("xAxis", XAxisMode?.Id, parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("yAxis", YAxisMode?.Id, parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("OneSeriesPerDriver", OneSeriesPerDriver.ToString(), parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ShowXAsPercentage", ShowXAsPercentage.ToString(), parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ShowYDeltaAsPercentage", ShowYDeltaAsPercentage.ToString(), parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ShowTrackStatus", ShowTrackStatus.ToString(), parentXMLElement);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.WriteToXML("ReferenceCarNumber", _referenceCarNumber, parentXMLElement);

            var carSettingsNode = parentXMLElement.OwnerDocument.CreateElement("CarsSettings");
            parentXMLElement.AppendChild(carSettingsNode);
            BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.SaveISaveableList(_cars.Select(x => x.SeriesSettingsContainer).ToList(), carSettingsNode, "CarSetting");

            var filterNode = parentXMLElement.OwnerDocument.CreateElement("FilterObject");
            parentXMLElement.AppendChild(filterNode);
            _filterObject.SaveXML(filterNode);
        }

        /// <summary>
        /// Default series settings for each graph type. Basic shows points on all three series
        /// kinds. RaisingAverage also hides the basic series and shows the raising-average series.
        /// Any other type throws.
        /// </summary>
        protected virtual IPlotSeriesSettingsContainer GetSeriesSettingContainer(string carId)
        {
            switch (_graphType)
            {
                case Globals.GraphType.Basic:
                    return new ScatterPlotSeriesSettingsContainer(carId) { ShowPointsOnBasicGraphSeries = true, ShowPointsOnMovingAverageSeries = true, ShowPointsOnRASeries = true };

                case Globals.GraphType.RaisingAverage:
                    return new ScatterPlotSeriesSettingsContainer(carId)
                    {
                        ShowPointsOnBasicGraphSeries = true,
                        ShowPointsOnMovingAverageSeries = true,
                        ShowPointsOnRASeries = true,
                        BasicGraphSeriesVisible = false,
                        RASeriesVisible = true,
                    };

                default:
                    throw new NotImplementedException();
            }
        }

        #endregion Save / load

        #region Load

        /// <summary>
        /// Loads the control properties from the xml.
        /// </summary>
        /// <param name="parentXMLElement">The parent XML element.</param>
        public virtual void LoadFromXML(XmlElement parentXMLElement)
        {
            int version = 1;

            XmlElement versionElement = (XmlElement)parentXMLElement.SelectSingleNode("Version");

            if (versionElement != null)
            {
                version = int.Parse(versionElement.InnerText);
            }

            XmlElement graphTypeElement = (XmlElement)parentXMLElement.SelectSingleNode("GraphType");

            if (graphTypeElement != null)
            {
                int type = int.Parse(graphTypeElement.InnerText);

                // A value outside 0 and 1 ends the load here, so the controllers, axes, filter and
                // series settings are not read.
                if (type < 0 || type > 1)
                {
                    return;
                }

                SwitchMode((Globals.GraphType)type, true);
            }

            _basicControls.LoadFromXML(parentXMLElement, version);
            _axisLimitsController.LoadFromXML(parentXMLElement, version);
            _legendController.LoadFromXML(parentXMLElement, version);

            for (int i = 0; i <= parentXMLElement.ChildNodes.Count - 1; i++)
            {
                switch (parentXMLElement.ChildNodes[i].Name)
                {
                    case "xAxis":
                        _loadedXAxisId = parentXMLElement.ChildNodes[i].InnerText;
                        break;

                    case "yAxis":
                        _loadedYAxisId = parentXMLElement.ChildNodes[i].InnerText;
                        break;

                    case "OneSeriesPerDriver":
                        // Goes through the setter, so series are rebuilt and redrawn while loading
                        // continues.
                        OneSeriesPerDriver = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;

                    case "ReferenceCarNumber":
                        // Set on the field, so no lookup or redraw happens during the load.
                        // GetCarItem matches the number when a car with that ID is created.
                        _referenceCarNumber = parentXMLElement.ChildNodes[i].InnerText;
                        break;

                    case "CarsSettings":
                        List<IPlotSeriesSettingsContainer> loadedSeries = new List<IPlotSeriesSettingsContainer>();
                        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.LoadISaveableList(loadedSeries, (XmlElement)parentXMLElement.ChildNodes[i], "CarSetting", () => GetSeriesSettingContainer(""));
                        // Car IDs must be unique here, because ToDictionary throws on a repeated
                        // key; the legacy branch below keeps the first entry instead.
                        _loadedSeries = loadedSeries.ToDictionary(s => s.CarID);
                        break;

                    case "SeriesList":
                        // Legacy layout: per-driver mode is inferred from whether the first
                        // SeriesInfo element has a DriverID child. Several entries for one car,
                        // one per driver, collapse to the first.
                        if (((XmlElement)parentXMLElement.ChildNodes[i]).SelectSingleNode("SeriesInfo")?.SelectSingleNode("DriverID") != null)
                        {
                            OneSeriesPerDriver = true;
                        }
                        else
                        {
                            OneSeriesPerDriver = false;
                        }
                        List<IPlotSeriesSettingsContainer> loadedSeriesLegacy = new List<IPlotSeriesSettingsContainer>();
                        BeldeVel.Core.NETStandard.Helpers.XMLHelperFunctions.LoadISaveableList(loadedSeriesLegacy, (XmlElement)parentXMLElement.ChildNodes[i], "SeriesInfo", () => GetSeriesSettingContainer(""));
                        _loadedSeries = loadedSeriesLegacy.GroupBy(s => s.CarID).ToDictionary(g => g.Key, g => g.First());
                        break;

                    case "FilterObject":
                        _filterObject.LoadXML(parentXMLElement.ChildNodes[i]);
                        break;

                    case "ShowXAsPercentage":
                        ShowXAsPercentage = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;

                    case "ShowYDeltaAsPercentage":
                        ShowYDeltaAsPercentage = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;

                    case "ShowTrackStatus":
                        ShowTrackStatus = bool.Parse(parentXMLElement.ChildNodes[i].InnerText);
                        break;
                }
            }

            // Once the loop is done, the saved axis ids are resolved, loaded settings go to
            // existing cars and the series list is rebuilt with an immediate redraw.
            RestoreSavedAxisModes();
            ApplyLoadedSeriesSettingsToExistingCars();
            RefreshFilterInternal(true);
        }

        #endregion Load

        #region Handle UIUpdate

        /// <summary>
        /// For a bulk message, every inner message is handled with refreshing disabled; then each
        /// car reorders its data and all series are rebuilt and redrawn once.
        /// Estimated-time-remaining messages are ignored. Any other message is handled on its own
        /// with refreshing allowed.
        /// </summary>
        public void ReceiveUIUpdateMessage(IUIUpdateMessage anUpdateMessage)
        {
            if (anUpdateMessage is BulkRefreshDataUIUpdateMessage bulkRefreshDataUIUpdateMessage)
            {
                foreach (var message in bulkRefreshDataUIUpdateMessage.ListOfUIUpdateMessages)
                {
                    HandleCacheMessage(message, false);
                }

                foreach (var car in _cars)
                {
                    car.FullUpdateWithOrdering();
                }

                RefreshDataPoints();
                RefreshFilterInternal(true);
                return;
            }

            if (anUpdateMessage is EstimatedTimeRemainingUIUpdateMessage)
            {
                return;
            }

            HandleCacheMessage(anUpdateMessage, true);
        }

        /// <summary>
        /// Messages pushed by the data cache take the same path as direct messages.
        /// </summary>
        public void ReceiveScatterPlotUpdateMessage(IUIUpdateMessage message)
        {
            ReceiveUIUpdateMessage(message);
        }

        /// <summary>
        /// Opens a modal editor over each car's series settings, sorted by car ID. While it is
        /// open, every property change rebuilds the series list. After it closes, points and series
        /// are rebuilt once more.
        /// </summary>
        private void Btn_EditSeries_Click(object sender, EventArgs e)
        {
            var parentForm = new BaseHHForm();

            var newControl = new EditScatterPlotSeriesControl(_cars.Select(x => x.SeriesSettingsContainer).OrderBy(y => y.CarID));
            newControl.Dock = DockStyle.Fill;
            newControl.SeriesPropertyChanged += (object s, EventArgs args) =>
            {
                RefreshFilterInternal(true);
            };
            parentForm.Controls.Add(newControl);

            parentForm.Text = "Edit Series";
            parentForm.Width = 500;
            parentForm.Height = 500;

            parentForm.ShowDialog();

            RefreshDataPoints();
            RefreshFilterInternal(true);
        }

        /// <summary>
        /// Data messages are tried first, then car, category, reset, driver options, track and
        /// yellow-flag messages; other types are ignored.
        /// </summary>
        private void HandleCacheMessage(IUIUpdateMessage anUpdateMessage, bool anAllowRefresh)
        {
            if (IsDataUpdateMessage(anUpdateMessage))
            {
                HandleDataUpdateFromCache(anUpdateMessage, anAllowRefresh);
                return;
            }

            if (anUpdateMessage is CarUIUpdateMessage carUpdateMessage)
            {
                HandleCarUIUpdateMessage(carUpdateMessage, anAllowRefresh);
                return;
            }

            if (anUpdateMessage is CategoryUIUpdateMessage categoryUpdateMessage)
            {
                _carManager.HandleCategoryUIUpdateMessage(categoryUpdateMessage);
                return;
            }

            // Before clearing, cars whose IDs are not yet kept are added to _previousCars. For
            // cars already kept, drivers missing from the kept car's lookup are merged in with
            // TryAdd, so existing driver entries are not overwritten.
            if (anUpdateMessage is ResetUIUpdateMessage)
            {
                var newCars = _cars.Where(c => _previousCars.All(pc => pc.CarID != c.CarID)).ToList();
                var existingCars = _cars.Where(c => _previousCars.Any(pc => pc.CarID == c.CarID)).ToList();

                _previousCars.AddRange(newCars);

                foreach (var car in existingCars)
                {
                    var previousCar = _previousCars.FirstOrDefault(pc => pc.CarID == car.CarID);
                    if (previousCar != null && car.DriverLookup != null)
                    {
                        previousCar.DriverLookup ??= new();
                        foreach (var driver in car.DriverLookup)
                        {
                            previousCar.DriverLookup.TryAdd(driver.Key, driver.Value);
                        }
                    }
                }

                // After the merge the manager, the graph series, the cars and the segments are
                // cleared. The last track message is forgotten, so SwitchMode cannot add its modes
                // again. Only the reference car object is dropped, so the same ID becomes the
                // reference again when that car is recreated.
                _carManager.HandleResetUIUpdateMessage();
                _scatterGraph.ClearSeries();
                _cars.Clear();
                _trackStatusSegments.Clear();
                RefreshAnnotations();
                _lastTrackMapMessage = null;
                _referenceCar = null;
                UpdateReferenceDeltaOptionsVisibility();
                return;
            }

            if (anUpdateMessage is DriverOptionsUIUpdateMessage driverOptionsUIUpdateMessage)
            {
                HandleDriverOptionsUIUpdateMessage(driverOptionsUIUpdateMessage, anAllowRefresh);
                return;
            }

            if (anUpdateMessage is TrackUIUpdateMessage trackUIUpdateMessage)
            {
                HandleTrackUIUpdateMessage(trackUIUpdateMessage);
                return;
            }

            if (anUpdateMessage is YellowFlagSegmentUIUpdateMessage yellowFlagSegmentUIUpdateMessage)
            {
                HandleYellowFlagSegmentUIUpdateMessage(yellowFlagSegmentUIUpdateMessage, anAllowRefresh);
            }
        }

        /// <summary>
        /// These nine types go to HandleDataUpdateFromCache. A new data message type has to be
        /// added both here and there; otherwise it falls through to the other checks in
        /// HandleCacheMessage.
        /// </summary>
        private static bool IsDataUpdateMessage(IUIUpdateMessage message)
        {
            return message is LapUIUpdateMessage
                || message is LapValidationUIUpdateMessage
                || message is LapNumericTagUIUpdateMessage
                || message is SectorUIUpdateMessage
                || message is SpeedTrapUIUpdateMessage
                || message is GapUIUpdateMessage
                || message is StintUIUpdateMessage
                || message is DriverOverrideUIUpdateMessage
                || message is PositionUIUpdateMessage;
        }

        /// <summary>
        /// Each handler lets the car update its own data and then refreshes at most the affected
        /// points.
        /// </summary>
        private void HandleDataUpdateFromCache(IUIUpdateMessage message, bool allowRefresh)
        {
            if (message is LapUIUpdateMessage lapUpdate)
            {
                HandleLapUIUpdateMessage(lapUpdate, allowRefresh);
                return;
            }

            if (message is LapValidationUIUpdateMessage validationUpdate)
            {
                HandleLapValidationUIUpdateMessage(validationUpdate, allowRefresh);
                return;
            }

            if (message is LapNumericTagUIUpdateMessage lapNumericUpdate)
            {
                HandleLapNumericTagUIUpdateMessage(lapNumericUpdate, allowRefresh);
                return;
            }

            if (message is SectorUIUpdateMessage sectorUpdate)
            {
                HandleSectorUIUpdateMessage(sectorUpdate, allowRefresh);
                return;
            }

            if (message is SpeedTrapUIUpdateMessage speedTrapUpdate)
            {
                HandleSpeedTrapUIUpdateMessage(speedTrapUpdate, allowRefresh);
                return;
            }

            if (message is GapUIUpdateMessage gapUpdate)
            {
                HandleGapUIUpdateMessage(gapUpdate, allowRefresh);
                return;
            }

            if (message is PositionUIUpdateMessage positionUpdate)
            {
                HandlePositionUIUpdateMessage(positionUpdate, allowRefresh);
                return;
            }

            if (message is StintUIUpdateMessage stintUpdate)
            {
                HandleStintUIUpdateMessage(stintUpdate, allowRefresh);
                return;
            }

            if (message is DriverOverrideUIUpdateMessage driverOverrideUpdate)
            {
                HandleDriverOverrideUIUpdateMessage(driverOverrideUpdate, allowRefresh);
            }
        }

        /// <summary>
        /// Kept so that switching to RaisingAverage can add the track's sector and speed modes
        /// again after InitializeParameterLists replaces the lists.
        /// </summary>
        private TrackUIUpdateMessage _lastTrackMapMessage;

        /// <summary>
        /// Messages without a track definition are ignored and do not replace the stored message.
        /// The combo box bindings are removed before the DataSource swap and added back afterwards,
        /// so selection changes caused by the swap are not written through the id properties.
        /// </summary>
        protected virtual void HandleTrackUIUpdateMessage(TrackUIUpdateMessage trackMapMessage)
        {
            if (trackMapMessage.TrackDefinition == null)
                return;

            _lastTrackMapMessage = trackMapMessage;

            var currentXAxisId = XAxisMode?.Id;
            var currentYAxisId = YAxisMode?.Id;

            var newIds = PostprocessTrackDefinition(trackMapMessage.TrackDefinition);

            // RemoveAt(0) relies on the SelectedValue binding being the first binding on each
            // combo box.
            cb_xAxisMode.ComboBoxEx.DataBindings.RemoveAt(0);
            cb_yAxisMode.ComboBoxEx.DataBindings.RemoveAt(0);
            cb_xAxisMode.ComboBoxEx.DataSource = _graphModes.ToList();
            cb_yAxisMode.ComboBoxEx.DataSource = _yGraphModes.ToList();
            cb_xAxisMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "XAxisModeId", true, DataSourceUpdateMode.OnPropertyChanged);
            cb_yAxisMode.ComboBoxEx.DataBindings.Add("SelectedValue", this, "YAxisModeId", true, DataSourceUpdateMode.OnPropertyChanged);

            // A saved id that this track has just introduced wins. Otherwise the current mode is
            // selected again if a mode with its id still exists. If neither applies, the setter is
            // not called.
            if (!string.IsNullOrEmpty(_loadedXAxisId) && newIds.Any(x => x == _loadedXAxisId))
            {
                XAxisMode = _graphModes.First(x => x.Id == _loadedXAxisId);
            }
            else if (!string.IsNullOrEmpty(currentXAxisId) && _graphModes.Any(x => x.Id == currentXAxisId))
            {
                XAxisMode = _graphModes.First(x => x.Id == currentXAxisId);
            }

            if (!string.IsNullOrEmpty(_loadedYAxisId) && newIds.Any(x => x == _loadedYAxisId))
            {
                YAxisMode = _yGraphModes.First(x => x.Id == _loadedYAxisId);
            }
            else if (!string.IsNullOrEmpty(currentYAxisId) && _yGraphModes.Any(x => x.Id == currentYAxisId))
            {
                YAxisMode = _yGraphModes.First(x => x.Id == currentYAxisId);
            }
        }

        /// <summary>
        /// Adds one mode per sector time and one descending mode per speed trap or speed sector top
        /// speed. The label, for example "S1 Time" for a sector named S1, serves as both id and
        /// name. Modes with the same name are removed first, so repeated track messages do not
        /// duplicate entries. The returned list holds only labels that were not present before. In
        /// RaisingAverage mode the X list is left unchanged.
        /// </summary>
        protected virtual List<string> PostprocessTrackDefinition(TrackDefinition trackDefinition)
        {
            var newIds = new List<string>();

            void AddGraphMode(string label)
            {
                var removedExisting = RemoveExistingModes(label);

                if (!removedExisting)
                {
                    newIds.Add(label);
                }

                if (_graphType != Globals.GraphType.RaisingAverage)
                {
                    _graphModes.Add(new ScatterPlotDataType(label, label, eScatterPlotDataSource.Lap));
                }
                _yGraphModes.Add(new ScatterPlotDataType(label, label, eScatterPlotDataSource.Lap));

                // When a placeholder or an earlier track mode was replaced, the saved ids are
                // resolved again so that the axis modes point to the new objects. This runs once
                // for each replaced sector label.
                if (removedExisting)
                {
                    RestoreSavedAxisModes();
                }
            }

            void AddDescendingRAMode(string label)
            {
                var removedExisting = RemoveExistingModes(label);

                if (!removedExisting)
                {
                    newIds.Add(label);
                }

                if (_graphType != Globals.GraphType.RaisingAverage)
                {
                    _graphModes.Add(new ScatterPlotDataType(label, label, eScatterPlotDataSource.Lap, true, descendingRA: true));
                }
                _yGraphModes.Add(new ScatterPlotDataType(label, label, eScatterPlotDataSource.Lap, true, descendingRA: true));
            }

            // Matches by Name, which is how placeholders made from saved ids, named after those
            // ids, are found and replaced.
            bool RemoveExistingModes(string label)
            {
                var removedExisting = false;

                if (_yGraphModes.RemoveAll(x => x.Name == label) > 0)
                {
                    removedExisting = true;
                }

                if (_graphType != Globals.GraphType.RaisingAverage && _graphModes.RemoveAll(x => x.Name == label) > 0)
                {
                    removedExisting = true;
                }

                return removedExisting;
            }

            foreach (SectorInfo s in trackDefinition.ListOfOnTrackSectors)
            {
                var label = s.SectorName + " Time";
                AddGraphMode(label);
            }

            foreach (SectorInfo s in trackDefinition.ListOfNonTrackSectors)
            {
                var label = s.SectorName + " Time";
                AddGraphMode(label);
            }

            foreach (SpeedTrapInfo s in trackDefinition.ListOfSpeedTraps)
            {
                var label = s.SpeedTrapName + " Top Speed";
                AddDescendingRAMode(label);
            }

            foreach (SectorInfo s in trackDefinition.ListOfSpeedSectors)
            {
                var label = s.SectorName + " Top Speed";
                AddDescendingRAMode(label);
            }

            // Top-speed modes are descending, so each car's sort direction is set again for the
            // current Y mode.
            foreach (var car in _cars)
            {
                if (_yAxisMode != null)
                    car.ChangeSortDirection(!_yAxisMode.IsDescendingRA);
            }

            return newIds;
        }

        /// <summary>
        /// The car updates its stint data even when it is filtered out; only the graph work is
        /// skipped for hidden cars. The handler's result says whether anything changed, which point
        /// changed and for which driver.
        /// </summary>
        private void HandleStintUIUpdateMessage(StintUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandleStintUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            if (result.ReferenceNumber == -1)
            {
                RefreshDataPoints();
                RefreshGraph(false);
                return;
            }

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        /// <summary>
        /// Only yellow statuses and red create or update segments, so other statuses leave existing
        /// segments and annotations as they are. A new segment's annotation is added at once when
        /// track status is shown. An updated one only asks the graph's own timer for a redraw, and
        /// only when refreshing is allowed.
        /// </summary>
        protected virtual void HandleYellowFlagSegmentUIUpdateMessage(YellowFlagSegmentUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            if (TrackStatusHelpers.IsTrackStatusYellow(aMessage.TrackStatus) || aMessage.TrackStatus == eTrackStatus.Red)
            {
                var segment = _trackStatusSegments.FirstOrDefault(x => x.ID == aMessage.ID);

                if (segment == null)
                {
                    segment = new TrackStatusSegment(aMessage.ID, aMessage.TrackStatus, aMessage.StartTime, aMessage.EndTime, aMessage.StartLapNumber, aMessage.EndLapNumber, aMessage.Location);
                    _trackStatusSegments.Add(segment);

                    segment.UpdateAnnotation(_xAxisMode?.TrackStatusMode ?? eTrackStatusMode.None);

                    if (_showTrackStatus)
                    {
                        _scatterGraph.AddAnnotation(segment.Annotation);
                    }
                }
                else
                {
                    segment.StartTime = aMessage.StartTime;
                    segment.EndTime = aMessage.EndTime;
                    segment.StartLap = aMessage.StartLapNumber;
                    segment.EndLap = aMessage.EndLapNumber;

                    segment.UpdateAnnotation(_xAxisMode?.TrackStatusMode ?? eTrackStatusMode.None);

                    if (anAllowRefresh)
                    {
                        _scatterGraph.SetTimerRefreshFlag();
                    }
                }
            }
        }

        /// <summary>
        /// Laps with an invalid elapsed time or a negative lap time are dropped before any car
        /// lookup.
        /// </summary>
        private void HandleLapUIUpdateMessage(LapUIUpdateMessage message, bool allowRefresh)
        {
            if (!message.ElapsedTime.IsValid() || message.Laptime < 0)
            {
                return;
            }

            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandleLapUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        /// <summary>
        /// The handler gives only a yes or no answer with no reference number, so every series is
        /// rebuilt.
        /// </summary>
        private void HandleLapValidationUIUpdateMessage(LapValidationUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            if (!car.HandleLapValidationUIUpdateMessage(message, allowRefresh) || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshDataPoints();
            RefreshGraph(false);
        }

        /// <summary>
        /// Finds the car in _cars directly rather than through the car manager; messages for
        /// unknown cars are ignored.
        /// </summary>
        private void HandleLapNumericTagUIUpdateMessage(LapNumericTagUIUpdateMessage message, bool allowRefresh)
        {
            var carItem = _cars.FirstOrDefault(x => x.CarID == message.ItemID);

            if (carItem == null)
                return;

            var wasUpdated = carItem.HandleLapNumericTagUIUpdateMessage(message, allowRefresh);

            if (!wasUpdated.UpdateNeeded || !_filterObject.ShouldCarBeShown(carItem.CarID, false))
                return;

            RefreshSingleDataPoint(carItem, wasUpdated.ReferenceNumber, wasUpdated.DriverId);
            RefreshGraph(false);
        }

        private void HandleSectorUIUpdateMessage(SectorUIUpdateMessage message, bool allowRefresh)
        {
            // Negative sector times are dropped before any car lookup.
            if (message.SectorTime < 0)
            {
                return;
            }

            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandleSectorUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        private void HandleSpeedTrapUIUpdateMessage(SpeedTrapUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandleSpeedTrapUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        private void HandlePositionUIUpdateMessage(PositionUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandlePositionUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        private void HandleGapUIUpdateMessage(GapUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            var result = car.HandleGapUIUpdateMessage(message, allowRefresh);
            if (!result.UpdateNeeded || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshSingleDataPoint(car, result.ReferenceNumber, result.DriverId);
            RefreshGraph(false);
        }

        /// <summary>
        /// The manager adds or updates the car. Loaded XML settings are applied only when the car
        /// has just been added, followed by its sort direction and axis modes. A change of
        /// appearance leads to a deferred redraw when the car passes the filter.
        /// </summary>
        private void HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage, bool anAllowRefresh)
        {
            var carMessageResult = _carManager.HandleCarUIUpdateMessage(aMessage);

            var carItem = _carManager.GetCarByID(aMessage.ItemID);

            if (carItem != null)
            {
                if ((carMessageResult == eCarMessageResult.ItemAdded) && _loadedSeries.TryGetValue(carItem.CarID, out var loadedSeries))
                {
                    carItem.SeriesSettingsContainer.CopyOptions(loadedSeries);
                    if (_yAxisMode != null)
                        carItem.ChangeSortDirection(!_yAxisMode.IsDescendingRA);
                    carItem.UpdateAxesModes(_xAxisMode, _yAxisMode);
                }

                if (carItem.UpdateCarSeriesAppearance(aMessage.CarColor, aMessage.LineStyle, aMessage.LineWidth, aMessage.MarkerSize, aMessage.MarkerStyle, aMessage.MarkerColour))
                {
                    if (_filterObject.ShouldCarBeShown(carItem.CarID, false))
                        RefreshGraph(false);
                }
            }
        }

        /// <summary>
        /// Acted on only while per-driver series are shown and the car passes the filter. When
        /// refreshing is not allowed, as inside a bulk message, the points are not rebuilt here,
        /// because the bulk path rebuilds everything afterwards.
        /// </summary>
        private void HandleDriverOverrideUIUpdateMessage(DriverOverrideUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            if (!car.HandleDriverOverrideUIUpdateMessage(message, allowRefresh) || !_oneSeriesPerDriver || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            if (allowRefresh)
            {
                RefreshDataPoints();
            }
            RefreshFilterInternal(allowRefresh);
        }

        /// <summary>
        /// Driver options do not change values, so only a deferred redraw follows.
        /// </summary>
        private void HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage message, bool allowRefresh)
        {
            var car = _carManager.GetCarByID(message.ItemID);
            if (car == null) return;

            if (!car.HandleDriverOptionsUIUpdateMessage(message) || !_filterObject.ShouldCarBeShown(car.CarID, false))
                return;

            RefreshGraph(false);
        }

        #endregion Handle UIUpdate

        #region Don't Do stuff

        public void PaintControl(SessionStatusUIUpdateMessage aSessionUIUpdateMessage, bool aFlashFlag)
        {
        }

        #endregion Don't Do stuff

        #region Loading

        /// <summary>
        /// Arguments that are not a graph type are ignored.
        /// </summary>
        public void ReceiveArgs(object args)
        {
            if (args is not Globals.GraphType type)
            {
                return;
            }

            SwitchMode(type);
        }

        /// <summary>
        /// Choosing the current type again does nothing, not even a refresh. The worksheet name
        /// changes only when the switch does not come from XML, so a saved name is kept.
        /// </summary>
        private void SwitchMode(Globals.GraphType newType, bool isLoadingFromXML = false)
        {
            if (newType == _graphType)
            {
                return;
            }

            _graphType = newType;

            switch (_graphType)
            {
                case Globals.GraphType.Basic:
                    chb_ShowXAsPercentage.Visible = false;
                    chb_ShowTrackStatus.Visible = true;
                    if (!isLoadingFromXML)
                        Name = "Lap Graph";

                    break;

                case Globals.GraphType.RaisingAverage:
                    // Rebuilds the mode lists for this type. Track modes from the last track
                    // message are then added again, and the Y combo box is refreshed because
                    // PostprocessTrackDefinition changes only the lists.
                    InitializeParameterLists();
                    if (_lastTrackMapMessage?.TrackDefinition != null)
                    {
                        PostprocessTrackDefinition(_lastTrackMapMessage.TrackDefinition);
                        cb_yAxisMode.ComboBoxEx.DataSource = _yGraphModes.ToList();
                    }
                    chb_ShowXAsPercentage.Visible = true;
                    chb_ShowTrackStatus.Visible = false;
                    ShowTrackStatus = false;
                    if (!isLoadingFromXML)
                        Name = "Raising Average Graph";
                    break;
            }

            // Overwrites each existing car's visibility and point options with the new type's
            // defaults. During a load this happens before CarsSettings is read, so the loaded
            // settings win afterwards.
            ApplyGraphTypeDefaultsToExistingSeries();
            RefreshDataPoints();
            RefreshFilterInternal(true);
        }

        /// <summary>
        /// Only the five visibility and point flags are copied from a freshly built default
        /// container; all other options of each car are kept.
        /// </summary>
        private void ApplyGraphTypeDefaultsToExistingSeries()
        {
            if (_cars == null || _cars.Count == 0)
                return;

            foreach (var car in _cars)
            {
                if (car.SeriesSettingsContainer is not ScatterPlotSeriesSettingsContainer settingsContainer)
                    continue;

                var defaults = GetSeriesSettingContainer(car.CarID) as ScatterPlotSeriesSettingsContainer;

                if (defaults == null)
                    continue;

                settingsContainer.BasicGraphSeriesVisible = defaults.BasicGraphSeriesVisible;
                settingsContainer.RASeriesVisible = defaults.RASeriesVisible;
                settingsContainer.ShowPointsOnBasicGraphSeries = defaults.ShowPointsOnBasicGraphSeries;
                settingsContainer.ShowPointsOnMovingAverageSeries = defaults.ShowPointsOnMovingAverageSeries;
                settingsContainer.ShowPointsOnRASeries = defaults.ShowPointsOnRASeries;
            }
        }

        #endregion Loading

        #region Designer

        /// <summary>
        /// The extra cleanup runs before the components and the base class are disposed, while the
        /// control and its children still exist.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            DisposeAdditional(disposing);
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Runs only when Dispose is called with disposing set to true; a finalizer call does
        /// nothing here.
        /// </summary>
        private void DisposeAdditional(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            if (_disposed)
            {
                return;
            }

            _disposed = true;

            if (IsDisposed)
            {
                CleanupResources();
                return;
            }

            // Unlike CloseWorksheet, cleanup runs directly here, because base dispose destroys the
            // handle before a queued call could run.
            if (IsHandleCreated)
            {
                CleanupResources();
            }
            else
            {
                CleanupResources();
            }
        }

        /// <summary>
        /// Builds the ribbon items. ribbonBar1 is not added to this control's Controls;
        /// GetRibbonBar hands it to the host together with the controllers' bars.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ribbonBar1 = new DevComponents.DotNetBar.RibbonBar();
            this.cb_xAxisMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.cb_yAxisMode = new DevComponents.DotNetBar.ComboBoxItem();
            this.tb_referenceCar = new DevComponents.DotNetBar.TextBoxItem();
            this.lb_xAxisMode = new DevComponents.DotNetBar.LabelItem();
            this.lb_yAxisMode = new DevComponents.DotNetBar.LabelItem();
            this.lb_referenceCar = new DevComponents.DotNetBar.LabelItem();
            this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer2 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer3 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer4 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer5 = new DevComponents.DotNetBar.ItemContainer();
            this.itemContainer6 = new DevComponents.DotNetBar.ItemContainer();
            this.chb_OneSeriesPerDriver = new DevComponents.DotNetBar.CheckBoxItem();
            this.chb_ShowTrackStatus = new DevComponents.DotNetBar.CheckBoxItem();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.btn_EditSeries = new DevComponents.DotNetBar.ButtonItem();

            // 
            // lb_xAxisMode
            // 
            this.lb_xAxisMode.Name = "lb_xAxisMode";
            this.lb_xAxisMode.Text = "X Axis Mode";
            this.lb_xAxisMode.Width = 70;

            // 
            // lb_yAxisMode
            // 
            this.lb_yAxisMode.Name = "lb_yAxisMode";
            this.lb_yAxisMode.Text = "Y Axis Mode";
            this.lb_yAxisMode.Width = 70;

            // 
            // lb_referenceCar
            // 
            this.lb_referenceCar.Name = "lb_referenceCar";
            this.lb_referenceCar.Text = "Ref Car";
            this.lb_referenceCar.Width = 40;

            // 
            // cb_xAxisMode
            // 
            this.cb_xAxisMode.ComboWidth = 180;
            this.cb_xAxisMode.DropDownHeight = 106;
            this.cb_xAxisMode.GlobalItem = false;
            this.cb_yAxisMode.GlobalName = "cb_xAxisMode";
            this.cb_xAxisMode.Name = "cb_xAxisMode";
            this.cb_xAxisMode.Text = "comboBoxItem1";

            // 
            // cb_yAxisMode
            // 
            this.cb_yAxisMode.ComboWidth = 180;
            this.cb_yAxisMode.DropDownHeight = 106;
            this.cb_yAxisMode.GlobalItem = false;
            this.cb_yAxisMode.GlobalName = "cb_yAxisMode";
            this.cb_yAxisMode.Name = "cb_yAxisMode";
            this.cb_yAxisMode.Text = "comboBoxItem2";

            // 
            // chb_OneSeriesPerDriver
            // 
            this.chb_OneSeriesPerDriver.Checked = true;
            this.chb_OneSeriesPerDriver.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chb_OneSeriesPerDriver.GlobalItem = false;
            this.chb_OneSeriesPerDriver.Text = "One series per driver";
            this.chb_OneSeriesPerDriver.Name = "chb_OneSeriesPerDriver";

            // 
            // chb_ShowTrackStatus
            // 
            this.chb_ShowTrackStatus.GlobalItem = false;
            this.chb_ShowTrackStatus.Text = "Show Track Status";
            this.chb_ShowTrackStatus.Name = "chb_ShowTrackStatus";

            // 
            // tb_referenceCar
            // 
            this.tb_referenceCar.GlobalItem = false;
            this.tb_referenceCar.Name = "tb_ReferenceCar";
            this.tb_referenceCar.Text = "TextBoxItem1";
            this.tb_referenceCar.TextBoxWidth = 50;
            this.tb_referenceCar.WatermarkColor = System.Drawing.SystemColors.GrayText;

            // 
            // itemContainer1
            // 
            this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer1.Name = "itemContainer1";
            this.itemContainer1.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lb_xAxisMode,
            this.cb_xAxisMode});

            // 
            // itemContainer2
            // 
            this.itemContainer2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer2.Name = "itemContainer2";
            this.itemContainer2.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lb_yAxisMode,
            this.cb_yAxisMode});

            // 
            // itemContainer5
            // 
            this.itemContainer5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer5.Name = "itemContainer5";
            this.itemContainer5.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.lb_referenceCar,
            this.tb_referenceCar});

            // 
            // itemContainer3
            // 
            this.itemContainer3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer3.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer3.Name = "itemContainer3";
            this.itemContainer3.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer1,
            this.itemContainer2,
            this.chb_OneSeriesPerDriver});

            // 
            // itemContainer6
            // 
            this.itemContainer6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer6.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Vertical;
            this.itemContainer6.Name = "itemContainer3";
            this.itemContainer6.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer5});

            // 
            // itemContainer4
            // 
            this.itemContainer4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.itemContainer4.LayoutOrientation = DevComponents.DotNetBar.eOrientation.Horizontal;
            this.itemContainer4.Name = "itemContainer4";
            this.itemContainer4.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.btn_EditSeries,
            this.itemContainer3,
            this.itemContainer6});

            // 
            // btn_EditSeries
            // 
            this.btn_EditSeries.Image = global::BrivoVik.WinFormsControls.Properties.Resources.GraphIcon_36;
            this.btn_EditSeries.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btn_EditSeries.Name = "btn_EditSeries";
            this.btn_EditSeries.SubItemsExpandWidth = 14;
            this.btn_EditSeries.Text = "Edit Series";
            this.btn_EditSeries.Click += new System.EventHandler(this.Btn_EditSeries_Click);

            // 
            // ribbonBar1
            // 
            this.ribbonBar1.AutoOverflowEnabled = true;
            this.ribbonBar1.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.ContainerControlProcessDialogKey = true;
            this.ribbonBar1.DragDropSupport = true;
            this.ribbonBar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.itemContainer4});
            this.ribbonBar1.ItemSpacing = 3;
            this.ribbonBar1.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.ribbonBar1.Location = new System.Drawing.Point(19, 57);
            this.ribbonBar1.Name = "ribbonBar1";
            this.ribbonBar1.Size = new System.Drawing.Size(836, 86);
            this.ribbonBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.ribbonBar1.TabIndex = 0;
            this.ribbonBar1.Text = "Scatter Plot Options";
            this.ribbonBar1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonBar1.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square;
        }

        /// <summary>
        /// Disposed in Dispose together with the ribbon items created here.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private DevComponents.DotNetBar.LabelItem lb_xAxisMode;
        private DevComponents.DotNetBar.LabelItem lb_yAxisMode;
        private DevComponents.DotNetBar.LabelItem lb_referenceCar;
        protected DevComponents.DotNetBar.ComboBoxItem cb_xAxisMode;
        private DevComponents.DotNetBar.ComboBoxItem cb_yAxisMode;
        private DevComponents.DotNetBar.TextBoxItem tb_referenceCar;
        protected DevComponents.DotNetBar.ItemContainer itemContainer1;
        private DevComponents.DotNetBar.ItemContainer itemContainer2;
        protected DevComponents.DotNetBar.ItemContainer itemContainer3;
        private DevComponents.DotNetBar.ItemContainer itemContainer4;
        private DevComponents.DotNetBar.ItemContainer itemContainer5;
        private DevComponents.DotNetBar.ItemContainer itemContainer6;
        private DevComponents.DotNetBar.RibbonBar ribbonBar1;
        protected DevComponents.DotNetBar.CheckBoxItem chb_OneSeriesPerDriver;
        protected DevComponents.DotNetBar.CheckBoxItem chb_ShowTrackStatus;
        private DevComponents.DotNetBar.ButtonItem btn_EditSeries;

        #endregion Designer
    }
}
